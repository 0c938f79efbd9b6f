' Represents one client order request: it validates the request locally, sends a URL request to
' the trading server on a background worker, and parses the server's reply back into its own
' observable state. AddNewOrder, AddNewGATOrder, CancelOrder, CancelGATOrder and ReOrder each
' build strURL and, when their checks pass and the worker is idle, start the shared worker.
' worker_DoWork downloads the reply and picks a parser by the reply's first 12 characters, and
' worker_AsyncCompleted shows an error dialog for negative results. The new-order parsers fill the
' order id, timestamp, request id and status, then add the instance to the shared pending-order
' collections. Status changes raise PropertyChanged and OrderStatusChangedEvent, and an executed
' order also refreshes an open position history window on the UI dispatcher.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Implements INotifyPropertyChanged so UI bindings follow its properties. One instance tracks one
''' order and owns one BackgroundWorker, so it runs at most one server request at a time.
''' </summary>
Public Class clsNewOrd
    Implements INotifyPropertyChanged

#Region "Consts"
    ''' <summary>
    ''' Positive marker returned on success by the new-order, renew and cancel parsers. Because it
    ''' is positive, worker_AsyncCompleted lets it pass without a dialog; that handler reacts only
    ''' to negative results.
    ''' </summary>
    Private FLG_NEW_ORD_PARSED As Integer = 1234
    Private FLG_CANCEL_ORD_PARSED As Integer = 7890
    Const TIMER_RNO_INTERVAL As Integer = 1000


    ' Purpose : Index of Returned Fields in New Order
    Const NEW_ORD_ORD_ID As Integer = 0
    ''' <summary>
    ''' Together with the id at index 0, these are zero-based positions in the '!'-separated body of
    ''' a new-order reply. For example, the body "123!ts!r9" yields id 123, timestamp "ts" and
    ''' request id "r9".
    ''' </summary>
    Const NEW_ORD_ORD_TS As Integer = 1
    Const NEW_ORD_REQ_ID As Integer = 2

    ' Purpose : Index of Returned fields while check order status
    Const CHCK_ORD_ID As Integer = 0
    Const CHCK_ORD_ST As Integer = 4

    ' Purpose : Index of Returned fields while cancel the order
    Const CNSL_ORD_ID As Integer = 0
    ''' <summary>
    ''' Together with the id at index 0, these index the body of a cancel reply. The third field is
    ''' converted to an OrdStatus.
    ''' </summary>
    Const CNSL_ORD_TS As Integer = 1
    Const CNSL_ORD_ST As Integer = 2
#End Region

#Region "Variables"
    ''' <summary>
    ''' Request id given at construction. ParsNewOrdr and ParsGATOrdr replace it with the request id
    ''' echoed by the server.
    ''' </summary>
    Public strReqID As String = ""
    ''' <summary>
    ''' Backing store of lngOrdID, which holds the server order id. It stays 0 until a reply is
    ''' parsed, and ReOrder requires it to be non-zero.
    ''' </summary>
    Public _lngOrdID As Long = 0
    Private _intStatus As Integer = 1

    ''' <summary>
    ''' Server timestamp of the order, taken from the second field of a new, renew or cancel reply.
    ''' </summary>
    Public strOrdTS As String = ""
    ''' <summary>
    ''' Instrument display code behind DispCode. CancelOrder and CancelGATOrder overwrite it with
    ''' the cancelled order's code.
    ''' </summary>
    Private strDCode As String = ""

#End Region

#Region "Properties"

    ' Purpose : Order number
    Public Property lngOrdID() As Double
        Get
            Return _lngOrdID
        End Get
        Set(ByVal Value As Double)
            _lngOrdID = Value
            OnPropertyChanged("lngOrdID")
        End Set
    End Property

    ' Purpose : Order Status
    Public Delegate Sub OrderStatusChangedHandler(ByVal sender As clsNewOrd, ByVal ordStatus As OrdStatus)
    Public Event OrderStatusChangedEvent As OrderStatusChangedHandler
    ''' <summary>
    ''' The setter notifies in a fixed order: PropertyChanged, then the internal OrderStatusChanged
    ''' refresh, then OrderStatusChangedEvent. When worker_DoWork or a parser sets the status, all
    ''' three run on the worker's thread. For that reason OrderStatusChanged marshals its UI work to
    ''' the dispatcher.
    ''' </summary>
    Public Property OrderStatus() As OrdStatus
        Get
            ' The value is kept in an Integer field and converted back to OrdStatus on read.
            Return _intStatus
        End Get
        Set(ByVal Value As OrdStatus)
            _intStatus = Value
            OnPropertyChanged("OrderStatus")
            OrderStatusChanged(Value)
            RaiseEvent OrderStatusChangedEvent(Me, Value)
        End Set
    End Property

    ' Purpose : Display code of Instr ument 
    Public Property DispCode() As String
        Get
            DispCode = strDCode
        End Get
        Set(ByVal Value As String)
            strDCode = Value
            OnPropertyChanged("DispCode")
        End Set
    End Property

    ' Purpose : Order Execution Price
    Private _executionPrice As Double

    Public Delegate Sub ExecutionPriceChangedHandler(ByVal newPrice As Double)
    Public Event ExecutionPriceChanged As ExecutionPriceChangedHandler

    ''' <summary>
    ''' Each set raises both PropertyChanged and ExecutionPriceChanged with the new value, even when
    ''' the value is unchanged.
    ''' </summary>
    Public Property ExecutionPrice() As Double
        Get
            Return _executionPrice
        End Get
        Set(ByVal Value As Double)
            _executionPrice = Value
            OnPropertyChanged("ExecutionPrice")
            RaiseEvent ExecutionPriceChanged(Value)
        End Set
    End Property

    ' Purpose : Order Request Price
    Private _requestedPrice As Double
    Public Property RequestedPrice() As Double
        Get
            Return _requestedPrice
        End Get
        Set(ByVal Value As Double)
            _requestedPrice = Value
            OnPropertyChanged("RequestedPrice")
        End Set
    End Property

    ' Purpose : Order Type
    Private _orderType As OrdType
    Public Property OrderType() As OrdType
        Get
            Return _orderType
        End Get
        Set(ByVal Value As OrdType)
            _orderType = Value
            OnPropertyChanged("OrderType")
        End Set
    End Property

    ' Purpose : Order Count
    Private _orderCount As Double

    Public Property OrderCount() As Double
        Get
            Return _orderCount
        End Get
        Set(ByVal Value As Double)
            _orderCount = Value
            OnPropertyChanged("OrderCount")
        End Set
    End Property

    Private _InstrSpreadBetSize As Double

    ''' <summary>
    ''' Unlike the other setters, this one raises no PropertyChanged, neither for itself nor for the
    ''' dependent OrderStake.
    ''' </summary>
    Public Property InstrSpreadBetSize() As Double
        Get
            Return _InstrSpreadBetSize
        End Get
        Set(ByVal Value As Double)
            _InstrSpreadBetSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Computed as OrderCount divided by InstrSpreadBetSize; a count of 20 with a size of 10 gives
    ''' 2. A size of 0 returns 0 rather than the infinity or NaN that Double division would produce.
    ''' </summary>
    Public ReadOnly Property OrderStake() As Double
        Get
            If InstrSpreadBetSize <> 0 Then
                Return OrderCount / InstrSpreadBetSize
            Else
                Return 0
            End If
        End Get
    End Property

    ' Purpose : Buy/Sell
    Private _orderBS As BuySell
    Public Property OrderBS() As BuySell
        Get
            Return _orderBS
        End Get
        Set(ByVal Value As BuySell)
            _orderBS = Value
            OnPropertyChanged("OrderBS")
        End Set
    End Property

    ''' <summary>
    ''' Backed by _isGATOrder, which is declared in the INotifyPropertyChanged region.
    ''' </summary>
    Public Property IsGATOrder() As Boolean
        Get
            Return _isGATOrder
        End Get
        Set(ByVal value As Boolean)
            _isGATOrder = value
            OnPropertyChanged("IsGATOrder")
        End Set
    End Property

    ''' <summary>
    ''' ReOrder requires this to be non-zero before it sends a requote.
    ''' </summary>
    Public Property OrderReqPrice2() As Double
        Get
            Return _orderReqPrice2
        End Get
        Set(ByVal Value As Double)
            _orderReqPrice2 = Value
            OnPropertyChanged("OrderReqPrice2")
        End Set
    End Property
    Private _orderReqPrice2 As Double

    ' Purpose : Limit Price
    Public Property LimitPrice() As Double
        Get
            Return _limitPrice
        End Get
        Set(ByVal Value As Double)
            _limitPrice = Value
            OnPropertyChanged("LimitPrice")
        End Set
    End Property
    Private _limitPrice As Double

    ' Purpose : Stop Price
    Public Property StopPrice() As Double
        Get
            Return _stopPrice
        End Get
        Set(ByVal Value As Double)
            _stopPrice = Value
            OnPropertyChanged("StopPrice")
        End Set
    End Property
    Private _stopPrice As Double

#End Region

#Region "Vars"

    ''' <summary>
    ''' Starts True and is cleared only through RaiseStatusCheckingStoped or the StillCheckingStatus
    ''' setter.
    ''' </summary>
    Private _stillCheckingStatus As Boolean = True

    ' Purpose : Url for sending request to server
    Private strURL As String

    ''' <summary>
    ''' A single worker per instance. Every request path checks IsBusy first and reports a busy code
    ''' instead of queueing; ReOrder simply does nothing. DoWork reads strURL when it starts, so
    ''' strURL must be assigned before RunWorkerAsync.
    ''' </summary>
    Private worker As BackgroundWorker = New BackgroundWorker()

