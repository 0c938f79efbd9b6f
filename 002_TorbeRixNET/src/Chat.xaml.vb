' Runs a support chat panel that talks to the server through HTTP GET requests and shows the
' conversation in a bound message list. A one-second timer drives polling: while a chat is
' requested it asks for the session status, and while it is active it asks for messages newer than
' the last one shown. Each poll runs on one background worker and each outgoing message on a
' second one, and both hand the reply text to Parser. Parser moves the shared Status through
' Inactive, Requested and Active and adds messages to the list through the dispatcher. The
' remaining handlers cover layout, link display and help.
Imports System.Threading
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives


Public Class Chat
    Implements INotifyPropertyChanged

#Region " Variables "
    ''' <summary>
    ''' Message text that ends a session. It is sent when closing, and when it arrives from the
    ''' other side the chat goes back to Inactive.
    ''' </summary>
    Private Const EXIT_MESSAGE As String = "[Exit]"
    Private Const WRITE_AREA_DEFAULT_HEIGHT As Double = 30


    Dim worker As New System.ComponentModel.BackgroundWorker
    Dim workerSend As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' This is a Windows Forms timer, so it raises Tick on the thread that started it.
    ''' ChatRequestReceived starts it through the dispatcher for that reason.
    ''' </summary>
    Dim tim As New System.Windows.Forms.Timer


    ''' <summary>
    ''' Chat session id. It is set by a CHATN reply to the N=1 request or by ChatRequestReceived,
    ''' and it is sent with every N=2 status poll.
    ''' </summary>
    Dim cID As String = String.Empty
    ''' <summary>
    ''' When False, the next outgoing message gets a product and version prefix. It is reset for
    ''' each new session.
    ''' </summary>
    Dim isSentInitMsg As Boolean = False
    Private _Messages As New ObservableCollectionEx(Of ChatMessage)
    Private _status As ChatStatus = ChatStatus.Inactive
    Private _currentMessage As String
    Private _sendingMessage As Boolean = False
#End Region


