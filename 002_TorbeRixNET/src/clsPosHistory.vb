' Loads one instrument's position history from the server in chunks on a BackgroundWorker. Each
' response is parsed into clsPosHistParam rows that carry the running position, average price,
' realized result and estimated result, and the rows are exposed through an observable collection.
' The constructor, ChangeInstrument and GetNextPosHistChunk build a request URL, worker_DoWork
' fetches the response and passes it to ParsPosHist, and worker_AsyncCompleted numbers the rows
' into pages and raises the load events. Several fields carry state from one chunk to the next:
' the earliest order date and its timestamp, held-back raw records, split-order holders and the
' trailer's position values. ClearFields resets all of them, and only one load runs at a time.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports TorbeRix.NET.calc

Public Class clsPosHistory
    Implements INotifyPropertyChanged

    Public Event DataLoaded()
    Public Event DataLoadedCompletely As DataLoadedEventHandler
    Public Event PosCollectionChanged As DataLoadedEventHandler
    ''' <summary>
    ''' Once the collection holds more rows than this, GetNextPosHistChunk shows an info dialog and
    ''' requests nothing more.
    ''' </summary>
    Private Const MAX_POS_HIST_RECORDS As Integer = 10000
    Private _dblRealizedPL As Double = 0.0
    Private _dblLastInterest As Double = 0.0
    Private _dblPosCount As Double = 0
    Private _dblPosAverPrice As Double = 0
    Private _intPosIsClosed As Integer = 0
    ''' <summary>
    ''' Field positions inside one "*"-separated record of the response.
    ''' </summary>
    Private Const POSHIST_ORD_COUNT As Integer = 0
    Private Const POSHIST_ORD_ID As Integer = 1
    Private Const POSHIST_ORD_BUY_SELL As Integer = 2
    Private Const POSHIST_ORD_PRICE As Integer = 3
    Private Const POSHIST_ORD_DATE As Integer = 4
    Private Const POSHIST_REMAIN_QTTY As Integer = 5
    Private Const POSHIST_TimeStamp As Integer = 6
    Private _strLastOrdDate As String = ""
    ''' <summary>
    ''' Raw records held back from a chunk, each prefixed with "!". ParsPosHist puts them in front
    ''' of the next response so they are parsed together with it.
    ''' </summary>
    Private strUnHandledChunkData As String = ""
    ''' <summary>
    ''' Holds the record that a closed flag of 3 kept out of the collection. On the next chunk it
    ''' moves to oSplitOrd22, which is inserted when that chunk reaches its record 0.
    ''' </summary>
    Dim oSplitOrd2 As clsPosHistParam = Nothing
    Dim oSplitOrd22 As clsPosHistParam = Nothing
    Private _currentInstrument As clsInstr = Nothing

    Private _PosHistoryCollection As New ObservableCollectionEx(Of clsPosHistParam)
    Private worker As New BackgroundWorker()
    Private _lastPage As Integer

    ''' <summary>
    ''' Copied onto every parsed row.
    ''' </summary>
    Public IsResultInAccountCurrency As Boolean = True 'Instrument lot equivalent setting maintenance

    ''' <summary>
    ''' Timestamp of the record with the earliest order date seen so far. It is sent as the TS
    ''' parameter of every request.
    ''' </summary>
    Private lastTimeStamp As String = ""
    ''' <summary>
    ''' Set to 1 after a chunk adds rows and to 2 when a chunk is only held back. ReloadPosHistList
    ''' sets it back to 0.
    ''' </summary>
    Public flgNewPosHistLoaded As Integer = 0

    ''' <summary>
    ''' Resolves the instrument through oInstData and starts the first load (F=1, P=0, AVP=0) at
    ''' once. Any failure is only logged.
    ''' </summary>
    Public Sub New(ByRef instrument_ As clsInstrBase)
        Dim strURL As String = ""
        Dim t1 As clsInstr
        Try
            t1 = oInstData.getInstrByInstrID(instrument_.lngInstrID)
            CurrentInstrument = t1

            strURL = strURLServer & URL_PosHistory & "?IID=" & _currentInstrument.lngInstrID & "&OD=" & "&F=1" & "&P=0" & "&AVP=0"

            AddHandler worker.DoWork, AddressOf worker_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted

            lastTimeStamp = ""
            worker.RunWorkerAsync(strURL)
        Catch ex As Exception
            WriteToErrorLog("*** New: Unexpected error " & ex.Message & ".")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It fetches the full response body for the URL passed as the
    ''' argument, with the current TS appended, and parses it into the collection. Errors and
    ''' nonzero parse codes are logged, not rethrown.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Reader As IO.StreamReader
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse
        Dim Datastream As String
        Dim strURL As String = CStr(e.Argument)
        Dim intRet As Integer

        Try
            ' Reset before parsing, so that worker_AsyncCompleted renumbers pages only when this
            ' load inserted rows.
            isCollectionChanged = False
            IsLoadingData = True


            request = System.Net.WebRequest.Create(strURL & "&" & "TS=" & lastTimeStamp)
            request.CookieContainer = CookieContainer
            response = request.GetResponse()
            Try
                Reader = New IO.StreamReader(response.GetResponseStream())
                Datastream = Reader.ReadToEnd()
                Reader.Close()
            Finally
                response.Close()
            End Try

            intRet = ParsPosHist(Datastream)
            If intRet <> 0 Then
                WriteToErrorLog("*** clsPosHistory_worker_DoWork: Position History data not parsed.")
            End If
        Catch ex As Exception
            WriteToErrorLog("*** clsPosHistory_worker_DoWork: Unexpected error " & ex.Message & ".")
        End Try
    End Sub

    Private isCollectionChanged As Boolean
    Private _pendingURL As String = ""

    ''' <summary>
    ''' Runs when a load finishes. A queued instrument change takes priority; otherwise, if rows
    ''' were added, every row gets a page number and the change events fire.
    ''' </summary>
    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim lCount As Long = 0
        Try
            ' A request held back by ChangeInstrument replaces whatever the finished load added.
            If _pendingURL <> "" Then
                Dim strNext As String = _pendingURL
                ' The second ClearFields is needed because the load that just ended may have added
                ' rows after ChangeInstrument cleared the collection. IsLoadingData stays True
                ' here since another load starts.
                _pendingURL = ""
                ClearFields()
                worker.RunWorkerAsync(strNext)
                Return
            End If

            If isCollectionChanged Then
                ' A row other than the first whose position count is zero opens a new page.
                ' Example: counts 5, 0, 3, 0 get pages 1, 2, 2, 3, and LastPage becomes 3.
                Dim pageIndex As Integer = 1
                For Each clsX As clsPosHistParam In PosHistoryCollection
                    If Not clsX Is PosHistoryCollection(0) And (clsX.dblCurrPosCnt = 0.0) Then
                        pageIndex += 1
                    End If
                    clsX.Page = pageIndex
                Next clsX

                _lastPage = pageIndex
                RaiseEvent PosCollectionChanged()
                RaiseEvent DataLoaded()
            End If

        Catch ex As Exception
            WriteToErrorLog("clsPosHistory worker_AsyncCompleted : " & ex.Message)
        End Try

        IsLoadingData = False
    End Sub
    ''' <summary>
    ''' Returns 0 on success or a no-op, -28 for a bad frame or the "*ERR:L*" frame, -30 for an
    ''' "*ERROR" body, and -27 for any runtime error, through ErrHandler. The five fields at the end
    ''' of the body are the closed flag, interest, realized P/L, position count and average price.
    ''' The fields before them are order records.
    ''' </summary>
    Private Function ParsPosHist(ByVal strResponse_ As String) As Integer
        Dim strSplit() As String
        Dim intSplitLen As Integer = 0
        Dim strSplit2() As String
        Dim i As Integer = 0
        Dim intCount As Integer = 0
        Dim dblCurPos As Double = 0
        Dim dblCurAP As Double = 0
        Dim dblNewPos As Double = 0
        Dim dblNewAP As Double = 0
        Dim intFirstOrd As Integer = 0
        Dim dblOrdPrice As Double = 0
        Dim oParams As clsPosHistParam = Nothing
        Dim HistLen As Integer = PosHistoryCollection.Count
        Dim strSavedRec As String = ""
        Dim dblSavedPosCount As Double = 0
        Dim isPostoutDocChanged As Boolean = False

        On Error GoTo ErrHandler

        ' A valid body starts with the 12-character "*POSHI(end)*" and ends with the 6-character
        ' "*endp*". Both markers are cut off below.
        If Left$(strResponse_, 12) <> "*POSHI(end)*" Or Right$(strResponse_, 6) <> "*endp*" Or strResponse_ = "*POSHI(end)**ERR:L**endp*" Then
            Return -28
        End If
        flgNewPosHistLoaded = 0
        strResponse_ = Right$(strResponse_, strResponse_.Length - 12)
        strResponse_ = Left$(strResponse_, strResponse_.Length - 6)

        If Left$(strResponse_, 6) = "*ERROR" Then   'Returned data broken
            Return -30
        End If

        ' Records held back from the previous chunk are joined in front with "!", so the records
        ' of both chunks are split and parsed as one list.
        If Len(strUnHandledChunkData) > 0 Then
            strResponse_ = strUnHandledChunkData & "!" & Trim$(strResponse_)    'Load Unhandled chunk data
            strUnHandledChunkData = ""
        End If

        If strResponse_.Length = 0 Then
            Return 0
        End If

        ' The loop runs only while the body starts with "!!", but Replace collapses every "!!" in
        ' the whole string. A single leading "!" is then dropped so that index 0 is a record.
        While InStr(1, strResponse_, "!!") = 1
            strResponse_ = Replace(strResponse_, "!!", "!")
        End While
        If Left(strResponse_, 1) = "!" Then
            strResponse_ = Right(strResponse_, strResponse_.Length - 1)
        End If

        strSplit = strResponse_.Split("!")
        ' intSplitLen is the last index, so records occupy indices 0 to intSplitLen - 5.
        intSplitLen = strSplit.Length - 1

        _intPosIsClosed = Srv2LocDbl(strSplit(intSplitLen - 4))

        LastInterest = Srv2LocDbl(strSplit(intSplitLen - 3))
        RealizedPL = Srv2LocDbl(strSplit(intSplitLen - 2))

        _dblPosCount = Srv2LocDbl(strSplit(intSplitLen - 1))
        _dblPosAverPrice = Srv2LocDbl(strSplit(intSplitLen))

        'check curPosCount in POT and and position history
        If _intPosIsClosed = 1 Then
            dblSavedPosCount = _dblPosCount
        Else
            dblSavedPosCount = 0.0
        End If

        ' An empty collection means this is the first chunk. Record 0 of that chunk is then valued
        ' at the market price, not the order price.
        If PosHistoryCollection.Count = 0 Then
            intFirstOrd = 1
        End If

        '================================================== Start Calculating ======================================================
        '                                    Calculating of Average Price, Positions Count, Realised result
        If intSplitLen < 5 Then
            _intPosIsClosed = 1
            RaiseEvent DataLoadedCompletely()
            Return 0
        End If

        ' Flag 0: no rows are built. The records are kept in strUnHandledChunkData, and the
        ' earliest order date and its timestamp are tracked, so the next request reaches further
        ' back and this chunk is parsed again with it.
        If _intPosIsClosed = 0 Then
            'No more record in POST or MOST
            strUnHandledChunkData = ""
            For i = 0 To intSplitLen - 5
                strUnHandledChunkData = strUnHandledChunkData & "!" & strSplit(i)
                If Len(strSplit(i)) > 0 Then
                    strSplit2 = strSplit(i).Split("*")
                    Dim toDateTmp As String = SrvCan2LocDT(strSplit2(POSHIST_ORD_DATE))

                    If _strLastOrdDate = "" Then
                        _strLastOrdDate = toDateTmp
                        lastTimeStamp = strSplit2(POSHIST_TimeStamp)
                    ElseIf CDate(_strLastOrdDate) > CDate(toDateTmp) Then
                        _strLastOrdDate = toDateTmp
                        lastTimeStamp = strSplit2(POSHIST_TimeStamp)
                    End If

                End If
            Next i

            flgNewPosHistLoaded = 2
            Return 0
        End If

        ' Records are processed from the last index down to 0 so the running position builds up
        ' record by record. Each row is inserted at the collection's starting count, which pushes
        ' earlier inserts back, so this chunk's rows keep their original order, with index 0
        ' first.
        For i = intSplitLen - 5 To 0 Step -1
            If Len(strSplit(i)) = 0 Then Continue For

            strSplit2 = strSplit(i).Split("*")
            oParams = New clsPosHistParam()
            oParams.dblOrdCount = Srv2LocDbl(strSplit2(POSHIST_ORD_COUNT))
            oParams.lngOrdID = strSplit2(POSHIST_ORD_ID)
            oParams.strBuySell = strSplit2(POSHIST_ORD_BUY_SELL)
            oParams.dblOrdPrice = Srv2LocDbl(strSplit2(POSHIST_ORD_PRICE))
            oParams.OrdDate = CDate(SrvCan2LocDT(strSplit2(POSHIST_ORD_DATE)))
            oParams.lngRemQtty = CType(strSplit2(POSHIST_REMAIN_QTTY), Long)
            oParams.InstrumentRound = CurrentInstrument.RoundProperty

            oParams.curInstrument = CurrentInstrument
            oParams.IsResultInAccountCurrency = IsResultInAccountCurrency

            oParams.strTimeStamp = strSplit2(POSHIST_TimeStamp)

            ' Keeps the minimum order date seen and its timestamp. These become the OD and TS of
            ' the next request.
            If _strLastOrdDate = "" Then
                _strLastOrdDate = oParams.OrdDate
                lastTimeStamp = oParams.strTimeStamp
            ElseIf CDate(_strLastOrdDate) > oParams.OrdDate Then
                _strLastOrdDate = oParams.OrdDate
                lastTimeStamp = oParams.strTimeStamp
            End If

            ' The record at the highest index starts from a flat position. For flags 1 and 2 it
            ' opens with its own signed count and price.
            If i = intSplitLen - 5 Then
                If _intPosIsClosed = 1 Or _intPosIsClosed = 2 Then
                    dblCurPos = 0
                    dblCurAP = 0
                    dblNewPos = oParams.dblOrdCount
                    If oParams.strBuySell = "S" Then dblNewPos = dblNewPos * -1
                    dblNewAP = oParams.dblOrdPrice
                    oSplitOrd2 = Nothing
                ElseIf _intPosIsClosed = 3 Then
                    If Not oSplitOrd2 Is Nothing Then
                        oSplitOrd22 = oSplitOrd2
                    End If
                    oSplitOrd2 = oParams
                    dblCurPos = 0
                    dblCurAP = 0
                    dblNewPos = oParams.lngRemQtty
                    dblNewAP = oParams.dblOrdPrice
                    If i = intSplitLen - 5 Then
                        isPostoutDocChanged = True
                        strSavedRec = strSplit(i)
                    End If
                    Continue For
                End If
            Else
                ' A buy adds to the position and blends the averages. Example: 10 at 100 plus a
                ' buy of 5 at 110 gives 15 at (1000 + 550) / 15 = 103.333. When the position
                ' becomes zero, the average is the order price.
                If oParams.strBuySell = "B" Then
                    dblNewPos = dblCurPos + oParams.dblOrdCount
                    dblNewAP = oParams.dblOrdPrice
                    If dblNewPos <> 0 Then dblNewAP = ((dblCurPos * dblCurAP) + (oParams.dblOrdCount * oParams.dblOrdPrice)) / dblNewPos
                Else
                    ' A sell subtracts and uses the same formula with a minus sign. Example: 10 at
                    ' 100 minus a sell of 4 at 110 gives 6 at (1000 - 440) / 6 = 93.333.
                    dblNewPos = dblCurPos - oParams.dblOrdCount
                    dblNewAP = oParams.dblOrdPrice
                    If dblNewPos <> 0 Then dblNewAP = ((dblCurPos * dblCurAP) - (oParams.dblOrdCount * oParams.dblOrdPrice)) / dblNewPos
                End If
            End If

            'Fill the params field
            If i = 0 Then 'Last record
                oParams.dblCurrPosCnt = dblSavedPosCount + dblNewPos
                dblSavedPosCount = 0.0
            Else
                oParams.dblCurrPosCnt = dblNewPos
            End If

            oParams.dblCurrPosAvrPr = dblNewAP
            oParams.dblOldPosCnt = dblCurPos
            oParams.dblOldPosAvrPr = dblCurAP
            oParams.dblCurrOrdRes = 0.0

            ' Realized result only arises when an order reduces an opposite position. Example:
            ' long 10 at 100, sell 4 at 110 gives 4 * 10 = 40. Short at 100, buy 4 at 90 gives 4 *
            ' (100 - 90) = 40. In every other case it is 0.
            If oParams.strBuySell = "B" And oParams.dblOldPosCnt < 0 Then 'Instrument lot equivalent setting maintenance
                oParams.dblCurrOrdRes = oParams.dblOrdCount * (oParams.dblOldPosAvrPr - oParams.dblOrdPrice)
            ElseIf oParams.strBuySell = "S" And oParams.dblOldPosCnt > 0 Then 'Instrument lot equivalent setting maintenance
                oParams.dblCurrOrdRes = -oParams.dblOrdCount * (oParams.dblOldPosAvrPr - oParams.dblOrdPrice)
            End If

            oParams.dblEstimatedPL = 0
            ' Rows with a zero order price get no estimate. For record 0 of the first chunk, a
            ' long position is valued at the bid; otherwise the ask is used.
            If oParams.dblOrdPrice <> 0 Then
                If intFirstOrd = 1 And i = 0 Then
                    dblOrdPrice = CurrentInstrument.oMrkt.dblAsk
                    If oParams.dblCurrPosCnt > 0 Then
                        dblOrdPrice = CurrentInstrument.oMrkt.dblBid
                    End If
                    oParams.dblEstimatedPL = oParams.dblCurrPosCnt * (dblOrdPrice - oParams.dblCurrPosAvrPr)
                Else
                    oParams.dblEstimatedPL = oParams.dblCurrPosCnt * ((oParams.dblOrdPrice - oParams.dblCurrPosAvrPr)) 'Instrument lot equivalent setting maintenance
                End If
            End If

            dblCurPos = oParams.dblCurrPosCnt
            dblCurAP = oParams.dblCurrPosAvrPr

            PosHistoryCollection.Insert(HistLen, oParams)
            isCollectionChanged = True


            'If is the last Record check to add splited record
            If i = 0 AndAlso Not oSplitOrd22 Is Nothing Then 'if not first record of POST
                If oSplitOrd22.strBuySell = "B" Then
                    dblNewPos = dblCurPos + oSplitOrd22.dblOrdCount
                    dblNewAP = oSplitOrd22.dblOrdPrice
                    If dblNewPos <> 0 Then dblNewAP = ((dblCurPos * dblCurAP) + (oSplitOrd22.dblOrdCount * oSplitOrd22.dblOrdPrice)) / dblNewPos
                Else
                    dblNewPos = dblCurPos - oSplitOrd22.dblOrdCount
                    dblNewAP = oSplitOrd22.dblOrdPrice
                    If dblNewPos <> 0 Then dblNewAP = ((dblCurPos * dblCurAP) - (oSplitOrd22.dblOrdCount * oSplitOrd22.dblOrdPrice)) / dblNewPos
                End If
                PosHistoryCollection.Insert(HistLen, oSplitOrd22)
                oSplitOrd22 = Nothing
                isCollectionChanged = True
                isPostoutDocChanged = False
            End If
        Next ' i

        ' A flag-3 record that did not get matched in this chunk is held back as raw text, so the
        ' next response parses it again.
        If isPostoutDocChanged Then
            isPostoutDocChanged = False
            strUnHandledChunkData = strSavedRec
            strSavedRec = ""
            oSplitOrd2 = Nothing
        End If

        If flgNewPosHistLoaded = 0 Then
            flgNewPosHistLoaded = 1
        End If


        Return 0
