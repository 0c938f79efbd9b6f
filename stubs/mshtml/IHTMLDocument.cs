// Stand-in for the browser's COM interop interface (COM is not to be had here): only the
// interface name the client casts to (frmFBAuthentication.xaml.vb); its members are reached
// late-bound, so the interface declares none.
namespace mshtml
{
    public interface IHTMLDocument
    {
    }
}
