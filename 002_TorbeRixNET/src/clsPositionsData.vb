' Keeps the client's open positions in step with a trading server, holding one root entry per
' instrument plus logical sub-positions under it, and queues and polls per-position LSP requests.
' A five-minute timer and the UpdatePositionsCollection event call UpdatePositions, which runs the
' single BackgroundWorker with UPDATE_POSITIONS. That job downloads everything newer than the
' stored TS, parses it with ParsPos, then fetches and parses logical positions through
' workerDoWorkHPos, ParseHPos and CleanPositions. SendLSP checks a requested price change and
' queues a clsLSPRequests in collLSPRequest; Tim_Tick then polls every 100 ms, sends one eligible
' request per tick through the same worker and expires requests that get no answer. ParsLSP reads
' each reply and sets flgLSPUpdatePos, so worker_AsyncCompleted reloads positions and orders once
' the job ends.
Imports TorbeRix.NET.clsParsers
Imports System.IO
Imports System.Net
Imports TorbeRix.NET.Util1
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Collections.ObjectModel
''' <summary>
''' Work is split across threads: worker_DoWork and the parsers it calls run on the BackgroundWorker
''' thread, while Tim_Tick, worker_AsyncCompleted and the public request methods run on the caller's
''' thread. ParseHPos, ParsLSP and CleanPositions route their collection changes through
''' Application.Current.Dispatcher.Invoke. Because the worker accepts one job at a time, every
''' starter checks worker.IsBusy first.
''' </summary>
Public Class clsPositionsData

#Region "Constants and Pararameters"
    ''' <summary>
    ''' Also the reset value of tim.Interval once the LSP queue is empty. It is the threshold
    ''' lngTimCounter must reach before Tim_Tick reloads positions and accounts.
    ''' </summary>
    Private Const TIME_INTERVAL_UPDATE_POS As Integer = 300000 'In milli seconds 5*60*1000=300000,  update all positions on timer
    ''' <summary>
    ''' Measured from dtSentON. ParsLSP pushes that time a century ahead while a request waits in
    ''' turbo-check state, so this limit only counts from the latest actual send.
    ''' </summary>
    Private Const DEAD_LSP_REQUEST_CHECK_TIME As Integer = 30  'In seconds, if no status on LSP request after N sec, destroy LSPRequest object
    ''' <summary>
    ''' Measured from dtTurboCheckerStartON, which ParsLSP resets on every reply whose LP and SP
    ''' statuses are both 0, so the 80 seconds run from the last such reply.
    ''' </summary>
    Private Const TURBO_CKECKER_TIMEOUT As Integer = 80   'In seconds, if turbo check lasts more then 80 sec, & no status returned, destroy LSP object
    ''' <summary>
    ''' A request in turbo-check state (flgStatus 2) is re-sent only after at least this many
    ''' seconds have passed since dtTurboCheckerStartON.
    ''' </summary>
    Private Const TURBO_CKECKER_DELAY As Integer = 2     'In seconds, Minimum interval between new LSP request and turbo checker result

#Region "Async bcckgroung worker Constants"
    ''' <summary>
    ''' Job codes passed to worker.RunWorkerAsync; worker_DoWork selects its branch by them.
    ''' UPDATE_POSITIONS and UPDATE_LOGICAL_POS are also used as separate bits inside
    ''' flgLSPUpdatePos, so their values must stay distinct powers of two.
    ''' </summary>
    Private Const UPDATE_POSITIONS As Integer = 1
    Private Const UPDATE_LOGICAL_POS As Integer = 2
    Private Const LSP_SEND_REQUEST As Integer = 3
    Private Const MERGE_POSITION As Integer = 4
#End Region

#Region "Parser parameters for Positions Server Response"
    ''' <summary>
    ''' Field indexes within one '#'-separated position record from the positions reply. ParsPos
    ''' reads the split array with them, so they must match the server's field order.
    ''' </summary>
    Private Const POS_INSTR As Integer = 0
    Private Const POS_INSTR_CODE As Integer = 1
    Private Const POS_COUNT As Integer = 2
    Private Const POS_AVER_PRX As Integer = 3
    Private Const POS_TOT_REV As Integer = 4
    Private Const POS_LAST_INEREST As Integer = 5
    Private Const POS_CURR_OF_TAX As Integer = 6
    Private Const POS_WIN_PRX As Integer = 7
    Private Const POS_STOP_PRX As Integer = 8
    Private Const POS_LIMIT_PRX As Integer = 9
    Private Const POS_ID As Integer = 10
    Private Const POS_TR_PIPS As Integer = 11
    Private Const POS_TS As Integer = 12
    Private Const POS_TAX As Integer = 13
    Private Const POS_Interest As Integer = 14
    Private Const POS_DailyRevalSI As Integer = 15
#End Region

#Region "Parser parameters for LOG Positions Server Response"
    ''' <summary>
    ''' Field indexes within one '#'-separated logical-position record. The layout differs from the
    ''' POS_ fields: here the record ID comes first and the feed code sits at index 2.
    ''' </summary>
    Private Const HPOS_ID As Integer = 0
    Private Const HPOS_INSTR_ID As Integer = 1
    Private Const HPOS_INSTR_FEEDCODE As Integer = 2
    Private Const HPOS_COUNT As Integer = 3
    Private Const HPOS_AVER_PRX As Integer = 4
    Private Const HPOS_LORD_ID As Long = 5
    Private Const HPOS_SORD_ID As Long = 6
    Private Const HPOS_STOP_PRX As Integer = 7
    Private Const HPOS_LIMIT_PRX As Integer = 8
    Private Const HPOS_TR_PIPS As Integer = 9
    Private Const HPOS_CURR_OF_TAX As Integer = 10
    Private Const HPOS_DATE As Integer = 11
    Private Const HPOS_POS_TS As Integer = 12
    Private Const HPOS_OPENORDID As Integer = 13
    Private Const HPOS_TYPEOPENORD As Integer = 14
#End Region

#End Region

#Region "Declarations"
    ''' <summary>
    ''' Set by Tim_Tick from the chosen request just before it starts the worker with
    ''' LSP_SEND_REQUEST; worker_DoWork reads it on the worker thread.
    ''' </summary>
    Private URL_LSPosition As String
    ''' <summary>
    ''' Bit set of UPDATE_POSITIONS and UPDATE_LOGICAL_POS. ParsLSP ORs bits in once a request
    ''' completes, and worker_AsyncCompleted clears each bit after reloading the matching data.
    ''' </summary>
    Private flgLSPUpdatePos As Integer = 0
    ''' <summary>
    ''' Built by MergeLogicalPositions and read by the MERGE_POSITION branch of worker_DoWork.
    ''' </summary>
    Private URL_MergeLogPositions As String

    ''' <summary>
    ''' Root positions, one per instrument display code (GetPosItem matches on strDispCode). Exposed
    ''' through Collection.
    ''' </summary>
    Private positionsCollection As New ObservableCollectionEx(Of clsPosition)
    ''' <summary>
    ''' Flat list of every logical position under every root, kept alongside each root's
    ''' LogicalPositions so that lookups by ID need no nested search.
    ''' </summary>
    Private _logPositionsCollection As New ObservableCollectionEx(Of clsPosition)

    'Update positions request every 5 minutes or 300000 milliseconds.
    Private tim As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Milliseconds accumulated across ticks. With the 100 ms polling interval it needs 3000 ticks
    ''' to reach 300000 and trigger the periodic reload; with the default interval one tick is
    ''' enough.
    ''' </summary>
    Private lngTimCounter As Long = 0

    ''' <summary>
    ''' The only worker for network jobs. RunWorkerAsync throws if the worker is already busy, which
    ''' is why every caller tests IsBusy first.
    ''' </summary>
    Private worker As New BackgroundWorker
    ''' <summary>
    ''' Pending and in-flight LSP requests, keyed by position ID as text, with at most one per key.
    ''' Order matters: Tim_Tick sends the first eligible item, and SendLSP inserts forced or
    ''' re-queued items at the front.
    ''' </summary>
    Public collLSPRequest As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Upper limit on positions, root and logical together, that may have intTrPips &gt; 0 when
    ''' SendLSP turns on a new trailing stop.
    ''' </summary>
    Public MAX_TRAILING_STOPS_COUNT = 3

    ''' <summary>
    ''' When True, the next workerDoWorkHPos raises a grid refresh even during a plain background
    ''' reload. Set when the grid's shape or LSP state changes, and cleared after the refresh.
    ''' </summary>
    Private refreshGrid As Boolean

    ''' <summary>
    ''' Set by UpdatePositions when the worker was busy. worker_AsyncCompleted then runs the lost
    ''' reload once.
    ''' </summary>
    Private flgWorkerBusyTryAgain As Boolean
    ''' <summary>
    ''' Re-entrancy guard for Tim_Tick.
    ''' </summary>
    Private timWorking As Boolean

#End Region

#Region "Public Propeties"
    ''' <summary>
    ''' Raised at the end of every worker job's completion handler, after the percentages are
    ''' recomputed.
    ''' </summary>
    Public Event PositionsUpdated As NoParamEventHander
#End Region

