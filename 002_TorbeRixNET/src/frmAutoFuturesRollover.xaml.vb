' WPF dialog that shows the auto futures rollover setting and switches it on the server. Each
' button starts the BackgroundWorker with the server URL and ONF=1 or ONF=0. The worker sends an
' HTTP request with the shared cookie container and passes the body to ParseResult, which checks
' the framing, stores the new flag in the field and in Globals.oClnPrms, and raises
' PropertyChanged. The completion handler is empty, so the UI updates only through that
' notification.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Windows

Public Class frmAutoFuturesRollover

    Private worker As New BackgroundWorker


    ''' <summary>
    ''' AFR and the initial flag are set before InitializeComponent, so the bindings created there
    ''' read the final values. Spread-betting companies get a different text, and a null company
    ''' passes Nothing as the format argument.
    ''' </summary>
    Public Sub New()
        Dim item As Window

        For Each item In Application.Current.Windows
            If item.Name = "MainWindow" Then Owner = item
        Next

        If (Globals.Company IsNot Nothing AndAlso Globals.Company.SpreadBetting) Then
            AFR = String.Format(My.Resources.txtAFRSB, Globals.Company.DisplayName)
        Else
            AFR = String.Format(My.Resources.txtAFR, If(Globals.Company Is Nothing, Nothing, Globals.Company.DisplayName))
        End If

        _isAutoFuturesRollover = Globals.oClnPrms.clnAutoFuturesRollover

        InitializeComponent()
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted

    End Sub

    Private _isAutoFuturesRollover As Boolean
    Public Property isAutoFuturesRollover As Boolean
        Get
            Return _isAutoFuturesRollover
        End Get
        Set(value As Boolean)
            _isAutoFuturesRollover = value
            OnPropertyChanged("isAutoFuturesRollover")
        End Set
    End Property

    Private _AFR As String
    Public Property AFR() As String
        Get
            Return _AFR
        End Get
        Set(value As String)
            _AFR = value
            OnPropertyChanged("AFR")
        End Set
    End Property

    ''' <summary>
    ''' Runs on a background thread; e.Argument is the full request URL built by the button
    ''' handlers.
    ''' </summary>
    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim sURL As String = e.Argument
        Dim objHTTPSReader As StreamReader
        Dim objHTTPSReq As HttpWebRequest
        Dim objHTTPSResp As HttpWebResponse = Nothing
        Dim sResponse As String
        Dim strProdCode As String = ""
        Dim strUserID As String = ""

        Try

            objHTTPSReq = HttpWebRequest.Create(sURL)
            objHTTPSReq.CookieContainer = Globals.CookieContainer

            objHTTPSResp = objHTTPSReq.GetResponse()
            objHTTPSReader = New StreamReader(objHTTPSResp.GetResponseStream())

            sResponse = objHTTPSReader.ReadToEnd()
            objHTTPSResp.Close()
            objHTTPSReader.Close()

            e.Result = ParseResult(sResponse)

        Catch ex As Exception
            Util1.WriteToErrorLog("*** frmAutoFuturesRollover_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = Nothing
        Finally
            ' Closes the response even when reading or parsing threw after the response was
            ' received.
            If objHTTPSResp IsNot Nothing Then objHTTPSResp.Close()
        End Try
    End Sub


    ''' <summary>
    ''' The body must start with "*AFR__(end)*" (12 characters) and end with "*endp*" (6
    ''' characters). For example, "*AFR__(end)*1*endp*" has length 19, so the payload is the single
    ''' character at position 13. Returns 1 for bad framing, a login error or any runtime error, and
    ''' 0 otherwise.
    ''' </summary>
    Private Function ParseResult(ByVal strResponse As String) As Integer
        Dim intCount As Integer = 0
        Dim intReturnCode As Integer = 0
        Dim s As String = ""
        Dim strHead As String = ""
        Dim strTail As String = ""
        Dim rc() As String
        Dim intMax As Integer = 0
        Dim intRC As Integer = 0
        Dim intCol As Integer = 0

        On Error GoTo CatchError
        'Check for obvious encryption error
        strHead = strResponse.Substring(0, 12)
        strTail = Strings.Right(strResponse, 6)

        If (strHead <> "*AFR__(end)*") Or (strTail <> "*endp*") Or (strResponse = "*AFR__(end)**ERR:L**endp*") Then
            Return 1
        End If

        strResponse = Strings.Mid(strResponse, 13, strResponse.Length - 18)

        ' An empty payload returns 0 and leaves the setting unchanged.
        If strResponse.Length = 0 Then Return 0

        If Strings.InStr(1, strResponse, "*ERROR*", CompareMethod.Binary) = 0 Then
            ' A payload of "1" enables rollover, and any other number disables it. A non-numeric
            ' payload makes CDbl raise, which returns 1 without changing anything. A payload
            ' containing "*ERROR*" is skipped and still returns 0.
            _isAutoFuturesRollover = (CDbl(strResponse) = 1)
            Globals.oClnPrms.clnAutoFuturesRollover = _isAutoFuturesRollover
            OnPropertyChanged("isAutoFuturesRollover")
        End If

' Reached both by normal fall-through and by the error jump, so Err.Number decides which of the
' two happened.
CatchError:
        If Err.Number <> 0 Then
            intReturnCode = 1
            Util1.WriteToErrorLog("*** ParseResult: Unexpected error #" & CStr(Err.Number) & " " & Err.Description & ".")
            Err.Clear()
        End If

        Return intReturnCode
    End Function

    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

    End Sub

    Private Sub CommandBinding_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Close()
    End Sub

    Private Sub btnActivate_Click(sender As Object, e As RoutedEventArgs) Handles btnActivate.Click
        ' Clicks are ignored while a request is still in flight, because RunWorkerAsync throws on
        ' a busy worker.
        If worker.IsBusy <> True Then
            worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_AFR & "?ONF=1")
        End If
    End Sub

    Private Sub btnDeActivate_Click(sender As Object, e As RoutedEventArgs) Handles btnDeActivate.Click
        If worker.IsBusy <> True Then
            worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_AFR & "?ONF=0")
        End If
    End Sub

End Class
