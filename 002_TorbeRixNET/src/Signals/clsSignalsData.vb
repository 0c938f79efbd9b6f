Imports System.ComponentModel
Imports System.Net
Imports System.IO

Namespace Signals

    ''' <summary>
    ''' The client's price alerts, Globals.oSignalsData. UpdateSignals sends one command built by
    ''' clsSignals or frmEditSignal ("?flg=A&amp;sID=..." add/edit, "?flg=R&amp;sID=" remove, "" list)
    ''' to URL_Signals; every reply carries the whole list:
    ''' "*SIGNL(end)*" + "id#dispCode#T#price#C#M#note#S!..." + "*endp*".
    ''' SignalsLoaded reports each reply, "" when it succeeded.
    ''' </summary>
    Public Class clsSignalsData
        Public Event SignalsLoaded(ByVal message As String)

        Public ReadOnly Property Collection As New ObservableCollectionEx(Of clsSignals)

        Private worker As New BackgroundWorker
        ''' <summary>
        ''' Commands wait here while one runs, so a fired alert (sent with C=0) or a save is never lost.
        ''' </summary>
        Private commands As New Queue(Of String)

        Public Sub New()
            AddHandler worker.DoWork, AddressOf worker_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
            ' The list is loaded once the instruments have quotes, so each alert finds its instrument.
            AddHandler Globals.DeltaEvents.QuotesReceived, AddressOf FirstQuotesReceived
        End Sub

        Private Sub FirstQuotesReceived(ByVal sender As Object, ByVal e As EventArgs)
            RemoveHandler Globals.DeltaEvents.QuotesReceived, AddressOf FirstQuotesReceived
            UpdateSignals("", True)
        End Sub

        ''' <summary>
        ''' isInitialLoad: the list load at start, which nobody waits for.
        ''' </summary>
        Public Sub UpdateSignals(ByVal command As String, ByVal isInitialLoad As Boolean)
            SyncLock commands
                If isInitialLoad AndAlso commands.Count > 0 Then Exit Sub
                commands.Enqueue(command)
                ' The queue is empty only while no command runs.
                If commands.Count = 1 Then worker.RunWorkerAsync()
            End SyncLock
        End Sub

        Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
            Dim command As String
            SyncLock commands
                command = commands.Peek()
            End SyncLock
            Try
                Dim objRequest As HttpWebRequest = CType(WebRequest.Create(Globals.strURLServer & Globals.URL_Signals & command), HttpWebRequest)
                objRequest.CookieContainer = Globals.CookieContainer
                Using objResponse As HttpWebResponse = CType(objRequest.GetResponse(), HttpWebResponse)
                    Using objReader As New StreamReader(objResponse.GetResponseStream())
                        e.Result = objReader.ReadToEnd()
                    End Using
                End Using
            Catch ex As Exception
                Util1.WriteToErrorLog("*** clsSignalsData_worker_DoWork: Unexpected error " & ex.Message & ".")
                e.Result = Nothing
            End Try
        End Sub

        Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
            Dim strResponse As String = CType(e.Result, String)
            ' The list is bound by frmSignals, so it is changed on the UI thread.
            ' Parsed before the event is raised: RaiseEvent evaluates no argument when nothing listens.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           Dim message As String = ParsSignals(strResponse)
                                                           RaiseEvent SignalsLoaded(message)
                                                       End Sub)
            SyncLock commands
                commands.Dequeue()
                If commands.Count > 0 Then worker.RunWorkerAsync()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Updates the held alerts in place by ID (each one watches its instrument's quotes), adds new
        ''' ones and disarms and removes those the server no longer lists. Returns "" or the error.
        ''' </summary>
        Private Function ParsSignals(ByVal strResponse As String) As String
            Try
                If strResponse Is Nothing Then Return My.Resources.UnexpectedError
                If Left(strResponse, 12) <> "*SIGNL(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*SIGNL(end)**ERR:L**endp*" Then Return My.Resources.UnexpectedError
                strResponse = Mid(strResponse, 13, strResponse.Length - 18)
                If Left(strResponse, 9) = "*ERRORVA*" Then Return GetErrorDescr(DTError.ViewAccountPermissions)
                If Left(strResponse, 7) = "*ERROR*" Then Return My.Resources.UnexpectedError

                Dim ids As New List(Of Long)
                For Each rec As String In strResponse.Split("!"c)
                    If rec = "" Then Continue For
                    Dim fields As String() = rec.Split("#"c)
                    Dim sig As clsSignals = Collection.FirstOrDefault(Function(s) s.sigID = CLng(fields(0)))
                    If sig Is Nothing Then
                        sig = New clsSignals With {.sigID = CLng(fields(0))}
                        Collection.Add(sig)
                    End If
                    ' The setter hooks the instrument's quotes, so it runs only when the code changes.
                    If sig.sigInstrDispCode <> fields(1) Then sig.sigInstrDispCode = fields(1)
                    sig.sigCond = CInt(fields(2))
                    sig.sigPrice = calc.Srv2LocDbl(fields(3))
                    sig.sigRepeat = CInt(fields(4))
                    sig.sigTimeGap = CInt(fields(5))
                    sig.sigNote = fields(6)
                    sig.sigMailOrSound = CInt(fields(7))
                    ids.Add(sig.sigID)
                Next
                For i As Integer = Collection.Count - 1 To 0 Step -1
                    If Not ids.Contains(Collection(i).sigID) Then
                        Collection(i).sigRepeat = 0
                        Collection.RemoveAt(i)
                    End If
                Next
                Return ""
            Catch ex As Exception
                Util1.WriteToErrorLog("*** clsSignalsData.ParsSignals: Unexpected error " & ex.Message & ".")
                Return My.Resources.UnexpectedError
            End Try
        End Function
    End Class

End Namespace
