' Keeps order rows ready for data binding and keeps a local list of one instrument's recent orders
' in step with the server. clsL2Orders is a bindable order record whose property setters raise
' PropertyChanged. clsLastOrdersData runs a BackgroundWorker that requests the order list for an
' instrument, sending the newest timestamp seen so far as TS. It parses the '!'-separated,
' '#'-delimited reply into clsOrder items, adding, updating or removing them and working out each
' order's effect on its position. Position figures pass from ParseLastOrders into calcPosition,
' which returns most results by reference and one through the shared closedPartPos field; on
' completion the worker raises LastOrdersLoaded and writes the data to XML.
Imports System.Collections.ObjectModel

''' <summary>
''' Bindable order row. Only the properties with a backing _loc field raise PropertyChanged; the
''' public fields and auto-properties change without notifying a bound view.
''' </summary>
Public Class clsL2Orders
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Backing stores for the notifying properties. Setters write these and then raise the event,
    ''' so a handler always reads the new value.
    ''' </summary>
    Private lngOrdID_loc As Long = 0
    Private lngOrdClnID_loc As Long = 0
    Private dtOrdDate_loc As Date = New Date
    Private dtOrdPlaceDate_loc As Date = New Date
    Private intOrdStatus_loc As Integer = 0
    Private lngOrdInstID_loc As Long = 0
    Private strInstDispCode_loc As String = ""
    Private dblOrdCount_loc As Double = 0
    Private dblOrdPrice_loc As Double = 0
    Private strOrdBuySell_loc As String = ""
    Private strInstCurrID_loc As String = ""

    ''' <summary>
    ''' Plain public fields: writing them raises no PropertyChanged, so a bound view does not
    ''' refresh on its own.
    ''' </summary>
    Public strOrdInstrCode As String = ""

    Public Property intOrdValidity As OrdValidity = OrdValidity.eOdvUndef
    Public lngOrdAccsID As Long = 0
    Public Property dblOrdPriceReq1 As Double = 0
    Public Property dblOrdPriceReq2 As Double = 0
    Private intOrdType_loc As OrdType = OrdType.eOrdRegularOrder
    Public intOrdNoteType As Integer = 0
    Public intKind As Integer = 0
    Public strInstName As String = ""
    Public intInstRound As Integer = 0
    Public strOrdTS As String = ""
    Public intOrdInterest As Integer = 0
    Public dblFeeAndInterest As Double = 0
    Public intOrdWhoCh As Integer = 0
    Private ordLeftCnt_loc As Double = 0.0

    Private ordRunPrice_loc As Double
    Public Property ordTax As Double
    Public Property ordSTP As String
    Public Property OrdCTPY As String

