Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Polls URL in the background after TurboCheckerDelayStart ms, every POLL_INTERVAL ms, and hands
''' each reply to the parser it was made with. It runs until StopWork, or until
''' TurboCheckerTimeOut ms have passed, which raises TurboCheckingTimeOut.
''' </summary>
Public Class clsTurboChecker
    Private Const POLL_INTERVAL As Integer = 1000

    Public Event TurboCheckingTimeOut As EventHandler

    Public Property URL As String = ""
    Public Property TurboCheckerTimeOut As Integer = 20000
    Public Property TurboCheckerDelayStart As Integer = 500

    Private ReadOnly parser As Func(Of String, Integer)
    Private WithEvents worker As New BackgroundWorker
    ''' <summary>
    ''' Read by the polling loop, so a StartWork right after a StopWork keeps it polling.
    ''' </summary>
    Private stopRequested As Boolean

    Public Sub New(ByVal parser As Func(Of String, Integer))
        Me.parser = parser
    End Sub

    Public ReadOnly Property isBusy As Boolean
        Get
            Return worker.IsBusy
        End Get
    End Property

    Public Sub StartWork()
        stopRequested = False
        If Not worker.IsBusy Then worker.RunWorkerAsync()
    End Sub

    Public Sub StopWork()
        stopRequested = True
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
        Dim started As Date = Now
        Thread.Sleep(TurboCheckerDelayStart)
        Do Until stopRequested
            If (Now - started).TotalMilliseconds > TurboCheckerTimeOut Then
                e.Result = True
                Exit Do
            End If
            Try
                Dim request As HttpWebRequest = WebRequest.Create(URL)
                request.CookieContainer = Globals.CookieContainer
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    parser(reader.ReadToEnd())
                End Using
            Catch ex As Exception
                WriteToErrorLog("clsTurboChecker: " & ex.Message)
            End Try
            Thread.Sleep(POLL_INTERVAL)
        Loop
    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        If e.Error Is Nothing AndAlso e.Result IsNot Nothing Then
            RaiseEvent TurboCheckingTimeOut(Me, EventArgs.Empty)
        End If
    End Sub
End Class
