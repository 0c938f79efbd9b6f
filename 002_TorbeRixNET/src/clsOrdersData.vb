' Keeps a client's order list in sync with the server. UpdateOrders starts a background worker
' that requests orders for the current filter. ParseOrdr turns the framed text reply, with records
' split by '!' and fields by '#', into clsOrder items in an observable collection. OrdersLoaded is
' raised when the worker finishes. Between requests the class remembers the last filter and the
' newest order timestamp (kept in Globals.oClnPrms): a new filter rebuilds the list, while a
' repeat sends the timestamp and merges the reply into the existing items. Page values and
' executed-order position figures are set while parsing, and logging out empties the collection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Public Class clsOrdersData
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Wires the worker and global logout events once per instance. The filter starts empty,
    ''' matching LastAspReq's initial value, so the first request with no filter counts as a repeat
    ''' and sends the stored timestamp.
    ''' </summary>
    Public Sub New()
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted
        curPage = 1
        ordFilterParams = ""
        AddHandler Globals.DeltaEvents.LogOutEvent, AddressOf OnLogOut
    End Sub
    ''' <summary>
    ''' Empties the order list; reached on logout through OnLogOut.
    ''' </summary>
    Public Sub StopWork()
        ordersCollection.Clear()
    End Sub

    ''' <summary>
    ''' Zero-based positions of the fields in one '#'-separated order record. ParseOrdr also uses
    ''' three of them as plain numbers: ORD_PRICE_REQ2 (12) as the start-marker length, ORD_TYPE
    ''' (13) as the first character after it, and INST_KIND (18) as the marker plus the
    ''' six-character end tag.
    ''' </summary>
    Public Const ORD_ID As Integer = 0
    Public Const ORD_CLN_ID As Integer = 1
    Public Const ORD_DATE As Integer = 2
    Public Const ORD_PLACE_DATE As Integer = 3
    Public Const ORD_STATUS As Integer = 4
    Public Const ORD_INSTR_ID As Integer = 5
    Public Const INSTR_CODE As Integer = 6
    Public Const ORD_COUNT As Integer = 7
    Public Const ORD_PRICE As Integer = 8
    Public Const ORD_BUY_SELL As Integer = 9
    Public Const ORD_VALIDITY As Integer = 10
    Public Const ORD_PRICE_REQ1 As Integer = 11
    Public Const ORD_PRICE_REQ2 As Integer = 12
    Public Const ORD_TYPE As Integer = 13
    Public Const ORD_NOTE_TYPE As Integer = 14
    Public Const ORD_IS_CND As Integer = 15
    Public Const ORD_CND_ID As Integer = 16
    Public Const INST_DISP_CODE As Integer = 17
    Public Const INST_KIND As Integer = 18
    Public Const INSTR_CURRENCY_ID As Integer = 19
    Public Const INST_NAME As Integer = 20
    Public Const INST_ROUND As Integer = 21
    Public Const ORD_TS As Integer = 22
    Public Const TR_PIPS As Integer = 23
    Public Const LINK_POS_LS As Integer = 24
    Public Const LINK_HPOS As Integer = 25
    Public Const LINK_HPOS_LS As Integer = 26
    Public Const ORD_INTEREST As Integer = 27
    Public Const ORD_SBSIZE As Integer = 28
    Public Const ORD_oldPosCount As Integer = 29
    Public Const ORD_oldPosAverPrice As Integer = 30
    ''' <summary>
    ''' Items are matched by lngOrdID and are added, updated or removed in place by ParseOrdr.
    ''' </summary>
    Private ordersCollection As New ObservableCollectionEx(Of clsOrder)
    Private worker As New BackgroundWorker

    ''' <summary>
    ''' Filter sent with the previous request; comparing it with ordFilterParams chooses between a
    ''' full reload and a timestamp update.
    ''' </summary>
    Private LastAspReq As String = ""
    ''' <summary>
    ''' Set to 1 by worker_DoWork when the next parse must clear the list and the stored timestamps;
    ''' reset to 0 after every request.
    ''' </summary>
    Public flgClearCollection As Integer = 0
    Public ordFilterParams As String = ""
    Public curPage As Integer = 1
    ''' <summary>
    ''' Page offset added to curPage by the next parse. It is reset to 0 after each request, and
    ''' while nonzero it keeps a filter change from resetting curPage to 1.
    ''' </summary>
    Public prePages As Integer = 0
    ''' <summary>
    ''' Trailing PAGES record of the last reply, with the word PAGES removed.
    ''' </summary>
    Public strPages As String = ""

    ''' <summary>
    ''' Runs on the worker thread. It chooses the request mode, fetches the reply with the shared
    ''' cookie container, and passes it to ParseOrdr, whose return code becomes e.Result (Nothing if
    ''' the request throws).
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim strResponse As String
        Dim ordTS As String = ""

        Try
            ' A changed filter, or one containing ST=2, forces a full reload; otherwise the newest
            ' known order timestamp is sent.
            If (LastAspReq <> ordFilterParams) Then ' new filter is set
                flgClearCollection = 1
            ElseIf (InStr(1, ordFilterParams, "ST=2")) <> 0 Then
                flgClearCollection = 1
            Else
                ordTS = "&TS=" + Globals.oClnPrms.strOrdTS
            End If
            ' Example: switching filters with prePages = 0 returns to page 1, while a pending
            ' prePages keeps the current page so ParseOrdr can add the offset.
            If LastAspReq <> ordFilterParams And prePages = 0 Then
                curPage = 1
            End If
            Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(Globals.strURLServer + Globals.URL_clnOrd + ordFilterParams + ordTS)
            request.CookieContainer = Globals.CookieContainer
            Dim response As System.Net.HttpWebResponse = request.GetResponse()
            Using sr As New IO.StreamReader(response.GetResponseStream())
                strResponse = sr.ReadToEnd()
                sr.Close()
            End Using
            response.Close()
            e.Result = ParseOrdr(strResponse)
        Catch ex As Exception
            WriteToErrorLog("*** clsOrdersData_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = Nothing
        End Try
        ' Runs after success and failure alike, so a retry with the same filter is treated as a
        ' timestamp update.
        LastAspReq = ordFilterParams
        flgClearCollection = 0
        prePages = 0
    End Sub

    ''' <summary>
    ''' Notifies listeners with OrdersLoaded; the parse code in e.Result is not passed on.
    ''' </summary>
    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        RaiseEvent OrdersLoaded()
    End Sub

    ''' <summary>
    ''' Returns 1 when the reply is badly framed, reports an error or fails while being read, and 0
    ''' otherwise. A reply is '*ORDRS(end)*' or '*CHECK(end)*', then a body, then '*endp*'.
    ''' </summary>
    Public Function ParseOrdr(ByVal strResponse As String) As Integer
        Dim instParams() As String
        Dim arr() As String
        Dim strDelimiter As String = ""
        Dim strStartRow As String = ""
        Dim strEndRow As String = ""
        Dim ordID As String = ""
        Dim currOrd As Integer = 0
        Dim totRows As Integer
        Dim cRecs As Integer = 0
        Dim ord As clsOrder
        Dim Currency As String = ""
        Dim noteType As Integer
        ' Any runtime error jumps to L0, which logs it and returns 1; a normal run also reaches L0
        ' with Err.Number 0 and returns 0.
        On Error GoTo L0

        ' The first 12 characters are the length of either start marker; the last 6 are the length
        ' of '*endp*'.
        strStartRow = Left(strResponse, ORD_PRICE_REQ2)
        strEndRow = Right(strResponse, 6)
        'process problem with empty responses from server
        If ((strStartRow <> "*ORDRS(end)*" And strStartRow <> "*CHECK(end)*") Or strEndRow <> "*endp*") Or strResponse = "*ORDRS(end)**ERR:L**endp*" Or strResponse = "*CHECK(end)**ERR:L**endp*" Then
            Return 1
        Else
            ' Strips both markers by starting at character 13 and keeping Length − 18. Example:
            ' '*ORDRS(end)*A!B!*endp*' (22 characters) becomes 'A!B!' (4 characters).
            strResponse = Mid(strResponse, ORD_TYPE, strResponse.Length - INST_KIND)
        End If
        ' An empty body means no changes; on a full reload it still empties the list.
        If (strResponse.Length = 0) Then
            If (flgClearCollection = 1) Then
                ordersCollection.Clear()
            End If
            Return 0
        End If
        If Left(strResponse, 7) = "*ERROR*" Then Return 1
        ' A full reload drops all items and both stored timestamps before the new records are
        ' applied.
        If (flgClearCollection = 1) Then
            ordersCollection.Clear()
            Globals.oClnPrms.strOrdTS = ""
            Globals.oClnPrms.strFirstOrdTS = ""
        End If
        If (strStartRow = "*ORDRS(end)*") Then
            instParams = Split(strResponse, "!")

            ' Example: body '7#...!PAGES3!' splits into three parts. The empty last part lowers
            ' cRecs from 2 to 1, and index 1 is read as the page record, so strPages becomes '3'.
            cRecs = instParams.Length - 1
            curPage += prePages
            OnPropertyChanged("Pages")
            If instParams(cRecs) = "" Then cRecs = cRecs - 1
            For currOrd = 0 To cRecs
                ' Only the final record is checked for the PAGES marker.
                If (currOrd = cRecs And InStr(1, instParams(currOrd), "PAGES") > 0) Then
                    strPages = Replace(instParams(currOrd), "PAGES", "")
                    Exit For
                Else
                    arr = instParams(currOrd).Split("#")
                    ordID = arr(ORD_ID)
                    ' Note types 2 and 3 remove an existing order with that ID and are skipped
                    ' when the ID is unknown, so they never create items.
                    noteType = arr(ORD_NOTE_TYPE)
                    ord = GetOrdItem(ordID)
                    If ord Is Nothing Then
                        If noteType = 2 Or noteType = 3 Then
                            Continue For
                        End If
                        ord = New clsOrder()
                        ord.lngOrdID = ordID
                        ordersCollection.Add(ord)
                    Else
                        If noteType = 2 Or noteType = 3 Then
                            ordersCollection.Remove(ord)
                            Continue For
                        End If
                    End If
                    ' Every field is overwritten on each update, so a record must carry all 31
                    ' fields; a shorter one raises an index error and the parse ends at L0 with 1.
                    ord.lngOrdClnID = arr(ORD_CLN_ID)
                    ord.dtOrdDate = calc.Srv2LocDT(arr(ORD_DATE))
                    ord.dtOrdPlaceDate = calc.Srv2LocDT(arr(ORD_PLACE_DATE))
                    ord.OrdStatus = arr(ORD_STATUS)
                    ord.lngOrdInstID = arr(ORD_INSTR_ID)
                    ord.strOrdInstrCode = arr(INSTR_CODE)
                    ord.dblOrdCount = calc.Srv2LocDbl(arr(ORD_COUNT))
                    ord.dblOrdPrice = calc.Srv2LocDbl(arr(ORD_PRICE))
                    ord.strOrdBuySell = arr(ORD_BUY_SELL)
                    ord.intOrdValidity = arr(ORD_VALIDITY)
                    ord.dblOrdPriceReq1 = calc.Srv2LocDbl(arr(ORD_PRICE_REQ1))
                    ord.dblOrdPriceReq2 = calc.Srv2LocDbl(arr(ORD_PRICE_REQ2))
                    ord.intOrdType = arr(ORD_TYPE)
                    ord.intOrdNoteType = arr(ORD_NOTE_TYPE)
                    ord.strOrdIsCnd = arr(ORD_IS_CND)
                    ord.lngOrdCndID = arr(ORD_CND_ID)
                    ord.strInstDispCode = arr(INST_DISP_CODE)
                    ord.intKind = arr(INST_KIND)
                    ord.strInstCurrID = arr(INSTR_CURRENCY_ID)
                    ord.strInstName = arr(INST_NAME)
                    ord.intInstRound = arr(INST_ROUND)
                    ord.strOrdTS = arr(ORD_TS)
                    ord.intTrPips = arr(TR_PIPS)
                    ord.lngLinkPosLS = arr(LINK_POS_LS)
                    ord.lngLinkHPos = arr(LINK_HPOS)
                    ord.lngLinkHPosLS = arr(LINK_HPOS_LS)
                    ord.intOrdInterest = arr(ORD_INTEREST)
                    ord.InstSBSize = arr(ORD_SBSIZE)
                    ord.oldPosCount = calc.Srv2LocDbl(arr(ORD_oldPosCount))
                    ord.oldPosAverPrice = calc.Srv2LocDbl(arr(ORD_oldPosAverPrice))
                    'set updated orders position
                    Me.UpdateOrderCurrentPos()
                    ' The greatest timestamp, by string comparison, is kept for the next
                    ' incremental request; strFirstOrdTS ends with the timestamp of the last
                    ' record processed.
                    If Globals.oClnPrms.strOrdTS < ord.strOrdTS Then
                        Globals.oClnPrms.strOrdTS = ord.strOrdTS
                    End If
                    Globals.oClnPrms.strFirstOrdTS = ord.strOrdTS
                End If
            Next
            OnPropertyChanged("Pages")
        ElseIf (strStartRow = "*CHECK(end)*") Then
        End If
L0:
        ' The error is logged, cleared and reported as 1.
        If Err.Number <> 0 Then
            totRows = 1
            WriteToErrorLog("*** ParseOrdr: Unexpected error #" & Err.Number & " " & Err.Description & ".")
            Err.Clear()
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' For each executed order, rebuilds the resulting position from the position before the order
    ''' plus the order as a signed quantity, with sells negative (a sell of 10 is passed as −10).
    ''' The trade result is converted to the client currency and rounded to 2 decimals, and the
    ''' average price to the instrument's decimals. ParseOrdr calls this after each record, so all
    ''' executed orders are recomputed each time.
    ''' </summary>
    Public Sub UpdateOrderCurrentPos()
        Try
            Dim __posLabel As String = ""
            Dim __closeLab As String = ""
            Dim deerror As DTError
            For Each order In ordersCollection
                If order.OrdStatus = OrdStatus.Executed Then
                    Dim dirCoeff As Integer
                    If order.strOrdBuySell = "S" Then
                        dirCoeff = -1
                    Else
                        dirCoeff = 1
                    End If
                    Dim ordCurrPosCount As Double
                    Dim ordCurrPosAvrPr As Double
                    Dim currOrdTradePL As Double
                    Dim dblPartClosed As Double
                    calc.calcCurrPosition(order.oldPosCount, order.oldPosAverPrice, dirCoeff * order.dblOrdCount, order.dblOrdPrice, ordCurrPosCount, ordCurrPosAvrPr, currOrdTradePL, __posLabel, __closeLab, dblPartClosed)
                    Dim currOrdPosPL As Double = Math.Round(calc.CurrConvert(order.strInstCurrID, currOrdTradePL, Globals.oClnPrms.strClnCurrency, "BS", deerror), 2)
                    order.currentPosPL = currOrdPosPL
                    order.currentPosAverPrice = Math.Round(ordCurrPosAvrPr, order.intInstRound)
                    order.currentPosCount = ordCurrPosCount
                    ' In spread-betting mode the count becomes a stake and the closed part is
                    ' divided by the instrument's bet size.
                    If Globals.Company.SpreadBetting = True Then
                        order.currentPosCount = calc.QtyToStake(order.currentPosCount, order.InstSBSize)
                    End If
                    order.Entry_Label = __posLabel
                    order.Close_Label = __closeLab
                    order.ClosedPart = dblPartClosed
                    If Globals.Company.SpreadBetting = True Then
                        order.ClosedPart = order.ClosedPart / order.InstSBSize
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Exceptions thrown by handlers are caught here, so a listener cannot interrupt parsing.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    Public Event OrdersLoaded()
    ''' <summary>
    ''' More than one match makes SingleOrDefault throw, and the catch returns Nothing, so the
    ''' caller then treats the ID as new.
    ''' </summary>
    Public Function GetOrdItem(ByVal ordID As Long) As clsOrder
        Try
            If ordersCollection.Count > 0 Then
                Return ordersCollection.SingleOrDefault(Function(ord As clsOrder) ord.lngOrdID = ordID)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the backing collection itself, so changes made by ParseOrdr appear through it.
    ''' </summary>
    Public Property Collection() As ObservableCollection(Of clsOrder)
        Get
            Return ordersCollection
        End Get
        Set(ByVal value As ObservableCollection(Of clsOrder))
            ordersCollection = value
        End Set
    End Property
    ''' <summary>
    ''' Calls made while the worker is busy are dropped, not queued.
    ''' </summary>
    Public Sub UpdateOrders(Optional ByVal dispCode As String = "")
        If Not worker.IsBusy Then
            worker.RunWorkerAsync(dispCode)
        End If
    End Sub

    Private Sub OnLogOut()
        StopWork()
    End Sub
End Class
