' Keeps the client's Level 2 state: per-instrument buy and sell offer lists, the user's L2 orders,
' tracked new-order requests, fee tables and per-LP quantity limits. Requests go out through
' ExecuteRequest, which starts the BackgroundWorker for a channel. WorkerL2_DoWork fetches the URL
' with the shared cookie container and picks a parser from the response's first 12 characters.
' Parsers split the text on fixed separators and upsert objects in keyed Collections, so repeated
' data updates existing entries rather than duplicating them. LoadL2Params must run before
' GetMinLPQtty, GetDivisibleLPQtty or LoadLP2Combo can find anything, and ParsL2 must have filled
' collL2 before the offer queries return data.
Imports System.ComponentModel
Imports System.Web
Imports System.Net
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports TorbeRix.NET.Classes
Imports System.Windows.Controls


Public Class clsL2Data
    ''' <summary>
    ''' Field positions inside one "#"-separated L2 offer record read by ParsL2; position 1 is not
    ''' read.
    ''' </summary>
    Private Const ORD_INSTR_ID As Integer = 0
    Private Const ORD_BUY_SELL As Integer = 9
    Private Const ORD_COUNT As Integer = 2
    Private Const ORD_PRX_REQ1 As Integer = 3
    Private Const ORD_DATE As Integer = 4
    Private Const ORD_ID As Integer = 5
    Private Const L2_CMD As Integer = 6
    Private Const ORD_ACC_ID As Integer = 7
    Private Const ORD_STP As Integer = 8

    ''' <summary>
    ''' Field positions inside one "#"-separated record of the instrument spread response.
    ''' </summary>
    Private Const L2DS_INST_ID As Integer = 0
    Private Const L2DS_COUNT_B As Integer = 1
    Private Const L2DS_COUNT_S As Integer = 2
    Private Const L2DS_SPREAD As Integer = 3

    Private Const CHK_L2_ORD_STATUS_ID As Integer = 0
    Private Const CHK_L2_ORD_STATUS_ST As Integer = 1
    Private Const CHK_L2_ORD_STATUS_EXEC_PRICE As Integer = 2


    ''' <summary>
    ''' Field positions in an "="-separated instrument-specific LP record, taken from the first "#"
    ''' section of the LP params string.
    ''' </summary>
    Private Const CL2ILPP_CLN_ID As Integer = 0
    Private Const CL2ILPP_MIN_QTTY As Integer = 1
    Private Const CL2ILPP_DIVIS_QTTY As Integer = 2
    Private Const CL2ILPP_MAX_QTTY As Integer = 3
    Private Const CL2ILPP_INSTR_ID As Integer = 4

    ''' <summary>
    ''' Field positions in an "="-separated LP-wide record, taken from the second "#" section of the
    ''' LP params string.
    ''' </summary>
    Private Const CL2LPP_CLN_ID As Integer = 0
    Private Const CL2LPP_LONG_NAME As Integer = 1
    Private Const CL2LPP_SHORT_NAME As Integer = 2
    Private Const CL2LPP_ORD_MIN_QTTY As Integer = 3
    Private Const CL2LPP_ORD_DIVIS_QTTY As Integer = 4
    Private Const CL2LPP_ORD_MAX_QTTY As Integer = 5

    ''' <summary>
    ''' Field positions in one "*"-separated order record. L2ORD_LEFTCOUNT, L2ORD_VALIDITY,
    ''' L2ORD_RUN_PRICE and L2INSTR_CURRENCY_ID also serve as the lengths and offsets 12, 10, 13 and
    ''' 18 when response headers are stripped.
    ''' </summary>
    Private Const L2ORD_ID As Integer = 0
    Private Const L2ORD_CLN_ID As Integer = 1
    Private Const L2ORD_DATE As Integer = 2
    Private Const L2ORD_PLACE_DATE As Integer = 3
    Private Const L2ORD_STATUS As Integer = 4
    Private Const L2ORD_INSTR_ID As Integer = 5
    Private Const L2INSTR_CODE As Integer = 6
    Private Const L2ORD_COUNT As Integer = 7
    Private Const L2ORD_PRICE As Integer = 8
    Private Const L2ORD_BUY_SELL As Integer = 9
    Private Const L2ORD_VALIDITY As Integer = 10
    Private Const L2ORD_PRICE_REQ1 As Integer = 11
    Private Const L2ORD_LEFTCOUNT As Integer = 12
    Private Const L2ORD_RUN_PRICE As Integer = 13
    Private Const L2ORD_TYPE As Integer = 14
    Private Const L2ORD_NOTE_TYPE As Integer = 15
    Private Const L2INST_DISP_CODE As Integer = 16
    Private Const L2INST_KIND As Integer = 17
    Private Const L2INSTR_CURRENCY_ID As Integer = 18
    Private Const L2INST_NAME As Integer = 19
    Private Const L2INST_ROUND As Integer = 20
    Private Const L2ORD_TS As Integer = 21
    Private Const L2ORD_STP As Integer = 22
    Private Const L2ORD_TAX As Integer = 23

    Public strReqID As String = ""

    ''' <summary>
    ''' Re-entry guard for ParsL2. It is 1 while a parse runs, and a second call then returns 0 at
    ''' once without applying its data.
    ''' </summary>
    Private flgInParsL2 As Integer = 0
    ''' <summary>
    ''' URL of an add-instruments request that could not start because its worker was busy.
    ''' WorkerL2_AsyncCompleted resends it and clears it once the request is accepted.
    ''' </summary>
    Private strPendingARInstrReq As String = ""

    ''' <summary>
    ''' clsL2Offers of the subscribed instruments, keyed by the instrument ID as text; ParsL2 adds
    ''' entries and RemoveL2Instr removes them.
    ''' </summary>
    Private collL2 As Collection = New Collection
    ''' <summary>
    ''' clsL2Fee entries keyed "T&lt;fee type&gt;*Q&lt;max quantity&gt;".
    ''' </summary>
    Private collL2Fees As Collection = New Collection
    ''' <summary>
    ''' Instrument-specific LP limits keyed "P&lt;LP client ID&gt;*I&lt;instrument ID&gt;"; the LP
    ''' quantity getters check these first.
    ''' </summary>
    Private collL2InstrLPParams As Collection = New Collection
    ''' <summary>
    ''' LP-wide limits keyed "P&lt;LP client ID&gt;", the fallback when no instrument-specific entry
    ''' exists.
    ''' </summary>
    Private collL2LPParams As Collection = New Collection
    Private collL2InstBigBidAsk As Collection = New Collection
    ''' <summary>
    ''' The user's L2 orders, merged by order ID in ParsGetL2Ordr.
    ''' </summary>
    Private L2OrdersCollection As New ObservableCollectionEx(Of clsL2Orders)
    ''' <summary>
    ''' Requests still being tracked; an entry leaves once a final status arrives through
    ''' ParsCheckL2OrdrStatus or UpdateNewOrderStatus.
    ''' </summary>
    Private _L2NewOrdersRequests As New ObservableCollectionEx(Of clsL2NewOrd)
    Public Property L2NewOrdersRequests() As ObservableCollectionEx(Of clsL2NewOrd)
        Get
            Return _L2NewOrdersRequests
        End Get
        Set(value As ObservableCollectionEx(Of clsL2NewOrd))
            _L2NewOrdersRequests = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the counts and spread read per instrument from the spread response.
    ''' </summary>
    Private Class clsL2InstrBigBidAsk
        Public lngInstrID As Long = 0
        Public lngDSCountB As Long = 0
        Public lngDSCountS As Long = 0
        Public dblDSSpread As Double = 0D
    End Class
    ''' <summary>
    ''' Argument handed to RunWorkerAsync; WorkerL2_DoWork reads only strURL, and it does so
    ''' late-bound.
    ''' </summary>
    Private Class clsReq
        Public intChannel As Integer
        Public strURL As String
    End Class

    ''' <summary>
    ''' Five worker slots indexed by channel number. New fills only the AR_INSTR and GETL2ORD slots,
    ''' so a request on any other channel fails with ERR_INTERNAL.
    ''' </summary>
    Private arrWorkerL2(4) As BackgroundWorker

    ''' <summary>
    ''' Set by UpdateL2Orders when the order list must be rebuilt; ParsGetL2Ordr empties the list on
    ''' the next response and then resets the flag.
    ''' </summary>
    Private flgClearCollection As Boolean
    ''' <summary>
    ''' Filter of the last order request that was parsed. UpdateL2Orders compares a new filter with
    ''' it to choose between a full reload and an incremental TS= request.
    ''' </summary>
    Private LastAspReq As String = ""
    Public ordFilterParams As String = ""
    Public curPage As Integer = 1
    Public prePages As Integer = 0
    Public strPages As String = ""
    ''' <summary>
    ''' Set to 1 by every ExecuteRequest call and reset to 0 only on its error path.
    ''' </summary>
    Public flgStopL2Feed As Integer = 0
    ''' <summary>
    ''' Feed cursor and column count from the last ParsL2 content update; an (INITLEVEL1) message
    ''' resets them to "" and 0.
    ''' </summary>
    Public strL2LastTS As String = ""
    Public intL2LastColumnCnt As Integer = -1

    ''' <summary>
    ''' Fetches the URL synchronously on the worker thread and reads the whole body. It then
    ''' dispatches on the 12-character header, and the parser's return code becomes e.Result.
    ''' </summary>
    Private Sub WorkerL2_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        '    Describes the work to do when the thread is started.
        Dim L2DataRdr As IO.StreamReader
        Dim L2DataRequest As HttpWebRequest
        Dim L2DataResponse As HttpWebResponse
        Dim L2DataResponse_string As String
        Dim firstLine As String
        Dim L2DataResult As Integer

        Try
            L2DataRequest = WebRequest.Create(Globals.strURLServer & e.Argument.strURL)
            L2DataRequest.CookieContainer = Globals.CookieContainer
            L2DataResponse = L2DataRequest.GetResponse
            Using L2DataResponse
                L2DataRdr = New System.IO.StreamReader(L2DataResponse.GetResponseStream)
                Using L2DataRdr
                    L2DataResponse_string = L2DataRdr.ReadToEnd
                End Using
            End Using
            ' L2ORD_LEFTCOUNT is 12 here, the length of every header such as "*L2GOR(end)*"; a
            ' response with any other header leaves e.Result unset.
            firstLine = Strings.Left(L2DataResponse_string, L2ORD_LEFTCOUNT)
            Select Case firstLine

                Case "*L2AR_(end)*"
                    L2DataResult = ParsAddRemL2Instr(L2DataResponse_string)
                    e.Result = L2DataResult

                Case "*L2GOR(end)*"
                    L2DataResult = ParsGetL2Ordr(L2DataResponse_string)
                    e.Result = L2DataResult


                Case "*L2ISP(end)*"
                    L2DataResult = ParsL2InstrSpread(L2DataResponse_string)
                    e.Result = L2DataResult

                Case "*L2CNS(end)*"
                    L2DataResult = ParsL2CancelL2Ordr(L2DataResponse_string)
                    e.Result = L2DataResult

                Case "*L2UOR(end)*"
                    L2DataResult = ParsUpdateL2Offer(L2DataResponse_string)
                    e.Result = L2DataResult

            End Select

        Catch ex As Exception
            ' On failure e.Result holds the exception text rather than a number, so anything
            ' reading Result can get either type.
            WriteToErrorLog("*** clsL2Data_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = ex.Message
            ' Dont throw ex 
        End Try
    End Sub

    ' This method is called when the background  
    ' thread signals that it has completed. 
    ' Any exceptions during processing are captured  
    ' in the RunWorkerCompletedEventArgs object.  
    Private Sub WorkerL2_AsyncCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim intResult As Integer = 0
        ' The pending URL is cleared only when ExecuteRequest returns 0; otherwise it waits for
        ' the next completion of either worker.
        If strPendingARInstrReq <> "" Then
            If oL2Data.ExecuteRequest(strPendingARInstrReq, ENUM_CHANNEL.ENUM_CHANNEL_AR_INSTR) = 0 Then strPendingARInstrReq = ""
        End If
        If intResult > 0 Then

        End If
    End Sub

    ''' <summary>
    ''' Takes "*"-separated instrument IDs and, for each known instrument, clears its L2 flag and
    ''' offers link and drops its collL2 entry. The first ID that is not numeric or has no collL2
    ''' key jumps to hErr, leaving later IDs unprocessed and returning ERR_INTERNAL.
    ''' </summary>
    Private Function RemoveL2Instr(strInstrList) As Integer
        Dim arrInstrIDs() As String
        Dim i As Integer = 0
        Dim lngInstrID As Long = 0
        Dim objInstr As clsInstr

        On Error GoTo hErr


        arrInstrIDs = strInstrList.Split("*")
        For i = 0 To UBound(arrInstrIDs)
            lngInstrID = arrInstrIDs(i)
            objInstr = calc.getInstrByInstrID(lngInstrID)
            ' IDs unknown to the instrument catalogue are skipped, and any collL2 entry they have
            ' is kept.
            If Not objInstr Is Nothing Then
                objInstr.intIsL2 = 0
                objInstr.oL2Offers = Nothing
                collL2.Remove(CStr(lngInstrID))
            End If
        Next

        RemoveL2Instr = 0
        Exit Function
hErr:
        WriteToErrorLog("*** RemoveL2Instr: Unexpected error # " & Err.Number & " " & Err.Description & ".")
        Err.Clear()
        RemoveL2Instr = ERR_INTERNAL
    End Function

    ''' <summary>
    ''' Expects two "#" sections of "*"-separated "maxQty=coeff" pairs: the first section gets fee
    ''' type ENUM_L2FEE_TRADING and the second ENUM_L2FEE_COMMIS. Returns "" or an error text, and
    ''' entries stored before a failure stay. Example: "1000=0.5" in the first section fills key "T"
    ''' &amp; trading type &amp; "*Q1000" with max 1000 and coefficient 0.5.
    ''' </summary>
    Private Function ParsL2Fees(strResponse As String) As String
        Dim arrL2Fees() As String
        Dim arrL2Fee() As String
        Dim arrFeeDetails() As String
        Dim objL2Fee As clsL2Fee
        Dim i As Integer
        Dim s As String
        Dim f As String

        On Error GoTo hErr
        arrL2Fees = strResponse.Split("#")
        ' UBound 1 means exactly two sections; zero or three "#" separators return the error text
        ' without touching the collection.
        If UBound(arrL2Fees) <> 1 Then Return "ParsL2Fees: L2 Fees are not loaded(1)!"

        i = ENUM_L2FEE.ENUM_L2FEE_TRADING                           ' Skip "NEW FEES" indentifier

        For Each s In arrL2Fees
            For Each f In s.Split("*")
                arrFeeDetails = f.Split("=")
                If UBound(arrFeeDetails) <> 1 Then Return "L2 Fees are not loaded(2)!"

                ' Looking the key up before adding keeps one entry per type and maximum quantity,
                ' so reloading the fees updates values in place.
                objL2Fee = GetThisItem(collL2Fees, "T" & i & "*" & "Q" & arrFeeDetails(0))
                If objL2Fee Is Nothing Then
                    objL2Fee = New clsL2Fee
                    collL2Fees.Add(objL2Fee, Key:="T" & i & "*" & "Q" & arrFeeDetails(0))
                End If
                objL2Fee.intL2FeeType = i
                objL2Fee.dblL2FeeMaxQtty = calc.Srv2LocDbl(arrFeeDetails(0))
                objL2Fee.dblL2FeeCoeff = calc.Srv2LocDbl(arrFeeDetails(1))
            Next
            i = ENUM_L2FEE.ENUM_L2FEE_COMMIS                                ' Skip "OLD FEES" indentifier
        Next

        Return ""

hErr:
        ParsL2Fees = "ParsL2Fees: L2-LP params are not loaded(2)!"
        Err.Clear()
    End Function
    ''' <summary>
    ''' Fills both LP collections from two "#" sections. Example: "5=100=10=1000=42" in the first
    ''' section gives key "P5*I42" with min 100, divisible 10 and max 1000, and
    ''' "5=Long=Short=50=5=500" in the second gives key "P5".
    ''' </summary>
    Private Function ParsL2LPParams(strResponse As String) As String
        Dim arrL2Params() As String
        Dim arrL2InstrParams() As String
        Dim arrL2LPParams() As String
        Dim objL2InstrLPParams As clsL2InstrLPParams
        Dim objL2LPParams As clsL2LPParams
        Dim s As String

        On Error GoTo hErr
        arrL2Params = strResponse.Split("#")
        If UBound(arrL2Params) <> 1 Then Return "ParsL2LPParams: L2-LP params are not loaded(1)!"

        ' L2 Instrument LP params
        For Each s In arrL2Params(0).Split("*")
            ' A record with too few fields or non-numeric quantities raises an error, and hErr
            ' returns the "(2)" message.
            arrL2InstrParams = s.Split("=")

            objL2InstrLPParams = GetThisItem(collL2InstrLPParams, "P" & arrL2InstrParams(CL2ILPP_CLN_ID) & "*" & "I" & arrL2InstrParams(CL2ILPP_INSTR_ID))
            If objL2InstrLPParams Is Nothing Then
                objL2InstrLPParams = New clsL2InstrLPParams
                collL2InstrLPParams.Add(objL2InstrLPParams, Key:="P" & arrL2InstrParams(CL2ILPP_CLN_ID) & "*" & "I" & arrL2InstrParams(CL2ILPP_INSTR_ID))
            End If
            objL2InstrLPParams.lngLP_ClnID = arrL2InstrParams(CL2ILPP_CLN_ID)
            objL2InstrLPParams.lngStpMinQty = arrL2InstrParams(CL2ILPP_MIN_QTTY)
            objL2InstrLPParams.lngStpDivisQty = arrL2InstrParams(CL2ILPP_DIVIS_QTTY)
            objL2InstrLPParams.lngStpMaxQty = arrL2InstrParams(CL2ILPP_MAX_QTTY)
            objL2InstrLPParams.lngStpInstID = arrL2InstrParams(CL2ILPP_INSTR_ID)
        Next

        ' L2 LP params
        For Each s In arrL2Params(1).Split("*")
            arrL2LPParams = s.Split("=")

            objL2LPParams = GetThisItem(collL2LPParams, "P" & arrL2LPParams(CL2LPP_CLN_ID))
            If objL2LPParams Is Nothing Then
                objL2LPParams = New clsL2LPParams()
                collL2LPParams.Add(objL2LPParams, Key:="P" & arrL2LPParams(CL2LPP_CLN_ID))
            End If
            objL2LPParams.lngLP_ClnID = arrL2LPParams(CL2LPP_CLN_ID)
            objL2LPParams.strLP_LongName = arrL2LPParams(CL2LPP_LONG_NAME)
            objL2LPParams.strLP_ShortName = arrL2LPParams(CL2LPP_SHORT_NAME)
            objL2LPParams.lngLP_OrderMinQty = arrL2LPParams(CL2LPP_ORD_MIN_QTTY)
            objL2LPParams.lngLP_DivisQty = arrL2LPParams(CL2LPP_ORD_DIVIS_QTTY)
            objL2LPParams.lngLP_OrderMaxQty = arrL2LPParams(CL2LPP_ORD_MAX_QTTY)
        Next

        Return ""

hErr:
        ParsL2LPParams = "ParsL2LPParams: L2-LP params are not loaded(2)!"
        Err.Clear()
    End Function
    ''' <summary>
    ''' Shows the raw response in a message box and reports success without parsing anything.
    ''' </summary>
    Private Function ParsL2InstrLPParams(strResponse As String) As Integer
        MsgBox("L2InstrLPParams: " & strResponse)
        Return 0
    End Function
    ''' <summary>
    ''' Checks the "*L2AR_(end)*" header and "*endp*" trailer and rejects the fixed error reply in
    ''' the condition with ERR_L2_DS_FAILED. The remaining body is either a removal list or offer
    ''' data for ParsL2.
    ''' </summary>
    Private Function ParsAddRemL2Instr(ByVal strResponse As String) As Integer
        Dim intRet As Integer
        ' With Resume Next, runtime errors in this function are skipped rather than reported.
        On Error Resume Next
        If Strings.Left(strResponse, L2ORD_LEFTCOUNT) <> "*L2AR_(end)*" Or Strings.Right(strResponse, 6) <> "*endp*" Or strResponse = "*L2AR_(end)**ERR:L*endp*" Then
            ParsAddRemL2Instr = ERR_L2_DS_FAILED
            Exit Function
        End If

        ' Strips the 12-character header and then the 6-character trailer.
        strResponse = Strings.Right(strResponse, strResponse.Length - L2ORD_LEFTCOUNT)
        strResponse = Strings.Left(strResponse, strResponse.Length - 6)

        If Strings.Left(strResponse, 9) = "#REMOVED#" Then
            ' Mid from position 10 skips the 9-character "#REMOVED#" marker; for example
            ' "#REMOVED#42*43" passes "42*43".
            intRet = RemoveL2Instr(Strings.Mid(strResponse, L2ORD_VALIDITY))
            ParsAddRemL2Instr = intRet
            Exit Function
        End If

        intRet = ParsL2(strResponse)
        ParsAddRemL2Instr = intRet
    End Function
    Public Function ParsGetL2Ordr(strResponse As String) As Integer


        ' Merges a "*L2GOR(end)*" response into L2OrdersCollection, with records split by "!" and
        ' fields by "*". Returns the smallest order ID seen if at least one order was new, and
        ' ERR_L2_DS_NO_MORE_ORDERS if all were known. It also returns 0 for an empty body, -30 for
        ' a server error and ERR_INTERNAL on a parse failure.
        Dim arrResponce() As String
        Dim arrAnOrdr() As String
        Dim i As Integer
        Dim intRet As Integer = 0
        Dim j As Integer = 0

        ' Starts above any expected ID, so the first record always lowers it.
        Dim lngMinOrid As Long = 2100000000

        Dim intOrdNum As Integer = 0
        Dim ObjOrd As clsL2Orders
        Dim strOrdID As String

        Dim FirstLine As String = ""
        Dim endp As String = ""
        strOrdID = ""

        On Error GoTo hErr

        FirstLine = Strings.Left(strResponse, L2ORD_LEFTCOUNT) '*L2GOR(end)*
        endp = Strings.Right(strResponse, 6) '*endp*
        If Strings.Left(strResponse, L2ORD_LEFTCOUNT) <> "*L2GOR(end)*" Or Strings.Right(strResponse, 6) <> "*endp*" Or strResponse = "*L2GOR(end)**ERR:L**endp*" Then
            Return ERR_L2_DS_FAILED
        End If

        ' Start 13 and length Length-18 drop the 12-character header and the 6-character trailer;
        ' for example, a 30-character response keeps characters 13 to 24.
        strResponse = Mid(strResponse, L2ORD_RUN_PRICE, strResponse.Length - L2INSTR_CURRENCY_ID) '*L2GOR(end)*   ... rid of this and *endp*
        If strResponse.Length = 0 Then

            ' An empty page still clears the list when a reload was requested, so a filter that
            ' matches nothing shows no orders.
            If flgClearCollection Then L2OrdersCollection.Clear()
            Return 0
        End If
        If Strings.Left(strResponse, 7) = "*ERROR*" Then
            Return -30
        End If


        If flgClearCollection Then
            L2OrdersCollection.Clear()
            ' The newest-timestamp cursor is reset together with the list, so it is rebuilt from
            ' this response alone.
            oClnPrms.strL2OrdTS = ""
        End If

        If FirstLine = "*L2GOR(end)*" Then
            arrResponce = Strings.Split(strResponse, "!")

            intOrdNum = arrResponce.Length - 1
            For i = 0 To intOrdNum
                arrAnOrdr = arrResponce(i).Split("*")
                ' A record whose ID is not numeric, such as an empty one, fails the Long
                ' conversion in GetL2OrdItem and goes to hErr.
                strOrdID = arrAnOrdr(0)

                ObjOrd = GetL2OrdItem(strOrdID)
                If ObjOrd Is Nothing Then
                    ObjOrd = New clsL2Orders
                    ObjOrd.lngOrdID = strOrdID
                    L2OrdersCollection.Add(ObjOrd)
                    ' Marks that at least one order was new; updates to known orders alone end in
                    ' ERR_L2_DS_NO_MORE_ORDERS.
                    intRet = 1
                End If

                ' Known and new orders both count, so the minimum covers every record in the
                ' response.
                If ObjOrd.lngOrdID < lngMinOrid Then lngMinOrid = ObjOrd.lngOrdID

                ObjOrd.lngOrdClnID = arrAnOrdr(L2ORD_CLN_ID)
                ObjOrd.dtOrdDate = calc.Srv2LocDT(arrAnOrdr(L2ORD_DATE))
                ObjOrd.dtOrdPlaceDate = calc.Srv2LocDT(arrAnOrdr(L2ORD_PLACE_DATE))
                ObjOrd.intOrdStatus = CType(arrAnOrdr(L2ORD_STATUS), OrdStatus)
                ObjOrd.lngOrdInstID = arrAnOrdr(L2ORD_INSTR_ID)
                ObjOrd.strOrdInstrCode = arrAnOrdr(L2INSTR_CODE)
                ObjOrd.dblOrdCount = calc.Srv2LocDbl(arrAnOrdr(L2ORD_COUNT))
                ObjOrd.dblOrdPrice = calc.Srv2LocDbl(arrAnOrdr(L2ORD_PRICE))
                ObjOrd.strOrdBuySell = arrAnOrdr(L2ORD_BUY_SELL)
                ObjOrd.intOrdValidity = CType(arrAnOrdr(L2ORD_VALIDITY), OrdValidity)
                ObjOrd.dblOrdPriceReq1 = calc.Srv2LocDbl(arrAnOrdr(L2ORD_PRICE_REQ1))
                ObjOrd.OrdLeftCnt = calc.Srv2LocDbl(arrAnOrdr(L2ORD_LEFTCOUNT))
                ObjOrd.OrdRunPrice = calc.Srv2LocDbl(arrAnOrdr(L2ORD_RUN_PRICE))
                ObjOrd.intOrdType = CType(arrAnOrdr(L2ORD_TYPE), OrdType)
                ObjOrd.intOrdNoteType = arrAnOrdr(L2ORD_NOTE_TYPE)
                ObjOrd.strInstDispCode = arrAnOrdr(L2INST_DISP_CODE)
                ObjOrd.intKind = arrAnOrdr(L2INST_KIND)
                ObjOrd.strInstCurrID = arrAnOrdr(L2INSTR_CURRENCY_ID)
                ObjOrd.strInstName = arrAnOrdr(L2INST_NAME)
                ObjOrd.intInstRound = arrAnOrdr(L2INST_ROUND)
                ObjOrd.strOrdTS = arrAnOrdr(L2ORD_TS)
                ObjOrd.ordSTP = arrAnOrdr(L2ORD_STP)
                ObjOrd.ordTax = calc.Srv2LocDbl(arrAnOrdr(L2ORD_TAX))

                ' Timestamps are compared as text, so the cursor keeps the greatest string seen;
                ' UpdateL2Orders later sends it as TS=.
                If (oClnPrms.strL2OrdTS < ObjOrd.strOrdTS) Then
                    oClnPrms.strL2OrdTS = ObjOrd.strOrdTS
                End If
            Next
        End If
        ' Success and hErr both reset the reload flag and record the filter as served, so the next
        ' call with the same filter is incremental.
        flgClearCollection = False
        LastAspReq = ordFilterParams

        If intRet = 0 Then
            Return ERR_L2_DS_NO_MORE_ORDERS
        Else
            Return lngMinOrid
        End If
hErr:
        WriteToErrorLog("*** ParsOrdr: Unexpected error #" & Err.Number & " " & Err.Description & ".")
        Err.Clear()
        flgClearCollection = False
        LastAspReq = ordFilterParams
        Return ERR_INTERNAL
    End Function

    ''' <summary>
    ''' Handles a "*L2CHK(end)*" reply of the form "orderID*status*price". Returns 0 on success, -28
    ''' for a bad header or the error reply, -4 for an empty body, -30 for a server error and -3 for
    ''' a parse failure.
    ''' </summary>
    Public Function ParsCheckL2OrdrStatus(ByVal strResponse As String) As Integer
        Dim arrData() As String
        Dim intOrdStatus As OrdStatus
        Dim db As Double
        Dim lngOrdID As Long = 0

        Dim j As Integer
        Dim i As Integer
        Dim oClnOrd As clsL2NewOrd

        If Strings.Left(strResponse, L2ORD_LEFTCOUNT) <> "*L2CHK(end)*" Or Strings.Right(strResponse, 6) <> "*endp*" Or strResponse = "*L2CHK(end)**ERR:L**endp*" Then
            WriteToErrorLog("*** ParsCheckL2OrdrStatus: Incorrect server data or session interrupted.")
            Return -28
        End If
        strResponse = Strings.Right(strResponse, strResponse.Length - L2ORD_LEFTCOUNT)
        strResponse = Strings.Left(strResponse, strResponse.Length - 6)

        If Len(strResponse) = 0 Then
            WriteToErrorLog("*** ParsCheckL2OrdrStatus: No data from DS server.")
            Return -4
        End If
        If Left(strResponse, 7) = "*ERROR*" Then
            WriteToErrorLog("*** ParsCheckL2OrdrStatus: Unexpected error from DS server " & Mid(strResponse, 8) & ".")
            Return -30
        End If

        arrData = strResponse.Split("*")
        Try
            ' A short record raises an index error, which the outer Catch turns into -3.
            lngOrdID = arrData(0)
            intOrdStatus = CType(arrData(1), OrdStatus)
            db = calc.Srv2LocDbl(arrData(2))

            ' A RequestForCancellation status keeps the request tracked; any other status ends
            ' tracking for that order.
            If intOrdStatus <> OrdStatus.RequestForCancellation Then
                Try
                    For Each oClnOrd In L2NewOrdersRequests
                        If oClnOrd.lngOrdID = lngOrdID Then
                            oClnOrd.intStatus = intOrdStatus
                            oClnOrd.StopTurboChecker()
                            ' Exit For right after Remove keeps the For Each from advancing over
                            ' the collection it just changed.
                            L2NewOrdersRequests.Remove(oClnOrd)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    WriteToErrorLog("ParsCheckL2OrdrStatus error, cannot remove object from L2CancelOrderRequests collection : " & ex.Message)
                End Try
            End If
            ' Then requests orders changed since the stored timestamp, so the order list picks up
            ' the new status.
            UpdateL2Orders()

        Catch ex As Exception
            WriteToErrorLog("*** ParsCheckL2OrdrStatus: An error occurred while data was being parsed " & strResponse & ".")
            Return -3
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Applies "|"-separated "instrID#countB#countS#spread" records, stripping the header and
    ''' trailer only when present. Example: "42#3#5#0.05" for option instrument 42 in collL2 sets
    ''' counts 3 and 5 and spread 0.10.
    ''' </summary>
    Public Function ParsL2InstrSpread(ByVal strResponse As String) As Integer
        Dim arrL2InstrSpreadData() As String
        Dim arrL2InstrSpreadDataAll() As String
        Dim i As Integer = 0
        Dim lngInstrID As Long = 0
        Dim ObjL2InstrBigBidAsk As clsL2InstrBigBidAsk
        Dim L2Ord As clsL2Offers

        On Error GoTo hErr
        Dim intRet As Integer = 0

        If Strings.Left(strResponse, L2ORD_LEFTCOUNT) = "*L2ISP(end)*" Then
            strResponse = Strings.Right(strResponse, strResponse.Length - L2ORD_LEFTCOUNT)
            If Strings.Right(strResponse, 6) = "*endp*" Then strResponse = Strings.Left(strResponse, strResponse.Length - 6)
        End If
        arrL2InstrSpreadDataAll = Strings.Split(strResponse, "|")
        i = arrL2InstrSpreadDataAll.Length - 1
        For j = 0 To i
            arrL2InstrSpreadData = Strings.Split(arrL2InstrSpreadDataAll(j), "#")
            lngInstrID = arrL2InstrSpreadData(L2DS_INST_ID)
            ObjL2InstrBigBidAsk = GetThisItem(collL2InstBigBidAsk, lngInstrID)
            If ObjL2InstrBigBidAsk Is Nothing Then
                ObjL2InstrBigBidAsk = New clsL2InstrBigBidAsk
                ObjL2InstrBigBidAsk.lngInstrID = lngInstrID
            End If
            ObjL2InstrBigBidAsk.lngDSCountB = arrL2InstrSpreadData(L2DS_COUNT_B)
            ObjL2InstrBigBidAsk.lngDSCountS = arrL2InstrSpreadData(L2DS_COUNT_S)
            ObjL2InstrBigBidAsk.dblDSSpread = calc.Srv2LocDbl(arrL2InstrSpreadData(L2DS_SPREAD))

            L2Ord = GetThisItem(collL2, lngInstrID)
            ' Instruments without a collL2 entry get no offer-level update.
            If Not L2Ord Is Nothing Then
                L2Ord.lngDSCountB = arrL2InstrSpreadData(L2DS_COUNT_B)
                L2Ord.lngDSCountS = arrL2InstrSpreadData(L2DS_COUNT_S)
                L2Ord.dblDSSpread = calc.Srv2LocDbl(arrL2InstrSpreadData(L2DS_SPREAD))
                ' Option spreads are stored at twice the received value.
                If L2Ord.intInstKind = ENUM_INSTR_VAL_TYPE.ENUM_INSTR_VAL_TYPE_OPT Then
                    L2Ord.dblDSSpread = 2 * L2Ord.dblDSSpread
                End If
            End If
        Next

        ParsL2InstrSpread = intRet
        Exit Function
hErr:
        WriteToErrorLog("*** ParsL2InstrSpread: Unexpected error #" & Err.Number & " " & Err.Description & ".")
        Err.Clear()
        ParsL2InstrSpread = ERR_INTERNAL
    End Function

    Private Function ParsL2CancelL2Ordr(ByVal strResponse As String) As Integer
        MsgBox("ParsL2CancelL2Ordr: " & strResponse)
        Return 0
    End Function
    Private Function ParsUpdateL2Offer(ByVal strResponse) As Integer
        MsgBox("ParsUpdateL2Offer: " & strResponse)
        Return 0
    End Function

    ' # # RM2352
    Public Function ParsL2(ByVal strResponse As String) As Integer
        ' "", "(NODATA)" and "(INITLEVEL2)" change nothing, while "(INITLEVEL1)" re-subscribes
        ' every instrument in collL2. Any other message is split on "{" into a timestamp, a column
        ' count and then blocks of "|"-separated offer records. Returns 0, including when skipped
        ' by the guard, or ERR_INTERNAL on errors.
        Dim arrL2ContUpdData() As String             ' Updated L2 contents (rec separator - "{")
        Dim arrInstrDataL2() As String              ' L2 instrument offers string array of data (rec separator - "|")
        Dim arrDataL2() As String            ' L2 instrument offer l2 params string array of data (rec separator - "#")
        Dim intCountL2ConUpdData As Integer = 0
        Dim intCurItemL2ConUpd As Integer = 0
        Dim intCountInstrDataL2 As Integer = 0
        Dim intCurItemInstrDataL2 As Integer = 0
        Dim intCountDataL2 As Integer = 0
        Dim intCurItemDataL2 As Integer = 0
        Dim collOffer As ObservableCollection(Of clsL2Offer)
        Dim intCurII As Integer = 0                                             ' Current index for inserting a new active order (the next lower or higher offer) 
        Dim intCantInsAtII As Integer = 0
        Dim lngAddToIndex As Integer = 0
        Dim intMin As Integer = 0
        Dim intMax As Integer = 0

        Dim objInstrl2 As clsInstr
        Dim objOffer As clsL2Offer
        Dim objL2Offers As clsL2Offers
        Dim intRet As Integer = 0

        Dim strINITLEVEL1_InstrIDList As String = ""
        Dim strCurL2LastTS As String = ""

        On Error GoTo hErr

        ParsL2 = 0
        ' ExitHere and hErr both reset the guard, so a failed parse does not block later ones.
        If flgInParsL2 = 1 Then Exit Function
        flgInParsL2 = 1
        If strResponse = "" Then

        ElseIf Strings.Left(strResponse, 8) = "(NODATA)" Then
        ElseIf Strings.Left(strResponse, L2ORD_LEFTCOUNT) = "(INITLEVEL1)" Then
            strL2LastTS = ""
            intL2LastColumnCnt = 0
            strINITLEVEL1_InstrIDList = ""
            ' Collection items are 1-based; display codes ABC and XYZ give "ABC*XYZ".
            For intCurII = 1 To collL2.Count
                objL2Offers = collL2.Item(intCurII)
                If strINITLEVEL1_InstrIDList <> "" Then
                    strINITLEVEL1_InstrIDList += "*"
                End If
                strINITLEVEL1_InstrIDList += objL2Offers.strInstrDispCode
            Next
            ' When this runs from WorkerL2_DoWork on the AR channel, that worker is still busy, so
            ' ExecuteRequest fails and the URL is parked for WorkerL2_AsyncCompleted to send.
            If oL2Data.ExecuteRequest(Globals.URL_L2ARInst & "?S=A&I=" & strINITLEVEL1_InstrIDList, ENUM_CHANNEL.ENUM_CHANNEL_AR_INSTR) <> 0 Then strPendingARInstrReq = Globals.URL_L2ARInst & "?S=A&I=" & strINITLEVEL1_InstrIDList ' Before each formal request L2 subscription flag in OldDataServer must be "reset"
        ElseIf Strings.Left(strResponse, L2ORD_LEFTCOUNT) = "(INITLEVEL2)" Then
        Else
            ' Interpret L2 offer data
            ' Split data by Contents Updated
            arrL2ContUpdData = strResponse.Split("{")      ' ContUpdData(0) - Contents_Updated_TimeStamp;
            ' Extract Time Stamp 
            strL2LastTS = arrL2ContUpdData(0)
            ' A message with fewer than two "{" parts raises an index error and returns
            ' ERR_INTERNAL.
            intL2LastColumnCnt = arrL2ContUpdData(1)

            intCountL2ConUpdData = arrL2ContUpdData.Length - 1
            ' Parts from index 2 onward carry the offer records.
            For intCurItemL2ConUpd = 2 To intCountL2ConUpdData 'count rows
                arrInstrDataL2 = arrL2ContUpdData(intCurItemL2ConUpd).Split("|")

                intCountInstrDataL2 = arrInstrDataL2.Length - 1
                For intCurItemInstrDataL2 = 0 To intCountInstrDataL2 'count rows
                    ' Blank records, such as the one after a trailing "|", are skipped.
                    If (Len(Trim(arrInstrDataL2(intCurItemInstrDataL2))) > 0) Then

                        arrDataL2 = arrInstrDataL2(intCurItemInstrDataL2).Split("#")
                        ' For example, "42#x#10#1.5#<date>#777#A#3#0#B" adds buy offer 777 for
                        ' instrument 42 with quantity 10, price 1.5, account 3 and STP 0.
                        objInstrl2 = calc.getInstrByInstrID(arrDataL2(ORD_INSTR_ID))   'all instruments
                        If objInstrl2 Is Nothing Then
                            'Do not process other request for the instrument L2 data(e.g. for new order)
                            GoTo NextInstr
                        End If

                        ' Find instrument offers in collection L2 orders
                        objL2Offers = GetThisItem(collL2, arrDataL2(ORD_INSTR_ID))
                        ' The first data for an instrument creates its container and links it to
                        ' the instrument object in both directions.
                        If objL2Offers Is Nothing Then   'not found in L2 data collection
                            objL2Offers = New clsL2Offers
                            objL2Offers.strOrdInstrID = arrDataL2(ORD_INSTR_ID)
                            objL2Offers.strInstrDispCode = objInstrl2.strDispCode
                            objL2Offers.intInstKind = objInstrl2.intKind
                            objInstrl2.intIsL2 = 1
                            objInstrl2.oL2Offers = objL2Offers
                            collL2.Add(objL2Offers, key:=objL2Offers.strOrdInstrID)
                        End If

                        ' Any side other than "B" is treated as sell.
                        If arrDataL2(ORD_BUY_SELL) = "B" Then
                            collOffer = objL2Offers.collL2_BuyOffers
                            ' Buy offers are scanned from the first index upward, and sell offers
                            ' from the last index downward.
                            intCurII = 0
                            intCantInsAtII = collOffer.Count - 1
                            lngAddToIndex = 1
                        Else
                            collOffer = objL2Offers.collL2_SellOffers
                            intCurII = collOffer.Count - 1
                            intCantInsAtII = 0
                            lngAddToIndex = -1
                        End If
                        ' Find the current active order to be canceled (updated)
                        objOffer = objL2Offers.GetOfferItem(collOffer, arrDataL2(ORD_ID))

                        If arrDataL2(L2_CMD) = "A" Then         'ADD
                            If objOffer Is Nothing Then   'Add only asks and bids, not already present in the list

                                objOffer = New clsL2Offer
                                objOffer.strOrdID = arrDataL2(ORD_ID)
                                objOffer.dblOrdPrice = calc.Srv2LocDbl(arrDataL2(ORD_PRX_REQ1))
                                ' Add/Insert order object to sorted by value collOffer
                                If collOffer.Count = 0 Then 'empty collection, add a new object
                                    collOffer.Add(objOffer)
                                Else
                                    intRet = 0
                                    ' Inserts at the first scanned offer whose price exceeds the
                                    ' new one, else appends. With buy list 1, 2, 3, a new 2.5 goes
                                    ' in at index 2 (giving 1, 2, 2.5, 3) and a new 4 is appended.
                                    ' The same list on the sell side also takes 2.5 at index 2.
                                    For intCurItemDataL2 = intCurII To intCantInsAtII Step lngAddToIndex
                                        If collOffer.Item(intCurItemDataL2).dblOrdPrice > objOffer.dblOrdPrice Then
                                            'Insert new offer
                                            collOffer.Insert(intCurItemDataL2, objOffer)
                                            intRet = 1
                                            Exit For
                                        End If
                                    Next
                                    'This is the last line - add latest offer (with the highest/lowest price)
                                    If intRet = 0 Then collOffer.Add(objOffer)
                                End If
                            End If
                            ' An "A" for an offer already listed updates its fields in place
                            ' without moving it.
                            objOffer.strOrdDate = calc.Srv2LocDT(arrDataL2(ORD_DATE))
                            objOffer.lngOrdCount = arrDataL2(ORD_COUNT)
                            objOffer.dblOrdPrice = calc.Srv2LocDbl(arrDataL2(ORD_PRX_REQ1))
                            objOffer.intTop10Indx = 0
                            objOffer.lngOrdAccsID = arrDataL2(ORD_ACC_ID)
                            objOffer.lngOrdSTP = arrDataL2(ORD_STP)
                        Else
                            If objOffer IsNot Nothing Then
                                ' Cancel the current active order.
                                collOffer.Remove(objOffer)
                            End If
                        End If
                    End If
NextInstr:

                Next 'instr row
            Next  'cont update row

            ParsL2 = 0
        End If

ExitHere:
        flgInParsL2 = 0
        Exit Function
hErr:
        WriteToErrorLog("*** ParsAddRemL2Instr: Unexpected error #" & Err.Number & " " & Err.Description & ".")
        Err.Clear()
        ParsL2 = ERR_INTERNAL
        flgInParsL2 = 0
    End Function


    ''' <summary>
    ''' Both workers share the same handlers, so the response header, not the channel, decides which
    ''' parser runs.
    ''' </summary>
    Public Sub New()


        arrWorkerL2(ENUM_CHANNEL.ENUM_CHANNEL_AR_INSTR) = New BackgroundWorker()
        AddHandler arrWorkerL2(ENUM_CHANNEL.ENUM_CHANNEL_AR_INSTR).DoWork, _
          New System.ComponentModel.DoWorkEventHandler(AddressOf WorkerL2_DoWork)
        AddHandler arrWorkerL2(ENUM_CHANNEL.ENUM_CHANNEL_AR_INSTR).RunWorkerCompleted, _
          New RunWorkerCompletedEventHandler(AddressOf WorkerL2_AsyncCompleted)

        ' GETL2ORD added at Trunk RM2352
        arrWorkerL2(ENUM_CHANNEL.ENUM_CHANNEL_GETL2ORD) = New BackgroundWorker()
        AddHandler arrWorkerL2(ENUM_CHANNEL.ENUM_CHANNEL_GETL2ORD).DoWork, _
          New System.ComponentModel.DoWorkEventHandler(AddressOf WorkerL2_DoWork)
        AddHandler arrWorkerL2(ENUM_CHANNEL.ENUM_CHANNEL_GETL2ORD).RunWorkerCompleted, _
          New RunWorkerCompletedEventHandler(AddressOf WorkerL2_AsyncCompleted)

    End Sub
    ''' <summary>
    ''' Fees load first, and LP params load only if that succeeded; returns the first error text, or
    ''' "" if both succeed.
    ''' </summary>
    Public Function LoadL2Params(strL2Fees As String, strL2LPParams As String) As String
        Dim sresult As String = ParsL2Fees(strL2Fees)
        If sresult = "" Then
            sresult = ParsL2LPParams(strL2LPParams)
        End If
        Return sresult
    End Function

    ''' <summary>
    ''' Starts the channel's worker with the URL and returns 0 when the worker is idle. A busy
    ''' worker makes it return ERR_INTERNAL without queuing, so callers must retry, as the
    ''' strPendingARInstrReq path does.
    ''' </summary>
    Function ExecuteRequest(strURL As String, ByVal intChannel As Integer) As Integer
        'Run First Request
        flgStopL2Feed = 1
        On Error GoTo hErr

        ExecuteRequest = ERR_INTERNAL

        If Not arrWorkerL2(intChannel).IsBusy Then

            Dim clsReqRt As New clsReq
            clsReqRt.intChannel = intChannel
            clsReqRt.strURL = strURL
            arrWorkerL2(intChannel).RunWorkerAsync(clsReqRt)
            ExecuteRequest = 0
        End If
        Exit Function
hErr:
        ExecuteRequest = ERR_INTERNAL
        WriteToErrorLog("*** ExecuteRequest: Unexpected error #" & Err.Number & " " & Err.Description & ".")
        Err.Clear()
        flgStopL2Feed = 0
    End Function


    Public Function GetL2InstrCount() As Long
        GetL2InstrCount = 0
        If Not collL2 Is Nothing Then
            GetL2InstrCount = collL2.Count
        End If
    End Function

    ''' <summary>
    ''' Returns the display code that follows the given one in collL2 order; "" gives the first, and
    ''' the last or an unknown code gives "". With A, B, C: "B" returns "C", "C" returns "" and ""
    ''' returns "A".
    ''' </summary>
    Public Function GetNextL2SubscrInstr(ByVal strInstrDCode As String) As String
        Dim iii As Integer = 0
        Dim strFlag As Integer = 0
        Dim i As Integer = 0
        Dim objL2Offers As clsL2Offers
        Dim strResult As String = ""

        On Error Resume Next

        ' Find current instrument
        If strInstrDCode = "" Then strFlag = 1
        For i = 1 To collL2.Count
            objL2Offers = collL2.Item(i)
            If objL2Offers.strInstrDispCode = strInstrDCode Then
                strFlag = 1
            ElseIf strFlag = 1 Then
                strResult = objL2Offers.strInstrDispCode
                strFlag = 0
                Exit For
            End If
        Next

        GetNextL2SubscrInstr = strResult
    End Function

    ''' <summary>
    ''' Linear search by display code, returning the first match or Nothing.
    ''' </summary>
    Public Function GetL2OffersByInstrDCode(ByVal strInstrDCode As String) As clsL2Offers
        Dim i As Integer = 0
        Dim objL2Offers As clsL2Offers = Nothing

        On Error Resume Next
        ' Find current instrument

        For i = 1 To collL2.Count
            objL2Offers = collL2.Item(i)
            If objL2Offers.strInstrDispCode = strInstrDCode Then Return objL2Offers
        Next

        Return Nothing

    End Function

    Public Property Collection As ObservableCollectionEx(Of clsL2Orders)
        Get
            Return L2OrdersCollection
        End Get

        Set(value As ObservableCollectionEx(Of clsL2Orders))
            L2OrdersCollection = value
        End Set
    End Property

    ''' <summary>
    ''' Filters by ID, copies the matches into a new list and returns the first; Nothing when no
    ''' order has that ID.
    ''' </summary>
    Public Function GetL2OrdItem(ordID As Long) As clsL2Orders
        Dim QteryCol = From ord In L2OrdersCollection Where ord.lngOrdID = ordID  ' return collection of Orders
        Dim newCol As New ObservableCollection(Of clsL2Orders)(QteryCol) ' build a new list with the result
        If newCol.Count = 0 Then
            Return Nothing
        End If
        Return newCol(0) ' return the first Order item in the list
    End Function


    Public Function UpdateL2Orders(ByVal lngNextL2OrdID As Long, DateFrom As Date, DateTo As Date) As Integer
        ' Storing the filter in both ordFilterParams and LastAspReq leaves flgClearCollection
        ' unchanged; the request goes out on the literal channel 1.
        ordFilterParams = "?NOI=" & CStr(lngNextL2OrdID) & "&DF='" & calc.Loc2SrvDateOnly(DateFrom) & "'&DT='" & calc.Loc2SrvDateOnly(DateTo) & "'"
        LastAspReq = ordFilterParams
        UpdateL2Orders = ExecuteRequest(Globals.URL_L2GetOrd + "?NOI=" & CStr(lngNextL2OrdID) & "&DF='" & calc.Loc2SrvDateOnly(DateFrom) & "'&DT='" & calc.Loc2SrvDateOnly(DateTo) & "'", 1)

    End Function
    ''' <summary>
    ''' Repeats the last served filter with "&amp;TS=" and the newest order timestamp, so only
    ''' changed orders come back; ParsCheckL2OrdrStatus calls this after a status update.
    ''' </summary>
    Public Function UpdateL2Orders() As Integer
        Dim reqTxt As String = LastAspReq
        reqTxt &= "&TS=" & oClnPrms.strL2OrdTS

        UpdateL2Orders = ExecuteRequest(Globals.URL_L2GetOrd & reqTxt, 1)
    End Function
    Public Function UpdateL2Orders(ByVal lngNextL2OrdID As Long, urlParameters As String) As Integer
        ' A filter that differs from LastAspReq, or one containing "ST=" plus the Executed status
        ' number, forces a rebuild; otherwise, with orders already listed, "&TS=" is added.
        ' Example: the same filter twice with 5 orders listed merges changes instead of
        ' rebuilding. LastAspReq changes only after parsing, so two quick calls compare against
        ' the same old filter.
        ordFilterParams = urlParameters
        If LastAspReq <> ordFilterParams Then
            flgClearCollection = True
        ElseIf InStr(1, ordFilterParams, "ST=" & OrdStatus.Executed) <> 0 Then
            flgClearCollection = True
        ElseIf (L2OrdersCollection.Count > 0) Then
            urlParameters &= "&TS=" & oClnPrms.strL2OrdTS
        End If
        UpdateL2Orders = ExecuteRequest(Globals.URL_L2GetOrd & urlParameters & "&NOI=" & CStr(lngNextL2OrdID), 1)

    End Function
    Public Sub Next100Records(DateFrom As Date, DateTo As Date)
        Dim lngLastRecIndx As Long = 0
        Dim strLastTS As String

        strLastTS = String.Empty
        ' Uses the timestamp of the last order by list position as the paging cursor, and an empty
        ' list starts with NOI=0. The ExecuteRequest result is not checked, so nothing is sent
        ' while the worker is busy.
        If Collection.Count > 0 Then
            strLastTS = Collection.Item(Collection.Count - 1).strOrdTS

        End If

        If strLastTS = String.Empty Then
            ExecuteRequest(Globals.URL_L2GetOrd & "?NOI=0" & "&DF='" & calc.Loc2SrvDateOnly(DateFrom) & "'&DT='" & calc.Loc2SrvDateOnly(DateTo) & "'", 1)
        Else
            ExecuteRequest(Globals.URL_L2GetOrd & "?TS=" & strLastTS & "&DF='" & calc.Loc2SrvDateOnly(DateFrom) & "'&DT='" & calc.Loc2SrvDateOnly(DateTo) & "'", 1)
        End If
    End Sub

    Public Function CancelL2Order(orderID As Long, dispCode As String) As clsL2NewOrd
        ' Creates a request object with a fresh request ID, the display code and 0, starts the
        ' cancel through it and returns it to the caller.
        Dim ReqID As String = GetReqID()
        Dim ordObj As New clsL2NewOrd(ReqID, dispCode, 0)
        CancelL2Order = ordObj
        ordObj.CancelOrder(orderID, ReqID)
    End Function

    Public Sub UpdateNewOrderStatus(ByVal ordID As Long, ByVal status As OrdStatus)
        Dim oClnOrd As clsL2NewOrd

        ' ID 0 is ignored.
        If ordID = 0 Then
            Exit Sub
        End If

        For Each oClnOrd In L2NewOrdersRequests
            If oClnOrd.lngOrdID = ordID Then
                oClnOrd.intStatus = status

                ' Statuses other than RequestForCancellation and Requested stop the checker and
                ' end tracking; those two only update the status.
                If status <> OrdStatus.RequestForCancellation And status <> OrdStatus.Requested Then
                    oClnOrd.StopTurboChecker()
                    ' Exit Sub follows Remove immediately, so the For Each never continues over
                    ' the changed collection.
                    L2NewOrdersRequests.Remove(oClnOrd)
                    Exit Sub
                End If
                Exit For
            End If
        Next
    End Sub

    Public Function getL2OffersByInstrID(lngInstrID As Long) As clsL2Offers
        Dim objL2Offers As clsL2Offers = GetThisItem(collL2, lngInstrID)
        Return objL2Offers
    End Function

    Public Function getL2InstrumentsCount() As Integer
        Return collL2.Count
    End Function

    Public Function getL2BuyOffersCount(lngInstrID_l As Long) As Integer
        ' Under Resume Next, a missing instrument falls through to Return 0.
        On Error Resume Next

        If Not collL2 Is Nothing Then
            Dim objL2Offers As clsL2Offers = GetThisItem(collL2, lngInstrID_l)
            Return objL2Offers.collL2_BuyOffers.Count
        End If
        Return 0

    End Function

    Public Function getL2SellOffersCount(lngInstrID_l As Long) As Integer
        On Error Resume Next

        If Not collL2 Is Nothing Then
            Dim objL2Offers As clsL2Offers = GetThisItem(collL2, lngInstrID_l)
            Return objL2Offers.collL2_SellOffers.Count
        End If
        Return 0
    End Function

    ' RM2353
    Public Function GetMrktPrx(intMrktSide As Integer, lngInstrID_l As Long, lngOrdSTP As Long, intNTopMost As Integer, flgUseBigDS As Integer) As Double
        ' Walks one side's offers in list order, counting only those whose STP matches (all of
        ' them for DS_STP_VALUE_ANY), and returns the price of the intNTopMost-th match, or 0 if
        ' there are fewer. Example: buy prices 10, 11, 12 with STPs 1, 0, 1, asked with STP 1 and
        ' N 2, give 12.
        Dim objL2Off As clsL2Offer
        Dim objL2Offers As clsL2Offers
        Dim intOfCnt As Integer = 0

        GetMrktPrx = 0
        On Error Resume Next

        objL2Offers = GetThisItem(collL2, lngInstrID_l)
        If objL2Offers Is Nothing Then Return 0

        If intMrktSide = DS_BUY_SIDE Then
            For Each objL2Off In objL2Offers.collL2_BuyOffers
                If objL2Off.lngOrdSTP = lngOrdSTP Or lngOrdSTP = DS_STP_VALUE_ANY Then
                    intOfCnt += 1
                    If intOfCnt = intNTopMost Then
                        GetMrktPrx = objL2Off.dblOrdPrice
                        Exit For
                    End If
                End If
            Next
        Else '  Sell side
            For Each objL2Off In objL2Offers.collL2_SellOffers
                If objL2Off.lngOrdSTP = lngOrdSTP Or lngOrdSTP = DS_STP_VALUE_ANY Then
                    intOfCnt += 1
                    If intOfCnt = intNTopMost Then
                        GetMrktPrx = objL2Off.dblOrdPrice
                        Exit For
                    End If
                End If
            Next
        End If
        ' Only for N 1, STP 0 and flgUseBigDS 1 is the price adjusted. A buy price is raised to
        ' dblDSBigBid if that is higher, and a sell price is lowered to dblDSBigAsk if lower; for
        ' example, best ask 12.5 with big ask 12.4 returns 12.4.
        If flgUseBigDS = 1 And intNTopMost = 1 And lngOrdSTP = 0 Then
            If intMrktSide = DS_BUY_SIDE Then
                If GetMrktPrx < objL2Offers.dblDSBigBid Then
                    GetMrktPrx = objL2Offers.dblDSBigBid
                End If
            Else '  Sell side
                If objL2Offers.dblDSBigAsk < GetMrktPrx Then
                    GetMrktPrx = objL2Offers.dblDSBigAsk
                End If
            End If
        End If
    End Function

    ' corrected by RM4017
    ' *** Variables type mismatch - Long - Integer
    Public Function GetMinLPQtty(lngLPID As Long, lngInstrId_l As Long) As Long

        ' The instrument-specific entry wins, then the LP-wide entry; if neither exists it logs
        ' and returns 0. For example, LP 5 on instrument 42 with only "P5" loaded returns that
        ' entry's order minimum.
        Try
            Dim objL2InstrLPParams As clsL2InstrLPParams
            objL2InstrLPParams = GetThisItem(collL2InstrLPParams, "P" & lngLPID & "*" & "I" & lngInstrId_l)
            If Not objL2InstrLPParams Is Nothing Then
                Return objL2InstrLPParams.lngStpMinQty
            End If

            Dim objL2LPParams As clsL2LPParams
            objL2LPParams = GetThisItem(collL2LPParams, "P" & lngLPID)
            If Not objL2LPParams Is Nothing Then
                Return objL2LPParams.lngLP_OrderMinQty
            End If
            WriteToErrorLog("*** GetMinLPQtty: Min LP qtty not found.")
            Return 0

        Catch ex As Exception
            WriteToErrorLog("*** GetMinLPQtty: Unexpected error " & ex.Message & ".")
            Return 0
        End Try
    End Function

    ' corrected by RM4017
    ' *** Variables type mismatch - Long - Integer
    Public Function GetDivisibleLPQtty(lngLPID As Long, lngInstrId_l As Long) As Long
        ' Same lookup order as GetMinLPQtty, for the divisible quantity.
        Try
            Dim objL2InstrLPParams As clsL2InstrLPParams
            objL2InstrLPParams = GetThisItem(collL2InstrLPParams, "P" & lngLPID & "*" & "I" & lngInstrId_l)
            If Not objL2InstrLPParams Is Nothing Then
                Return objL2InstrLPParams.lngStpDivisQty
            End If

            Dim objL2LPParams As clsL2LPParams
            objL2LPParams = GetThisItem(collL2LPParams, "P" & lngLPID)
            If Not objL2LPParams Is Nothing Then
                Return objL2LPParams.lngLP_DivisQty
            End If
            WriteToErrorLog("*** GetDivisibleLPQtty: LP divisible qtty factor not found.")
            Return 0

        Catch ex As Exception
            WriteToErrorLog("*** GetDivisibleLPQtty: Unexpected error " & ex.Message & ".")
            Return 0
        End Try
    End Function
    Public Sub LoadLP2Combo(ByRef cmb As ComboBox)
        Dim cbItm As ComboBoxItem = Nothing
        Dim cls As clsL2LPParams

        ' Refills the combo with one item per LP in load order, with the short name as content and
        ' Name "cbi_" plus the LP ID, such as "cbi_5".
        cmb.Items.Clear()
        For Each cls In collL2LPParams
            cbItm = New ComboBoxItem
            cbItm.Content = cls.strLP_ShortName
            cbItm.Name = "cbi_" & cls.lngLP_ClnID
            cmb.Items.Add(cbItm)
        Next
    End Sub

End Class
