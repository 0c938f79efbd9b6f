Imports System.Net

''' <summary>
''' Test helper: a trading server on 127.0.0.1 that answers each page with the frame the test set
''' for it (for the longest name that the request starts with), where "{X}" stands for the
''' request's parameter X, and keeps the queries it was asked. A page in Delays is answered that many
''' milliseconds late, as by a distant server.
''' </summary>
Public Class Server
    Implements IDisposable
    Private ReadOnly listener As New HttpListener
    Public ReadOnly Replies As New Concurrent.ConcurrentDictionary(Of String, String)
    Public ReadOnly Asked As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly Delays As New Concurrent.ConcurrentDictionary(Of String, Integer)
    Public ReadOnly Url As String

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port & "/t/"
        listener.Prefixes.Add(Url)
        listener.Start()
        listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = listener.EndGetContext(ar)
            listener.BeginGetContext(AddressOf Answer, Nothing)
        Catch ex As Exception
            Return
        End Try
        Try
            Dim page = ctx.Request.RawUrl.Substring(3)
            Asked.Enqueue(page)
            Threading.Thread.Sleep(Delays.Where(Function(d) page.StartsWith(d.Key)).Select(Function(d) d.Value).FirstOrDefault())
            Dim reply = If(Replies.Where(Function(r) page.StartsWith(r.Key)).OrderByDescending(Function(r) r.Key.Length).Select(Function(r) r.Value).FirstOrDefault(), "")
            For Each k In ctx.Request.QueryString.AllKeys.Where(Function(x) x IsNot Nothing)
                reply = reply.Replace("{" & k & "}", ctx.Request.QueryString(k))
            Next
            Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
            ctx.Response.KeepAlive = False
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        Finally
            ctx.Response.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