#End Region

#Region "Methods"

    ''' <summary>
    ''' The worker handlers are attached once here, and every later request reuses the same worker,
    ''' so they are never attached twice.
    ''' </summary>
    Public Sub New(ByVal strDCode_l As String, ByVal strReqID_l As String)
        strDCode = strDCode_l
        strReqID = strReqID_l

        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Sends a default GET request to strURL with the shared
    ''' Globals.CookieContainer so the session cookies go with it, and reads the whole body. It then
    ''' dispatches on the 12-character prefix; a reply with any other prefix leaves e.Result as
    ''' Nothing.
    ''' </summary>
    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs)
        Dim s As String = ""

        Try
            Dim myRequest As HttpWebRequest = WebRequest.Create(strURL)
            myRequest.CookieContainer = Globals.CookieContainer
            Dim rawresp As String
            Using myResponse As HttpWebResponse = myRequest.GetResponse()
                Using sr As StreamReader = New StreamReader(myResponse.GetResponseStream())
                    rawresp = sr.ReadToEnd()
                End Using
            End Using

            ' Left returns the whole string when the reply is shorter than 12 characters, so a
            ' short reply simply matches no case.
            s = Left(rawresp, 12)

            Select Case s
                Case "*NEWOR(end)*"
                    e.Result = ParsNewOrdr(rawresp)
                Case "*NEWGATOrd_*"
                    e.Result = ParsGATOrdr(rawresp)
                Case "*NEWRE(end)*"
                    e.Result = ParsReNewOrd(rawresp)
                Case "*CNSLO(end)*"
                    e.Result = ParsCancelOrdr(rawresp)
                Case "*CNSTO(end)*"
                    ' The *CNSTO(end)* reply reuses ParsCancelOrdr with isGATOrder True, so the
                    ' GAT prefix check and the GAT collection are used.
                    e.Result = ParsCancelOrdr(rawresp, True)
            End Select
        Catch ex As Exception
            ' Any request, network or read failure marks the order NotSent and returns the
            ' exception message. That text is not numeric, so worker_AsyncCompleted shows no
            ' dialog for it.
            OrderStatus = OrdStatus.NotSent
            WriteToErrorLog("*** ClsNewOrd_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the synchronization context captured by RunWorkerAsync,
    ''' which is the UI thread when a UI call started the worker. Only a numeric negative result
    ''' shows the error dialog and sets NotSent; FLG_NEW_ORD_PARSED, 0 and exception messages pass
    ''' silently.
    ''' </summary>
    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The IsNumeric test runs first so that a message string never reaches the late-bound
        ' comparison with 0.
        If e.Result IsNot Nothing AndAlso IsNumeric(e.Result.ToString) AndAlso e.Result < 0 Then
            Dim errDescr As String = GetErrorDescr(e.Result)
            DeltaFormsManager.ShowDialogWindow(errDescr)
            OrderStatus = OrdStatus.NotSent
        End If
    End Sub

    ' Purpose : Parse information from server about the new order 
    Private Function ParsNewOrdr(ByVal strResponse As String) As Integer

        ' Returns FLG_NEW_ORD_PARSED on success. The failure codes are -28 for a malformed or
        ' session-expired envelope, -30 for a server error, -50 for a missing view-account
        ' permission, -1 for an empty body and -3 when the fields cannot be read.
        Dim OrdItem() As String
        Dim lngORDId As Long = 0
        Dim strTS As String = ""
        Dim strRqID As String = CStr(0)
        Dim intRetVal As Integer

        ' Purpose: Verify data correctness
        If Left(strResponse, 12) <> "*NEWOR(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*NEWOR(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsNewOrdr: Incorrect server data or session interrupted.")
            Return -28
        End If

        ' Strips the 12-character prefix and the 6-character *endp* suffix. For example,
        ' "*NEWOR(end)*123!ts!r9*endp*" becomes "123!ts!r9".
        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)

        ' Purpose: Verify data correctness (unexpected server error)
        If Left(strResponse, 7) = "*ERROR*" Then
            ' Mid from position 8 keeps the text after the 7-character *ERROR* marker for the log.
            WriteToErrorLog("*** ParsNewOrdr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If
        ' Purpose: Verify data correctness (No View Account)
        If Left(strResponse, 9) = "*ERRORVA*" Then
            WriteToErrorLog("*** ParsNewOrdr: ASP View Account permission " & Mid(strResponse, 8) & ".")
            Return -50
        End If

        ' Purpose: check order value
        If strResponse = "" Then
            ' An empty body means no order was created, so the status is set here as well as the
            ' negative code returned.
            OrderStatus = OrdStatus.NotSent
            Return -1
        End If

        ' Purpose: Parse value
        OrdItem = strResponse.Split("!"c)
        Try
            ' Each field is converted implicitly from String. A missing field (index out of range)
            ' or a non-numeric id lands in the Catch and gives -3, leaving the earlier properties
            ' possibly already assigned.
            lngORDId = OrdItem(NEW_ORD_ORD_ID)
            strTS = OrdItem(NEW_ORD_ORD_TS)
            strRqID = OrdItem(NEW_ORD_REQ_ID)
            Me.lngOrdID = lngORDId
            Me.strOrdTS = strTS
            Me.strReqID = strRqID
            OrderStatus = OrdStatus.Requested
            ' The status is set to Requested before the add, so status listeners fire before the
            ' instance appears in CollNewOrders.
            oNewOrdsData.CollNewOrders.Add(Me)
            intRetVal = FLG_NEW_ORD_PARSED

        Catch ex As Exception
            WriteToErrorLog("*** ParsNewOrdr: An error occurred while data was being parsed " & strResponse & ".Check a new order was placed.")
            intRetVal = -3
        End Try

        Return intRetVal

    End Function

    ' Purpose : Parse information from server about the renew order
    Private Function ParsReNewOrd(ByVal strResponse As String) As Integer

        ' Same envelope and error handling as ParsNewOrdr, but for the *NEWRE(end)* prefix and
        ' without the view-account check. Only the id and timestamp are read, so the existing
        ' strReqID is kept.
        Dim OrdItem() As String
        Dim lngORDId As Long = 0
        Dim strTS As String = ""
        Dim strRqID As String = CStr(0)
        Dim intRetVal As Integer
        ' Purpose: Verify data correctness
        If Left(strResponse, 12) <> "*NEWRE(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*NEWRE(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsReNewOrdr: Incorrect server data or session interrupted.")
            Return -28
        End If

        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)

        ' Purpose: Verify data correctness (unexpected server error)
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsReNewOrdr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If

        ' Purpose: check order value
        If strResponse = "" Then
            OrderStatus = OrdStatus.NotSent
            Return -1
        End If

        ' Purpose: Parse value
        OrdItem = strResponse.Split("!"c)
        Try
            lngORDId = OrdItem(NEW_ORD_ORD_ID)
            strTS = OrdItem(NEW_ORD_ORD_TS)
            Me.lngOrdID = lngORDId
            Me.strOrdTS = strTS
            OrderStatus = OrdStatus.Requested
            oNewOrdsData.CollNewOrders.Add(Me)
            intRetVal = FLG_NEW_ORD_PARSED

        Catch ex As Exception
            WriteToErrorLog("*** ParsNewOrdr: An error occurred while data was being parsed " & strResponse & ".Check a new order was placed.")
            intRetVal = -3
        End Try

        Return intRetVal

    End Function


    ' Purpose : Parse information from server about the new order
    Private Function ParsGATOrdr(ByVal strResponse As String) As Integer

        ' Checks the *NEWGATOrd_* envelope and returns -4 for an empty body, -30 for a server
        ' error and -3 for unreadable fields. On success it returns 0 rather than
        ' FLG_NEW_ORD_PARSED.
        Dim OrdItem() As String
        Dim lngORDId As Long = 0
        Dim strTS As String = ""
        Dim strRqID As String = CStr(0)

        ' Purpose: Verify data correctness
        If Left(strResponse, 12) <> "*NEWGATOrd_*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*NEWGATOrd_**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsGATOrdr: Incorrect server data or session interrupted.")
            Return -28
        End If

        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)

        ' Purpose: Verify data correctness (FXCMLib disconnected and no data)
        If Len(strResponse) = 0 Then
            WriteToErrorLog("*** ParsGATOrdr: No data from DS server.")
            Return -4
        End If

        ' Purpose: Verify data correctness (unexpected server error)
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsGATOrdr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If

        ' Purpose: Parse data
        OrdItem = strResponse.Split("!"c)
        Try
            lngORDId = OrdItem(NEW_ORD_ORD_ID)
            strTS = OrdItem(NEW_ORD_ORD_TS)
            strRqID = OrdItem(NEW_ORD_REQ_ID)
            Me.strOrdTS = strTS
            Me.lngOrdID = lngORDId
            Me.strReqID = strRqID
            OrderStatus = OrdStatus.Requested
            ' Successful GAT orders go to CollNewGATOrders, kept apart from CollNewOrders.
            oNewOrdsData.CollNewGATOrders.Add(Me)
        Catch ex As Exception
            WriteToErrorLog("*** ParsGATOrdr: An error occurred while data was being parsed " & strResponse & ".Check a new order was placed.")
            Return -3
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' isGATOrder selects which envelope prefix is accepted and which collection receives the
    ''' order. The *ERROR(OrdeNotfound)* body passes the generic *ERROR* test because its seventh
    ''' character is '(' rather than '*', so it reaches its own branch.
    ''' </summary>
    Private Function ParsCancelOrdr(ByVal strResponse As String, Optional ByVal isGATOrder As Boolean = False) As Integer

        Dim OrdItem() As String
        Dim lngORDId As Long = 0
        Dim enOrdSt As OrdStatus
        Dim strTS As String = ""

        ' Purpose: Verify data correctness
        If isGATOrder Then
            If Left(strResponse, 12) <> "*CNSTO(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*CNSTO(end)**ERR:L**endp*" Then
                WriteToErrorLog("*** ParsCancelGATOrdr: Incorrect server data or session interrupted.")
                Return -28
            End If
        Else
            If Left(strResponse, 12) <> "*CNSLO(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*CNSLO(end)**ERR:L**endp*" Then
                WriteToErrorLog("*** ParsCancelOrdr: Incorrect server data or session interrupted.")
                Return -28
            End If
        End If


        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)

        ' Purpose: Verify data correctness (unexpected server error)
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsCancelOrdr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If
        ' Purpose: Verify data correctness (Cancel Order)
        If strResponse = "*ERROR(OrdeNotfound)*" Then
            ' The dialog is queued on the UI dispatcher because this runs on the worker thread.
            ' The status change and order refresh below run immediately, usually before the dialog
            ' appears.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           DeltaFormsManager.ShowDialogWindow(My.Resources.OrderAlreadyCanceled, My.Resources.NewOrder, DeltaDialogTypeEnum.OK)
                                                       End Sub)

            OrderStatus = OrdStatus.NotSent
            oOrdrData.UpdateOrders("")
            ' Returns 0 so worker_AsyncCompleted does not show a second dialog.
            Return 0
        End If

        ' Purpose: Parse value
        OrdItem = strResponse.Split("!"c)
        Try
            lngORDId = OrdItem(CNSL_ORD_ID)
            strTS = OrdItem(CNSL_ORD_TS)
            ' The third field is converted to OrdStatus and becomes the new status, which fires
            ' all the status notifications.
            enOrdSt = OrdItem(CNSL_ORD_ST)
            Me.strOrdTS = strTS
            Me.lngOrdID = lngORDId
            OrderStatus = enOrdSt

            ' Only an order reported as RequestForCancellation is added to a pending collection;
            ' any other status just updates this instance.
            If isGATOrder Then
                If OrderStatus = OrdStatus.RequestForCancellation Then
                    oNewOrdsData.CollNewGATOrders.Add(Me)
                End If
            Else
                If OrderStatus = OrdStatus.RequestForCancellation Then
                    oNewOrdsData.CollNewOrders.Add(Me)
                End If
            End If

            Return FLG_NEW_ORD_PARSED

        Catch ex As Exception
            WriteToErrorLog("*** ParsCancelOrdr: An error occurred while data was being parsed " & strResponse & ".")
            Return -3
        End Try

    End Function

    ' Purpose : Send request to server for New Order
    Private Function NewOrder(ByVal strDCode As String, ByVal intBS As Integer, ByVal dblOrdQtty As Double, _
                         ByVal dblPr1 As Double, _
                         ByVal dblPr2 As Double, ByVal strOrdType As String, ByVal intValidity As Integer, ByVal isClickAndDeal As Boolean, ByVal strROID As String, ByVal intISH As Integer, ByVal intMSO As Integer, ByVal lngHPI As Long, Optional ByVal isCloseOrder As Boolean = False) As Integer

        ' Checks the instrument, account permissions, market hours, quantity, master-account
        ' scheme, no-short and no-long flags, hidden positions, price, margin and entry levels in
        ' that order, and returns the first failing negative code. A 0 return means either the
        ' request was started or the user was already shown a message and the status set to
        ' NotSent. Every early return happens before strURL is built, so the worker stays idle.
        Dim oInstr As clsInstr
        Dim lngOrdCount As Integer = 0
        Dim dblFM As Double = 0
        Dim dblOrderMargin As Double
        Dim dblPosCount As Double = 0
        Dim dblSpread As Double = 0
        Dim oPos As clsPosition
        Dim dblInstrSpreadBetSize As Double = 1
        Dim dblReleasedMargin As Double
        Dim strErr As String = ""

        Dim intErrorCode As DTError = DTError.NoError

        ' Any runtime error from here on jumps to Err_Process, is logged and returns -27.
        On Error GoTo Err_Process

        ' Purpose: Get the order instrument 
        oInstr = oInstData.getInstrByDCode(strDCode)
        ' Purpose : Check is order in correct instrument
        If oInstr Is Nothing Then
            Return -1
        End If

        ' Purpose: Verify instrument availability
        If (oInstr.intKind = 2 OrElse oInstr.intKind = 4) And oClnPrms.ClnAllowCurrencyTrade = 0 Then
            Return -2
        End If
        If (oInstr.intKind = 1 OrElse oInstr.intKind = 3) And oClnPrms.ClnAllowCFDsTrade = 0 Then
            Return -3
        End If
        If oInstr.intKind = 5 And oClnPrms.ClnAllowMetalTrade = 0 Then
            Return -4
        End If
        If oInstr.intKind = 6 And oClnPrms.ClnAllowCommoditiesTrade = 0 Then
            Return -5
        End If

        ' Purpose: Verify the market is open
        If Not oInstr.IsMrktOpen() Then
            Return -12
        End If

        ' Purpose: Verify data correctness
        If dblOrdQtty <= 0 Then
            Return -6
        End If

        ' Purpose: Verify the active scheme of a master account
        Dim oScheme As clsMAScheme
        ' A master account needs an active scheme, or the result is -27. With intMSO 1 the
        ' quantity must be at least the scheme's TotalUnits and TotalUnits must be positive. With
        ' intMSO 3 only TotalUnits must be positive. Either failure returns -51.
        If oClnPrms.isMasterAccount Then
            oScheme = oMasterAccount.GetMA_ActiveScheme()
            If oScheme Is Nothing Then
                Return -27
            End If
            If intMSO = 1 And (dblOrdQtty < oScheme.TotalUnits Or oScheme.TotalUnits <= 0) Then
                Return -51
            End If
            If intMSO = 3 And oScheme.TotalUnits <= 0 Then
                Return -51
            End If
        End If

        ' Purpose: Bring Instrument MID rate to order bas quantity rate
        If oInstr.intKind = 2 OrElse oInstr.intKind = 4 Then
            ' For kinds 2 and 4 the lots become units divided by BASE_LOT with integer division,
            ' and later size products multiply by BASE_LOT again. When lngOneLot equals BASE_LOT,
            ' 0.4 lots gives Round(0.4 × BASE_LOT) \ BASE_LOT = 0, which the zero check below
            ' rejects with -6.
            dblOrdQtty = Math.Round(dblOrdQtty * oClnPrms.lngOneLot) \ BASE_LOT
            dblInstrSpreadBetSize = BASE_LOT
        End If

        ' Purpose: Verify data correctness
        If dblOrdQtty = 0 Then
            Return -6
        End If

        ' Purpose: Verify the restriction for NoShort instrument
        If intBS = -1 Then
            If oInstr.strNoShortPos = "Y" Then
                If ValidateNoShort(DispCode, dblOrdQtty * dblInstrSpreadBetSize) = False Then
                    DeltaFormsManager.ShowDialogWindow(My.Resources.NoShrot, My.Resources.NewOrderWarning)
                    OrderStatus = OrdStatus.NotSent
                    Return 0
                End If
            End If
        End If
        ' Purpose: Verify the restriction for NoLong instrument
        If intBS = 1 Then
            If oInstr.strNoLongPos = "Y" Then
                If ValidateNoShort(DispCode, dblOrdQtty * dblInstrSpreadBetSize) = False Then
                    DeltaFormsManager.ShowDialogWindow(My.Resources.NoLong, My.Resources.NewOrderWarning)
                    OrderStatus = OrdStatus.NotSent
                    Return 0
                End If
            End If
        End If
        ' Purpose: Verify the restriction for Hidden Positions when a New Order is made for an existing position
        If Not ValidatePosition(DispCode, dblOrdQtty * dblInstrSpreadBetSize * intBS, intISH) Then
            If intISH = 0 Then
                Dim dlgRes As DeltaDialogResult = DeltaFormsManager.ShowDialogWindow(My.Resources.NewOrderWarningHashPos, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.YesNo)
                If Not dlgRes = DeltaDialogResult.Yes Then
                    OrderStatus = OrdStatus.NotSent
                    Return 0
                End If
            Else
                Return -44
            End If
        End If
        ' Purpose: Calc spread needed for entry level validation
        dblSpread = Math.Round(((oInstr.dblAskOrig - oInstr.dblBidOrig) / 2), oInstr.intRound)
        ' Purpose: When No Tight Spread is OK, set the entry level (price 1) to the Bid or Ask price
        ' depending on the count desired instead of reusing the provided price level
        If oClnPrms.intHasTightSpread <> 0 And strOrdType = 1 Then
            ' Purpose: You can add additional checks before assuming that spread
            ' cannot be tightened although the client does not allow tight spread
            ' e.g. IS_TIGHT_SPREADABLE = CLASS_INS_SCRTY(field).IsTightSpreadable
            ' and this variable is used a few lines later to allow
            ' the user to click and deal even when tight spread is not available
            If intBS = 1 Then
                ' The depth lookup takes the quantity in units, that is lots times
                ' dblInstrSpreadBetSize converted with CLng.
                dblPr1 = oInstr.GetBidAskOrigByQty(CLng(dblOrdQtty * dblInstrSpreadBetSize), BidAsk.Ask)
            Else
                dblPr1 = oInstr.GetBidAskOrigByQty(CLng(dblOrdQtty * dblInstrSpreadBetSize), BidAsk.Bid)
            End If

        End If
        ' Purpose: Make sure that the price is valid when the price dropped into the low cache:
        '           1) When you get a feed to remove a price from the low cache AND
        '           2) The price is sent to be validated before the new price from the
        '              high cache (feed) get a change to be replace the price in the low cache
        If dblPr1 = 0 Then
            Return -7
        End If

        ' Type 4 uses both prices, so it also needs a non-zero price 2.
        If dblPr2 = 0 And strOrdType = 4 Then Return -8

        ' Purpose: Verify possibility to open such position
        oPos = oPosData.GetPosItem(strDCode)
        ' Without an existing position the count stays 0 for the margin calculation.
        If oPos IsNot Nothing Then
            ' Purpose: Retrieve Position Count
            dblPosCount = oPos.dblPosCount
        End If

        ' Purpose: Get data for check
        dblFM = GetTotalFM(intErrorCode)
        ' GetTotalFM reports failures through intErrorCode, and that code is returned as the order
        ' result.
        If intErrorCode <> DTError.NoError Then
            Return intErrorCode
        End If
        dblOrderMargin = GetOrderMargin(intBS * dblOrdQtty * dblInstrSpreadBetSize, dblPosCount, oInstr, intErrorCode, dblPr1, False, False)
        dblReleasedMargin = GetOrderReleasedMargin(intBS * dblOrdQtty * dblInstrSpreadBetSize, dblPosCount, oInstr, intErrorCode, dblPr1)
        ' Rejects with -14 only when the order needs margin and free margin plus released margin
        ' still falls short. Free margin 500 plus 100 released fails against a margin of 700 and
        ' passes against 600.
        If dblOrderMargin > 0 AndAlso dblFM + dblReleasedMargin < dblOrderMargin Then
            Return -14
        End If

        ' Purpose: Client entry level validation
        If strOrdType = 2 Then
            ' Entry checks compare price 1 with the live quotes widened by dblSpread. With bid
            ' 1.1000, ask 1.1010 and spread 0.0005, a type 2 buy must be at or below 1.0995 and a
            ' type 2 sell at or above 1.1015; otherwise the result is -10.
            If intBS = 1 And dblPr1 > (oInstr.dblBidOrig - dblSpread) Or intBS = -1 And dblPr1 < (oInstr.dblAskOrig + dblSpread) Then
                Return -10
            End If
        ElseIf strOrdType = 3 Then
            ' Type 3 reverses the sides: in the same example a buy must be at or above 1.1015 and
            ' a sell at or below 1.0995, otherwise -11.
            If intBS = 1 And dblPr1 < (oInstr.dblAskOrig + dblSpread) Or intBS = -1 And dblPr1 > (oInstr.dblBidOrig - dblSpread) Then
                Return -11
            End If
        ElseIf strOrdType = 4 Then
            ' Type 4 needs price 1 at or above ask plus spread and price 2 at or below bid minus
            ' spread, whatever the side.
            If Not (dblPr1 >= (oInstr.dblAskOrig + dblSpread) AndAlso dblPr2 <= (oInstr.dblBidOrig - dblSpread)) Then
                Return -11
            End If
        End If
        ' Purpose: Send order request  
        If isClickAndDeal And strOrdType = 1 Then
            ' For click-and-deal type 1 orders the price is sent as Pr1 and Pr is sent as 0.
            dblPr2 = dblPr1
            dblPr1 = 0
        End If

        ' Prices are rounded to the instrument's decimals and then formatted by Loc2SrvDbl before
        ' they enter the query string.
        dblPr1 = Math.Round(dblPr1, oInstr.intRound)
        dblPr2 = Math.Round(dblPr2, oInstr.intRound)
        strURL = strURLServer & URL_NewOrder & "?Pr=" & Loc2SrvDbl(dblPr1) & "&Pr1=" & Loc2SrvDbl(dblPr2) & _
                "&Cnt=" & Loc2SrvDbl(dblOrdQtty) & "&ICode=" & strDCode & "&Type=" & strOrdType

        ' A master account sends MSO 1 when the caller passed 0. A non-master account always sends
        ' MSO 0.
        If oClnPrms.isMasterAccount AndAlso intMSO = 0 Then
            intMSO = 1
        ElseIf oClnPrms.isMasterAccount = False Then
            intMSO = 0
        End If
        strURL = strURL & "&Valid=" & CStr(intValidity) & "&BS=" & CStr(intBS) & "&ReqID=" & strROID & "&ish=" & intISH & "&MSO=" & intMSO & "&hpi=" & lngHPI
        strURL = strURL & "&CLV=" & oClnPrms.clnID & Company.Name & "&IID=" & oInstr.lngInstrID

        ' ICO=1 is added only for close orders.
        If isCloseOrder Then
            strURL = strURL & "&ICO=1"
        End If
        ' Run !!!! 
        If Not worker.IsBusy Then
            worker.RunWorkerAsync()
            Return 0
        Else
            Return -13
        End If

Err_Process:

        ' Reached only through On Error. It logs the error, clears it and returns -27.
        If Err.Number <> 0 Then
            WriteToErrorLog("*** NewOrder: Unexpected error: " & CStr(Err.Number) & " " & Err.Description & ".")
            Err.Clear()
            Return -27
        End If

    End Function

    ' Purpose : Send request to server for New Order
    Private Function NewGATOrder(ByVal strDCode As String, ByVal intBS As Integer, ByVal dblOrdQtty As Double, _
                         ByVal dblPr1 As Double, _
                         ByVal dblPr2 As Double, ByVal strOrdType As String, ByVal intValidity As Integer, ByVal ExecDate As Date, ByVal strROID As String, ByVal intMSO As Integer) As Integer

        ' Repeats NewOrder's instrument, permission, quantity conversion, price and margin checks.
        ' It skips the market-open, master-scheme, no-short/no-long, hidden-position and
        ' entry-level checks, and it tests only for a zero quantity after conversion. Every type
        ' "1" order moves price 1 into Pr1. The request carries the execution date instead of the
        ' ish, hpi and ICO parameters.
        Dim oInstr As clsInstr
        Dim lngOrdCount As Integer = 0
        Dim dblFM As Double = 0
        Dim dblOrderMargin As Double
        Dim dblPosCount As Double = 0
        Dim dblSpread As Double = 0
        Dim oPos As clsPosition
        Dim dblInstrSpreadBetSize As Double = 1

        Dim intErrorCode As DTError = DTError.NoError

        On Error GoTo Err_Process

        ' Purpose: Get the order instrument 
        oInstr = oInstData.getInstrByDCode(strDCode)
        ' Purpose : Check is order in correct instrument
        If oInstr Is Nothing Then
            Return -1
        End If

        ' Purpose: Verify instrument availability
        If (oInstr.intKind = 2 OrElse oInstr.intKind = 4) And oClnPrms.ClnAllowCurrencyTrade = 0 Then
            Return -2
        End If
        If (oInstr.intKind = 1 OrElse oInstr.intKind = 3) And oClnPrms.ClnAllowCFDsTrade = 0 Then
            Return -3
        End If
        If oInstr.intKind = 5 And oClnPrms.ClnAllowMetalTrade = 0 Then
            Return -4
        End If
        If oInstr.intKind = 6 And oClnPrms.ClnAllowCommoditiesTrade = 0 Then
            Return -5
        End If

        ' Purpose: Bring Instrument MID rate to order bas quantity rate
        If oInstr.intKind = 2 OrElse oInstr.intKind = 4 Then
            dblOrdQtty = Math.Round(dblOrdQtty * oClnPrms.lngOneLot) \ BASE_LOT
            dblInstrSpreadBetSize = BASE_LOT
        End If

        ' Purpose: Verify data correctness
        If dblOrdQtty = 0 Then
            Return -6
        End If
        ' Purpose: Calc spread needed for entry level validation
        dblSpread = Math.Round(((oInstr.dblAskOrig - oInstr.dblBidOrig) / 2), oInstr.intRound)
        ' Purpose: When No Tight Spread is OK, set the entry level (price 1) to the Bid or Ask price
        ' depending on the count desired instead of reusing the provided price level
        If oClnPrms.intHasTightSpread <> 0 And strOrdType = 1 Then
            ' Purpose: You can add additional checks before assuming that spread
            ' cannot be tightened although the client does not allow tight spread
            ' e.g. IS_TIGHT_SPREADABLE = CLASS_INS_SCRTY(field).IsTightSpreadable
            ' and this variable is used a few lines later to allow
            ' the user to click and deal even when tight spread is not available
            If intBS = 1 Then
                dblPr1 = oInstr.GetBidAskOrigByQty(CLng(dblOrdQtty * dblInstrSpreadBetSize), BidAsk.Ask)
            Else
                dblPr1 = oInstr.GetBidAskOrigByQty(CLng(dblOrdQtty * dblInstrSpreadBetSize), BidAsk.Bid)
            End If
        End If
        ' Purpose: Make sure that the price is valid when the price dropped into the low cache:
        '           1) When you get a feed to remove a price from the low cache AND
        '           2) The price is sent to be validated before the new price from the
        '              high cache (feed) get a change to be replace the price in the low cache
        If dblPr1 = 0 Then
            Return -7
        End If

        If dblPr2 = 0 And strOrdType = "4" Then Return -8

        ' Purpose: Verify possibility to open such position
        oPos = oPosData.GetPosItem(strDCode)
        If oPos IsNot Nothing Then
            ' Purpose: Retrieve Position Count
            dblPosCount = oPos.dblPosCount
        End If

        ' Purpose: Get data for check
        dblFM = GetTotalFM(intErrorCode)
        If intErrorCode <> DTError.NoError Then
            Return intErrorCode
        End If
        dblOrderMargin = GetOrderMargin(intBS * dblOrdQtty * dblInstrSpreadBetSize, dblPosCount, oInstr, intErrorCode, 0, False, False)
        ' Free margin alone must cover a positive margin here, and the margin is computed with a
        ' price of 0. A free margin of 500 against a margin of 700 returns -14.
        If dblOrderMargin > 0 AndAlso dblFM < dblOrderMargin Then
            Return -14
        End If

        If strOrdType = "1" Then
            dblPr2 = dblPr1
            dblPr1 = 0
        End If

        strURL = strURLServer & URL_GATNewOrder & "?Pr=" & Loc2SrvDbl(dblPr1) & "&Pr1=" & Loc2SrvDbl(dblPr2) & _
                "&Cnt=" & Loc2SrvDbl(dblOrdQtty) & "&ICode=" & strDCode & "&Type=" & strOrdType
        ' ExecDate is formatted by Loc2SrvDT. intMSO is sent as passed, without the master-account
        ' adjustment that NewOrder makes.
        strURL = strURL & "&Valid=" & CStr(intValidity) & "&BS=" & CStr(intBS) & "&ReqID=" & strROID & "&ED=" & Loc2SrvDT(ExecDate) & "&MSO=" & intMSO
        strURL = strURL & "&CLV=" & oClnPrms.clnID & Company.Name & "&IID=" & oInstr.lngInstrID

        If Not worker.IsBusy Then
            worker.RunWorkerAsync()
            Return 0
        Else
            Return -13
        End If
Err_Process:
        If Err.Number <> 0 Then
            WriteToErrorLog("*** NewGATOrder: Unexpected error: " & CStr(Err.Number) & " " & Err.Description & ".")
            Err.Clear()
            Return -27
        End If

    End Function

    ' Purpose : Refresh the position history window when the order is executed
    Private Sub OrderStatusChanged(ByVal status As OrdStatus)
        ' Only Executed triggers any work. The refresh is queued on the UI dispatcher because the
        ' status may change on the worker thread. It refreshes last orders or position history
        ' only when the open window shows this order's instrument, and it logs failures instead of
        ' throwing.
        If status = OrdStatus.Executed Then
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           Try
                                                               Dim oWindow As frmPositionHistory = DeltaFormsManager.GetOpenWindow(GetType(frmPositionHistory))
                                                               If oWindow IsNot Nothing Then
                                                                   If oWindow.LastOrdersGrid.SelectedInstrument IsNot Nothing AndAlso oWindow.LastOrdersGrid.SelectedInstrument.DispCode = DispCode Then
                                                                       oWindow.RefreshLastOrders()
                                                                   End If
                                                                   If oWindow.SelectedInstrument IsNot Nothing AndAlso oWindow.SelectedInstrument.DispCode = DispCode Then
                                                                       oWindow.RefreshPosHistory()
                                                                   End If
                                                               End If
                                                           Catch ex As Exception
                                                               WriteToErrorLog("***newOrd->OrderStatusChanged : " & ex.ToString())
                                                           End Try
                                                       End Sub, DispatcherPriority.Normal)
        End If
    End Sub

    ''' <summary>
    ''' Clears StillCheckingStatus before raising StatusCheckingStoped, so handlers already read
    ''' False.
    ''' </summary>
    Public Sub RaiseStatusCheckingStoped()
        StillCheckingStatus = False
        RaiseEvent StatusCheckingStoped()
    End Sub
    Public Delegate Sub StatusCheckingStopedHandler()
    Public Event StatusCheckingStoped As StatusCheckingStopedHandler

    ' Purpose : Send request to server for canceling order

    Public Function CancelOrder(ByVal lngOrdID As Long, ByVal strROID As String) As Integer
        ' Returns -2 for an unknown order, -3 unless the order is in RequestForCancellation, -12
        ' when its market is closed, -1 when the worker is busy, -27 on exceptions and 0 once the
        ' request has started. A *CNSLO(end)* reply is parsed by ParsCancelOrdr.
        Try
            'Purpose: Verify possibility to cancel the order
            Dim isNewOrder As Boolean = True

            ' Purpose: Verify data availability
            If oOrdrData Is Nothing Then
                oOrdrData = New clsOrdersData
            End If

            Dim oOrd As clsOrder
            oOrd = oOrdrData.GetOrdItem(lngOrdID)
            If oOrd Is Nothing Then
                Return -2
            End If

            ' Purpose: Valid order type should be Stp/Lmt
            If oOrd.OrdStatus <> OrdStatus.RequestForCancellation Then
                Return -3
            End If

            Dim oInstr As clsInstr = oInstData.getInstrByDCode(oOrd.strInstDispCode)
            ' isNewOrder stays True only when the instrument cannot be found, and in that case
            ' CM=1 is added to the request. A found instrument must have an open market.
            If oInstr IsNot Nothing Then
                If Not oInstr.IsMrktOpen Then
                    Return -12
                Else
                    isNewOrder = False
                End If
            End If

            ' The order's instrument code replaces strDCode, so DispCode and the executed-status
            ' refresh follow the cancelled order.
            strDCode = oOrd.strInstDispCode

            strURL = strURLServer & URL_CancelOrder & "?OID=" & lngOrdID & "&ReqID=" & strROID

            If isNewOrder Then
                strURL = strURL & "&CM=1"
            End If

            If Not worker.IsBusy Then
                worker.RunWorkerAsync()
                Return 0
            Else
                Return -1
            End If
        Catch ex As Exception
            WriteToErrorLog("*** CancelOrder unexpected error " & ex.Message)
            Return -27
        End Try
    End Function
    ''' <summary>
    ''' Same flow and return codes as CancelOrder, but against oGATOrdersData, with no market-open
    ''' check and no CM parameter.
    ''' </summary>
    Public Function CancelGATOrder(ByVal lngOrdID As Long, ByVal strROID As String) As Integer
        Try
            ' Purpose: Verify data availability
            If oGATOrdersData Is Nothing Then
                oGATOrdersData = New clsTimeOrdersData
            End If

            Dim oOrd As clsTimeOrders
            oOrd = oGATOrdersData.GetOrdItem(lngOrdID)
            If oOrd Is Nothing Then
                Return -2
            End If

            ' Purpose: Valid order type should be Stp/Lmt
            If oOrd.OrdStatus <> OrdStatus.RequestForCancellation Then
                Return -3
            End If

            strDCode = oOrd.strInstDispCode

            strURL = strURLServer & URL_CancelGATOrder & "?OID=" & lngOrdID & "&ReqID=" & strROID

            If Not worker.IsBusy Then
                worker.RunWorkerAsync()
                Return 0
            Else
                Return -1
            End If
        Catch ex As Exception
            WriteToErrorLog("*** CancelOrder unexpected error " & ex.Message)
            Return -27
        End Try
    End Function
    ''' <summary>
    ''' Entry point for a regular order. DispCode is set first because NewOrder's restriction checks
    ''' read it. Any result other than NoError shows a dialog, marks the order NotSent and removes
    ''' it from oNewOrdsData. For ZeroCount the dialog shows the count or stake message depending on
    ''' Company.SpreadBetting; otherwise it shows GetErrorDescr.
    ''' </summary>
    Public Sub AddNewOrder(ByVal strDCode As String, ByVal intBS As Integer, ByVal dblOrdQtty As Double, _
                         ByVal dblPr1 As Double, _
                         ByVal dblPr2 As Double, ByVal strOrdType As String, ByVal intValidity As Integer, ByVal isClickAndDeal As Boolean, ByVal strROID As String, ByVal intISH As Integer, ByVal intMSO As Integer, ByVal lngHPI As Long, Optional ByVal isCloseOrder As Boolean = False)

        DispCode = strDCode
        Dim intRes As DTError = NewOrder(strDCode, intBS, dblOrdQtty, dblPr1, dblPr2, strOrdType, intValidity, isClickAndDeal, strROID, intISH, intMSO, lngHPI, isCloseOrder)
        If intRes <> DTError.NoError Then
            Dim strErr As String
            If intRes = DTError.ZeroCount Then
                strErr = My.Resources.WrongCount
                If Company.SpreadBetting = True Then strErr = My.Resources.WrongStake
                DeltaFormsManager.ShowDialogWindow(strErr, My.Resources.NewOrder & " " & strDCode)
            Else
                DeltaFormsManager.ShowDialogWindow(GetErrorDescr(intRes), My.Resources.NewOrder & " " & strDCode)
            End If
            OrderStatus = OrdStatus.NotSent
            oNewOrdsData.RemoveOrderItem(Me)
        End If

        ' NotSent can also come from a declined confirmation inside NewOrder. In either case the
        ' position's close button is shown again.
        If OrderStatus = OrdStatus.NotSent Then
            Dim obj As clsPosition = oPosData.GetPosItem(strDCode)
            If obj IsNot Nothing Then
                obj.DontShowClosePosButton = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' GAT counterpart of AddNewOrder. It assigns the strDCode field directly, so no DispCode
    ''' change notification is raised, and it leaves the position's close button untouched.
    ''' </summary>
    Public Sub AddNewGATOrder(ByVal strDCode As String, ByVal intBS As Integer, ByVal dblOrdQtty As Double, _
                         ByVal dblPr1 As Double, _
                         ByVal dblPr2 As Double, ByVal strOrdType As String, ByVal intValidity As Integer, ByVal ExecDate As Date, ByVal strROID As String, ByVal intMSO As Integer)
        Me.strDCode = strDCode
        Dim intRes As DTError = NewGATOrder(strDCode, intBS, dblOrdQtty, dblPr1, dblPr2, strOrdType, intValidity, ExecDate, strROID, intMSO)
        If intRes <> DTError.NoError Then
            Dim strErr As String
            If intRes = DTError.ZeroCount Then
                strErr = My.Resources.WrongCount
                If Company.SpreadBetting = True Then strErr = My.Resources.WrongStake
                DeltaFormsManager.ShowDialogWindow(strErr, My.Resources.NewOrder & " " & strDCode)
            Else
                DeltaFormsManager.ShowDialogWindow(GetErrorDescr(intRes), My.Resources.NewOrder & " " & strDCode)
            End If
            OrderStatus = OrdStatus.NotSent
            oNewOrdsData.RemoveOrderItem(Me)
        End If
    End Sub

    Public Sub ReOrder()

        ' Requotes only a cancelled market order that already has a server id and a non-zero
        ' OrderReqPrice2. If the worker is busy, the call does nothing and reports nothing.
        If lngOrdID <> 0 And Me.OrderReqPrice2 <> 0 And OrderStatus = OrdStatus.Cancelled And OrderType = OrdType.Market Then
            strURL = strURLServer & URL_NewOrderRequote & "?OI=" & lngOrdID
            If Not worker.IsBusy Then
                worker.RunWorkerAsync()
            End If
        End If
    End Sub
#End Region

#Region "Implemet INotifyPropertyChanged"

    ''' <summary>
    ''' Backing field of IsGATOrder.
    ''' </summary>
    Private _isGATOrder As Boolean
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed, so a failing binding never
    ''' interrupts the setter or parser that raised the event.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Creates the requote window on the UI dispatcher and passes this instance as its
    ''' CurrentNewOrd.
    ''' </summary>
    Public Sub ShowNewPriceWindow()
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       Dim oWindow As New frmNewOrderReQuote
                                                       oWindow.CurrentNewOrd = Me
                                                       oWindow.Show()
                                                   End Sub
                                                    )
    End Sub
 
    ''' <summary>
    ''' Raises PropertyChanged on every set; RaiseStatusCheckingStoped uses this setter.
    ''' </summary>
    Public Property StillCheckingStatus() As Boolean
        Get
            Return _stillCheckingStatus
        End Get
        Set(ByVal Value As Boolean)
            _stillCheckingStatus = Value
            OnPropertyChanged("StillCheckingStatus")
        End Set
    End Property

    Public Property InstrumentId As Long
End Class