#Region "Properties"
    Public Property lngOrdID As Long
        Get
            Return lngOrdID_loc
        End Get
        Set(ByVal value As Long)
            lngOrdID_loc = value
            OnPropertyChanged("lngOrdID")
        End Set
    End Property

    Public Property lngOrdClnID As Long
        Get
            Return lngOrdClnID_loc
        End Get
        Set(ByVal value As Long)
            lngOrdClnID_loc = value
            OnPropertyChanged("lngOrdClnID")
        End Set
    End Property

    Public Property dtOrdDate As Date
        Get
            Return dtOrdDate_loc
        End Get
        Set(ByVal value As Date)
            dtOrdDate_loc = value
            OnPropertyChanged("dtOrdDate")
        End Set
    End Property
    Public Property dtOrdPlaceDate As Date
        Get
            Return dtOrdPlaceDate_loc
        End Get
        Set(ByVal value As Date)
            dtOrdPlaceDate_loc = value
            OnPropertyChanged("dtOrdPlaceDate")
        End Set
    End Property

    Public Property intOrdType As OrdType
        Get
            Return intOrdType_loc
        End Get
        Set(ByVal value As OrdType)
            intOrdType_loc = value
            OnPropertyChanged("intOrdType")
        End Set
    End Property

    Public Property intOrdStatus As OrdStatus
        Get
            Return intOrdStatus_loc
        End Get
        Set(ByVal value As OrdStatus)
            intOrdStatus_loc = value
            OnPropertyChanged("intOrdStatus")
        End Set
    End Property
    Public Property lngOrdInstID As Long
        Get
            Return lngOrdInstID_loc
        End Get
        Set(ByVal value As Long)
            lngOrdInstID_loc = value
            OnPropertyChanged("lngOrdInstID")
        End Set
    End Property
    Public Property strInstDispCode As String
        Get
            Return strInstDispCode_loc
        End Get
        Set(ByVal value As String)
            strInstDispCode_loc = value
            OnPropertyChanged("strInstDispCode")
        End Set
    End Property
    Public Property dblOrdCount As Double
        Get
            Return dblOrdCount_loc
        End Get
        Set(ByVal value As Double)
            dblOrdCount_loc = value
            OnPropertyChanged("dblOrdCount")
            ' The executed count is derived from the order count, so a change to the count is also
            ' announced under that derived name.
            OnPropertyChanged("dblExecutedCount")
        End Set
    End Property
    Public Property OrdLeftCnt As Double
        Set(value As Double)
            ordLeftCnt_loc = value
            OnPropertyChanged("OrdLeftCnt")
        End Set
        Get
            Return ordLeftCnt_loc
        End Get
    End Property
    ''' <summary>
    ''' dblOrdCount - (dblOrdCount - OrdLeftCnt), which comes to OrdLeftCnt; with a count of 10 and
    ''' 4 left this gives 4.
    ''' </summary>
    Public ReadOnly Property dblNotExecutedCount As Double
        Get
            Return dblOrdCount - dblExecutedCount
        End Get
    End Property
    ''' <summary>
    ''' Order count minus the quantity still open: with a count of 10 and 4 left, 6 have executed.
    ''' </summary>
    Public ReadOnly Property dblExecutedCount As Double
        Get
            Return dblOrdCount - OrdLeftCnt
        End Get
    End Property
    Public Property dblOrdPrice As Double
        Get
            Return dblOrdPrice_loc
        End Get
        Set(ByVal value As Double)
            dblOrdPrice_loc = value
            OnPropertyChanged("dblOrdPrice")
        End Set
    End Property
    Property OrdRunPrice As Double
        Get
            Return ordRunPrice_loc
        End Get
        Set(ByVal value As Double)
            ordRunPrice_loc = value
            OnPropertyChanged("OrdRunPrice")
        End Set
    End Property
    Public Property strOrdBuySell As String
        Get
            Return strOrdBuySell_loc
        End Get
        Set(ByVal value As String)
            strOrdBuySell_loc = value
            OnPropertyChanged("strOrdBuySell")
        End Set
    End Property
    Public Property strInstCurrID As String
        Get
            Return strInstCurrID_loc
        End Get
        Set(ByVal value As String)
            strInstCurrID_loc = value
            OnPropertyChanged("strInstCurrID")
        End Set
    End Property


#End Region

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Any exception thrown by a PropertyChanged handler is caught and dropped, so a property
    ''' setter never fails because of a listener.
    ''' </summary>
    Protected Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

End Class

Public Class clsLastOrdersData
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Positions of the fields in one '#'-separated order record; index 0 holds the order ID.
    ''' ParseLastOrders also uses ORD_PRICE_REQ2, ORD_TYPE and INST_KIND as plain numbers (12, 13,
    ''' 18) when it checks and strips the reply frame.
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
    ''' Shared scratch value. calcPosition sets it on every path and ParseLastOrders reads it
    ''' straight after the call, so the two steps must stay in that order.
    ''' </summary>
    Private closedPartPos As Double

    ''' <summary>
    ''' Recent orders for the selected instrument, kept newest first by strOrdTS after each parse.
    ''' </summary>
    Private lastOrdersCollection_loc As New ObservableCollectionEx(Of clsOrder)
    Private worker As New System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Set from the worker argument on each request. It also names the XML file that Serialize
    ''' writes.
    ''' </summary>
    Public selectedInstrID As String
    ''' <summary>
    ''' Largest strOrdTS seen so far, compared as strings. It is sent as TS on the next request.
    ''' </summary>
    Public lastTimeStamp As String

    Public Sub New()
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_AsyncCompleted


    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It builds the request from the instrument ID, ST=3, LOR=1 and the
    ''' last timestamp, reads the whole reply and stores ParseLastOrders' 0 or 1 as the result. A
    ''' Nothing argument makes ToString throw; that is logged and the result becomes Nothing.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim strResponseStream As System.IO.StreamReader = Nothing
        Dim req As System.Net.HttpWebRequest
        Dim resp As System.Net.HttpWebResponse = Nothing
        Dim strResponse As String
        Dim strServerMessage As String = ""

        Try

            If Not e.Argument Is Nothing Then
                selectedInstrID = e.Argument.ToString
            End If

            req = System.Net.WebRequest.Create(Globals.strURLServer & Globals.URL_clnOrd & "?II=" & e.Argument.ToString & "&ST=3&LOR=1&TS=" & lastTimeStamp)
            ' Uses the shared cookie container so the request carries the application's session
            ' cookies.
            req.CookieContainer = Globals.CookieContainer


            resp = req.GetResponse()
            strResponseStream = New System.IO.StreamReader(resp.GetResponseStream())
            strResponse = strResponseStream.ReadToEnd()

            resp.Close()
            strResponseStream.Close()
            e.Result = ParseLastOrders(strResponse)


        Catch ex As Exception
            Util1.WriteToErrorLog("*** clsOrdersData_worker_DoWork: Unexpected error " & ex.Message & ".")
            e.Result = Nothing
        Finally
            ' Closes the reader and response if an exception left them open before the explicit
            ' Close calls.
            If strResponseStream IsNot Nothing Then strResponseStream.Close()
            If resp IsNot Nothing Then resp.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Raises LastOrdersLoaded whatever the result was, including after a failed request, and then
    ''' writes the data to disk.
    ''' </summary>
    Private Sub worker_AsyncCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        RaiseEvent LastOrdersLoaded()
        Serialize()
    End Sub

    ''' <summary>
    ''' Returns 0 on success or an empty body, and 1 on a bad frame, an error reply or any
    ''' exception. Updates already applied to the collection before an exception stay in place.
    ''' </summary>
    Public Function ParseLastOrders(strResponse As String) As Integer
        Dim strID As String = ""


        '        *ORDRS(end)**ERR:L**endp*

        Dim strRequestIDArray() As String
        Dim strArray() As String
        Dim i As Integer = 0

        Dim intOrdCount As Integer
        Dim ord As clsOrder
        Dim posSign As Integer

        Dim currentPosPL As Double = 0
        Dim currentPosAverPrice As Double = 0
        Dim currentPosCount As Double = 0
        Dim currentPos_Label As String = "n/a"

        Dim ordL As DTError = DTError.NoError
        Dim buf As String, buf2 As String

        Try
            ' ORD_PRICE_REQ2 is 12, the length of "*ORDRS(end)*" and "*CHECK(end)*"; the trailer
            ' "*endp*" is 6 characters.
            buf = Left(strResponse, ORD_PRICE_REQ2)
            buf2 = Right(strResponse, 6)

            ' Rejects a reply without a known header and the endp trailer, and also the exact
            ' ERR:L reply for either header.
            If Not ((buf = "*ORDRS(end)*" Or buf = "*CHECK(end)*") And buf2 = "*endp*") Or strResponse = "*ORDRS(end)**ERR:L**endp*" Or strResponse = "*CHECK(end)**ERR:L**endp*" Then
                Return 1
            End If

            ' Mid starts at ORD_TYPE (13), just after the 12-character header. It takes the length
            ' minus INST_KIND (18 = 12 + 6), which leaves only the body between the header and the
            ' trailer.
            strResponse = Mid(strResponse, ORD_TYPE, strResponse.Length - INST_KIND)


            If strResponse.Length = 0 Then Return 0

            If Left(strResponse, 7) = "*ERROR*" Then Return 1

            ' A CHECK reply passes the frame test but is not parsed; it only reaches the sort and
            ' returns 0.
            If buf = "*ORDRS(end)*" Then
                strRequestIDArray = Split(strResponse, "!")
                ' Index of the last piece. If there are more than 100 records, the list is rebuilt
                ' from this reply.
                intOrdCount = strRequestIDArray.Length - 1
                If intOrdCount > 100 Then
                    lastOrdersCollection_loc.Clear()
                End If

                ' The count is taken once, before the loop. Each new order past 1000 removes the
                ' last of the earlier items, while new orders are appended after them.
                Dim lastOrdersCount As Integer = lastOrdersCollection_loc.Count
                Dim removeIndex As Integer = lastOrdersCount - 1

                ' A trailing "!" leaves an empty last piece, which is skipped.
                If strRequestIDArray(intOrdCount) = "" Then
                    intOrdCount = intOrdCount - 1
                End If

                ' Walks the records from last to first, so new orders are appended in reverse
                ' reply order; the sort at the end restores timestamp order.
                For i = intOrdCount To 0 Step -1
                    Dim p As String = strRequestIDArray(i)
                    strArray = p.Split("#"c)

                    strID = strArray(0)
                    ' Note types 2 and 3 mark records to drop. A record with fewer than 15 fields
                    ' makes this index throw, and the whole parse returns 1.
                    Dim notetype As Integer = CInt(strArray(ORD_NOTE_TYPE))
                    ord = GetOrdItem(strID)
                    If ord Is Nothing Then
                        ' A drop notice for an order not held locally is ignored.
                        If notetype = 2 Or notetype = 3 Then
                            Continue For
                        Else
                            ord = New clsOrder
                            ' Only applies when more than 1000 items were held before this reply.
                            ' Once removeIndex goes below zero, RemoveAt throws and the exception
                            ' is dropped, so nothing more is trimmed.
                            If lastOrdersCount > 1000 Then
                                Try
                                    lastOrdersCollection_loc.RemoveAt(removeIndex)
                                    removeIndex -= 1
                                Catch ex As Exception

                                End Try
                            End If

                            ' The ID text is converted to Long implicitly; non-numeric text throws
                            ' and ends the parse with 1.
                            ord.lngOrdID = strID
                            lastOrdersCollection_loc.Add(ord)
                        End If
                    Else
                        If notetype = 2 Or notetype = 3 Then
                            lastOrdersCollection_loc.Remove(ord)
                            Continue For
                        End If
                    End If

                    ' Existing orders are overwritten field by field from the record, so each
                    ' property raises its own change notice.
                    ord.lngOrdClnID = strArray(ORD_CLN_ID)
                    ord.dtOrdDate = calc.Srv2LocDT(strArray(ORD_DATE))
                    ord.dtOrdPlaceDate = calc.Srv2LocDT(strArray(ORD_PLACE_DATE))
                    ord.OrdStatus = CInt(strArray(ORD_STATUS))
                    ord.lngOrdInstID = strArray(ORD_INSTR_ID)
                    ord.strOrdInstrCode = strArray(INSTR_CODE)
                    ord.dblOrdCount = calc.Srv2LocDbl(strArray(ORD_COUNT))
                    ord.dblOrdPrice = calc.Srv2LocDbl(strArray(ORD_PRICE))
                    ord.strOrdBuySell = strArray(ORD_BUY_SELL)

                    ord.intOrdValidity = CInt(strArray(ORD_VALIDITY))
                    ord.dblOrdPriceReq1 = calc.Srv2LocDbl(strArray(ORD_PRICE_REQ1))
                    ord.dblOrdPriceReq2 = calc.Srv2LocDbl(strArray(ORD_PRICE_REQ2))
                    ord.intOrdType = CInt(strArray(ORD_TYPE))
                    ord.intOrdNoteType = CInt(strArray(ORD_NOTE_TYPE))
                    ord.strOrdIsCnd = strArray(ORD_IS_CND)
                    ord.lngOrdCndID = strArray(ORD_CND_ID)
                    ord.strInstDispCode = strArray(INST_DISP_CODE)
                    ord.intKind = strArray(INST_KIND)
                    ord.strInstCurrID = strArray(INSTR_CURRENCY_ID)
                    ord.strInstName = strArray(INST_NAME)
                    ord.intInstRound = strArray(INST_ROUND)
                    ord.strOrdTS = strArray(ORD_TS)
                    ord.intTrPips = strArray(TR_PIPS)
                    ord.lngLinkPosLS = strArray(LINK_POS_LS)
                    ord.lngLinkHPos = strArray(LINK_HPOS)
                    ord.lngLinkHPosLS = strArray(LINK_HPOS_LS)
                    ord.intOrdInterest = strArray(ORD_INTEREST)
                    ord.InstSBSize = strArray(ORD_SBSIZE)
                    ord.oldPosCount = calc.Srv2LocDbl(strArray(ORD_oldPosCount))
                    ord.oldPosAverPrice = calc.Srv2LocDbl(strArray(ORD_oldPosAverPrice))


                    ' Any value other than "S" is treated as a buy, so the order quantity is given
                    ' a positive sign.
                    If ord.strOrdBuySell = "S" Then
                        posSign = -1
                    Else
                        posSign = 1
                    End If


                    ' Reset before each record so no figure from the previous order carries over.
                    currentPosPL = 0
                    currentPosAverPrice = 0
                    currentPosCount = 0
                    currentPos_Label = "n/a"

                    ' The signed quantity lets calcPosition tell an order that adds to the
                    ' position from one that reduces or reverses it.
                    calcPosition(ord.oldPosCount, ord.oldPosAverPrice, posSign * ord.dblOrdCount, ord.dblOrdPrice, currentPosCount, currentPosAverPrice, currentPosPL, currentPos_Label)

                    ' The P/L comes out in the instrument currency and is converted to the client
                    ' currency, then rounded to 2 decimals.
                    ord.currentPosPL = Math.Round(calc.CurrConvert(ord.strInstCurrID, currentPosPL, Globals.oClnPrms.strClnCurrency, "BS", ordL), 2)
                    ord.currentPosAverPrice = currentPosAverPrice
                    ord.currentPosCount = currentPosCount

                    ' For spread betting, quantities are shown as stakes. The P/L above was
                    ' already computed from raw quantities.
                    If Globals.Company.SpreadBetting Then
                        ord.currentPosCount = calc.QtyToStake(ord.currentPosCount, ord.InstSBSize)
                        ord.dblOrdCount = calc.QtyToStake(ord.dblOrdCount, ord.InstSBSize)
                    End If
                    ord.currentPosPL_Label = currentPos_Label

                    ' Takes the closed part set by the calcPosition call just above. For spread
                    ' betting it is scaled by dividing by the size field, not through QtyToStake.
                    ord.ClosedPart = closedPartPos
                    If Globals.Company.SpreadBetting Then
                        ord.ClosedPart = ord.ClosedPart / ord.InstSBSize
                    End If

                    ' Keeps the newest timestamp so the next request asks from that point.
                    If lastTimeStamp < ord.strOrdTS Then lastTimeStamp = ord.strOrdTS
                Next
            End If

            lastOrdersCollection_loc.Sort(Of String)(Function(c As clsOrder) c.strOrdTS, System.ComponentModel.ListSortDirection.Descending)
            Return 0
        Catch ex As Exception
            Util1.WriteToErrorLog("*** ParseLastOrders: Unexpected error #" & ex.Message)
            Return 1
        End Try

    End Function

    Private Sub calcPosition(oldPosCount As Double, oldPosAverPrice As Double, orderCount As Double, orderPrice As Double, ByRef currentPosCount As Double, ByRef currentPosAverPrice As Double, ByRef currentPosPL As Double, ByRef currentPos_Label As String)


        ' An average price of -1 marks that the related positions are closed: every output is
        ' cleared and the label is blank.
        If oldPosAverPrice <> -1 Then 'related positions are not closed
            ' No prior position: the order itself is the entry, at its own price and quantity.
            If oldPosCount = 0 Then 'over price was on zero position - appears due to position data loading latency
                currentPos_Label = My.Resources.entry
                currentPosPL = 0
                currentPosAverPrice = orderPrice
                currentPosCount = orderCount
                closedPartPos = 0
                Exit Sub
            End If
        Else
            currentPos_Label = ""
            currentPosPL = 0
            currentPosAverPrice = 0
            currentPosCount = 0
            closedPartPos = 0
            Exit Sub
        End If



        currentPosCount = oldPosCount + orderCount
        ' Example: old 10 @100, sell 10 @105 gives a count of 0 and a P/L of (105-100)*10 = 50.
        If currentPosCount = 0 Then ' position is closed
            currentPos_Label = My.Resources.closed
            currentPosPL = Math.Round((orderPrice - oldPosAverPrice) * oldPosCount, 2)
            currentPosAverPrice = 0
            closedPartPos = 0
        ElseIf Math.Sign(currentPosCount) * Math.Sign(oldPosCount) < 0 Then
            currentPos_Label = ""
            closedPartPos = oldPosCount
            currentPosPL = Math.Round((orderPrice - oldPosAverPrice) * oldPosCount, 2)
            currentPosAverPrice = orderPrice
        Else
            currentPos_Label = ""
            ' The same direction or a partial reduction gives a quantity-weighted average.
            ' Example: 10 @100 plus 10 @110 gives 20 @105 and a P/L of (110-105)*20 = 100.
            currentPosAverPrice = (oldPosCount * oldPosAverPrice + orderCount * orderPrice) / currentPosCount
            currentPosPL = Math.Round((orderPrice - currentPosAverPrice) * currentPosCount, 2)
            closedPartPos = 0
        End If

    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(name As String)

        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try

    End Sub

    Public Event LastOrdersLoaded()

    ''' <summary>
    ''' Returns Nothing when the list is empty or holds no match. Two items with the same ID make
    ''' SingleOrDefault throw, which is caught and also gives Nothing.
    ''' </summary>
    Public Function GetOrdItem(ordID As Long) As clsOrder

        Dim item As clsOrder

        Try

            If (lastOrdersCollection_loc.Count > 0) Then
                item = lastOrdersCollection_loc.SingleOrDefault(Function(ord As clsOrder) ord.lngOrdID = ordID)
            Else
                item = Nothing
            End If
        Catch ex As Exception

            item = Nothing
        End Try

        Return item
    End Function

#Region "Properties"
    ''' <summary>
    ''' Public read/write, so XmlSerializer writes the list through this property when Serialize
    ''' runs.
    ''' </summary>
    Public Property LastOrdersCollection As ObservableCollection(Of clsOrder)
        Get
            Return lastOrdersCollection_loc
        End Get

        Set(ByVal value As ObservableCollection(Of clsOrder))
            lastOrdersCollection_loc = value

        End Set
    End Property


#End Region


    ''' <summary>
    ''' A call made while a request is still running is dropped, not queued, so that instrument ID
    ''' is not fetched.
    ''' </summary>
    Public Sub UpdateLastOrders(instrumentID As String)
        If Not worker.IsBusy Then
            worker.RunWorkerAsync(instrumentID)
        End If
    End Sub

    ''' <summary>
    ''' Writes Globals.oLastOrdersData, not necessarily this instance, and overwrites any earlier
    ''' file for the same instrument. Any I/O exception goes to the caller.
    ''' </summary>
    Public Sub Serialize()
        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim Writer As System.IO.StreamWriter

        serializer = New System.Xml.Serialization.XmlSerializer(GetType(clsLastOrdersData))

        Writer = New System.IO.StreamWriter(Globals.UserSettingsPath & "\LastOrdersData" & selectedInstrID & ".xml")
        serializer.Serialize(Writer, Globals.oLastOrdersData)

        Writer.Close()
    End Sub

    ''' <summary>
    ''' Same descending timestamp order that ParseLastOrders applies after each parse.
    ''' </summary>
    Public Sub SortDesc()
        lastOrdersCollection_loc.Sort(Of String)(Function(c As clsOrder) c.strOrdTS, System.ComponentModel.ListSortDirection.Descending)
    End Sub

End Class