#Region " Control Settings"

    ''' <summary>
    ''' Wires both workers and the timer, and subscribes to the global logout event so an open
    ''' session is closed on logout.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorderCompleted
        AddHandler workerSend.DoWork, AddressOf workerSend_DoWork
        AddHandler workerSend.RunWorkerCompleted, AddressOf workerSend_RunWorderCompleted
        AddHandler tim.Tick, AddressOf tim_Tick
        ' Polling interval of one second. A tick is skipped whenever the previous poll is still
        ' running.
        tim.Interval = 1000


        AddHandler Globals.DeltaEvents.LogOutEvent, AddressOf LogOutEventHandler
        AddHandler Messages.CollectionChanged, AddressOf Messages_CollectionChanged
        Try
            ' The intro animation is optional. If the resource lookup or start fails, the error is
            ' logged and the control still works.
            Me.BeginStoryboard(CType(Me.TryFindResource("Storyboard1"), Storyboard))
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat, Failed to start requested animation storyboard: " & ex.Message)
        End Try

    End Sub
#End Region

#Region " private function "

    ''' <summary>
    ''' Runs on a worker thread. A reply must start with one of four 12-character tags and end with
    ''' "*endp*", or it is ignored. For example, "*CHATN(end)*42*endp*" has length 20, and Mid(…,
    ''' 13, 20 - 18) gives "42". Exceptions are logged and never rethrown to the worker.
    ''' </summary>
    Private Sub Parser(ByVal aspResponse As String)
        Dim result As String()
        Dim first12 As String
        Dim last6 As String
        Dim resultMultiMsg As String()
        Dim mResult As String()
        Dim msg As ChatMessage
        Try
            If String.IsNullOrEmpty(aspResponse) = False Then
                first12 = Microsoft.VisualBasic.Left(aspResponse, 12)
                last6 = Microsoft.VisualBasic.Right(aspResponse, 6)

                If (first12 <> "*CHATN(end)*" And first12 <> "*CHATS(end)*" And first12 <> "*CHATM(end)*" And first12 <> "*CHATG(end)*") Or last6 <> "*endp*" Then
                    Exit Sub
                End If
                ' Strips the 12-character tag and the 6-character "*endp*" trailer, leaving only
                ' the payload.
                aspResponse = Microsoft.VisualBasic.Mid(aspResponse, 13, aspResponse.Length - 18)
                If aspResponse = "*ERROR*" Then
                    Util1.WriteToErrorLog("Chat.parser, server return *ERROR*")
                    Exit Sub
                End If
                If aspResponse = "*ERR:L*" Then
                    Exit Sub
                End If
                If aspResponse = "*NOTFOUND*" Then
                    Exit Sub
                End If
                If aspResponse = "*ERRORVA*" Then
                    Util1.WriteToErrorLog("Chat.parser, server return *ERRORVA*")
                    Exit Sub
                End If
                ' "*EMPTY*" means there is nothing new, and it is dropped for every tag.
                If aspResponse <> "*EMPTY*" Then
                    Select Case first12
                        Case "*CHATN(end)*"
                            If aspResponse <> "" Then
                                ' A non-numeric payload leaves the existing session id unchanged.
                                If IsNumeric(aspResponse) Then cID = aspResponse
                                Exit Sub
                            End If
                        Case "*CHATS(end)*"
                            If IsNumeric(aspResponse) Then
                                ' The server sends the status as its integer enum value. This is
                                ' the only place that moves a requested chat to Active.
                                Status = CType(CInt(aspResponse), ChatStatus)
                                Exit Sub
                            End If

                        Case "*CHATM(end)*"
                            ' This is the reply to our own send, in the form "id*serverTime". The
                            ' text itself is not echoed back, so CurrentMessage must still hold
                            ' what was sent until this point.
                            result = aspResponse.Split(CType("*", Char))
                            msg = New ChatMessage
                            msg.ID = CLng(result(0))
                            msg.Time = Calc.Srv2LocDT(result(1))
                            msg.UserName = Globals.oClnPrms.strUsrName
                            msg.Message = CurrentMessage
                            msg.IsUserMessage = True
                            ' Messages is bound to the UI, so the add is marshalled to the
                            ' dispatcher. A reply that arrives after the session ended is not
                            ' shown.
                            If Status = ChatStatus.Active Then Application.Current.Dispatcher.BeginInvoke(Sub() Messages.Add(msg))
                            ' Clears the input box only after the send was confirmed.
                            CurrentMessage = String.Empty
                            Exit Sub
                        Case "*CHATG(end)*"
                            aspResponse = System.Net.WebUtility.HtmlDecode(aspResponse)
                            ' The payload holds messages separated by "!#!", and each one is
                            ' "id*#*text*#*time". Empty pieces, such as one after a trailing
                            ' separator, are skipped.
                            resultMultiMsg = aspResponse.Split({"!#!"}, StringSplitOptions.None)
                            For Each msgString As String In resultMultiMsg
                                If String.IsNullOrEmpty(msgString) = False Then
                                    mResult = msgString.Split({"*#*"}, StringSplitOptions.None)
                                    ' The text is compared in its %XX-decoded form. On an exit
                                    ' message the status becomes Inactive and any messages after
                                    ' it in the batch are dropped. The next tick then stops the
                                    ' timer and clears the list.
                                    If Ascii2String(mResult(1)) = EXIT_MESSAGE Then
                                        Status = ChatStatus.Inactive
                                        Exit Sub
                                    End If
                                    Dim message As New ChatMessage
                                    message.ID = CLng(mResult(0))
                                    message.Message = mResult(1)
                                    message.Time = Calc.Srv2LocDT(mResult(2))
                                    message.UserName = Globals.Company.Name
                                    ' Each message is added through its own dispatcher call.
                                    ' Because they are queued in order, the list keeps the server
                                    ' order.
                                    Application.Current.Dispatcher.BeginInvoke(Sub() Messages.Add(message))
                                End If
                            Next
                            Exit Sub
                    End Select
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat.parser: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces "*" with "/", since "*" is a field separator in replies, then writes every
    ''' character as "%" plus two hex digits. For example, "A*" becomes "%41%2F".
    ''' </summary>
    Private Function String2Ascii(ByVal s As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim tmpval As Byte
        Dim strHexRet As String

        s = Replace(s, "*", "/")
        strHexRet = ""
        For i = 1 To Len(s)
            tmpval = Asc(Mid(s, i, 1))
            If tmpval < &H10 Then
                strHexRet = strHexRet & "%0" & Hex(tmpval)
            Else
                strHexRet = strHexRet & "%" & Hex(tmpval)
            End If
        Next i
        String2Ascii = strHexRet
    End Function
    ''' <summary>
    ''' Reverses the %XX encoding. Each Replace swaps every copy of that escape at once, so "%41%41"
    ''' becomes "AA" in one pass. A malformed escape fails in CInt, On Error Resume Next skips that
    ''' step, and the escape stays in the text.
    ''' </summary>
    Private Function Ascii2String(ByVal s As String) As String
        On Error Resume Next
        Dim x As Integer
        Dim tmpVal As String
        Dim strHexRet As String

        strHexRet = ""
        x = InStr(1, s, "%")
        While x > 0
            tmpVal = Mid(s, x + 1, 2)
            s = Replace(s, "%" & tmpVal, Chr(CInt("&H" & tmpVal)))
            x = InStr(x + 1, s, "%")
        End While
        Ascii2String = s
    End Function
    ''' <summary>
    ''' Returns True only when a send was actually started. Nothing is sent while another send is
    ''' running or when the chat is Inactive.
    ''' </summary>
    Private Function SendMessage(ByVal msg As String) As Boolean
        Try
            If String.IsNullOrEmpty(msg) = False Then
                If isSentInitMsg = False Then
                    ' The first message of a session tells the other side which product and
                    ' version is in use. The flag is set even if the send below is not started.
                    msg = "(" & Globals.Company.ProductName & " " & Globals.ProgramVersion & ") " & msg
                    isSentInitMsg = True
                End If

                If workerSend.IsBusy = False And (Status = ChatStatus.Active Or Status = ChatStatus.Requested) Then
                    ' Drives the bound "sending" indicator until workerSend completes.
                    SendingMessage = True
                    workerSend.RunWorkerAsync(msg)
                    Return True
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat.SendMessage: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Decides what to poll from Status. N=4 with the last shown message id fetches newer messages,
    ''' or all of them with id 0. N=2 with cID polls the session state. Any other status stops
    ''' polling and clears the view.
    ''' </summary>
    Private Sub tim_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If worker.IsBusy = False Then
                If Status = ChatStatus.Active Then
                    If Messages.Count > 0 Then
                        ' The last item can be our own message, added from a CHATM reply, so its
                        ' id also marks where the server should resume.
                        Dim mess As ChatMessage = Messages.Last
                        worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_Chat & "?N=4&mID=" & CStr(mess.ID))

                    Else
                        worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_Chat & "?N=4&mID=0")
                    End If
                ElseIf Status = ChatStatus.Requested Then
                    worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_Chat & "?N=2&cID=" & cID)
                Else
                    tim.Stop()
                    Messages.Clear()
                    CurrentMessage = String.Empty
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("chat tim_Tick: " & ex.Message)
        End Try
    End Sub

