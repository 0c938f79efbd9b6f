' Sends one level-2 order request to the server and writes the reply back into the object's own
' properties; the request is either a new order or a cancellation. SendNewOrder and
' SendCancelOrder check the fields and build a query URL, then hand it to a BackgroundWorker.
' worker_DoWork downloads the reply with the shared Globals.CookieContainer and picks
' ParseNewOrder or ParseCancelOrder by the reply's 12-character prefix. The parsers set ID, Status
' and the request id and raise OrderRequestedSuccessful, and callers learn the outcome from those.
' The Send methods' return values only say whether the request was queued, and each object allows
' one request in flight because both Send methods refuse while the worker is busy.
Imports System.ComponentModel

Public Class clsLevel2NewOrder
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Server-side order id. A value of 0 means no id yet: SendCancelOrder rejects it, and
    ''' SendNewOrder then sends no O parameter.
    ''' </summary>
    Private _id As Long
    Private _instrumentID As Long
    Private _dispCode As String
    Private _count As Double
    Private _type As OrdType
    Private _bs As BuySell
    Private _status As OrdStatus
    Private _requestedPrice As Double
    Private _executedPrice As Double
    Private _stp As Integer
    Private _timeStamp As String
    Private _checkingStatus As Boolean = True
    ''' <summary>
    ''' Sent as ReqID on every call. Both Send methods return UnexpectedError while it is empty, and
    ''' ParseNewOrder replaces it with the second field of the server reply.
    ''' </summary>
    Private reqID As String = String.Empty
    ''' <summary>
    ''' One worker per order object, and its IsBusy state is what keeps requests from overlapping.
    ''' </summary>
    Private worker As New BackgroundWorker

    ''' <summary>
    ''' The handlers are attached once here, so repeated Send calls reuse the same worker without
    ''' stacking handlers.
    ''' </summary>
    Public Sub New(ByVal aRequestID As String)
        reqID = aRequestID
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
    End Sub

    ''' <summary>
    ''' Parses a new-order reply of the form *L2NOR(end)*&lt;body&gt;*endp*. worker_DoWork ignores
    ''' the returned DTError, so the effects that can be seen are the property changes, the log
    ''' entry and the event.
    ''' </summary>
    Private Function ParseNewOrder(ByVal aspResponse As String) As DTError
        Try
            Dim strSubs() As String
            Dim sCheck As String = String.Empty
            Dim leftSide As String = String.Empty
            Dim rightSide As String = String.Empty
            leftSide = Left(aspResponse, 12)
            rightSide = Right(aspResponse, 6)
            ' Both markers must be present. Anything else returns BadData and leaves every
            ' property untouched.
            If leftSide <> "*L2NOR(end)*" Or rightSide <> "*endp*" Then
                Return DTError.BadData
            Else
                ' Removes the 12 leading and 6 trailing characters. For
                ' "*L2NOR(end)*123!abc*endp*" (25 characters), Mid(…, 13, 7) yields "123!abc". A
                ' reply of exactly 18 characters leaves an empty body, which the IsNullOrEmpty
                ' branch below turns into NotSent.
                aspResponse = Mid(aspResponse, 13, aspResponse.Length - 18)
            End If
            sCheck = Left(aspResponse, 7)
            ' The error prefixes are tested before the empty case, and a session error changes no
            ' property.
            If sCheck = "*ERR:L*" Then
                Return DTError.SessionInterrupted
            ElseIf sCheck = "*ERROR*" Then
                Util1.WriteToErrorLog("Level2Data parseNewOrder server error: " & aspResponse)
                Return DTError.ServerError
            ElseIf String.IsNullOrEmpty(aspResponse) Then
                Status = OrdStatus.NotSent
                Return DTError.ServerError
            Else
                ' The body is '!'-separated: field 0 is the numeric order id and field 1 the
                ' request id, and later fields are ignored. A non-numeric id throws in CLng and
                ' ends in UnexpectedError through the Catch, before anything is assigned.
                strSubs = aspResponse.Split("!"c)
                ID = CLng(strSubs(0))
                reqID = strSubs(1).ToString
                Status = OrdStatus.Requested
                ' Raised inside DoWork, so handlers run on the worker thread, not the thread that
                ' called SendNewOrder.
                RaiseEvent OrderRequestedSuccessful(Me)
                Return DTError.NoError
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Level2NewOrder parseNewOrder error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

    ''' <summary>
    ''' Uses the same framing and error checks as ParseNewOrder but expects the *CNSL2(end)* prefix.
    ''' The request id is kept, and the status is taken from the reply.
    ''' </summary>
    Private Function ParseCancelOrder(ByVal aspResponse As String) As DTError
        Try
            Dim strSubs() As String
            Dim sCheck As String = String.Empty
            Dim leftSide As String = String.Empty
            Dim rightSide As String = String.Empty
            leftSide = Left(aspResponse, 12)
            rightSide = Right(aspResponse, 6)
            If leftSide <> "*CNSL2(end)*" Or rightSide <> "*endp*" Then
                Return DTError.BadData
            Else
                aspResponse = Mid(aspResponse, 13, aspResponse.Length - 18)
            End If
            sCheck = Left(aspResponse, 7)
            If sCheck = "*ERR:L*" Then
                Return DTError.SessionInterrupted
            ElseIf sCheck = "*ERROR*" Then
                Util1.WriteToErrorLog("Level2Data ParseCancelOrder server error: " & aspResponse)
                Return DTError.ServerError
            ElseIf String.IsNullOrEmpty(aspResponse) Then
                Status = OrdStatus.NotSent
                Return DTError.ServerError
            Else
                strSubs = aspResponse.Split("!"c)
                ID = CLng(strSubs(0))
                ' The third field, read as an integer, becomes Status by a direct cast to
                ' OrdStatus, and the second field is not used here.
                Status = CType(CInt(strSubs(2)), OrdStatus)
                ' The same event as for a new order is raised, so handlers tell a cancellation
                ' apart only through Status.
                RaiseEvent OrderRequestedSuccessful(Me)
                Return DTError.NoError
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Level2NewOrder ParseCancelOrder error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

    ''' <summary>
    ''' Runs on a pool thread with the full URL in e.Argument. It reads the whole reply, then
    ''' chooses the parser by the first 12 characters, and a reply with any other prefix is dropped
    ''' without a status change.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim sr As System.IO.StreamReader = Nothing
        Dim req As System.Net.HttpWebRequest
        Dim leftside As String = String.Empty
        Dim aspResponse As String
        Dim res As System.Net.HttpWebResponse = Nothing
        Dim command As String = String.Empty
        Try
            command = CType(e.Argument, String)
            req = CType(System.Net.WebRequest.Create(command), System.Net.HttpWebRequest)
            ' Uses the shared Globals.CookieContainer, so this request carries the same cookies as
            ' other requests that use that container.
            req.CookieContainer = Globals.CookieContainer
            res = CType(req.GetResponse(), System.Net.HttpWebResponse)
            sr = New System.IO.StreamReader(res.GetResponseStream())
            aspResponse = sr.ReadToEnd()
            res.Close()
            sr.Close()
            leftside = Left(aspResponse, 12)
            Select Case leftside
                Case "*L2NOR(end)*"
                    ParseNewOrder(aspResponse)
                Case "*CNSL2(end)*"
                    ParseCancelOrder(aspResponse)
            End Select
        Catch ex As Exception
            ' A network or read failure marks the order NotSent and puts the message in e.Result,
            ' but the empty completed handler does not read it.
            Status = OrdStatus.NotSent
            Util1.WriteToErrorLog("New Level2 Order worker_DoWork: Unexpected error " & ex.Message)
            e.Result = ex.Message
        Finally
            ' Closes the reader and response again here in case the exception came before the
            ' explicit closes above.
            If sr IsNot Nothing Then sr.Close()
            If res IsNot Nothing Then res.Close()
        End Try
    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

    End Sub

    ''' <summary>
    ''' Validates the order and queues it, so NoError means only that the worker received the
    ''' request. Checks run in this order: worker busy, Count, request id, InstrumentID,
    ''' RequestedPrice, and the first one that fails decides the result.
    ''' </summary>
    Public Function SendNewOrder() As DTError
        If worker.IsBusy Then
            Return DTError.BackgroundWorkerBusy
        Else
            Dim command As String
            Try
                ' Limit orders always go out with STP 0, which overwrites any earlier value and
                ' raises STP's change notification.
                If Type = OrdType.Limit Then Me.STP = 0
                If Count <= 0 Then
                    Return DTError.ZeroCount
                Else
                    If String.IsNullOrEmpty(reqID) Then
                        Return DTError.UnexpectedError
                    ElseIf InstrumentID = 0 Then
                        Return DTError.InstrNotFound
                    ElseIf RequestedPrice <= 0 Then
                        Return DTError.ZeroRequestedPrice
                    Else
                        ' Type and BS are sent as their integer enum values, price and count go
                        ' through calc.Loc2SrvDbl, and the other values use their default string
                        ' form.
                        command = String.Format("{0}?P={1}&C={2}&I={3}&T={4}&BS={5}&ReqID={6}&STP={7}", Globals.strURLServer & Globals.URL_Level2NewOrder, calc.Loc2SrvDbl(_requestedPrice), calc.Loc2SrvDbl(Count), InstrumentID, CInt(Type), CInt(BS), reqID, STP)
                        ' A nonzero ID is appended as O, so the same call sends the existing order
                        ' id along with the new values.
                        If ID <> 0 Then command = String.Format("{0}&O={1}", command, ID.ToString)
                        worker.RunWorkerAsync(command)
                        Return DTError.NoError
                    End If
                End If
            Catch ex As Exception
                Util1.WriteToErrorLog("Level2NewOrder.SendNewOrder error: " & ex.Message)
                Return DTError.UnexpectedError
            End Try
        End If
    End Function

    ''' <summary>
    ''' Cancels by server id, so it needs a request id and a nonzero ID, as set by ParseNewOrder or
    ''' by the caller.
    ''' </summary>
    Public Function SendCancelOrder() As DTError
        If worker.IsBusy Then
            Return DTError.BackgroundWorkerBusy
        Else
            Dim command As String
            Try
                If String.IsNullOrEmpty(reqID) Then
                    Return DTError.UnexpectedError
                ElseIf ID = 0 Then
                    Return DTError.L2OrderNotFound
                Else
                    command = String.Format("{0}?OID={1}&ReqID={2}", Globals.strURLServer & Globals.URL_CancelL2Order, ID.ToString, reqID)
                    worker.RunWorkerAsync(command)
                    Return DTError.NoError
                End If
            Catch ex As Exception
                Util1.WriteToErrorLog("Level2NewOrder.SendCancelOrder error: " & ex.Message)
                Return DTError.UnexpectedError
            End Try
        End If
    End Function

    ''' <summary>
    ''' Raised after a successful new-order or cancel reply and carries this object.
    ''' </summary>
    Public Event OrderRequestedSuccessful(ByVal newOrderObject As clsLevel2NewOrder)

    Public Property ID() As Long
        Get
            Return _id
        End Get
        Set(ByVal Value As Long)
            _id = Value
            OnPropertyChange("ID")
        End Set
    End Property

    Public Property InstrumentID() As Long
        Get
            Return _instrumentID
        End Get
        Set(ByVal Value As Long)
            _instrumentID = Value
            OnPropertyChange("InstrumentID")
        End Set
    End Property

    Public Property DispCode() As String
        Get
            Return _dispCode
        End Get
        Set(ByVal Value As String)
            _dispCode = Value
            OnPropertyChange("DispCode")
        End Set
    End Property

    Public Property Count() As Double
        Get
            Return _count
        End Get
        Set(ByVal Value As Double)
            _count = Value
            OnPropertyChange("Count")
        End Set
    End Property

    Public Property Type() As OrdType
        Get
            Return _type
        End Get
        Set(ByVal Value As OrdType)
            _type = Value
            OnPropertyChange("Type")
        End Set
    End Property

    Public Property BS() As BuySell
        Get
            Return _bs
        End Get
        Set(ByVal Value As BuySell)
            _bs = Value
            OnPropertyChange("BS")
        End Set
    End Property

    Public Property Status() As OrdStatus
        Get
            Return _status
        End Get
        Set(ByVal Value As OrdStatus)
            _status = Value
            OnPropertyChange("Status")
        End Set
    End Property

    Public Property ExecutedPrice() As Double
        Get
            Return _executedPrice
        End Get
        Set(ByVal Value As Double)
            _executedPrice = Value
            OnPropertyChange("ExecutedPrice")
        End Set
    End Property

    Public Property RequestedPrice() As Double
        Get
            Return _requestedPrice
        End Get
        Set(ByVal Value As Double)
            _requestedPrice = Value
            OnPropertyChange("RequestedPrice")
        End Set
    End Property

    Public Property STP() As Integer
        Get
            Return _stp
        End Get
        Set(ByVal Value As Integer)
            _stp = Value
            OnPropertyChange("STP")
        End Set
    End Property

    Public Property TimeStamp() As String
        Get
            Return _timeStamp
        End Get
        Set(ByVal Value As String)
            _timeStamp = Value
            OnPropertyChange("TimeStamp")
        End Set
    End Property

    Public Property CheckingStatus() As Boolean
        Get
            Return _checkingStatus
        End Get
        Set(ByVal Value As Boolean)
            _checkingStatus = Value
            OnPropertyChange("CheckingStatus")
        End Set
    End Property

    ''' <summary>
    ''' Returns the current request id, which can differ from the constructor's value once a
    ''' new-order reply has been parsed.
    ''' </summary>
    Public ReadOnly Property RequestID As String
        Get
            Return reqID
        End Get
    End Property

    ''' <summary>
    ''' Swallows any exception thrown by a handler, so a failing subscriber cannot break a setter or
    ''' the worker thread.
    ''' </summary>
    Public Sub OnPropertyChange(ByVal Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
