' Keeps the open Level 2 quote view models and the Level 2 orders that still wait for a final
' status, and routes server strings to them. Feed strings enter through UpdateLevel2Offers. Init
' markers start a snapshot reload, which is fetched over HTTP in worker_DoWork and parsed by the
' same ParseLevel2Feed path as the live feed. The shared Reinitializing flag is set for the length
' of a reload; while it is set, live feed input is dropped and no quote parameters are returned.
' Orders built by CreateNewOrder or CancelOrder join NewOrdersCollection only when they raise
' OrderRequestedSuccessful. Changes to that collection start or stop the checker, whose
' ParseNewOrdersStatus callback removes orders once they are finished.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows


Public Class clsLevel2Data
    ''' <summary>
    ''' A model is added here only when it raises Loaded and removed when it raises
    ''' UnsubscribeCompletedEvent, so Subscribe never adds to it directly.
    ''' </summary>
    Private Level2ViewModelsCollection As New ObservableCollectionEx(Of clsLevel2ViewModel)
    ''' <summary>
    ''' Orders whose final status is still awaited; every change to this collection re-runs
    ''' NewOrdersCollChanged, which starts or stops the checker.
    ''' </summary>
    Private NewOrdersCollection As New ObservableCollectionEx(Of clsLevel2NewOrder)
    ''' <summary>
    ''' Fetches the reload snapshot off the calling thread; its RunWorkerCompleted handler is what
    ''' clears Reinitializing after ReinitializeOffers.
    ''' </summary>
    Private worker As New BackgroundWorker()
    ''' <summary>
    ''' The checker receives ParseNewOrdersStatus as its delegate; its URL is set in
    ''' NewOrdersCollChanged.
    ''' </summary>
    Private checker As New clsTurboChecker(AddressOf ParseNewOrdersStatus)
    ''' <summary>
    ''' True while a snapshot reload is running; UpdateLevel2Offers ignores all input and
    ''' GetQuoteAspParameters returns an empty string until it is cleared.
    ''' </summary>
    Private Reinitializing As Boolean
    ''' <summary>
    ''' Set from the first "{"-separated field of the last parsed feed, converted with Srv2LocDT; an
    ''' empty field keeps the previous value.
    ''' </summary>
    Public LastFeedDateTime As DateTime
    ''' <summary>
    ''' Set from the second "{"-separated field of the last parsed feed and sent back as the C
    ''' parameter.
    ''' </summary>
    Public LastFeedColumn As Integer

    Public Sub New()
        'worker initializing
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted

        AddHandler NewOrdersCollection.CollectionChanged, AddressOf NewOrdersCollChanged
        AddHandler checker.TurboCheckingTimeOut, AddressOf TurboCheckerTimeOutHandler
        checker.TurboCheckerDelayStart = 700
    End Sub