#Region "Constructor, Destructor, settings etc"
    Public Sub New()

        ' Wiring must come before the first RunWorkerAsync below, so the completion handler is
        ' attached before the initial load can finish.
        AddHandler tim.Tick, AddressOf Tim_Tick
        AddHandler Me.worker.DoWork, AddressOf worker_DoWork
        AddHandler Me.worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
        AddHandler DeltaEvents.UpdatePositionsCollection, AddressOf Me.UpdatePositions

        tim.Interval = TIME_INTERVAL_UPDATE_POS
        tim.Start()

        ' Loads positions at once instead of waiting for the first five-minute tick.
        worker.RunWorkerAsync(UPDATE_POSITIONS)

        AddHandler DeltaEvents.LogOutEvent, Sub() StopWork()
        ' The handler is attached to the collection instance held at construction time.
        AddHandler Me.Collection.CollectionChanged, Sub() DeltaEvents.RaisePositionsChanged()

        refreshGrid = True
    End Sub

#End Region

#Region "Timer Event for Updating Position On Time"
    Private Sub Tim_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Tim_Tick can call into code that runs long enough for another tick to arrive; the flag
        ' skips that nested tick. It is cleared after the Try, so an exception does not leave it
        ' stuck.
        If timWorking Then
            Return
        End If
        timWorking = True
        Try
            ' Adds the current interval, so elapsed time is tracked correctly whether ticks come
            ' every 100 ms or every 300000 ms.
            lngTimCounter += tim.Interval

            If lngTimCounter >= TIME_INTERVAL_UPDATE_POS Then
                UpdatePositions()
                ' Accounts are refreshed on the same five-minute schedule as positions.
                If Not oAccData Is Nothing Then oAccData.UpdateAccounts()

                ' Reset only after the reload is requested. If UpdatePositions finds the worker
                ' busy, its own retry flag covers the missed reload.
                lngTimCounter = 0
            End If

            ' Each tick the queue is scanned and the first request matching one of three cases is
            ' handled: turbo-check timeout, dead request, or ready to send. At most one send
            ' happens per tick because of the Exit For.
            If collLSPRequest.Count > 0 Then
                For Each oLSPRequests As clsLSPRequests In collLSPRequest

                    ' Example: a request in state 2 whose last 0/0 reply came 81 seconds ago meets
                    ' the 80-second limit. Its position gets LSP_ERROR on all three statuses and
                    ' the request is dropped.
                    If oLSPRequests.flgStatus = 2 And DateDiff(DateInterval.Second, oLSPRequests.dtTurboCheckerStartON, DateTime.Now) >= TURBO_CKECKER_TIMEOUT Then
                        'Cancel Turbo trying, this is TimeOut Error
                        If Not oLSPRequests.isTrStopMovement Then
                            Dim oPos As clsPosition

                            If oLSPRequests.isLSPForHPos Then
                                oPos = GetLogicalPosItemByID(oLSPRequests.lngLSP_PosID)
                            Else
                                oPos = GetPosItemByID(oLSPRequests.lngLSP_PosID)
                            End If

                            If Not oPos Is Nothing Then
                                oPos.RaiseLSPStatusChangedEvent(LSP_REQ_STATUS.LSP_ERROR, LSP_REQ_STATUS.LSP_ERROR, LSP_REQ_STATUS.LSP_ERROR)
                            End If
                        End If
                        ' Removed by the same key SendLSP used, the position ID as text, whether
                        ' or not a position was found to notify.
                        collLSPRequest.Remove(CStr(oLSPRequests.lngLSP_PosID))
                    ElseIf oLSPRequests.flgStatus <> 0 And DateDiff(DateInterval.Second, oLSPRequests.dtSentON, DateTime.Now) >= DEAD_LSP_REQUEST_CHECK_TIME Then
                        'No answer for more then N sec, LSP_ERROR
                        If Not oLSPRequests.isTrStopMovement Then
                            Dim oPos As clsPosition
                            If oLSPRequests.isLSPForHPos Then
                                oPos = GetLogicalPosItemByID(oLSPRequests.lngLSP_PosID)
                            Else
                                oPos = GetPosItemByID(oLSPRequests.lngLSP_PosID)
                            End If

                            If Not oPos Is Nothing Then
                                oPos.RaiseLSPStatusChangedEvent(LSP_REQ_STATUS.LSP_ERROR, LSP_REQ_STATUS.LSP_ERROR, LSP_REQ_STATUS.LSP_ERROR)
                            End If
                        End If
                        ' Any sent request with no reply for 30 seconds since dtSentON is dropped
                        ' with an error on its position. Turbo-check requests only reach this case
                        ' after they are re-sent, because ParsLSP parks their dtSentON a century
                        ' ahead.
                        collLSPRequest.Remove(CStr(oLSPRequests.lngLSP_PosID))
                    ElseIf (oLSPRequests.flgStatus = 0) Or (oLSPRequests.flgStatus = 2 And DateDiff(DateInterval.Second, oLSPRequests.dtTurboCheckerStartON, DateTime.Now) >= TURBO_CKECKER_DELAY) Then
                        'Send LSP Position Request

                        If worker.IsBusy Then
                            ' The worker is busy, so the request stays queued and is tried again
                            ' on a later tick.
                            Exit For
                        End If

                        ' Hands the URL to the worker through a field. It must be set before
                        ' RunWorkerAsync below.
                        URL_LSPosition = oLSPRequests.strURL_ReqLSP

                        If oLSPRequests.flgStatus = 0 Then
                            ' Only a queued request moves to 1 (sent). A turbo-check request keeps
                            ' state 2, so the 80-second timeout above still applies to it.
                            oLSPRequests.flgStatus = 1
                        End If

                        ' Starts the 30-second dead-request clock for this send.
                        oLSPRequests.dtSentON = DateTime.Now
                        worker.RunWorkerAsync(LSP_SEND_REQUEST)
                        Exit For
                    End If
                Next
            Else
                ' With an empty queue the timer returns to the slow five-minute interval that
                ' SendLSP lowered to 100 ms.
                Me.tim.Interval = TIME_INTERVAL_UPDATE_POS
            End If
        Catch ex As Exception
            WriteToErrorLog("clsPositionsData, Tim_Tick : " & ex.Message)
        End Try
        timWorking = False
    End Sub
#End Region

