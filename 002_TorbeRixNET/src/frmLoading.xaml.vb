' Shows a loading window whose labels come from the global company settings and the running
' application's version, and which closes itself when the global CloseLoadingForm event is raised.
' The constructor subscribes to that event, CloseForm queues the close on the window's own
' dispatcher, and OnClosed unsubscribes.
Imports System.Windows.Media

Partial Public Class frmLoading

    Public ReadOnly Property Client() As clsClient
        Get
            Return TorbeRix.NET.Globals.oClnPrms
        End Get
    End Property
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The platform label depends only on the company's SpreadBetting flag.
        If TorbeRix.NET.Globals.Company.SpreadBetting Then
            txtPlatformType.Text = "Spread Betting Platform"
        Else
            txtPlatformType.Text = "CFD Trading Platform"
        End If

        ' Add any initialization after the InitializeComponent() call.

        AddHandler TorbeRix.NET.Globals.DeltaEvents.CloseLoadingForm, AddressOf CloseForm

        Dim ab As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase
        ' ToLower makes the name match case-insensitive; only that company gets the beta label
        ' recoloured red.
        If Not TorbeRix.NET.Globals.Company Is Nothing AndAlso Not String.IsNullOrEmpty(TorbeRix.NET.Globals.Company.Name) AndAlso TorbeRix.NET.Globals.Company.Name.ToLower = "evtatra" Then
            txtBeta.Foreground = New SolidColorBrush(Color.FromArgb(255, 216, 13, 4))

        End If
        Me.txtBlockVersion.Text = "Version " & ab.Info.Version.ToString
        Me.txtCopyright.Text = TorbeRix.NET.Globals.Company.Copyright
    End Sub
    Private Sub CloseForm(ByVal s As System.Object, ByVal e As System.EventArgs)
        ' BeginInvoke queues the close on the window's dispatcher, so the event can be raised from
        ' any thread and the raiser does not wait for it.
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(AddressOf CloseFormRAW))
    End Sub
    Private Sub CloseFormRAW()
        Me.Close()
    End Sub
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        ' Without this, the global event would keep referencing the closed window and keep calling
        ' CloseForm on it.
        RemoveHandler TorbeRix.NET.Globals.DeltaEvents.CloseLoadingForm, AddressOf CloseForm
        MyBase.OnClosed(e)
    End Sub
End Class
