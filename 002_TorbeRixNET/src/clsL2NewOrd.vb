' Places and cancels L2 orders for one request by sending HTTP GET requests on a BackgroundWorker
' and parsing the marker-framed replies. AddNewL2Order runs NewL2Order, which checks instrument,
' quantity, price and margin before it builds the URL. CancelOrder builds a cancel URL and starts
' the same worker, so an instance can have only one request in flight. DoWork picks a parser from
' the reply's 12-character prefix; the parser fills lngOrdID, strOrdTS and intStatus and returns a
' flag. worker_AsyncCompleted acts on that flag: a placed order is re-keyed in collNewL2Orders,
' and in both cases the turbo checker is started on the order-status URL, whose timeout removes
' the instance from oL2Data.L2NewOrdersRequests.
Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' One instance follows one order from request to final status; inside this class only the
''' intStatus setter raises PropertyChanged.
''' </summary>
Public Class clsL2NewOrd
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Positive sentinel that ParsNewL2Ordr returns on success; its failures are negative codes, so
    ''' worker_AsyncCompleted can tell the two apart. 7890 below plays the same role for a parsed
    ''' cancel.
    ''' </summary>
    Private FLG_NEW_L2_ORD_PARSED As Integer = 1234

    Private FLG_CANCEL_L2_ORD_PARSED As Integer = 7890
    ''' <summary>
    ''' Field positions in the '!'-separated new-order reply: order ID, timestamp, request ID.
    ''' </summary>
    Const NEW_L2_ORD_ORD_ID As Integer = 0
    Const NEW_L2_ORD_ORD_TS As Integer = 1
    Public strReqID As String = ""
    Const NEW_L2_ORD_REQ_ID As Integer = 2

    ''' <summary>
    ''' Positions in the '#'-separated status reply; only field 0 (order ID) and field 4 (status)
    ''' are read.
    ''' </summary>
    Const CHCK_L2_ORD_ID As Integer = 0
    Const CHCK_L2_ORD_ST As Integer = 4
    'Cancel new L2 order
    Const CNSL_L2_ORD_ID As Integer = 0
    Const CNSL_L2_ORD_TS As Integer = 1
    Const CNSL_L2_ORD_ST As Integer = 2
    ''' <summary>
    ''' Zero until a new-order or cancel reply is parsed; the "O" collection key, the status URL and
    ''' the timeout lookup all use it.
    ''' </summary>
    Public lngOrdID As Long = 0
    Private intStatus_loc As OrdStatus = OrdStatus.Requested
    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the value is unchanged, on
    ''' whichever thread makes the assignment.
    ''' </summary>
    Public Property intStatus As OrdStatus
        Get
            Return intStatus_loc
        End Get
        Set(ByVal value As OrdStatus)
            intStatus_loc = value
            OnPropertyChanged("intStatus")
        End Set
    End Property
    Private strOrdTS As String = ""
    Private strDCode As String = ""
    Private lngOrdSTP As Long
    ''' <summary>
    ''' NewL2Order or CancelOrder sets this just before starting the worker, and DoWork reads it, so
    ''' it must not change while a request runs.
    ''' </summary>
    Private strURL As String
    Private worker As New BackgroundWorker
    ''' <summary>
    ''' Built with ParsNewTurboCheckingL2Ordr as its callback; worker_AsyncCompleted sets its URL,
    ''' and for cancels its timings, before StartWork.
    ''' </summary>
    Private NewOrderTurboChecker As New clsTurboChecker(AddressOf ParsNewTurboCheckingL2Ordr)


    ''' <summary>
    ''' The handlers wired here send worker results to worker_AsyncCompleted and checker timeouts to
    ''' TurboChek_TurboCheckingTimeOut.
    ''' </summary>
    Public Sub New(ByVal strReqID_l As String, ByVal strDCode_l As String, ByVal lngOrdSTP_l As Long)

        strReqID = strReqID_l
        strDCode = strDCode_l
        lngOrdSTP = lngOrdSTP_l
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
        AddHandler NewOrderTurboChecker.TurboCheckingTimeOut, AddressOf TurboChek_TurboCheckingTimeOut
    End Sub

    ''' <summary>
    ''' Runs on a background thread. It makes one GET on strURL with the shared CookieContainer, so
    ''' the server sees the logged-in session. An unknown prefix leaves e.Result as Nothing, and an
    ''' exception stores its message string; worker_AsyncCompleted ignores both unless the text is
    ''' numeric.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim oRead As StreamReader = Nothing
        Dim oReq As HttpWebRequest
        Dim oResp As HttpWebResponse = Nothing
        Dim Data As String
        Dim strFilter As String = ""
        Try
            oReq = WebRequest.Create(strURL)
            oReq.CookieContainer = CookieContainer
            oResp = oReq.GetResponse
            oRead = New StreamReader(oResp.GetResponseStream)
            Data = oRead.ReadToEnd
            oResp.Close()
            oRead.Close()
            ' Left returns the whole string when Data is shorter than 12 characters, so a short
            ' reply simply matches no Case.
            strFilter = Left(Data, 12)
            Select Case strFilter
                Case "*L2NOR(end)*" 'New L2 order
                    e.Result = ParsNewL2Ordr(Data)
                Case "*CNSL2(end)*" 'Cancel L2 order

                    e.Result = ParsCancelL2Ordr(Data)
                Case "*CHECK(end)*"
                    e.Result = ParsNewTurboCheckingL2Ordr(Data)
            End Select

        Catch ex As Exception
            WriteToErrorLog("*** ClsNewOrd_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = ex.Message
        Finally
            If oRead IsNot Nothing Then oRead.Close()
            If oResp IsNot Nothing Then oResp.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Only the two flag values start follow-up work; error codes, the 0 from the status parser, a
    ''' message string or Nothing all fall through.
    ''' </summary>
    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Result IsNot Nothing AndAlso IsNumeric(e.Result.ToString()) Then
            If e.Result = FLG_NEW_L2_ORD_PARSED Then  'Order placed
                ' The entry keyed "R" + request ID is re-keyed to this instance under "O" + order ID,
                ' here on the UI thread.
                Try
                    If Not GetThisItem(collNewL2Orders, "R" & strReqID) Is Nothing Then
                        collNewL2Orders.Remove("R" & strReqID)
                    End If
                    collNewL2Orders.Add(Me, "O" & lngOrdID, Nothing, Nothing)
                Catch ex As Exception
                    WriteToErrorLog("*** worker_AsyncCompleted: An error occurred while the new order was being stored. Check a new order was placed.")
                    Exit Sub
                End Try
                ' The checker is started only once; if it is already running, it keeps the URL it
                ' has.
                If Not (NewOrderTurboChecker.isBusy) Then
                    NewOrderTurboChecker.URL = strURLServer & URL_L2GetOrd & "?OI=" & lngOrdID
                    NewOrderTurboChecker.StartWork()
                End If
            ElseIf e.Result = FLG_CANCEL_L2_ORD_PARSED Then
                If Not (NewOrderTurboChecker.isBusy) Then
                    ' A cancel starts the same polling with a timeout of 20000 and a start delay
                    ' of 1000. The new-order branch leaves these settings as the checker already
                    ' has them.
                    NewOrderTurboChecker.TurboCheckerTimeOut = 20000
                    NewOrderTurboChecker.TurboCheckerDelayStart = 1000
                    NewOrderTurboChecker.URL = strURLServer & URL_L2GetOrd & "?OI=" & lngOrdID
                    NewOrderTurboChecker.StartWork()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Undoes the Add in ParsCancelL2Ordr by removing the first entry in L2NewOrdersRequests that
    ''' has this order ID.
    ''' </summary>
    Private Sub TurboChek_TurboCheckingTimeOut()
        'Cancellation order timeout expired, remove order from the oL2Data.L2NewOrdersRequests collection

        Try
            For Each oL2Ord As clsL2NewOrd In oL2Data.L2NewOrdersRequests

                ' Exit For right after Remove stops enumerating a collection that has just
                ' changed.
                If oL2Ord.lngOrdID = lngOrdID Then
                    oL2Data.L2NewOrdersRequests.Remove(oL2Ord)
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteToErrorLog("clsL2NewOrd TurboChek_TurboCheckingTimeOut error, cannot remove object from L2CancelOrderRequests collection : " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Example: the reply "*L2NOR(end)*55!T!R9*endp*" loses its 12-character head and 6-character
    ''' tail, leaving "55!T!R9", so lngOrdID = 55, strOrdTS = "T" and strReqID = "R9". Returns -28
    ''' for a bad frame or the "*ERR:L*" body, -30 for a server "*ERROR*" body, -27 for too few
    ''' fields or a non-numeric ID, and otherwise the new-order flag.
    ''' </summary>
    Private Function ParsNewL2Ordr(ByVal strResponse As String) As Integer

        Dim aResp() As String
        Dim lngOrdID_l As Long = 0
        Dim strOrdTS_l As String = ""
        Dim strReqID_l As String = 0
        Dim oNewO_l As clsNewOrd

        Dim intRes As Integer

        ' Or evaluates all three tests; Left and Right accept strings shorter than their count, so
        ' a short reply reaches the Return instead of throwing.
        If Not (Left(strResponse, 12) = "*L2NOR(end)*") Or Not (Right(strResponse, 6) = "*endp*") Or strResponse = "*L2NOR(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsNewL2Ordr: Incorrect server data or session interrupted.")
            Return -28
        End If

        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)
        ' Mid from position 8 logs only the text after the 7-character "*ERROR*" marker.
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsNewL2Ordr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If


        aResp = strResponse.Split("!")
        Try
            ' CLng throws on a non-numeric ID, and indexing throws when fewer than three fields
            ' arrive. Both land in the Catch and return -27 before any instance field is touched.
            lngOrdID_l = CLng(aResp(NEW_L2_ORD_ORD_ID))
            strOrdTS_l = aResp(NEW_L2_ORD_ORD_TS)
            strReqID_l = aResp(NEW_L2_ORD_REQ_ID)


            lngOrdID = lngOrdID_l
            strOrdTS = strOrdTS_l
            ' Must be set before worker_AsyncCompleted re-keys the entry, which builds its key from strReqID.
            strReqID = strReqID_l
            intStatus = OrdStatus.Requested
            strDCode = ""
            ' This runs inside DoWork, so the PropertyChanged event happens on a background thread.
            ' The collection is re-keyed in worker_AsyncCompleted.
            intRes = FLG_NEW_L2_ORD_PARSED
        Catch ex As Exception
            WriteToErrorLog("*** ParsNewL2Ordr: An error occurred while data was being parsed " & strResponse & ".Check a new order was placed.")
            intRes = -27
        End Try
        Return intRes

    End Function

    ''' <summary>
    ''' Parses a status reply framed by "*CHECK(end)*" and "*endp*" with '#'-separated fields; for
    ''' example, the body "55#a#b#c#2" gives order ID 55 and status 2. Returns 0 on success, -27 on
    ''' an empty body or parse failure, and -28 and -30 as ParsNewL2Ordr does.
    ''' </summary>
    Private Function ParsNewTurboCheckingL2Ordr(ByVal strResponse As String) As Integer

        Dim aResp() As String
        Dim lngOrdID_l As Long = 0
        Dim intStatus_l As Integer = 0
        If Not (Left(strResponse, 12) = "*CHECK(end)*") Or Not (Right(strResponse, 6) = "*endp*") Or strResponse = "*CHECK(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsNewTurboCheckingL2Ordr: Incorrect server data or session interrupted.")
            Return -28
        End If

        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)
        If Len(strResponse) = 0 Then
            WriteToErrorLog("*** ParsNewTurboCheckingL2Ordr: No data from DS server.")
            Return -27
        End If
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsNewTurboCheckingL2Ordr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If

        aResp = strResponse.Split("#")

        Try
            lngOrdID_l = CLng(aResp(CHCK_L2_ORD_ID))
            ' Assigning the string to an Integer converts it implicitly, so a non-numeric status,
            ' or fewer than five fields, throws into the Catch.
            intStatus_l = aResp(CHCK_L2_ORD_ST)

            ' Confirmed, Executed and Cancelled each show a message box; NoQuotes and any other
            ' value pass silently. Every parsed value is stored in intStatus below.
            If intStatus_l = OrdStatus.Confirmed Then
                MsgBox("TurboChecking report: OrdID " & lngOrdID_l & " confirmed.")
                'Accept Confirm
            ElseIf intStatus_l = OrdStatus.Executed Then
                MsgBox("TurboChecking report: OrdID " & lngOrdID_l & " executed.")
                'Accept Confirm

            ElseIf intStatus_l = OrdStatus.Cancelled Then
                MsgBox("TurboChecking report: OrdID " & lngOrdID_l & " cancelled.")
                'Accept Cancel
            ElseIf intStatus_l = OrdStatus.NoQuotes Then
                'Accept Cancel
            End If
            intStatus = intStatus_l

        Catch ex As Exception
            WriteToErrorLog("*** ParsNewTurboCheckingL2Ordr: An error occurred while data was being parsed " & strResponse & ".")
            Return -27
        End Try

        Return 0

    End Function


    ''' <summary>
    ''' Checks and sends a new L2 order. A return of 0 only means the worker has started; the
    ''' server's answer comes later through worker_AsyncCompleted. A negative return names the first
    ''' failed check, and a DTError from the margin lookup is returned unchanged.
    ''' </summary>
    Private Function NewL2Order(ByVal strDCode As String, ByVal intBS As Integer, ByVal lngOrdQtty As Long, ByVal dblPr1 As Double, ByVal strOrdType As String, ByVal lngOrdSTP_l As Long, ByVal strROID As String) As Integer
        Dim oTIc As clsInstr
        Dim intValidity As Integer = 2
        Dim intRes As Integer
        Dim oErr As Integer
        Dim dblPnt As Double = 0.0
        Dim dblReqFM As Double
        Dim dblTotFM As Double
        Dim TError As DTError = DTError.NoError
        Dim dblMinQtty As Long = 0
        Dim dblMultOf As Long = 0
        Dim dblReqQttyInBaseLot As Long = 0
        Dim dblLMMult As Double = 0
        Dim dblCollatRt As Double = 1
        Dim strPage As String = "asp/NewOrder.asp?"
        ' Any runtime error, including CDbl on a non-numeric strOrdType, jumps to Catch_, where it
        ' is logged and -27 is returned.
        On Error GoTo Catch_
        If oL2Data Is Nothing Then
            Return -15
        End If

        oTIc = oInstData.getInstrByDCode(strDCode)

        ' The order of these checks decides which code the caller sees: missing instrument -1,
        ' kind other than 2 or 4 -16, client without L2 rights -17, closed market -12.
        If oTIc Is Nothing Then
            Return -1
        ElseIf Not ((oTIc.intKind = 2 Or oTIc.intKind = 4)) Then
            Return -16
        ElseIf oClnPrms.ClnAllowL2Trade = 0 Then
            Return -17
        ElseIf Not oTIc.IsMrktOpen Then
            Return -12
        End If


        ' Both of these blocks always run, because any other kind has already returned -16. The
        ' quantity is scaled by one lot over BASE_LOT and rounded; for example, if one lot were
        ' 1000 and BASE_LOT 100, then 3 becomes 30, and a result that rounds to 0 returns -6.
        If oTIc.intKind = 2 Or oTIc.intKind = 4 Then
            lngOrdQtty = Math.Round((lngOrdQtty * oClnPrms.lngOneLot) / BASE_LOT)
            dblCollatRt = BASE_LOT
        End If
        If lngOrdQtty = 0 Then
            Return -6 'Incorrect quantity
        End If


        dblReqQttyInBaseLot = lngOrdQtty

        ' Converts the quantity to base units for the LP minimum checks and sets dblCollatRt to
        ' one lot, replacing the BASE_LOT set above, for the margin call.
        If oTIc.intKind = 2 Or oTIc.intKind = 4 Then
            dblReqQttyInBaseLot = dblReqQttyInBaseLot * oClnPrms.lngOneLot
            dblCollatRt = oClnPrms.lngOneLot
        End If



        ' Market orders (type 1) take their price from the L2 book for their side and are sent
        ' with validity 1; other types keep the caller's price and validity 2.
        If CDbl(strOrdType) = 1 Then 'Market order
            dblPr1 = oL2Data.GetMrktPrx(intBS, oTIc.lngInstrID, lngOrdSTP_l, 1, 1) 'Must be turbo check
            intValidity = 1
        End If

        ' With no usable price, a market order with STP above 1 checks the opposite side of the L2
        ' book. If that side has a price, the order falls back to the general price table, asking
        ' "S" for a buy and "B" for a sell, and returns -18 if that also has no price. STP of 1 or
        ' less gives -19, and a non-market order gives -20.
        If dblPr1 <= 0 Then
            If CDbl(strOrdType) = 1 Then
                If lngOrdSTP_l > 1 Then
                    dblPr1 = oL2Data.GetMrktPrx(intBS * -1, oTIc.lngInstrID, lngOrdSTP_l, 1, 0)
                    If (dblPr1 > 0) Then

                        dblPr1 = 0
                        'Check in regular Prices table (All LPs price)
                        If intBS = 1 Then
                            dblPr1 = calc.GetMrktPrxByIsntrID(oTIc.lngInstrID, "S", TError)

                        Else
                            dblPr1 = calc.GetMrktPrxByIsntrID(oTIc.lngInstrID, "B", TError)
                        End If

                        If (dblPr1 <= 0) Then
                            MsgBox("No available LP offers, no quotes. The current market order can not be placed.", MsgBoxStyle.Exclamation, "")
                            Return -18
                        End If

                    End If

                Else
                    'No offers to be placed the current market order 
                    MsgBox("No available offers to be placed the current market order.", MsgBoxStyle.Exclamation, "")
                    Return -19

                End If
            Else
                'No any base price according which we can palce a limit order
                MsgBox("No any base price according which we can palce a limit order. Try again!", MsgBoxStyle.Exclamation, "")
                Return -20
            End If

        End If

        If dblPr1 = 0 Then
            Return -11
        End If


        ' Limit orders (type 2) must sit at least one spread away from the original quote. For
        ' example, with a bid of 1.2000 and a spread of 0.0005, a buy at 1.1996 is above 1.1995
        ' and returns -22.
        If CDbl(strOrdType) = 2 AndAlso ((intBS = 1 And dblPr1 > oTIc.dblBidOrig - oTIc.dblSpread) Or (intBS = -1 And dblPr1 < oTIc.dblAskOrig + oTIc.dblSpread)) Then
            Return -22
        End If

        ' For market orders sent to an STP above 1, when the client allows it, the base-unit
        ' quantity must reach the GetMinLPQtty result and be a multiple of the second result. For
        ' example, 12000 against 5000 passes the minimum but leaves a remainder of 2000, giving
        ' -24. A multiple of zero skips the remainder test.
        If CDbl(strOrdType) = 1 And oClnPrms.clnAllowL2STPTrade = 1 And lngOrdSTP_l > 1 Then
            dblMinQtty = oL2Data.GetMinLPQtty(lngOrdSTP_l, oTIc.lngInstrID)
            If dblReqQttyInBaseLot < dblMinQtty Then
                Return -23
            End If
            dblMultOf = oL2Data.GetMinLPQtty(lngOrdSTP_l, oTIc.lngInstrID)
            If dblMultOf <> 0 Then
                If dblReqQttyInBaseLot Mod dblMultOf <> 0 Then
                    Return -24
                End If
            End If

        End If
        'End Check by extended qtty

        dblTotFM = calc.GetTotalFM(TError)

        If TError <> DTError.NoError Then
            Return TError
        End If

        ' The signed exposure (side times quantity times dblCollatRt) sets the required margin.
        ' The order is refused with -14 only when a positive requirement exceeds the total free
        ' margin.
        dblReqFM = calc.GetOrderMargin(intBS * lngOrdQtty * dblCollatRt, dblLMMult, oTIc, TError, 0, True, False)


        If dblReqFM > 0 And dblTotFM < dblReqFM Then
            Return -14
        End If
        ' The query string carries price, quantity, instrument code, type, validity, side, STP and
        ' the caller's request ID as ReqID.
        strURL = strURLServer & URL_L2NewOrd & "?Pr=" & dblPr1 & "&C=" & lngOrdQtty & "&I=" & strDCode & "&T=" & strOrdType
        strURL = strURL & "&V=" & intValidity & "&BS=" & intBS & "&STP=" & lngOrdSTP_l & "&ReqID=" & strROID


        ' A busy worker means another request of this instance is still in flight, so nothing is
        ' sent and -13 is returned.
        If Not (worker.IsBusy) Then
            worker.RunWorkerAsync()
            Return 0
        Else
            Return -13
        End If

Catch_:
        If Err.Number Then
            WriteToErrorLog("*** NewL2Order: Unexpected error: " & Err.Number & " " & Err.Description & ".")
            Err.Clear()
            Return -27
        End If


        Return oErr

    End Function

    ''' <summary>
    ''' Parses a cancel reply such as "*CNSL2(end)*55!T!3*endp*" into order ID 55, timestamp "T" and
    ''' status 3, then adds this instance to L2NewOrdersRequests so the timeout handler can find it.
    ''' Failures return DTError values; success returns the cancel flag.
    ''' </summary>
    Public Function ParsCancelL2Ordr(ByVal strResponse As String) As DTError

        Dim aResp() As String
        Dim lngOrdID_l As Long = 0
        Dim intStatus_l As OrdStatus
        Dim strOrdTS_l As String = ""

        If Not (Left(strResponse, 12) = "*CNSL2(end)*") Or Not (Right(strResponse, 6) = "*endp*") Or strResponse = "*CNSL2(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsCancelL2Ordr: Incorrect server data or session interrupted.")
            Return DTError.SessionInterrupted
        End If

        strResponse = Right(strResponse, strResponse.Length - 12)
        strResponse = Left(strResponse, strResponse.Length - 6)
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsCancelL2Ordr: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return DTError.SystemError
        End If


        aResp = strResponse.Split("!")
        Try
            lngOrdID_l = CLng(aResp(CNSL_L2_ORD_ID))
            strOrdTS_l = aResp(CNSL_L2_ORD_TS)
            ' The status goes through CLng into the OrdStatus variable, so a non-numeric field
            ' throws into the Catch.
            intStatus_l = CLng(aResp(CNSL_L2_ORD_ST))

            lngOrdID = lngOrdID_l
            strOrdTS = strOrdTS_l
            intStatus = intStatus_l

            ' Reached only after all three fields have been parsed, so a failed parse never adds
            ' the instance.
            oL2Data.L2NewOrdersRequests.Add(Me) ' Check in turbo checker

        Catch ex As Exception
            WriteToErrorLog("*** ParsCancelL2Ordr: An error occurred while data was being parsed " & strResponse & ".")
            Return DTError.UnexpectedError
        End Try

        Return FLG_CANCEL_L2_ORD_PARSED

    End Function

    ''' <summary>
    ''' The lngOrdID parameter hides the field, so the URL carries the caller's ID; the field is
    ''' filled only when the cancel reply is parsed. Returns 0 once the worker starts and -13 when
    ''' it is busy.
    ''' </summary>
    Public Function CancelOrder(ByVal lngOrdID As Long, ByVal strROID As String) As Integer
        Try
            strURL = strURLServer & URL_CancelL2Order & "?OID=" & lngOrdID & "&ReqID=" & strROID

            If Not (worker.IsBusy) Then
                worker.RunWorkerAsync()
                Return 0
            Else
                Return -13
            End If
        Catch ex As Exception
            WriteToErrorLog("*** CancelOrder unexpected error " & ex.Message)
            Return -27
        End Try

    End Function


    ''' <summary>
    ''' Entry point for placing an order; it always shows the result code and its description in a
    ''' dialog, including 0 for a started request. On a negative code, the pending "R"+strROID entry
    ''' is removed from collNewL2Orders. On 0 the entry stays, for worker_AsyncCompleted to re-key.
    ''' </summary>
    Public Sub AddNewL2Order(ByVal strDCode As String, ByVal intBS As Integer, ByVal lngOrdQtty As Long, ByVal dblPr1 As Double, ByVal strOrdType As String, ByVal strROID As String, ByVal lngOrdSTP As Long)
        Me.strDCode = strDCode
        Dim oNewOrder As clsL2NewOrd
        Dim intRes As Integer
        intRes = NewL2Order(strDCode, intBS, lngOrdQtty, dblPr1, strOrdType, lngOrdSTP, strROID)
        DeltaFormsManager.ShowDialogWindow(intRes & ": " & GetErrorDescr(intRes), "", 0, False, "", MessageTypeEnum.Info)
        If intRes < 0 Then

            oNewOrder = GetThisItem(collNewL2Orders, "R" & strROID)
            If Not oNewOrder Is Nothing Then
                collNewL2Orders.Remove("R" & strROID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies a status supplied by the caller, after showing the old and new numeric status; the
    ''' assignment raises PropertyChanged.
    ''' </summary>
    Public Sub OrdStatusChanged(ByVal intOrdStatis_l As Integer)
        MsgBox("BES report: Order ID " & lngOrdID & " has new status " & CInt(intStatus) & "--> " & intOrdStatis_l & ".")
        intStatus = intOrdStatis_l
    End Sub

    ''' <summary>
    ''' Any exception thrown by a PropertyChanged handler is swallowed, so a failing listener cannot
    ''' break the parse or status update that triggered it.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)

        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets the owner stop status polling before the checker's own timeout fires.
    ''' </summary>
    Public Sub StopTurboChecker()
        NewOrderTurboChecker.StopWork()
    End Sub

    Public Event PropertyChanged(someObject As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