#End Region

#Region " worker function "

    ''' <summary>
    ''' e.Argument is the full request URL. The shared cookie container carries the login session.
    ''' The reply is parsed on this background thread before the worker completes.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim objReq As HttpWebRequest
        Dim objResp As HttpWebResponse = Nothing
        Dim aspResponse As String
        Dim objReader As StreamReader = Nothing
        Try
            objReq = CType(WebRequest.Create(e.Argument), HttpWebRequest)
            objReq.CookieContainer = Globals.CookieContainer
            objResp = CType(objReq.GetResponse(), HttpWebResponse)
            objReader = New StreamReader(objResp.GetResponseStream)
            aspResponse = objReader.ReadToEnd()
            objResp.Close()
            objReader.Close()
            Parser(aspResponse)
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat worker_DoWork: " & ex.Message)
        Finally
            If objReader IsNot Nothing Then objReader.Close()
            If objResp IsNot Nothing Then objResp.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Restarts the timer after each poll. This is how polling resumes after the first N=1 request,
    ''' and it lets a tick that sees Inactive stop the timer and clear the list.
    ''' </summary>
    Private Sub worker_RunWorderCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            If tim.Enabled = False Then tim.Start()
        Catch ex As Exception
            Util1.WriteToErrorLog("chat start timer error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Quotes are removed and the text is limited to 500 characters before being escaped into the M
    ''' query parameter. The reply is normally a CHATM confirmation that Parser turns into a list
    ''' entry.
    ''' </summary>
    Private Sub workerSend_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim objResp As HttpWebResponse = Nothing
        Dim objReader As StreamReader = Nothing
        Try
            Dim objReq As HttpWebRequest
            Dim aspResponse As String

            Dim text As String = CStr(e.Argument)
            If String.IsNullOrEmpty(text) Then Return
            text = text.Replace(Chr(34), "")
            text = text.Replace(Chr(39), "")
            text = Microsoft.VisualBasic.Left(text, 500)
            objReq = CType(WebRequest.Create(Globals.strURLServer & Globals.URL_Chat & "?N=3&M=" & Uri.EscapeDataString(text)), HttpWebRequest)
            objReq.CookieContainer = Globals.CookieContainer
            objResp = CType(objReq.GetResponse(), HttpWebResponse)
            objReader = New StreamReader(objResp.GetResponseStream)
            aspResponse = objReader.ReadToEnd()
            objResp.Close()
            objReader.Close()
            Parser(aspResponse)
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat workerSend_DoWork: " & ex.Message)
        Finally
            If objReader IsNot Nothing Then objReader.Close()
            If objResp IsNot Nothing Then objResp.Close()
        End Try
    End Sub

    Private Sub workerSend_RunWorderCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        SendingMessage = False
    End Sub