#Region "Public Functions"

    ''' <summary>
    ''' Init markers start a reload, and "(L2ERROR)" and "(NODATA)" are ignored. Every other string,
    ''' "(INITL2INSTR)" included, goes to ParseLevel2Feed. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub UpdateLevel2Offers(ByVal Level2QuotesFeed As String)
        Try
            If Not Reinitializing Then
                'If level2 data feed begins then this is just initialization not data supposed to be updated and parsed
                If Level2QuotesFeed = "(INITLEVEL2)" Or Level2QuotesFeed = "(INITLEVEL1)" Then
                    ReinitializeOffers()
                ElseIf Level2QuotesFeed = "(L2ERROR)" Then
                    Exit Sub
                Else
                    'now feed data should not begin with "(", if it is not handle it just like wrong command, otherwise parse feed normally
                    If Level2QuotesFeed <> "(NODATA)" Then
                        ParseLevel2Feed(Level2QuotesFeed)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("Level2.UpdateLevel2Offers(): " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' An ID with no matching instrument is ignored without any message.
    ''' </summary>
    Public Sub Subscribe(ByVal instrumentID As Long)
        Dim Instrument As clsInstr = oInstData.getInstrByInstrID(instrumentID)
        If Instrument IsNot Nothing Then Me.Subscribe(Instrument)
    End Sub

    ''' <summary>
    ''' A feed code with no matching instrument is ignored without any message.
    ''' </summary>
    Public Sub Subscribe(ByVal instrumentFeedCode As String)
        Dim Instrument As clsInstr = oInstData.GetInstrByFCode(instrumentFeedCode)
        If Instrument IsNot Nothing Then Me.Subscribe(Instrument)
    End Sub

    ''' <summary>
    ''' Needs ClnAllowL2Trade = 1, otherwise the not-authorized dialog is shown. Only Majors,
    ''' Crosses and Metals get a window; other kinds are ignored. An instrument that already has a
    ''' model gets its window brought forward instead of a second window.
    ''' </summary>
    Public Sub Subscribe(ByVal instrument As clsInstr)
        Try
            If oClnPrms.ClnAllowL2Trade = 1 Then
                If instrument.Kind = InstrumentKind.Majors Or instrument.Kind = InstrumentKind.Crosses Or instrument.Kind = InstrumentKind.Metals Then
                    Dim newModel As clsLevel2ViewModel

                    newModel = GetLevel2ViewModel(instrument.lngInstrID)
                    If newModel Is Nothing Then
                        ' The limit counts only models that are already loaded. For example, with
                        ' MaxL2frmRestrict = 3 and three loaded models, a fourth instrument gets
                        ' the warning and no window.
                        If Level2ViewModelsCollection.Count >= oClnPrms.MaxL2frmRestrict Then
                            DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.L2MaxAllowedL2Windows, oClnPrms.MaxL2frmRestrict.ToString), My.Resources.Warning, DeltaDialogTypeEnum.OK_only, False, "", MessageTypeEnum.Info)
                        Else
                            newModel = New clsLevel2ViewModel(instrument)
                            If newModel IsNot Nothing Then
                                ' These two handlers tie the model's life to
                                ' Level2ViewModelsCollection; the window is opened with the model
                                ' before the model is registered.
                                AddHandler newModel.Loaded, AddressOf ViewModelLoaded
                                AddHandler newModel.UnsubscribeCompletedEvent, AddressOf InstrumentUnsubscribed

                                Dim LvlTwoForm As New frmLevel2(newModel)
                                LvlTwoForm.Show()
                            End If
                        End If
                    Else
                        ' Windows are matched by reference to the model, so only the window
                        ' showing this instrument is restored if minimized and then activated.
                        For Each openWindow As Window In Application.Current.Windows
                            If openWindow.GetType Is GetType(frmLevel2) AndAlso DirectCast(openWindow, frmLevel2).L2ViewModel Is newModel Then
                                If openWindow.WindowState = WindowState.Minimized Then openWindow.WindowState = WindowState.Normal
                                openWindow.Activate()
                                openWindow.Focus()
                            End If
                        Next
                    End If
                End If
            Else
                DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.L2NotAuthorizedMessage, Environment.NewLine, Company.DisplayName.ToString), My.Resources.Warning, DeltaDialogTypeEnum.OK_only, False, "", MessageTypeEnum.Info)
            End If
        Catch ex As Exception
            WriteToErrorLog("Level2Data.Subscribe error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Builds one request for every open instrument and runs worker_DoWork directly on the calling
    ''' thread instead of through the BackgroundWorker. RunWorkerCompleted therefore does not fire,
    ''' and the flag is cleared here.
    ''' </summary>
    Public Sub ReSubscribeAllInstruments()
        If Level2ViewModelsCollection.Count > 0 Then
            Reinitializing = True
            Try
                ' Example: models for instruments 5 and 12 give "?IDL=5*12*", then "?IDL=5*12"
                ' once the trailing separator is cut, then "?IDL=5*12&A=1".
                Dim subscribeParams As String = "?IDL="
                For Each model As clsLevel2ViewModel In Level2ViewModelsCollection
                    subscribeParams &= model.CurrentInstrument.lngInstrID.ToString & "*"
                    model.PrepairForReInitialization()
                Next
                ' The Count > 0 guard ensures at least one "*" was appended, so the removed last
                ' character is always a separator.
                subscribeParams = subscribeParams.Remove(subscribeParams.Length - 1)
                subscribeParams &= "&A=1"
                worker_DoWork(Nothing, New DoWorkEventArgs(subscribeParams))
            Catch ex As Exception
                Reinitializing = False
                WriteToErrorLog("Level2 Data ReSubscribeAllInstruments: " & ex.Message)
            End Try
            ' Cleared on both success and failure, because the request has already finished
            ' synchronously by this point.
            Reinitializing = False
        End If
    End Sub


    ''' <summary>
    ''' Models without a CurrentInstrument are skipped. The first match is returned, or Nothing if
    ''' no model shows that instrument.
    ''' </summary>
    Public Function GetLevel2ViewModel(ByVal instrumentID As Long) As clsLevel2ViewModel
        Dim filtredViewModels As IEnumerable(Of clsLevel2ViewModel) = From model As clsLevel2ViewModel In Level2ViewModelsCollection _
                                                                     Where model.CurrentInstrument IsNot Nothing AndAlso _
                                                                             model.CurrentInstrument.lngInstrID = instrumentID

        Dim filtredOrders As New ObservableCollection(Of clsLevel2ViewModel)(filtredViewModels)
        If filtredOrders.Count = 0 Then Return Nothing
        Return filtredOrders(0)
    End Function


    ''' <summary>
    ''' Gives "&amp;T=&lt;Loc2SrvDT of LastFeedDateTime&gt;&amp;C=&lt;LastFeedColumn&gt;" only when
    ''' at least one model is open and no reload is running; otherwise it gives an empty string.
    ''' </summary>
    Public Function GetQuoteAspParameters() As String
        If Not Reinitializing Then
            If Level2ViewModelsCollection.Count > 0 Then
                Return "&T=" & Loc2SrvDT(LastFeedDateTime) & "&C=" & LastFeedColumn
            Else
                Return String.Empty
            End If
        Else : Return String.Empty
        End If
    End Function


    ''' <summary>
    ''' Returns Nothing for a null instrument, a negative count, a type other than Limit or Market,
    ''' a margin calculation error or too little free margin. Otherwise it returns the sent order,
    ''' even when sending failed, in which case its status is NotSent. A count of zero passes
    ''' validation.
    ''' </summary>
    Public Function CreateNewOrder(ByVal instrument As clsInstr, ByVal orderType As OrdType, ByVal orderBS As BuySell, ByVal orderCount As Long, ByVal requestedPrice As Double, ByVal stpID As Long, Optional ByVal updateOrderID As Long = 0) As clsLevel2NewOrder
        Dim Result As clsLevel2NewOrder = Nothing
        Dim ErrCode As DTError = DTError.NoError
        Dim CurrentPosQty As Double = 0

        Try
            If instrument Is Nothing Or orderCount < 0 Then Return Nothing
            If orderType <> OrdType.Limit And orderType <> OrdType.Market Then Return Nothing

            'first check if instrument has enough margin to create new order
            Dim posItem As clsPosition = oPosData.GetPosItem(instrument.DispCode)
            ' The current position quantity for the instrument takes part in the margin
            ' calculation; with no position it stays 0.
            If posItem IsNot Nothing Then CurrentPosQty = posItem.dblPosCount

            Dim FM As Double = calc.GetTotalFM(ErrCode)
            If ErrCode <> DTError.NoError Then Return Nothing 'some error happened in margin calculation
            Dim requiredCount As Long

            ' Majors and crosses are counted in lots, so orderCount 2 becomes 2 * BASE_LOT units.
            ' Other kinds use the count as given.
            If instrument.Kind = InstrumentKind.Majors Or instrument.Kind = InstrumentKind.Crosses Then
                requiredCount = orderCount * BASE_LOT
            Else
                requiredCount = orderCount
            End If

            Dim neededMargin As Double = 0
            If orderType = OrdType.Market Then
                ' The quantity is multiplied by the integer value of orderBS. Market orders pass
                ' price 0, and Limit orders pass requestedPrice.
                neededMargin = GetOrderMargin(CInt(orderBS) * requiredCount, CurrentPosQty, instrument, ErrCode, 0, False, False)
            ElseIf orderType = OrdType.Limit Then
                neededMargin = GetOrderMargin(CInt(orderBS) * requiredCount, CurrentPosQty, instrument, ErrCode, requestedPrice, False, False)
            End If

            ' The free-margin check is skipped when the needed margin is zero or negative.
            If neededMargin > 0 And FM < neededMargin Then
                DeltaFormsManager.ShowDialogWindow(GetErrorDescr(-14), My.Resources.NewL2OrderWarning & " " & instrument.DispCode, DeltaDialogTypeEnum.OK_only, False, "", MessageTypeEnum.Info)
                Return Nothing
            End If

            ' The lookup only decides whether the request ID is already used by a pending order,
            ' in which case one new ID is taken. Result is then replaced by a new order.
            Dim RequestID As String = Util1.GetReqID
            Result = GetNewOrderItem(RequestID)
            If Result IsNot Nothing Then RequestID = GetReqID()

            Result = New clsLevel2NewOrder(RequestID)
            ' The order joins NewOrdersCollection, and so gets status polling, only when this
            ' event fires.
            AddHandler Result.OrderRequestedSuccessful, AddressOf NewOrderRequestedSuccessful

            Result.DispCode = instrument.DispCode
            Result.InstrumentID = instrument.lngInstrID
            Result.Type = orderType
            Result.BS = orderBS
            Result.Count = orderCount
            Result.STP = CInt(stpID)
            Result.RequestedPrice = requestedPrice
            ' A nonzero updateOrderID makes the request refer to an existing order.
            If updateOrderID <> 0 Then Result.ID = updateOrderID

            Dim OpenOrderErrorCode As DTError = Result.SendNewOrder

            ' ZeroRequestedPrice is not treated as a failure: no dialog is shown and the status is
            ' not forced to NotSent.
            If OpenOrderErrorCode <> DTError.NoError And OpenOrderErrorCode <> DTError.ZeroRequestedPrice Then
                DeltaFormsManager.ShowDialogWindow(GetErrorDescr(OpenOrderErrorCode), My.Resources.NewOrder & " " & instrument.DispCode, DeltaDialogTypeEnum.OK_only, False, "", MessageTypeEnum.Info)
                Result.Status = OrdStatus.NotSent
            End If

        Catch ex As Exception
            WriteToErrorLog("Level2Data CreateNewOrder error: " & ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Uses the same request-ID rule as CreateNewOrder. The cancel order is tracked only after it
    ''' raises OrderRequestedSuccessful. On an exception the result may be Nothing.
    ''' </summary>
    Public Function CancelOrder(ByVal ID As Long, ByVal DispCode As String) As clsLevel2NewOrder
        Dim Result As clsLevel2NewOrder = Nothing

        Try
            Dim RequestID As String = GetReqID()
            Result = GetNewOrderItem(RequestID)
            If Result IsNot Nothing Then RequestID = GetReqID()

            Result = New clsLevel2NewOrder(RequestID)

            AddHandler Result.OrderRequestedSuccessful, AddressOf NewOrderRequestedSuccessful

            Result.DispCode = DispCode
            Result.ID = ID
            Dim CancelResult As DTError = Result.SendCancelOrder

        Catch ex As Exception
            WriteToErrorLog("Level 2 manager, CancelOrder error: " & ex.Message)
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Unknown order IDs are ignored. The order stays tracked only while its status is Requested or
    ''' RequestForCancellation.
    ''' </summary>
    Public Sub UpdateNewOrderStatus(ByVal OrderID As Long, ByVal Status As OrdStatus)
        Try
            Dim NewOrd As clsLevel2NewOrder = GetNewOrderItem_byID(OrderID)

            If NewOrd IsNot Nothing Then
                NewOrd.Status = Status
                If Status <> OrdStatus.Requested And Status <> OrdStatus.RequestForCancellation Then
                    RemoveOrderItem(NewOrd)
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("Level2 Manager UpdateNewOrderStatus error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lines are separated by "|" and tokens by "#", with the first token holding the instrument
    ''' ID. For example, "5#a#b|12#c" hands ["5","a","b"] to model 5 and ["12","c"] to model 12. A
    ''' bad line is logged and skipped, and later lines are still processed.
    ''' </summary>
    Public Sub UpdateDSOffers(ByVal DSOffersParameters As String)
        Try
            If Not String.IsNullOrEmpty(DSOffersParameters) Then
                Dim LinesArray() As String = DSOffersParameters.Split("|")

                For Each singleInstLine As String In LinesArray
                    If Not String.IsNullOrEmpty(singleInstLine) Then
                        Dim tokens() As String = singleInstLine.Split("#")

                        Try
                            Dim InstrID As Long = CLng(tokens(0))
                            Dim liveInstr As clsLevel2ViewModel = GetLevel2ViewModel(InstrID)

                            If liveInstr IsNot Nothing Then
                                liveInstr.UpdateDSOffersParameters(tokens)
                            End If
                        Catch ex As Exception
                            WriteToErrorLog("Level2 UpdateDSOffers, bad data: " & ex.Message)
                        End Try
                    End If
                Next

            End If
        Catch ex As Exception
            WriteToErrorLog("Level2 UpdateDSOffers error while parsing DS Offers Parameters")
        End Try
    End Sub

#End Region

#Region "Private Subs"

    ''' <summary>
    ''' The feed is split on "{": field 0 is the server time, field 1 is the column, and each later
    ''' field is one instrument block of "|"-separated offers. A feed with fewer than three fields
    ''' is only logged. "(INITL2INSTR)" triggers a synchronous resubscribe of every open instrument
    ''' instead of parsing.
    ''' </summary>
    Private Sub ParseLevel2Feed(ByVal level2Feed As String)
        Try
            If level2Feed = "(INITL2INSTR)" Then
                ReSubscribeAllInstruments()
                Exit Sub
            End If

            Dim FeedArray() As String = level2Feed.Split("{")

            If FeedArray.Length > 2 Then
                If Not String.IsNullOrEmpty(FeedArray(0)) Then LastFeedDateTime = Srv2LocDT(FeedArray(0))
                ' Assigned through an implicit conversion to Integer, so a non-numeric field
                ' throws and the whole feed is dropped by the outer Catch.
                LastFeedColumn = FeedArray(1)

                For i As Integer = 2 To (FeedArray.Length - 1)
                    If Not String.IsNullOrEmpty(FeedArray(i)) Then
                        Dim TokensArray() As String = FeedArray(i).Split("|")

                        If TokensArray.Length > 0 Then
                            Dim ModelID As Long = 0

                            ' Processing goes on after the log entry; splitting the empty offer
                            ' yields no "I" field, so ModelID stays 0.
                            If String.IsNullOrEmpty(TokensArray(0)) Then
                                WriteToErrorLog("clsLevel2Data.ParseLevel2Feed, feed error, first received offer is empty, cannot find model")
                            End If

                            ' The instrument ID comes from the first "#"-field of the first offer
                            ' that starts with "I". For example, "A#I42#B" gives 42.
                            For Each value As String In TokensArray(0).Split("#")
                                If Left(value, 1) = "I" Then
                                    ModelID = CLng(value.Remove(0, 1))
                                    Exit For
                                End If
                            Next

                            Dim FoundModel As clsLevel2ViewModel = GetLevel2ViewModel(ModelID)
                            If FoundModel IsNot Nothing Then
                                If FoundModel.UpdateOffers(TokensArray) <> DTError.NoError Then
                                End If
                            End If
                        End If
                    End If
                Next

            Else
                WriteToErrorLog("ParseLevel2Feed error: " & level2Feed)
            End If
        Catch ex As Exception
            WriteToErrorLog("Level2.ParseLevel2Feed(): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while the worker is busy. Reinitializing covers the preparation and the
    ''' async request. It stays set until worker_RunWorkerCompleted, or is cleared at once if
    ''' the request could not be started.
    ''' </summary>
    Private Sub ReinitializeOffers()
        If Not worker.IsBusy Then
            Reinitializing = True
            Try
                For Each model As clsLevel2ViewModel In Level2ViewModelsCollection
                    model.PrepairForReInitialization()
                Next
                ' The worker's own parse goes through ParseLevel2SubscriptResult to
                ' ParseLevel2Feed directly, so the snapshot is applied even though the flag makes
                ' UpdateLevel2Offers drop live input.
                worker.RunWorkerAsync("?A=2")
            Catch ex As Exception
                Reinitializing = False
                WriteToErrorLog("Level2 data ReinitializeOffers: " & ex.Message)
            End Try

            If Not worker.IsBusy Then Reinitializing = False
        End If
    End Sub


    ''' <summary>
    ''' Expects a 12-character "*L2SUB(end)*" prefix and a 6-character "*endp*" suffix; a mismatch
    ''' in either gives BadData. The Mid call keeps only the text between them. For a 30-character
    ''' response, characters 13 through 24 are the feed.
    ''' </summary>
    Private Function ParseLevel2SubscriptResult(ByVal aspResponse As String) As DTError
        Try
            If Not String.IsNullOrEmpty(aspResponse) Then
                Dim PrefixResult As String = Left(aspResponse, 12)
                Dim SuffixResult As String = Right(aspResponse, 6)

                If PrefixResult <> "*L2SUB(end)*" Or SuffixResult <> "*endp*" Then
                    Return DTError.BadData
                Else
                    aspResponse = Mid(aspResponse, 13, aspResponse.Length - 18)
                    ParseLevel2Feed(aspResponse)
                    Return DTError.NoError
                End If
            Else : Return DTError.BadData
            End If
        Catch ex As Exception
            WriteToErrorLog("ParseLevel2SubscriptResult Error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

    ''' <summary>
    ''' The payload between "*L2CHK(end)*" and "*endp*" holds "!"-separated records. Each record has
    ''' "*"-separated fields: order ID, status, requested price, executed price and timestamp.
    ''' Records for untracked IDs are skipped, and an empty payload still gives NoError.
    ''' </summary>
    Private Function ParseNewOrdersStatus(ByVal aspResponse As String) As DTError
        Try
            If Not String.IsNullOrEmpty(aspResponse) Then
                Dim PrefixResult As String = Left(aspResponse, 12)
                Dim SuffixResult As String = Right(aspResponse, 6)

                If PrefixResult <> "*L2CHK(end)*" Or SuffixResult <> "*endp*" Then
                    Return DTError.BadData
                Else
                    aspResponse = Mid(aspResponse, 13, aspResponse.Length - 18)
                    If Not String.IsNullOrEmpty(aspResponse) Then
                        Dim FeedArray() As String = aspResponse.Split("!")

                        For Each FeedLine As String In FeedArray
                            If Not String.IsNullOrEmpty(FeedLine) Then
                                Dim DatesArray() As String = FeedLine.Split("*")
                                Dim OrdID As Long = CLng(DatesArray(0))
                                Dim NewOrd As clsLevel2NewOrder = GetNewOrderItem_byID(OrdID)

                                If NewOrd IsNot Nothing Then
                                    NewOrd.Status = CInt(DatesArray(1))
                                    NewOrd.RequestedPrice = Srv2LocDbl(DatesArray(2))
                                    NewOrd.ExecutedPrice = Srv2LocDbl(DatesArray(3))
                                    NewOrd.TimeStamp = DatesArray(4)

                                    ' Keeps the newest timestamp seen. NewOrdersCollChanged puts
                                    ' this value into the TS parameter of the checker URL on the
                                    ' next collection change.
                                    If oClnPrms.LastLevel2OrdTS < NewOrd.TimeStamp Then oClnPrms.LastLevel2OrdTS = NewOrd.TimeStamp

                                    ' A finished order is removed, then Level 2 orders, positions,
                                    ' orders and accounts are refreshed. Only Executed raises the
                                    ' signal event.
                                    If NewOrd.Status <> OrdStatus.Requested And NewOrd.Status <> OrdStatus.RequestForCancellation Then
                                        RemoveOrderItem(NewOrd)
                                        oLevel2OrdersData.UpdateOrders()
                                        oPosData.UpdatePositions(False)
                                        oOrdrData.UpdateOrders("")
                                        oAccData.UpdateAccounts()

                                        If NewOrd.Status = OrdStatus.Executed Then
                                            DeltaEvents.RaiseSignalReceivedEvent(My.Resources.OrderID & OrdID.ToString & " " & NewOrd.Status.ToString(), NewOrd.Type, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    End If
                    Return DTError.NoError
                End If
            Else : Return DTError.BadData
            End If
        Catch ex As Exception
            WriteToErrorLog("Level2Data ParseNewOrdersStatus: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

#End Region

#Region "New Order Collection Functions"
    ''' <summary>
    ''' Linear search of the pending orders by request ID; returns the first match or Nothing.
    ''' </summary>
    Public Function GetNewOrderItem(ByVal strReqID As String) As clsLevel2NewOrder
        Dim filtredNewOrders As IEnumerable(Of clsLevel2NewOrder) = From newOrd As clsLevel2NewOrder In NewOrdersCollection _
                                                                     Where newOrd.RequestID = strReqID

        Dim filtredOrders As New ObservableCollection(Of clsLevel2NewOrder)(filtredNewOrders)
        If filtredOrders.Count = 0 Then Return Nothing
        Return filtredOrders(0)
    End Function

    ''' <summary>
    ''' Linear search by order ID; returns the first match or Nothing, which covers orders not yet
    ''' added or already removed.
    ''' </summary>
    Public Function GetNewOrderItem_byID(ByVal orderID As Long) As clsLevel2NewOrder
        Dim filtredNewOrders As IEnumerable(Of clsLevel2NewOrder) = From newOrd As clsLevel2NewOrder In NewOrdersCollection _
                         Where newOrd.ID = orderID

        Dim filtredOrders As New ObservableCollection(Of clsLevel2NewOrder)(filtredNewOrders)
        If filtredOrders.Count = 0 Then Return Nothing
        Return filtredOrders(0)
    End Function

    ''' <summary>
    ''' CheckingStatus is cleared before removal. The removal raises CollectionChanged, which stops
    ''' the checker when this was the last order. Returns 1, or -1 if an exception was thrown.
    ''' </summary>
    Public Function RemoveOrderItem(ByVal newOrd As clsLevel2NewOrder) As Integer
        Try
            newOrd.CheckingStatus = False
            NewOrdersCollection.Remove(newOrd)
        Catch ex As Exception
            Return -1
        End Try
        Return 1
    End Function


#End Region

#Region "Events Handlers"

    ''' <summary>
    ''' Runs either as the BackgroundWorker's DoWork or called directly from
    ''' ReSubscribeAllInstruments with sender Nothing. The request uses the shared cookie container,
    ''' and the whole response is read and parsed before returning. Errors are logged and not
    ''' rethrown.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim queryString As String = CStr(e.Argument)
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim reader As StreamReader = Nothing

        Try
            Dim WebRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(Globals.strURLServer & Globals.URL_Level2LP & queryString)
            WebRequest.CookieContainer = Globals.CookieContainer
            response = WebRequest.GetResponse()
            reader = New StreamReader(response.GetResponseStream)
            Dim responseString As String = reader.ReadToEnd

            Dim code As DTError = ParseLevel2SubscriptResult(responseString)
            If code <> DTError.NoError Then WriteToErrorLog("Level2.worker_DoWork -> ParseLevel2SubscriptResult return error: " & code.ToString)

            response.Close()
            reader.Close()
        Catch ex As Exception
            WriteToErrorLog("*** worker_DoWork: " & ex.Message)
        Finally
            If reader IsNot Nothing Then reader.Close()
            If response IsNot Nothing Then response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Ends the reload started by ReinitializeOffers; it runs only for work started through
    ''' RunWorkerAsync.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Reinitializing = False
    End Sub


    ''' <summary>
    ''' Raised by the model when it unsubscribes, so the instrument no longer counts toward the
    ''' window limit.
    ''' </summary>
    Private Sub InstrumentUnsubscribed(ByVal sender As clsLevel2ViewModel)
        Try
            Level2ViewModelsCollection.Remove(sender)
        Catch ex As Exception
            WriteToErrorLog("Level2Data.InstrumentUnsubscribed error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On every change the URL is rebuilt from the current LastLevel2OrdTS, even while the checker
    ''' is running. An empty collection stops the checker.
    ''' </summary>
    Private Sub NewOrdersCollChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If NewOrdersCollection.Count = 0 Then
            checker.StopWork()
        Else
            Dim params As String = Globals.strURLServer & Globals.URL_Level2Orders & "?C=1"
            params &= "&TS=" & oClnPrms.LastLevel2OrdTS
            checker.URL = params
            If Not checker.isBusy Then checker.StartWork()
        End If
    End Sub

    ''' <summary>
    ''' The only place orders enter NewOrdersCollection.
    ''' </summary>
    Private Sub NewOrderRequestedSuccessful(ByVal newOrderObject As clsLevel2NewOrder)
        NewOrdersCollection.Add(newOrderObject)
    End Sub

    ''' <summary>
    ''' On timeout every pending order stops being checked and is dropped. Clear raises
    ''' CollectionChanged with a count of 0, which stops the checker.
    ''' </summary>
    Private Sub TurboCheckerTimeOutHandler(ByVal sender As Object, ByVal e As EventArgs)
        For Each Ord As clsLevel2NewOrder In NewOrdersCollection
            Ord.CheckingStatus = False
        Next
        NewOrdersCollection.Clear()
    End Sub

    ''' <summary>
    ''' Registration happens here, after the window has loaded, and not when Subscribe creates the
    ''' model.
    ''' </summary>
    Private Sub ViewModelLoaded(ByVal sender As clsLevel2ViewModel)
        Try
            Level2ViewModelsCollection.Add(sender)
        Catch ex As Exception
            WriteToErrorLog("Level2 ViewModelLoaded: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