ErrHandler:   'Error handler has been brought down here for better visibility
        If Err.Number <> 0 Then
            WriteToErrorLog("ParsPosHist : " & Err.Number & " " & Err.Description & ".")
            Err.Clear()
            Return -27
        End If
        Return ParsPosHist
    End Function

    ''' <summary>
    ''' Requests the next, older chunk. It returns 0 when a request starts or nothing is left to
    ''' load, -13 while a load is running, and -27 on an exception.
    ''' </summary>
    Public Function GetNextPosHistChunk() As Integer
        Dim strURL As String = ""

        Try
            If PosHistoryCollection.Count > MAX_POS_HIST_RECORDS Then
                DeltaFormsManager.ShowDialogWindow("The count of position history records exceed the max value of " & MAX_POS_HIST_RECORDS & ".", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                Return 0
            End If

            If _intPosIsClosed = 1 Then
                Return 0
            End If

            If Not worker.IsBusy() Then
                strURL = strURLServer & URL_PosHistory & "?IID=" & _currentInstrument.lngInstrID


                ' OD is the earliest order date seen, shifted by Company.TimeShift minutes and
                ' converted to the server format.
                If IsDate(_strLastOrdDate) Then
                    strURL = strURL & "&OD=" & Loc2SrvDT(DateAdd(DateInterval.Minute, Company.TimeShift, CDate(_strLastOrdDate)))
                End If

                ' F=1 marks a first request: no rows yet and nothing held back.
                If PosHistoryCollection.Count = 0 And Len(strUnHandledChunkData) = 0 Then
                    strURL = strURL & "&F=1"
                Else
                    strURL = strURL & "&F=0"
                End If

                ' Sends back the position count and average price from the last chunk's trailer.
                strURL = strURL & "&P=" & Loc2SrvDbl(_dblPosCount) & "&AVP=" & Loc2SrvDbl(_dblPosAverPrice)

                worker.RunWorkerAsync(strURL)

                Return 0
            Else
                Return -13
            End If
        Catch ex As Exception
            Return -27
        End Try
    End Function

    ''' <summary>
    ''' Switches to another instrument. A null argument or an unknown ID leaves everything
    ''' unchanged. State is cleared before the new load so rows from two instruments never mix.
    ''' </summary>
    Public Sub ChangeInstrument(ByVal instrument_ As clsInstrBase)
        Dim strURL As String = ""
        Dim t1 As clsInstr

        If instrument_ Is Nothing Then
            Return
        End If

        t1 = oInstData.getInstrByInstrID(instrument_.lngInstrID)
        If t1 Is Nothing Then
            Return
        End If
        CurrentInstrument = t1
        ClearFields()

        strURL = strURLServer & URL_PosHistory & "?IID=" & _currentInstrument.lngInstrID & "&OD=" & "&F=1" & "&P=0" & "&AVP=0"

        ' While a load is running the new request waits and starts when that load completes.
        If Not worker.IsBusy Then
            worker.RunWorkerAsync(strURL)
        Else
            _pendingURL = strURL
        End If
    End Sub

    '   clsPosHistory.ReloadPosHistList
    '
    ' Parameters:   lstO - Refer to calling ListBox
    '
    ' Description:  Format information from current POST array and add it to calling ListBox
    Public Function ReloadPosHistList(ByRef lstO As System.Windows.Controls.ListBox) As Integer '        tbOrderHist
        ' Builds one fixed-width text line per row. Non-negative numbers get a leading space to
        ' line up with the minus sign of negative ones.
        Dim strTemp As String
        Dim lOrderQuantity As Long = 0

        lstO.Items.Clear()
        For Each clsX As clsPosHistParam In PosHistoryCollection
            If clsX.dblOldPosCnt >= 0 Then
                strTemp = Format$(clsX.dblOldPosCnt, " 0000000")
            Else
                strTemp = Format$(clsX.dblOldPosCnt, "0000000")
            End If
            strTemp = strTemp & " " & Format$(clsX.dblOldPosAvrPr, "000.0000000")

            lOrderQuantity = 0
            ' The second quantity adds any positive remaining quantity to the executed count, for
            ' example "+0000005/+0000008" when 3 remain. The sign shown comes from the buy/sell
            ' flag.
            If clsX.lngRemQtty > 0 Then lOrderQuantity = CType(clsX.lngRemQtty, Long)
            If clsX.strBuySell = "B" Then
                strTemp = strTemp & " +" & Format$(clsX.dblOrdCount, "0000000") & "/+" & Format$(clsX.dblOrdCount + lOrderQuantity, "0000000")
            Else
                strTemp = strTemp & " -" & Format$(clsX.dblOrdCount, "0000000") & "/-" & Format$(clsX.dblOrdCount + lOrderQuantity, "0000000")
            End If
            strTemp = strTemp & " " & Format$(clsX.dblOrdPrice, "000.00000") & " "

            If clsX.dblCurrPosCnt >= 0 Then
                strTemp = strTemp & " " & Format$(clsX.dblCurrPosCnt, " 0000000")
            Else
                strTemp = strTemp & " " & Format$(clsX.dblCurrPosCnt, "0000000")
            End If
            strTemp = strTemp & " " & Format$(clsX.dblCurrPosAvrPr, "000.0000000") & " "
            If clsX.dblCurrOrdRes >= 0 Then
                strTemp = strTemp & Format$(clsX.dblCurrOrdRes, " 000000000000.00") & " "
            Else
                strTemp = strTemp & Format$(clsX.dblCurrOrdRes, "000000000000.00") & " "
            End If

            If clsX.dblEstimatedPL >= 0 Then
                strTemp = strTemp & Format$(clsX.dblEstimatedPL, " 000000000000.00") & " "
            Else
                strTemp = strTemp & Format$(clsX.dblEstimatedPL, "000000000000.00") & " "
            End If
            strTemp = strTemp & clsX.lngOrdID & " " & clsX.OrdDate

            lstO.Items.Add(strTemp)
        Next

        flgNewPosHistLoaded = 0
        Return 0   'tbOrderHist
    End Function

    ''' <summary>
    ''' Row count of the collection.
    ''' </summary>
    Public Function GetPosHistItems() As Long
        Return PosHistoryCollection.Count
    End Function

    ''' <summary>
    ''' Resets every piece of per-instrument parse state. Nothing gives value types 0. The two
    ''' property setters raise PropertyChanged.
    ''' </summary>
    Private Sub ClearFields()

        RealizedPL = Nothing
        LastInterest = Nothing
        _dblPosCount = Nothing
        _dblPosAverPrice = Nothing
        _intPosIsClosed = Nothing
        _strLastOrdDate = ""
        strUnHandledChunkData = ""
        oSplitOrd2 = Nothing
        oSplitOrd22 = Nothing
        flgNewPosHistLoaded = 0
        _lastPage = 0
        lastTimeStamp = ""

        PosHistoryCollection.Clear()
    End Sub

    ''' <summary>
    ''' Setting this raises PropertyChanged. Each parsed row takes its rounding and instrument
    ''' reference from this value, and its market prices give the estimate for the first chunk.
    ''' </summary>
    Public Property CurrentInstrument() As clsInstr
        Get
            Return _currentInstrument
        End Get
        Set(ByVal value As clsInstr)
            _currentInstrument = value
            OnPropertyChanged("CurrentInstrument")
        End Set
    End Property

    ''' <summary>
    ''' Highest page number assigned by the last completed load, or 0 after ClearFields.
    ''' </summary>
    Public ReadOnly Property LastPage() As Integer
        Get
            Return _lastPage
        End Get
    End Property

    Private _isLoadingData As Boolean
    ''' <summary>
    ''' Set True when a fetch starts and False when it completes. Bindings are notified each time.
    ''' </summary>
    Public Property IsLoadingData() As Boolean
        Get
            Return _isLoadingData
        End Get
        Set(ByVal value As Boolean)
            _isLoadingData = value

            OnPropertyChanged("IsLoadingData")
        End Set
    End Property

    Public Property PosHistoryCollection() As ObservableCollection(Of clsPosHistParam)
        Get
            Return _PosHistoryCollection
        End Get
        Set(ByVal value As ObservableCollection(Of clsPosHistParam))
            _PosHistoryCollection = value
            OnPropertyChanged("PosHistoryCollection")
        End Set
    End Property

    Public Property LastInterest() As Double
        Get
            Return _dblLastInterest
        End Get
        Set(ByVal value As Double)
            _dblLastInterest = value
            OnPropertyChanged("LastInterest")
        End Set
    End Property

    Public Property RealizedPL() As Double
        Get
            Return _dblRealizedPL
        End Get
        Set(ByVal value As Double)
            _dblRealizedPL = value
            OnPropertyChanged("RealizedPL")
        End Set
    End Property

    ''' <summary>
    ''' Returns the first row with the given order ID, or Nothing when no row matches.
    ''' </summary>
    Public Function GetOrdItem(ByVal ordID As Long) As clsPosHistParam
        Dim posList = From itm As clsPosHistParam In PosHistoryCollection Where itm.lngOrdID = ordID
        Dim ordItems As New ObservableCollection(Of clsPosHistParam)(posList)
        If ordItems.Count = 0 Then
            Return Nothing
        End If
        Return ordItems(0)
    End Function

    ''' <summary>
    ''' Any exception thrown by a PropertyChanged handler is swallowed, so a failing listener cannot
    ''' abort a load or a setter.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