#Region "Collectiom Data"
    ''' <summary>
    ''' Fetches logical positions newer than oClnPrms.strHPosTS and merges them into the roots.
    ''' Existing logical entries are marked first so that ParseHPos can unmark the ones still
    ''' reported. Zero-count entries are then cleaned away. Returns 1 after showing a dialog when
    ''' the reply fails to parse, otherwise 0.
    ''' </summary>
    Private Function workerDoWorkHPos(ByVal flgRefreshPosGrid As Integer) As Integer

        Dim strResp As String = ""
        ' The TS parameter limits the reply to changes after the newest logical-position TS seen
        ' so far; ParseHPos advances it.
        Dim objRequestHPos As HttpWebRequest = WebRequest.Create(strURLServer & URL_ClnHpos & "?TS=" & oClnPrms.strHPosTS)
        objRequestHPos.CookieContainer = CookieContainer
        Dim objResponseHPos As HttpWebResponse = objRequestHPos.GetResponse()
        Dim strreaderHPos As StreamReader = New StreamReader(objResponseHPos.GetResponseStream)
        Dim strResponseHPos As String = strreaderHPos.ReadToEnd
        objResponseHPos.Close()
        strreaderHPos.Close()

        ' Before parsing, every logical position is flagged for removal and every close button is
        ' re-enabled. ParseHPos clears the flag and hides the root button again for each record
        ' still present in the reply.
        For Each pos In positionsCollection
            If pos.LogicalPositions IsNot Nothing Then
                For Each logpos In pos.LogicalPositions
                    logpos.removeLogPosition = True
                    logpos.DontShowClosePosButton = False
                Next
            Else
                pos.DontShowRootClosePosButton = False
            End If
            pos.DontShowClosePosButton = False
        Next

        'Parse Response for HPos 
        Dim Error_Number As Integer = 0

        ' Either 0 or DTError.ServerCommandSyntaxError, which also covers the session-error reply
        ' "*HPOS_(end)**ERR:L**endp*".
        Error_Number = ParseHPos(strResponseHPos)
        If Error_Number <> DTError.NoError Then
            ' The dialog text is the numeric error code itself.
            DeltaFormsManager.ShowDialogWindow(Error_Number.ToString, "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            Return 1
        End If

        ' Runs after parsing, so entries whose count has just become 0 are removed in the same
        ' pass.
        CleanPositions()

        ' From worker_DoWork the argument is 0, so only a pending refreshGrid raises the refresh.
        ' From UpdateHPositions it is UPDATE_POSITIONS, so the refresh is always raised.
        If flgRefreshPosGrid = UPDATE_POSITIONS Or refreshGrid Then
            DeltaEvents.RaiseRefreshPositionsGrid()
            refreshGrid = False
        End If

        Return 0
    End Function


    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' The job code given to RunWorkerAsync.
        Dim flgRefreshPosGrid As Integer = e.Argument
        Dim strResp As String = ""
        Dim objRequest As HttpWebRequest
        Dim objResponse As HttpWebResponse
        Dim strreader As StreamReader
        Dim strResponse As String
        Dim Error_Number As Integer

        Dim positionsTempCollection As ObservableCollection(Of clsPosition) = New ObservableCollection(Of clsPosition)

        Select Case flgRefreshPosGrid
            Case UPDATE_POSITIONS 'Request Update Positions
                Try

                    ' Requests only positions changed after oClnPrms.strPosTS; ParsPos advances
                    ' that TS as records arrive.
                    objRequest = WebRequest.Create(strURLServer & URL_clnPos & "?TS=" & oClnPrms.strPosTS)
                    objRequest.CookieContainer = CookieContainer

                    objResponse = objRequest.GetResponse()
                    ' The inner Finally closes the response even when reading the stream throws.
                    Try
                        strreader = New StreamReader(objResponse.GetResponseStream)
                        strResponse = strreader.ReadToEnd

                        strreader.Close()
                    Finally
                        objResponse.Close()
                    End Try

                    'Parse Response for All Positions (no reply then an error returned)
                    Error_Number = ParsPos(strResponse)
                    ' On a parse error the logical-position fetch is skipped, so roots and logical
                    ' entries are not updated from mismatched replies.
                    If Error_Number <> 0 Then
                        WriteToErrorLog("Error while parsing positions, Error number : " & Error_Number.ToString)
                        Return
                    End If

                    ' Logical positions are always fetched after the root reply, so ParseHPos can
                    ' attach them to roots that are already current.
                    workerDoWorkHPos(0)

                Catch ex As Exception
                    WriteToErrorLog("*** clsPositionsData_worker_DoWork, RequestType = Positions: Unexpected error " & ex.Message & ".")
                End Try

            Case UPDATE_LOGICAL_POS
                ' No network work here; the completion handler still runs and processes any
                ' flgLSPUpdatePos bits.
                Return


            Case LSP_SEND_REQUEST
                Try
                    ' With no URL set, the job finishes without a request.
                    If Not URL_LSPosition Is Nothing Then
                        objRequest = WebRequest.Create(URL_LSPosition)
                        objRequest.CookieContainer = CookieContainer

                        objResponse = objRequest.GetResponse()
                        strreader = New StreamReader(objResponse.GetResponseStream)
                        strResponse = strreader.ReadToEnd

                        objResponse.Close()
                        strreader.Close()

                        ' ParsLSP returns an Object, which is compared with NoError here; only
                        ' failures are logged.
                        If ParsLSP(strResponse) <> DTError.NoError Then WriteToErrorLog("*** clsPositionData_worker_DoWork: ParsLSP Error  (" & flgRefreshPosGrid & ") ")
                    End If
                Catch ex As Exception
                    WriteToErrorLog("*** clsPositionsData_worker_DoWork, RequestType = URL_LSPosition (" & flgRefreshPosGrid & "): Unexpected error " & ex.Message & ".")
                End Try

            Case MERGE_POSITION
                Try
                    objRequest = WebRequest.Create(URL_MergeLogPositions)
                    objRequest.CookieContainer = CookieContainer

                    objResponse = objRequest.GetResponse()
                    strreader = New StreamReader(objResponse.GetResponseStream)
                    strResponse = strreader.ReadToEnd

                    objResponse.Close()
                    strreader.Close()

                    ' Equivalent to checking that the reply starts with "*MHPOS(end)*" and ends
                    ' with "*endp*". Only inside that envelope is the body checked for the error
                    ' marker, which is the only reply that gets logged.
                    If Not (Left(strResponse, 12) <> "*MHPOS(end)*" Or Right(strResponse, 6) <> "*endp*") Then
                        ' Removes the 12-character header, then the 6-character trailer, leaving
                        ' only the body.
                        strResponse = Right(strResponse, strResponse.Length - 12)
                        strResponse = Left(strResponse, strResponse.Length - 6)

                        If Left(strResponse, 7) = "*ERR:L*" Then

                        ElseIf Left(strResponse, 9) = "*!*ERROR*" Then
                            WriteToErrorLog("positionsData MERGE_POSITION parser error: " & strResponse)
                        ElseIf Left(strResponse, 5) = "*!*OK" Then

                        End If


                    End If
                    ' Set whether or not the merge reply was understood, so the completion handler
                    ' reloads positions after every merge attempt that did not throw.
                    e.Result = "UPDATE_POSITIONS"
                Catch ex As Exception
                    WriteToErrorLog("*** clsPositionsData_worker_DoWork, requestType = MERGE_POSITION : " & ex.Message)
                End Try

        End Select
    End Sub

    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' Tests each bit separately. Example: flgLSPUpdatePos = 3 runs both reloads and ends at 0.
        If (flgLSPUpdatePos And UPDATE_POSITIONS) = UPDATE_POSITIONS Then
            ' Orders are reloaded too because a finished LSP request can change them.
            UpdatePositions()
            oOrdrData.UpdateOrders("")
            flgLSPUpdatePos -= UPDATE_POSITIONS
        End If

        If (flgLSPUpdatePos And UPDATE_LOGICAL_POS) = UPDATE_LOGICAL_POS Then
            ' Runs on this thread through UpdateHPositions, and only if the worker is idle at that
            ' moment.
            UpdateHPositions()
            oOrdrData.UpdateOrders("")
            flgLSPUpdatePos -= UPDATE_LOGICAL_POS
        End If

        ' Picks up the result of a MERGE_POSITION job.
        If TypeOf e.Result Is String AndAlso DirectCast(e.Result, String) = "UPDATE_POSITIONS" Then UpdatePositions()

        'flgWorkerBusyTryAgain - in UpdatePositions function, if worker is busy , new updatepositions requst
        'is lost here flgWorkerBusyTryAgain is set, then workers reloag positions again after this call
        If flgWorkerBusyTryAgain Then
            flgWorkerBusyTryAgain = False
            UpdatePositions()
        End If

        ' Recomputed after every job, because counts and prices may have changed.
        UpdateTotalValuePercent()

        RaiseEvent PositionsUpdated()

    End Sub
    ''' <summary>
    ''' Parses a positions reply wrapped in "*POS__(end)*" … "*endp*" into root positions. It
    ''' updates existing ones in place, appends new ones, and defers records for unknown
    ''' instruments. Returns ServerCommandSyntaxError for a bad envelope or the session-error reply,
    ''' and 0 otherwise, including an empty body.
    ''' </summary>
    Private Function ParsPos(ByVal strResponse As String) As Integer
        Dim Positions() As String
        Dim posParams() As String

        Dim i As Integer = 0
        Dim intErrNo As Integer = -1
        Dim k As Integer = i

        Dim dblTmp As New Double
        Dim lngTmp As New Long
        Dim intTaxChange As Integer

        Dim intPosOnSrvCount As Integer
        Dim intPosOnSrvParamCount As Integer = 0
        Dim strInstFCode As String = ""
        Dim strPosCurID As String = ""
        Dim strCurID As String = ""
        Dim oInstr As clsInstr
        Dim oPosition As clsPosition
        Dim Error_Number As New DTError
        Dim PositionAdded As Boolean = False

        '*POS__(001)_!0#EURGBP#16-05-2008#10:30:00##16-05-2008#10:30:35##!"
        '1 trailing sep #, ten of them on each Instrument; #*ERR:S#
        '1+10*n, = k
        If Left(strResponse, 12) <> "*POS__(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*POS__(end)**ERR:L**endp*" Then

            ' The exact reply "*POS__(end)**ERR:L**endp*" has a valid envelope but is rejected
            ' here in the same way as a malformed one.
            intErrNo = DTError.ServerCommandSyntaxError
            Return intErrNo
        Else
            ' Example: "*POS__(end)*A!B*endp*" becomes "A!B", which the Split below turns into two
            ' records.
            strResponse = Right(strResponse, strResponse.Length - 12)
            strResponse = Left(strResponse, strResponse.Length - 6)

            If strResponse.Length = 0 Then
                Exit Function
            End If
        End If


        ' Records are separated by '!' and fields within a record by '#'.
        Positions = strResponse.Split("!"c)
        intPosOnSrvCount = Positions.Length - 1
        'write delayed parsing
        'Change  on the fly

        For i = 0 To intPosOnSrvCount
            posParams = Positions(i).Split("#"c)
            intPosOnSrvParamCount = posParams.Length - 1

            oInstr = Nothing

            ' The instrument is looked up by feed code, but the root position is then matched by
            ' display code.
            strInstFCode = posParams(POS_INSTR_CODE)
            oInstr = oInstData.GetInstrByFCode(strInstFCode)
            If oInstr Is Nothing Then
                ' The TS is advanced even for an unknown instrument, because the whole reply is
                ' handed to delayed parsing below instead of being fetched again.
                If oClnPrms.strPosTS < posParams(POS_TS) Then
                    oClnPrms.strPosTS = posParams(POS_TS)
                End If

                ' A non-empty record for an instrument not yet loaded stores the reply for later
                ' parsing and asks for the instrument list to be reloaded. A record with zero
                ' count and zero revaluation is ignored.
                If CDbl(posParams(POS_COUNT)) <> 0 Or CDbl(posParams(POS_TOT_REV)) <> 0 Then
                    calc.PutDelayedParsingOfResp(strResponse, ParserName.POS, "!")
                    'no change to be done on the fly
                    oInstData.UpdateInstrsFromDS("")
                End If
            Else



                Try
                    PositionAdded = False
                    ' Nothing means no root exists yet for this display code. The new object is
                    ' filled in first and only appended at the end of the Try.
                    oPosition = GetPosItem(oInstr.strDispCode)
                    If oPosition Is Nothing Then

                        oPosition = New clsPosition
                        oPosition.strFeedCode = posParams(POS_INSTR_CODE)
                        oPosition.IntKind = oInstr.intKind
                        oPosition.intRound_Pips = oInstr.intRound_Pips
                        oPosition.dblMargin = oInstr.dblMargin
                        oPosition.strPosCurrID = oInstr.strCurrency
                        oPosition.strDispCode = oInstr.strDispCode
                        oPosition.oMrkt = oInstr.oMrkt


                        ' If the cross formula cannot be loaded, a dialog is shown and the problem
                        ' is logged, but the position is still added.
                        If oPosition.oFM.intMultiply = -2 Then    'Cross Rate pair not calculated, load it from DB.
                            calc.GetFullMatch(oPosition.strPosCurrID, oClnPrms.strClnCurrency, oPosition.oFM, Error_Number)
                            If Error_Number <> DTError.NoError Then
                                DeltaFormsManager.ShowDialogWindow(My.Resources.IncorrectCalculatedData, My.Resources.Positions, -1, False, "", MessageTypeEnum.Info)
                                WriteToErrorLog("*** Parspos: Misiing cross formula while parsing data. Attention, incorrect calcualted data!!!")
                            End If
                        End If

                        PositionAdded = True
                    End If
                    oPosition.lngInstrID = posParams(POS_INSTR)

                    dblTmp = calc.Srv2LocDbl(posParams(POS_COUNT))
                    ' intHasChnged is set when count, average price, total revaluation, stop or
                    ' limit differ from the previous values. It is never reset here, so it stays 1
                    ' once set.
                    If oPosition.dblPosCount <> dblTmp Then oPosition.intHasChnged = 1
                    oPosition.dblPosCount = dblTmp

                    dblTmp = calc.Srv2LocDbl(posParams(POS_AVER_PRX))
                    If oPosition.dblAverPrice <> dblTmp Then oPosition.intHasChnged = 1
                    oPosition.dblAverPrice = dblTmp


                    dblTmp = calc.Srv2LocDbl(posParams(POS_TOT_REV))
                    If oPosition.dblTotalReval <> dblTmp Then oPosition.intHasChnged = 1
                    oPosition.dblTotalReval = dblTmp

                    ' Fees and win total are overwritten without being checked for change.
                    oPosition.dblFeesInstr = calc.Srv2LocDbl(posParams(POS_LAST_INEREST))

                    oPosition.strCurIDTax = posParams(POS_CURR_OF_TAX)
                    oPosition.dblWinTotal = calc.Srv2LocDbl(posParams(POS_WIN_PRX))

                    dblTmp = calc.Srv2LocDbl(posParams(POS_STOP_PRX))
                    If oPosition.dblPosSPrx <> dblTmp Then oPosition.intHasChnged = 1
                    oPosition.dblPosSPrx = dblTmp

                    ' Keeps the server's stop separately from dblPosSPrx, which other code may
                    ' edit locally.
                    oPosition.dblPosSPrxOnSrvr = dblTmp

                    dblTmp = calc.Srv2LocDbl(posParams(POS_LIMIT_PRX))
                    If oPosition.dblPosLPrx <> dblTmp Then oPosition.intHasChnged = 1
                    oPosition.dblPosLPrx = dblTmp

                    oPosition.lngClnPosID = posParams(POS_ID)
                    oPosition.intTrPips = CInt(posParams(POS_TR_PIPS))

                    ' For instrument kinds other than 2 and 4, the raw pip value is scaled by the
                    ' instrument's rounding. Example: raw 50 with intRound_Pips 1 gives 50 / 10 =
                    ' 5.
                    If oPosition.IntKind <> 2 And oPosition.IntKind <> 4 Then
                        oPosition.intTrPips = oPosition.intTrPips / (10 ^ (oPosition.CurInstrument.intRound_Pips))
                    End If

                    oPosition.strPosTS = posParams(POS_TS)

                    oPosition.Fee = calc.Srv2LocDbl(posParams(POS_TAX))
                    oPosition.LastInterestVal = calc.Srv2LocDbl(posParams(POS_Interest))
                    oPosition.DailyRevalSI = Math.Round(calc.Srv2LocDbl(posParams(POS_DailyRevalSI)), 2)

                    ' A change on any record makes the method refresh accounts once, after the
                    ' loop.
                    If oPosition.intHasChnged = 1 Then intTaxChange = 1

                    ' Timestamps are compared as strings, and the greatest one is kept for the
                    ' next request's TS parameter.
                    If oClnPrms.strPosTS < oPosition.strPosTS Then
                        oClnPrms.strPosTS = oPosition.strPosTS
                    End If

                    ' The object is appended only after every field is set, so observers of the
                    ' collection never see a half-filled new position.
                    If PositionAdded Then positionsCollection.Add(oPosition)

                Catch ex As Exception
                    ' A bad record is logged and skipped; the remaining records are still parsed.
                    WriteToErrorLog("*** ParsPos: " & ex.ToString)
                End Try
            End If
        Next

        If intTaxChange = 1 Then
            If oAccData IsNot Nothing Then oAccData.UpdateAccounts()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sets PosValueInPercent on each root position to its share of the summed absolute values.
    ''' Example: values 300 and 100 give a total of 400, so 75 and 25.
    ''' </summary>
    Public Sub UpdateTotalValuePercent()
        Try
            Dim Error_Number As DTError
            Dim TotAbsValue As Double = 0
            For Each Pos As clsPosition In positionsCollection
                If Pos.IsValueInAccCurrency = True Then
                    TotAbsValue += Math.Abs(Pos.PosValue)
                Else
                    ' When the value is not already in account currency, |count| × average price
                    ' is converted from the instrument currency to the client currency with the
                    ' "BS" mode, and the same formula is used again in the second loop.
                    TotAbsValue += calc.CurrConvert(Pos.CurInstrument.Currency, Math.Abs(Pos.dblPosCount) * Pos.dblAverPrice, oClnPrms.strClnCurrency, "BS", Error_Number)
                End If
            Next

            For Each pos As clsPosition In positionsCollection
                If pos.IsValueInAccCurrency = True Then
                    pos.PosValueInPercent = Math.Abs(pos.PosValue) / TotAbsValue * 100.0
                Else
                    pos.PosValueInPercent = calc.CurrConvert(pos.CurInstrument.Currency, Math.Abs(pos.dblPosCount) * pos.dblAverPrice, oClnPrms.strClnCurrency, "BS", Error_Number) / TotAbsValue * 100.0
                End If
            Next

        Catch ex As Exception
            WriteToErrorLog("UpdateTotalValuePercent: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a logical-position reply wrapped in "*HPOS_(end)*" … "*endp*". It creates a root
    ''' position if needed, then creates or updates the logical entry by ID under that root and in
    ''' the flat list. Envelope and return rules are the same as in ParsPos.
    ''' </summary>
    Private Function ParseHPos(ByVal strResponse As String) As Integer
        Dim PositionsH() As String
        Dim posParamsH() As String
        Dim i As Integer = 0
        Dim intErrNo As Integer = -1
        Dim k As Integer = i

        Dim dblTmp As New Double
        Dim lngTmp As New Long
        Dim intTaxChange As Integer

        Dim intPosOnSrvCount As Integer
        Dim intPosOnSrvParamCount As Integer = 0
        Dim strInstFCode As String = ""
        Dim strPosCurID As String = ""
        Dim strCurID As String = ""
        Dim oInstr As clsInstr
        Dim oPositionCur As clsPosition
        Dim Error_Number As New DTError
        oPositionCur = Nothing

        '*POS__(001)_!0#EURGBP#16-05-2008#10:30:00##16-05-2008#10:30:35##!"
        '1 trailing sep #, ten of them on each Instrument; #*ERR:S#
        '1+10*n, = k
        If Left(strResponse, 12) <> "*HPOS_(end)*" Or Right(strResponse, 6) <> "*endp*" Or strResponse = "*HPOS_(end)**ERR:L**endp*" Then
            ' The session-error reply "*HPOS_(end)**ERR:L**endp*" is rejected here together with
            ' malformed replies.
            intErrNo = DTError.ServerCommandSyntaxError

            Return intErrNo
        Else
            ' Removes the 12-character header and the 6-character trailer, as in ParsPos.
            strResponse = Right(strResponse, strResponse.Length - 12)
            strResponse = Left(strResponse, strResponse.Length - 6)

            If strResponse.Length = 0 Then
                Exit Function
            End If
        End If


        PositionsH = strResponse.Split("!"c)
        intPosOnSrvCount = PositionsH.Length - 1
        'write delayed parsing
        'Change  on the fly

        For i = 0 To intPosOnSrvCount
            posParamsH = PositionsH(i).Split("#"c)
            intPosOnSrvParamCount = posParamsH.Length - 1

            oInstr = Nothing

            ' The feed code sits at index 2 in this layout, unlike POS_INSTR_CODE.
            strInstFCode = posParamsH(HPOS_INSTR_FEEDCODE)
            oInstr = oInstData.GetInstrByFCode(strInstFCode)
            If oInstr Is Nothing Then
                If oClnPrms.strHPosTS < posParamsH(HPOS_POS_TS) Then
                    oClnPrms.strHPosTS = posParamsH(HPOS_POS_TS)
                End If

                ' Only a non-zero count triggers delayed parsing and an instrument reload. The TS
                ' above is advanced in either case.
                If CDbl(posParamsH(HPOS_COUNT)) <> 0 Then
                    calc.PutDelayedParsingOfResp(strResponse, ParserName.HPOS, "!")
                    'no change to be done on the fly
                    oInstData.UpdateInstrsFromDS("")
                End If
            Else
                Try
                    Dim oPositionLog As clsPosition
                    ' The root is matched by display code. A missing root is created so that
                    ' logical entries always have a parent.
                    oPositionCur = GetPosItem(oInstr.strDispCode)
                    If oPositionCur Is Nothing Then
                        oPositionCur = New clsPosition
                        oPositionCur.FeedCode = oInstr.FeedCode
                        oPositionCur.IntKind = oInstr.intKind
                        oPositionCur.intRound_Pips = oInstr.intRound_Pips
                        oPositionCur.dblMargin = oInstr.dblMargin
                        oPositionCur.strPosCurrID = oInstr.strCurrency
                        oPositionCur.strDispCode = oInstr.strDispCode
                        oPositionCur.lngInstrID = oInstr.lngInstrID
                        'Instrument category for log positions validation
                        oPositionCur.oMrkt = oInstr.oMrkt

                        ' Runs on the worker thread, so the append is marshalled to the UI
                        ' dispatcher and finishes before the method goes on.
                        Application.Current.Dispatcher.Invoke(Sub() Me.positionsCollection.Add(oPositionCur))

                        If oPositionCur.oFM.intMultiply = -2 Then    'Cross Rate pair not calculated, load it from DB.
                            calc.GetFullMatch(oPositionCur.strPosCurrID, oClnPrms.strClnCurrency, oPositionCur.oFM, Error_Number)
                            If Error_Number <> DTError.NoError Then
                                DeltaFormsManager.ShowDialogWindow(My.Resources.IncorrectCalculatedData, My.Resources.Positions, -1, False, "", MessageTypeEnum.Info)
                                WriteToErrorLog("*** Parspos: Misiing cross formula while parsing data. Attention, incorrect calcualted data!!!")
                            End If
                        End If
                    End If

                    ' Searches only this root's logical entries for the record ID.
                    oPositionLog = oPositionCur.GetLogicPosItemByID(posParamsH(HPOS_ID))
                    If oPositionLog Is Nothing Then
                        oPositionLog = New clsPosition
                        oPositionLog.strDispCode = oPositionCur.strDispCode
                        oPositionLog.FeedCode = oPositionCur.FeedCode
                        oPositionLog.IntKind = oPositionCur.IntKind
                        oPositionLog.intRound_Pips = oPositionCur.intRound_Pips
                        oPositionLog.dblMargin = oPositionCur.dblMargin
                        ' The first logical entry under a root creates its list and forces a grid
                        ' refresh, because the row now gains children.
                        If oPositionCur.LogicalPositions Is Nothing Then
                            oPositionCur.LogicalPositions = New ObservableCollectionEx(Of clsPosition)
                            refreshGrid = True


                        End If

                        ' Appended to the root's list and to the flat list in one dispatcher call,
                        ' so the two collections change together.
                        Application.Current.Dispatcher.Invoke(Sub()
                                                                  oPositionCur.LogicalPositions.Add(oPositionLog)
                                                                  Me._logPositionsCollection.Add(oPositionLog)
                                                              End Sub)

                        ' The logical entry's cross formula is loaded for the root's currency
                        ' against the client currency.
                        If oPositionLog.oFM.intMultiply = -2 Then    'Cross Rate pair not calculated, load it from DB.
                            calc.GetFullMatch(oPositionCur.strPosCurrID, oClnPrms.strClnCurrency, oPositionLog.oFM, Error_Number)
                            If Error_Number <> DTError.NoError Then
                                DeltaFormsManager.ShowDialogWindow(My.Resources.IncorrectCalculatedData, My.Resources.Positions, -1, False, "", MessageTypeEnum.Info)
                                WriteToErrorLog("*** ParsHPos: Misiing cross formula for " & oPositionCur.strPosCurrID & " / " & oClnPrms.strClnCurrency & " while parsing data. Attention, incorrect calcualted data!!!")
                            End If
                        End If
                    End If

                    ' Count, prices and trailing pips are overwritten on every pass, with no
                    ' change tracking as in ParsPos.
                    oPositionLog.lngClnPosID = posParamsH(HPOS_ID)
                    oPositionLog.dblPosCount = calc.Srv2LocDbl(posParamsH(HPOS_COUNT))
                    oPositionLog.dblAverPrice = calc.Srv2LocDbl(posParamsH(HPOS_AVER_PRX))
                    oPositionLog.dblPosSPrx = calc.Srv2LocDbl(posParamsH(HPOS_STOP_PRX))
                    oPositionLog.dblPosSPrxOnSrvr = calc.Srv2LocDbl(posParamsH(HPOS_STOP_PRX))
                    oPositionLog.dblPosLPrx = calc.Srv2LocDbl(posParamsH(HPOS_LIMIT_PRX))
                    ' Trailing pips are scaled exactly as in ParsPos, for kinds other than 2 and
                    ' 4.
                    oPositionLog.intTrPips = CInt(posParamsH(HPOS_TR_PIPS))

                    If oPositionLog.IntKind <> 2 And oPositionLog.IntKind <> 4 Then
                        oPositionLog.intTrPips = oPositionLog.intTrPips / (10 ^ (oPositionLog.CurInstrument.intRound_Pips))
                    End If

                    oPositionLog.LogicPosDateTime = calc.Srv2LocDT(posParamsH(HPOS_DATE))
                    oPositionLog.strPosTS = posParamsH(HPOS_POS_TS)
                    oPositionLog.PositionOpenOrdId = posParamsH(HPOS_OPENORDID)
                    oPositionLog.PositionTypeOpenOrd = posParamsH(HPOS_TYPEOPENORD)

                    ' Currency, instrument ID and tax currency are copied from the root on every
                    ' pass, so the child follows the root.
                    oPositionLog.strPosCurrID = oPositionCur.strPosCurrID
                    oPositionLog.lngInstrID = oPositionCur.lngInstrID
                    oPositionLog.strCurIDTax = oPositionCur.strCurIDTax
                    oPositionLog.IsLogicalPos = True
                    ' Clears the removal mark that workerDoWorkHPos set, showing this record is
                    ' still on the server.
                    oPositionLog.removeLogPosition = False
                    'Instrument category for log positions validation

                    Dim inst As clsInstr = oInstData.getInstrByDCode(oPositionLog.strDispCode)
                    ' If the display code is unknown, the market object set at creation is kept.
                    If Not inst Is Nothing Then
                        oPositionLog.oMrkt = inst.oMrkt
                    End If

                    If oPositionCur.oFM.intMultiply = -2 Then    'Cross Rate pair not calculated, load it from DB.
                        calc.GetFullMatch(oPositionCur.strPosCurrID, oClnPrms.strClnCurrency, oPositionCur.oFM, Error_Number)
                        If Error_Number <> DTError.NoError Then
                            DeltaFormsManager.ShowDialogWindow(My.Resources.IncorrectCalculatedData, My.Resources.Positions, -1, False, "", MessageTypeEnum.Info)
                            WriteToErrorLog("*** ParsHPos: Missing cross formula while parsing data. Attention, incorrect calcualted data!!!")
                        End If
                    End If

                    ' A root with logical entries hides its own close button. CleanPositions shows
                    ' it again once the list is empty.
                    oPositionCur.DontShowRootClosePosButton = True

                    ' Compared as strings; the greatest logical-position TS is kept for the next
                    ' request.
                    If oClnPrms.strHPosTS < oPositionLog.strPosTS Then
                        oClnPrms.strHPosTS = oPositionLog.strPosTS
                    End If
                Catch ex As Exception
                    WriteToErrorLog("*** ParsHPos: " & ex.ToString)
                End Try
            End If
        Next

        ' Returns 0 even when single records threw, because those are only logged.
        Return 0
    End Function


    ''' <summary>
    ''' Parses one LSP reply and updates the matching queued request. Both statuses 0 switch it to
    ''' turbo-check polling; other statuses raise them on the position, clear the finished parts of
    ''' intWP, and remove the request once nothing is left. Returns SystemError, SessionInterrupted,
    ''' 1 for empty or out-of-range data, and otherwise 0 or NoError.
    ''' </summary>
    Public Function ParsLSP(ByVal strResponse) As Object

        Dim aQueue() As String

        Dim Error_Number As New DTError

        '*LSP__(001)_!P_ID#1#S_ID#1#ERR_CODE#1#'
        'p   = point = !
        'n   = number of TR stops sent
        'x   = total number of TR stops
        'aim = SL stop with total number of TR stops==only for SL

        'final message:
        '*LSPR(001)!TRS*ERR:Lim2Buy*CNTRSL*3*CNTRSP*4**CNTRTP*1*ITEM_ID*77001*LSPSTAT_SL*7*LSPSTAT_TP*2*LSPSTAT_TR*3*LSPSTAT_AIM*7#
        '*endp*
        'describe the position and show for itr which ordertype
        '#interest type 1=position 2=pendingorder 3=trailingstop 4=aimstop')

        Dim intLPStatus As Integer = 0
        Dim intSPStatus As Integer = 0
        Dim lngReqID As Long = 0
        Dim oLSPReq As clsLSPRequests
        Dim strReqIdClnt As String

        Dim strErrorCode As String = ""
        Dim strMessage As String = ""
        Dim strData As String = ""

        Error_Number = DTError.NoError
        Dim intWPLeft As ReqWhoLSP

        strReqIdClnt = ""

        ' Returns SystemError unless the reply is wrapped in "*LSP__(end)*" … "*endp*".
        If Left(CStr(strResponse), 12) <> "*LSP__(end)*" Or Right(CStr(strResponse), 6) <> "*endp*" Then
            Return DTError.SystemError
        Else
            ' Removes the 12-character header and the 6-character trailer.
            strResponse = Right(CStr(strResponse), strResponse.length - 12)
            strResponse = Left(CStr(strResponse), strResponse.length - 6)

            ' The session marker is checked before the general "*ERR:" test below, so it gets its
            ' own code.
            If Left(CStr(strResponse), 7) = "*ERR:L*" Then Return DTError.SessionInterrupted

            If strResponse.length = 0 Then
                Return 1
            End If
        End If

        If Left(CStr(strResponse), 5) = "*ERR:" Then
            Return DTError.SystemError
        End If

        ' Expects at least four '!'-separated fields: server request ID, LP status, SP status,
        ' client request ID. Non-numeric text throws, and the exception reaches the caller's
        ' Catch.
        aQueue = strResponse.Split("!")
        lngReqID = aQueue(0)
        intLPStatus = CLng(aQueue(1))
        intSPStatus = CLng(aQueue(2))
        strReqIdClnt = CLng(aQueue(3))

        ' Example: a reply of "12!2!5!…" is rejected because the SP status 5 is above 4.
        If lngReqID < 1 Or intLPStatus < 0 Or intSPStatus < 0 Or intLPStatus > 4 Or intSPStatus > 4 Then
            Return 1
        End If

        oLSPReq = Nothing
        ' The reply is matched to a queued request by the client request ID, not by position ID.
        For Each ItemInQueue As clsLSPRequests In collLSPRequest
            If ItemInQueue.strReqID_Clnt = strReqIdClnt Then
                oLSPReq = ItemInQueue
                Exit For
            End If
        Next

        ' A reply with no matching request is accepted and ignored.
        If oPosData Is Nothing Or oLSPReq Is Nothing Then Return DTError.NoError

        ' Both statuses 0: the request switches to turbo-check polling.
        If intLPStatus = 0 And intSPStatus = 0 Then
            oLSPReq.flgStatus = 2 ' LSPTurboCAllBtn
            oLSPReq.dtTurboCheckerStartON = DateTime.Now
            ' Pushing dtSentON a century ahead keeps Tim_Tick's 30-second dead check from firing
            ' until the next actual send resets it.
            oLSPReq.dtSentON = DateAdd(DateInterval.Year, 100, Now)
            oLSPReq.lngLSPReqID = lngReqID
            ' A new client ID and a URL carrying the server request ID in ROI make the next send
            ' poll that server request instead of placing a new one.
            oLSPReq.strReqID_Clnt = GetReqID()
            oLSPReq.strURL_ReqLSP = strURLServer & URL_ReqLSP & "?PI=0&LP=0&SP=0&WP=0&II=0&ROI=" & oLSPReq.lngLSPReqID & "&ClnRID=" & oLSPReq.strReqID_Clnt
        Else
            'Update Position grid with new information
            Dim intNewLPStatus As Integer = 0
            Dim intNewSPStatus As Integer = 0
            Dim intNewWPStatus As Integer = 0
            Dim LSP_Status_Now As LSP_REQ = LSP_REQ.NO_ACT

            ' Status 2 adds a confirm flag and status 3 adds a cancel flag; other values add
            ' nothing.
            If intLPStatus = 2 Then
                LSP_Status_Now = LSP_Status_Now Or LSP_REQ.CONF_LP
            ElseIf intLPStatus = 3 Then
                LSP_Status_Now = LSP_Status_Now Or LSP_REQ.CANC_LP
            End If

            If intSPStatus = 2 Then
                LSP_Status_Now = LSP_Status_Now Or LSP_REQ.CONF_SP
            ElseIf intSPStatus = 3 Then
                LSP_Status_Now = LSP_Status_Now Or LSP_REQ.CANC_SP
            End If

            ' A trailing-stop request always counts as a confirmed stop.
            If oLSPReq.intWP = ReqWhoLSP.TR_SP Then
                LSP_Status_Now = LSP_Status_Now Or LSP_REQ.CONF_SP
            End If

            ' Turns the combined flags and the original intWP into the three per-part statuses
            ' checked below.
            calc.ConvLSPRetStatus(LSP_Status_Now, oLSPReq.intWP, intNewLPStatus, intNewSPStatus, intNewWPStatus)

            Dim oPos As clsPosition

            ' The position is searched in the list the request was queued for.
            If oLSPReq.isLSPForHPos Then
                oPos = oPosData.GetLogicalPosItemByID(oLSPReq.lngLSP_PosID)
            Else
                oPos = oPosData.GetPosItemByID(oLSPReq.lngLSP_PosID)
            End If

            ' Working copy of the requested parts; each part is removed once it reaches a final
            ' state.
            intWPLeft = oLSPReq.intWP

            If Not oPos Is Nothing Then
                If Not oLSPReq.isTrStopMovement Then
                    ' The raw LP and SP statuses from the reply are passed on, together with the
                    ' converted status for the requested part.
                    oPos.RaiseLSPStatusChangedEvent(intLPStatus, intSPStatus, intNewWPStatus)

                    ' Example: intWP = LP + SP. The LP reaches CONF_SLIP while the SP does not, so
                    ' only SP is left and the request stays queued.
                    If (intWPLeft And ReqWhoLSP.LP) = ReqWhoLSP.LP And (intNewLPStatus = LSP_REQ_STATUS.CONF_SLIP Or intNewLPStatus = LSP_REQ_STATUS.MISSED_MARKET Or intNewLPStatus = LSP_REQ_STATUS.LSP_EXECUTED_ON_SERVER) Then
                        intWPLeft -= ReqWhoLSP.LP
                    End If

                    If ((intWPLeft And ReqWhoLSP.SP) = ReqWhoLSP.SP) And (intNewSPStatus = LSP_REQ_STATUS.CONF_SLIP Or intNewSPStatus = LSP_REQ_STATUS.MISSED_MARKET Or intNewSPStatus = LSP_REQ_STATUS.LSP_EXECUTED_ON_SERVER) Then
                        intWPLeft -= ReqWhoLSP.SP
                    End If
                    ' A trailing-stop part always counts as finished after one reply.
                    If (intWPLeft And ReqWhoLSP.TR_SP) = ReqWhoLSP.TR_SP Then
                        intWPLeft -= ReqWhoLSP.TR_SP
                    End If
                Else
                    ' Records the execution time that SendLSP's intHoldExecAfterNSec check
                    ' compares against. Only the SP part is cleared for a stop movement.
                    oPos.dtLastExecutedTrStop = Now
                    If ((intWPLeft And ReqWhoLSP.SP) = ReqWhoLSP.SP) Then
                        intWPLeft -= ReqWhoLSP.SP

                    End If
                End If
            End If


            ' All parts finished, or none requested. If no position was found, intWP is unchanged,
            ' so the request stays until Tim_Tick's dead check removes it.
            If intWPLeft <= 0 Then
                oLSPReq.dtSentON = DateAdd(DateInterval.Year, 100, Now)
                'set time to future for deletation in 30 sec
                If oLSPReq.isLSPForHPos Then
                    ' The bit makes worker_AsyncCompleted reload logical or root positions, plus
                    ' orders, after this job.
                    flgLSPUpdatePos = flgLSPUpdatePos Or UPDATE_LOGICAL_POS
                Else
                    flgLSPUpdatePos = flgLSPUpdatePos Or UPDATE_POSITIONS
                End If
                ' Removed on the dispatcher thread, where Tim_Tick also walks the collection. The
                ' Contains check allows for a removal by Tim_Tick in between.
                Application.Current.Dispatcher.Invoke(Sub()
                                                          If oPosData.collLSPRequest.Contains(CStr(oLSPReq.lngLSP_PosID)) Then
                                                              oPosData.collLSPRequest.Remove(CStr(oLSPReq.lngLSP_PosID))
                                                          End If
                                                      End Sub)
            End If
        End If

        ' Set on every successfully parsed reply, so the next logical-position load refreshes the
        ' grid.
        refreshGrid = True

        Return 0
    End Function

#End Region

#Region "Collectiom Items"

    ''' <summary>
    ''' Removes logical entries with a zero count, then removes roots whose own count is 0 and that
    ''' have no logical entries left. The loops run backwards so that RemoveAt does not shift
    ''' indexes not yet visited. It also decides again whether each root shows its close button.
    ''' </summary>
    Private Sub CleanPositions()
        Dim i As Integer
        Try
            ' Example: a root with count 0 and one logical entry with count 0 first loses the
            ' entry, then, with its list empty, is removed itself.
            For i = Collection.Count - 1 To 0 Step -1

                Dim pos As clsPosition = Collection.Item(i)

                If Not pos.LogicalPositions Is Nothing Then

                    For j = pos.LogicalPositions.Count - 1 To 0 Step -1
                        If pos.LogicalPositions.Item(j).dblPosCount = 0 Then
                            refreshGrid = True
                            ' Logical removals are marshalled to the UI dispatcher, and each
                            ' removed entry is disposed there after leaving both lists.
                            Application.Current.Dispatcher.Invoke(Sub()
                                                                      '' hack Changing _logPositionsCollection here cause ui thread crash(List<T> is not thread sate collection)
                                                                      '' and postponing backend collection update until ui thread release it by clearing clsPositionViewModel.LogPositions

                                                                      Dim deleting_pos As clsPosition = pos.LogicalPositions.Item(j)
                                                                      Me._logPositionsCollection.Remove(pos.LogicalPositions.Item(j))
                                                                      pos.LogicalPositions.RemoveAt(j)
                                                                      deleting_pos.DisposeMe()
                                                                      deleting_pos = Nothing
                                                                  End Sub)
                        End If
                    Next

                    'Disabeling root close btn if all Logical positions are closed, and only root pos left.
                    If pos.LogicalPositions.Count = 0 Then
                        ' With no logical entries left, the root's close button is shown again.
                        pos.DontShowRootClosePosButton = False
                    End If

                Else
                    pos.DontShowRootClosePosButton = False
                End If

                'Entire instrument is closed
                If pos.dblPosCount = 0 Then
                    'Remove Log positions if any
                    If Not pos.LogicalPositions Is Nothing Then
                        ' A zero-count root is kept while it still has logical entries.
                        If pos.LogicalPositions.Count = 0 Then
                            Collection.RemoveAt(i)
                            pos.DisposeMe()
                            pos = Nothing
                        End If
                    Else
                        Collection.RemoveAt(i)
                        pos.DisposeMe()
                        pos = Nothing
                    End If
                End If

            Next
        Catch ex As Exception
            WriteToErrorLog("PositionsData.CleanPositions error: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the root whose display code matches, or Nothing. If two roots share a code,
    ''' SingleOrDefault throws, and the Catch also returns Nothing.
    ''' </summary>
    Public Function GetPosItem(ByVal strInstDispCode As String) As clsPosition
        Dim oClnPosition As clsPosition
        Try
            If positionsCollection.Count > 0 Then
                oClnPosition = positionsCollection.SingleOrDefault(Function(pos) pos.strDispCode = strInstDispCode)
            Else
                oClnPosition = Nothing
            End If

        Catch ex As Exception
            oClnPosition = Nothing
        End Try
        Return oClnPosition
    End Function

    ''' <summary>
    ''' Returns the first root whose lngClnPosID matches, or Nothing if none does.
    ''' </summary>
    Public Function GetPosItemByID(ByVal lngClnPosID As Long) As clsPosition

        Dim query = positionsCollection.Where(Function(pos) pos.lngClnPosID = lngClnPosID)

        Dim orders As New ObservableCollection(Of clsPosition)(query)

        If orders.Count = 0 Then
            Return Nothing
        End If

        Return orders(0)

    End Function

    ''' <summary>
    ''' Same as GetPosItemByID, but searches the flat list of logical positions.
    ''' </summary>
    Public Function GetLogicalPosItemByID(ByVal lngClnPosID As Long) As clsPosition

        Dim query = _logPositionsCollection.Where(Function(pos) pos.lngClnPosID = lngClnPosID)

        Dim orders As New ObservableCollection(Of clsPosition)(query)

        If orders.Count = 0 Then
            Return Nothing
        End If

        Return orders(0)

    End Function

    ''' <summary>
    ''' Counts logical positions across all roots that have this display code.
    ''' </summary>
    Public Function GetInstrumentLogicalPosCount(ByVal DispCode As String) As Integer
        Dim query = _logPositionsCollection.Where(Function(pos) pos.strDispCode = DispCode)

        Dim orders As New ObservableCollection(Of clsPosition)(query)

        Return orders.Count
    End Function

#End Region

#Region "Get/Send Data from/to Server and Client"

    ''' <summary>
    ''' Replacing the instance through the setter also changes what the parsers, CleanPositions and
    ''' StopWork act on.
    ''' </summary>
    Public Property Collection() As ObservableCollectionEx(Of clsPosition)
        Get
            Return positionsCollection

        End Get
        Set(ByVal Value As ObservableCollectionEx(Of clsPosition))
            positionsCollection = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only: entries are added only by ParseHPos and removed only by CleanPositions.
    ''' </summary>
    Public ReadOnly Property LogicalPositionsCollection() As ObservableCollectionEx(Of clsPosition)
        Get
            Return _logPositionsCollection

        End Get

    End Property

    ''' <summary>
    ''' Parses a caller-supplied positions reply on the caller's thread. The grid refresh is raised
    ''' even if the parser returns an error.
    ''' </summary>
    Public Sub SendRespPosParser(ByVal strResp_loc As String)
        ParsPos(strResp_loc)
        'Return to Positions.MainLoop * >>>

        DeltaEvents.RaiseRefreshPositionsGrid()


    End Sub
    ''' <summary>
    ''' Same as SendRespPosParser, for a logical-position reply.
    ''' </summary>
    Public Sub SendRespHPosParser(ByVal strResp_loc As String)
        ParseHPos(strResp_loc)
        'Return to Positions.MainLoop * >>>

        DeltaEvents.RaiseRefreshPositionsGrid()

    End Sub

    ''' <summary>
    ''' Returns True if a reload job was started. If the worker is busy, it returns False and sets
    ''' flgWorkerBusyTryAgain so the completion handler runs the reload later; the _refreshGrid
    ''' request is not kept in that case.
    ''' </summary>
    Public Function UpdatePositions(Optional ByVal _refreshGrid As Boolean = False) As Boolean
        If Not worker.IsBusy Then
            If _refreshGrid Then
                refreshGrid = True
            End If

            worker.RunWorkerAsync(UPDATE_POSITIONS)
            Return True
        Else
            flgWorkerBusyTryAgain = True
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reloads only logical positions, synchronously on the caller's thread. Passing
    ''' UPDATE_POSITIONS forces a grid refresh. Nothing happens if the worker is busy, and no retry
    ''' is recorded.
    ''' </summary>
    Public Sub UpdateHPositions()
        If Not worker.IsBusy Then
            workerDoWorkHPos(UPDATE_POSITIONS)
        End If
    End Sub

    Public Sub ReloadPositions()
        If Not worker.IsBusy Then
            Dim i As Integer

            ' Removing index 0 Count times empties the list before the full reload. The TS kept in
            ' oClnPrms is not reset here.
            For i = 0 To Collection.Count - 1
                Collection.RemoveAt(0)
            Next

            worker.RunWorkerAsync(UPDATE_POSITIONS)
        End If
    End Sub

    ''' <summary>
    ''' Checks a limit/stop/trailing change for one root or logical position, then queues or
    ''' re-queues an LSP request for Tim_Tick to send. Each rejection returns its own DTError. No
    ''' network call happens here: queuing sets the timer to 100 ms, and NoError means the request
    ''' was queued or had nothing to send.
    ''' </summary>
    Public Function SendLSP(ByVal lngPID As Long, ByVal dblLP As Double, ByVal dblSP As Double, ByVal intWP As Integer, ByVal intTR As Integer, ByVal isLogicalPos As Boolean, ByVal intHoldExecAfterNSec As Integer, ByVal intForceExec As Integer, ByVal isTrStopMovement_loc As Boolean) As DTError
        'LPrice=&3.183                                     'LP=0.00001 == MKT   LP=3.183
        'SPrice=&3                                         'SP=0.00001 == MKT   SP=3

        'Check prices in front of Limit buy & sell
        '1. Wrong price higher or lower then current
        '2. Empty position (long)

        Dim lngInstrID As Long = 0
        Dim dblAmount As Double = 0
        Dim dblBid As Double = 0
        Dim dblAsk As Double = 0
        Dim dblSpread As Double = 0
        Dim intTrStopsCount As Integer = 0

        Try

            'Change in case of trying to move SP of Trailing Stop by user

            If dblSP = 0 And intTR > 0 Then
                ' A trailing distance without a stop price is rejected before anything else is
                ' checked.
                Return DTError.WrongTrailingStop1
            End If

            Dim oClnPosition As clsPosition
            If Not isLogicalPos Then
                oClnPosition = GetPosItemByID(lngPID)
            Else
                oClnPosition = GetLogicalPosItemByID(lngPID)
            End If

            If Not oClnPosition Is Nothing Then
                ' While intHoldExecAfterNSec is positive, a request within that many seconds of
                ' the last executed trailing stop returns 1.
                If (intHoldExecAfterNSec > 0) Then
                    If (DateDiff(DateInterval.Second, oClnPosition.dtLastExecutedTrStop, DateTime.Now) < intHoldExecAfterNSec) Then
                        Return 1
                    End If
                End If

                ' The sign of the count decides the side used in the price checks: positive is
                ' long, negative is short.
                dblAmount += oClnPosition.dblPosCount     'Amount>0   ==> .PosCount>0
                lngInstrID = oClnPosition.lngInstrID

                'If new Prices set, then update WP to be sure that prices changed is not just for WP changes
                'Solved  problem in case on missed dblBidQouted with race conditions 
                If intWP = 0 Then
                    ' With intWP 0, the parts are worked out from what differs. Example: the limit
                    ' changes from 1.2 to 1.25 while stop and trailing stay the same, so only the
                    ' LP bit is set. If nothing differs, intWP stays 0 and the range check below
                    ' returns NoError.
                    If oClnPosition.dblPosLPrx <> dblLP Then intWP = intWP Or CType(ReqWhoLSP.LP, Integer)
                    If oClnPosition.dblPosSPrx <> dblSP Then intWP = intWP Or CType(ReqWhoLSP.SP, Integer)
                    If oClnPosition.intTrPips <> intTR Then intWP = intWP Or CType(ReqWhoLSP.TR_SP, Integer)
                End If
            Else
                ' Returned when no position with this ID exists in the list chosen by
                ' isLogicalPos.
                Return DTError.PositionNotFound
            End If

            Dim oClnInstrument As clsInstr = oInstData.getInstrByInstrID(lngInstrID)

            If oClnInstrument Is Nothing Then
                Return DTError.InstrNotFound
            End If

            If Not oClnInstrument.IsMrktOpen Then
                Return DTError.ClosedMarket
            End If

            ' Prices are rounded to the instrument's precision before checks and before being
            ' placed in the URL.
            dblLP = Math.Round(dblLP, oClnInstrument.intRound)
            dblSP = Math.Round(dblSP, oClnInstrument.intRound)

            dblBid = oClnInstrument.oMrkt.dblBid
            dblAsk = oClnInstrument.oMrkt.dblAsk

            ' Half the spread, used as a safety margin. Example: bid 1.1000 and ask 1.1004 give
            ' 0.0002.
            dblSpread = Math.Round((dblAsk - dblBid) / 2, oClnInstrument.intRound)

            If dblBid <= 0 Or dblAsk <= 0 Then
                Return DTError.NoBidAskForInstrument
            End If

            ' Values outside 1 to 7 fall outside the three request bits, so nothing is queued.
            If intWP < 1 Or intWP > 7 Then
                'no change  intwp =1, tr = 0, lp = 0
                'Close pos only tr=0 & lp=0
                Return DTError.NoError
            End If

            If dblLP < 0 Or dblSP < 0 Then
                Return DTError.WrongPrices
            End If

            If (intWP And ReqWhoLSP.LP) = ReqWhoLSP.LP Then
                'Check Limit Price (& if <> MKT Price ) 
                If dblLP > 0 And dblAmount < 0 And (dblBid - dblSpread < dblLP) Then
                    ' A short position's limit must not be above bid minus the margin. With the
                    ' numbers above, 1.0999 is rejected because 1.0998 < 1.0999, and 1.0990
                    ' passes. A limit of 0 skips the check.
                    Return DTError.WrongLimitPrice
                ElseIf dblLP > 0 And dblAmount > 0 And dblLP < (dblAsk + dblSpread) Then
                    ' A long position's limit must be at least ask plus the margin, 1.1006 in the
                    ' example above.
                    Return DTError.WrongLimitPrice
                End If
            End If

            If (intWP And ReqWhoLSP.SP) = ReqWhoLSP.SP Then
                'Check Stop Price (& if <> MKT Price) in front of Limit buy & sell
                '1. Wrong price higher or lower then current
                If dblSP > 0 And dblAmount < 0 And (dblSP < dblAsk + dblSpread) Then
                    ' A short position's stop must be at least ask plus the margin; a long
                    ' position's stop must be at most bid minus the margin. A stop of 0 skips both
                    ' checks.
                    Return DTError.WrongStopPrice
                ElseIf dblSP > 0 And dblAmount > 0 And (dblSP > dblBid - dblSpread) Then
                    Return DTError.WrongStopPrice
                End If
            End If

            If (intWP And ReqWhoLSP.TR_SP) = ReqWhoLSP.TR_SP Then

                'Set intTR=0 in case of trying to close pos, i.e. while sending dblSP=0
                If dblSP = 0 Then intTR = 0

                'Check Stop Price in case of TR Stops (& e.g. if <> MKT Price ) 
                If intTR < 0 Then
                    Return DTError.WrongTrailingStop
                End If
            End If

            'Checking how many trailing stops are already active
            If (oClnPosition.intTrPips <= 0 AndAlso ((intWP And ReqWhoLSP.TR_SP) = ReqWhoLSP.TR_SP) And intTR > 0 And isTrStopMovement_loc = False) Then

                ' Counted only when this position has no trailing stop yet, a new one is requested
                ' and the call is not a stop movement. Roots and logical entries with intTrPips >
                ' 0 are counted together, so with the limit of 3 a fourth activation is refused.
                intTrStopsCount += Collection.Where(Function(pos As clsPosition) (pos.intTrPips > 0)).Count

                intTrStopsCount += _logPositionsCollection.Where(Function(pos As clsPosition) (pos.intTrPips > 0)).Count

                If intTrStopsCount >= MAX_TRAILING_STOPS_COUNT Then Return DTError.ToMoreTrStopsAreActivated

            End If

            'Check if exist same Request on server for this position, if so then
            'Abort this request, All other requests will be proceed in background asyncronusly
            Dim oLSPRequests As clsLSPRequests
            ' Looks up an existing queued request for this position ID.
            oLSPRequests = GetThisItem(collLSPRequest, lngPID)

            ' NULL means there is not any request for such position in LSP Request collection.
            If oLSPRequests Is Nothing Then
                oLSPRequests = New clsLSPRequests
                oLSPRequests.lngLSP_PosID = lngPID
                If intForceExec = 1 Then
                    ' A forced request is inserted before the first item, so Tim_Tick reaches it
                    ' first.
                    collLSPRequest.Add(oLSPRequests, lngPID, 1)
                Else
                    collLSPRequest.Add(oLSPRequests, lngPID)
                End If
            Else ' An LSP request exists in LSP Request collection, it is either awaiting execution or being executing.
                If oLSPRequests.flgStatus <> 0 Then
                    ' A request that has already been sent (state 1 or 2) cannot be replaced until
                    ' ParsLSP or Tim_Tick removes it.
                    Return DTError.BackgroundWorkerBusy
                Else 'we have to remove the old waiting LSP and add new one in the end of LSP collection 
                    collLSPRequest.Remove(CStr(oLSPRequests.lngLSP_PosID))
                    ' The same object is moved to position 1, the front of the queue, and its
                    ' fields are overwritten below.
                    collLSPRequest.Add(oLSPRequests, oLSPRequests.lngLSP_PosID, 1)
                End If
            End If

            ' Server request ID 0 and a new client ID make this a new request. Turbo-check
            ' re-sends use the server ID in ROI instead.
            oLSPRequests.lngLSPReqID = 0
            oLSPRequests.strReqID_Clnt = GetReqID()
            oLSPRequests.intWP = intWP

            If Not isLogicalPos Then
                ' RT=C is used for root positions and RT=H for logical ones. Prices are turned
                ' into server text by calc.Loc2SrvDbl.
                oLSPRequests.strURL_ReqLSP = strURLServer & URL_ReqLSP & "?PI=" & lngPID & "&LP=" & calc.Loc2SrvDbl(dblLP) & "&SP=" & calc.Loc2SrvDbl(dblSP) & "&WP=" & intWP & "&TR=" & intTR & "&II=" & lngInstrID & "&RT=C" & "&ROI=0" & "&ClnRID=" & oLSPRequests.strReqID_Clnt
            Else
                oLSPRequests.strURL_ReqLSP = strURLServer & URL_ReqLSP & "?PI=" & lngPID & "&LP=" & calc.Loc2SrvDbl(dblLP) & "&SP=" & calc.Loc2SrvDbl(dblSP) & "&WP=" & intWP & "&TR=" & intTR & "&II=" & lngInstrID & "&RT=H" & "&ROI=0" & "&ClnRID=" & oLSPRequests.strReqID_Clnt
            End If


            oLSPRequests.isLSPForHPos = isLogicalPos
            ' State 0 marks the request as ready for Tim_Tick to send.
            oLSPRequests.flgStatus = 0 'Task is in Queue

            oLSPRequests.isTrStopMovement = isTrStopMovement_loc

            ' Switches Tim_Tick to 100 ms polling; the interval is changed on the UI dispatcher.
            ' Tim_Tick resets it to five minutes once the queue is empty.
            If tim.Interval <> 100 Then
                Application.Current.Dispatcher.Invoke(Sub()
                                                          'to prevent random crash
                                                          tim.Interval = 100
                                                      End Sub)
            End If

            Return DTError.NoError

        Catch ex As Exception
            WriteToErrorLog("SendLSP : " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function
#End Region

#Region "Merge Logical Positions"
    ''' <summary>
    ''' Builds the merge URL from the open-order ID and merge ID, then runs it as a MERGE_POSITION
    ''' job. Returns BackgroundWorkerBusy without retrying if the worker is busy; on completion,
    ''' positions are reloaded.
    ''' </summary>
    Public Function MergeLogicalPositions(ByVal OID_ As String, ByVal MID_ As String) As DTError
        '' request for merge logical positions
        '' Path: Server, URL path from  Constants.vb, OID (Open Order ID) (clsPosition.PositionOpenOrdId), MID (Merge ID) (clsPosition.PositionMergeID)
        URL_MergeLogPositions = String.Format("{0}?OID={1}&MID={2}", strURLServer + URL_MergeHPos, OID_, MID_)
        If Not worker.IsBusy Then
            worker.RunWorkerAsync(MERGE_POSITION)   '' request for merge logical positions
        Else
            Return DTError.BackgroundWorkerBusy
        End If
        Return DTError.NoError
    End Function
#End Region

#Region "Stop Working"
    ''' <summary>
    ''' Called on logout. Stops the periodic timer and clears the root list.
    ''' </summary>
    Public Sub StopWork()
        tim.Stop()

        positionsCollection.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' Signature of PositionsUpdated.
    ''' </summary>
    Public Delegate Sub NoParamEventHander()

End Class