#End Region

#Region "Control Functions"
    ''' <summary>
    ''' Enter sends and is always marked handled, so it never reaches the text box. Shift+Enter is
    ''' left to the text box. Sending needs non-empty text and an Active chat.
    ''' </summary>
    Private Sub txtBoxMessage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter And e.KeyboardDevice.Modifiers <> ModifierKeys.Shift Then
            If String.IsNullOrEmpty(CurrentMessage) = False AndAlso Status = ChatStatus.Active Then SendMessage(CurrentMessage)
            e.Handled = True
        End If
    End Sub
    Private Sub LogOutEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        CloseActiveChatSession()
    End Sub
    ''' <summary>
    ''' Keeps the newest message visible. After Clear the list is empty, Last throws, and the empty
    ''' Catch ignores that case.
    ''' </summary>
    Private Sub Messages_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       Try
                                                           listBox_Messages.ScrollIntoView(Messages.Last)

                                                       Catch ex As Exception
                                                       End Try
                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Keeps the write area between 30 and half the control height. For example, at ActualHeight
    ''' 200 a 150-high area shrinks to 100. At ActualHeight 40, half is 20, so the area is set to
    ''' 30.
    ''' </summary>
    Private Sub Chat_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Try
            If Chat_Write.Height > ActualHeight / 2 And ActualHeight / 2 > WRITE_AREA_DEFAULT_HEIGHT Then
                Chat_Write.Height = ActualHeight / 2
            ElseIf ActualHeight / 2 < WRITE_AREA_DEFAULT_HEIGHT Then
                Chat_Write.Height = WRITE_AREA_DEFAULT_HEIGHT
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat.Chat_SizeChanged: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns URLs in a message into clickable links once its TextBlock is created. If any step
    ''' fails, the block is reset to the original plain text.
    ''' </summary>
    Private Sub Message_Initialized(sender As Object, e As EventArgs)

        Dim content As String = String.Empty

        Try
            Dim textBlock As TextBlock = CType(sender, TextBlock)
            content = textBlock.Text
            If String.IsNullOrEmpty(content) = False Then


                Dim matches As MatchCollection = Regex.Matches(content,
                                                               "\b((https?|ftp)://|(www|ftp)\.)[-A-Z0-9+&@#/%?=~_|$!:,.;]*[A-Z0-9+&@#/%=~_|$]",
                                                               RegexOptions.IgnoreCase)
                If matches.Count > 0 Then
                    textBlock.Text = String.Empty
                Else
                    Exit Sub
                End If

                Dim separators As String() = New String(matches.Count - 1) {}
                Dim texts As String() = New String(matches.Count) {}
                Dim pos As Integer = 0
                For i As Integer = 0 To matches.Count - 1 Step 1
                    separators(i) = matches(i).Value
                    texts(i) = content.Substring(pos, matches(i).Index - pos)
                    pos = matches(i).Index + matches(i).Length
                Next
                texts(matches.Count) = content.Substring(pos)

                For j As Integer = 0 To texts.Length - 1 Step 1


                    ' Each plain piece is added as a nested TextBlock, and each link follows its
                    ' preceding piece.
                    textBlock.Inlines.Add(New TextBlock() With {.Text = texts(j)})

                    If j < separators.Length Then
                        Dim Run As New Run(separators(j))
                        textBlock.Inlines.Add(New Hyperlink(Run) With {.NavigateUri = New Uri(separators(j), UriKind.RelativeOrAbsolute)})
                    End If
                Next
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat.Message_initilized: " & ex.Message)

            Dim b As TextBlock = TryCast(sender, TextBlock)
            If b IsNot Nothing Then
                Try

                    If String.IsNullOrEmpty(content) = False Then
                        b.Inlines.Clear()
                        b.Text = content
                    End If
                Catch ex2 As Exception
                    Util1.WriteToErrorLog("Chat.Message_initilized, message backup error: " & ex2.Message)
                End Try
            End If

        End Try

    End Sub

    ''' <summary>
    ''' The splitter sits above the write area, so an upward drag (negative VerticalChange) makes
    ''' the area taller. For example, height 50 with a change of -20 gives 70 if that is below half
    ''' of ActualHeight. Out-of-range results are clamped to 30 or to half the height.
    ''' </summary>
    Private Sub ChatWriteSize_DragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs)
        Dim newHeight As Double
        Try
            newHeight = e.VerticalChange * -1
            Dim currentHeight As Double = Chat_Write.Height
            If currentHeight + newHeight > WRITE_AREA_DEFAULT_HEIGHT And currentHeight + newHeight < ActualHeight / 2 Then
                Chat_Write.Height += newHeight
            ElseIf (currentHeight + newHeight < WRITE_AREA_DEFAULT_HEIGHT) Then
                Chat_Write.Height = WRITE_AREA_DEFAULT_HEIGHT
            ElseIf (currentHeight + newHeight > ActualHeight / 2) Then
                Chat_Write.Height = ActualHeight / 2
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat.ChartWriteSize_DragDelta: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the control's Name to a Help value for the help page. If the Name is not a Help member,
    ''' Help.Unnamed is used.
    ''' </summary>
    Private Sub HelpExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Dim formId As Help
        If [Enum].TryParse(Name, formId) Then
            Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & formId)
        Else
            Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & Help.Unnamed)
        End If
    End Sub


    ''' <summary>
    ''' Starts a session only from Inactive and only when no poll is running. The N=1 reply (CHATN)
    ''' supplies the cID that the following N=2 status polls use.
    ''' </summary>
    Private Sub chatRequestImage_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Status = ChatStatus.Inactive Then
            Try
                If worker.IsBusy = False Then
                    Status = ChatStatus.Requested
                    If tim.Enabled = False Then tim.Start()

                    worker.RunWorkerAsync(Globals.strURLServer & Globals.URL_Chat & "?N=1")

                End If
            Catch ex As Exception
                Util1.WriteToErrorLog("Chat SendChatRequest error: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub closeChatSession_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Status = ChatStatus.Active Or Status = ChatStatus.Requested Then
            CloseActiveChatSession()
            ' Lets the next session send the product and version prefix again.
            isSentInitMsg = False
        End If
    End Sub

    Private Sub btnSendMessage_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If String.IsNullOrEmpty(CurrentMessage) = False AndAlso Status = ChatStatus.Active Then SendMessage(CurrentMessage)
    End Sub


    ''' <summary>
    ''' Blinking animation of border when new text was arrived
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Blink()
        ' Does nothing when the storyboard resource is absent.
        Dim blinkingStoryboard As Storyboard = CType(Me.TryFindResource("StoryboardBorderBlinking"), Storyboard)
        If blinkingStoryboard IsNot Nothing Then blinkingStoryboard.Begin(Me)
    End Sub
#End Region
#Region "Requests"
    ''' <summary>
    ''' Notify that new chat request was received
    ''' </summary>
    ''' <param name="chatID"></param>
    ''' <remarks></remarks>
    Public Sub ChatRequestReceived(chatID As String)
        Try

            cID = chatID
            Status = ChatStatus.Requested
            isSentInitMsg = False
            ' Marshalled to the dispatcher so the Forms timer starts on the UI thread, whichever
            ' thread called this method.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           If tim.Enabled = False Then
                                                               Try
                                                                   tim.Start()
                                                               Catch ex As Exception
                                                                   Util1.WriteToErrorLog("Chat, error occured while starting timer: " & ex.Message)
                                                               End Try
                                                           End If
                                                       End Sub)

        Catch ex As Exception
            Util1.WriteToErrorLog("Chat ChatRequestReceived" & ex.Message)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Order matters here. SendMessage refuses to send unless the chat is Active or Requested, so
    ''' the exit message goes out before Status becomes Inactive. Setting isSentInitMsg to True
    ''' keeps the exit text free of the version prefix. If a send is still running, SendMessage
    ''' returns False and no exit message goes out.
    ''' </summary>
    Public Sub CloseActiveChatSession()
        If Status = ChatStatus.Active Or Status = ChatStatus.Requested Then
            Try
                isSentInitMsg = True
                SendMessage(EXIT_MESSAGE)

                Status = ChatStatus.Inactive
                tim.Stop()
                Messages.Clear()
                CurrentMessage = String.Empty
            Catch ex As Exception
                Util1.WriteToErrorLog("Chat.CloseActiveChatSession: " & ex.Message)
            End Try
        End If
    End Sub


#Region " properties "
    ''' <summary>
    ''' The setter does not raise PropertyChanged. The constructor subscribed CollectionChanged on
    ''' the original collection.
    ''' </summary>
    Public Property Messages As ObservableCollectionEx(Of ChatMessage)
        Get
            Return _Messages
        End Get
        Set(value As ObservableCollectionEx(Of ChatMessage))
            _Messages = value
        End Set
    End Property

    ''' <summary>
    ''' Can be set from worker threads in Parser, so change notifications may be raised off the UI
    ''' thread.
    ''' </summary>
    Public Property Status As ChatStatus
        Get
            Return _status
        End Get
        Set(value As ChatStatus)
            _status = value
            OnPropertyChanged("Status")
        End Set
    End Property
    ''' <summary>
    ''' Bound to the input box. Parser clears it after a CHATM confirmation, and close and inactive
    ''' ticks clear it too.
    ''' </summary>
    Public Property CurrentMessage As String
        Get
            Return _currentMessage
        End Get
        Set(value As String)
            _currentMessage = value
            OnPropertyChanged("CurrentMessage")
        End Set
    End Property

    Public Property SendingMessage As Boolean
        Get
            Return _sendingMessage
        End Get
        Set(value As Boolean)
            _sendingMessage = value
            OnPropertyChanged("SendingMessage")
        End Set
    End Property
#End Region

#Region "Binding"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by handlers are swallowed, so a failing binding never breaks the caller.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Private Sub Message_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim hyper As Hyperlink = TryCast(e.Source, Hyperlink)
            If hyper IsNot Nothing AndAlso hyper.NavigateUri IsNot Nothing Then
                Dim target As Uri = hyper.NavigateUri
                If Not target.IsAbsoluteUri Then
                    Dim prefix As String = If(target.OriginalString.StartsWith("ftp.", StringComparison.OrdinalIgnoreCase), "ftp://", "http://")
                    If Not Uri.TryCreate(prefix & target.OriginalString, UriKind.Absolute, target) Then Exit Sub
                End If
                If target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeFtp Then
                    Process.Start(target.AbsoluteUri)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chat.Message_click: " & ex.Message)
        End Try
    End Sub


End Class
