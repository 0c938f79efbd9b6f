''' <summary>
''' Creates, confirms and cancels the client's new orders (clsNewOrd), Globals.oNewOrdsData, and
''' passes on the status updates the quotes' execution signals bring.
''' </summary>
Public Class clsNewOrdsData
    Public Event OrderStatusUpdated(ByVal ordID As Long, ByVal status As OrdStatus)

    Public ReadOnly Property CollNewOrders As New ObservableCollectionEx(Of clsNewOrd)
    Public ReadOnly Property CollNewGATOrders As New ObservableCollectionEx(Of clsNewOrd)

    ''' <summary>
    ''' Statuses whose signal came before the order's own reply was parsed, applied once the order
    ''' joins its collection.
    ''' </summary>
    Private ReadOnly earlyStatuses As New Dictionary(Of Long, KeyValuePair(Of OrdStatus, Double))

    Public Sub New()
        AddHandler CollNewOrders.CollectionChanged, AddressOf NewOrdersCollChanged
        AddHandler CollNewGATOrders.CollectionChanged, AddressOf NewOrdersCollChanged
    End Sub

    ''' <summary>
    ''' Asks the user to confirm a market order where the settings ask for it; True to send it.
    ''' </summary>
    Public Function ConfirmMarketOrder(ByVal instr As clsInstr, ByVal qty As Double, ByVal side As BuySell, ByVal callerName As String) As Boolean
        If instr Is Nothing Then Return False
        If Globals.UserSettings Is Nothing OrElse Not Globals.UserSettings.IsShowedClickAndDealWarning Then Return True

        Dim dontShowAgain As Boolean = False
        Dim strSide As String = If(side = BuySell.Buy, My.Resources.Buy, My.Resources.Sell)
        Dim result As DeltaDialogResult = DeltaFormsManager.ShowDialogWindow(String.Format("{0} {1} {2}?", strSide, qty, instr.DispCode),
                                                                             My.Resources.NewOrder, DeltaDialogTypeEnum.YesNoDontShowAgain, dontShowAgain, callerName, MessageTypeEnum.Info)
        If dontShowAgain Then Globals.UserSettings.IsShowedClickAndDealWarning = False
        Return result = DeltaDialogResult.Yes
    End Function

    ''' <summary>
    ''' Builds a clsNewOrd and sends it: a timed (GAT) order when isGATOrder is set, else a
    ''' market, limit, stop or OCO order. price1 is the market, limit or stop price; an OCO order
    ''' takes its upper price in price1 and its lower one in price2. showStatus and isConditional
    ''' are not used here: an order's notice comes with its execution signal (clsInstrData raises
    ''' DeltaEvents.SignalReceived).
    ''' </summary>
    Public Function CreateNewOrder(ByVal instrID As Long, ByVal dispCode As String, ByVal side As BuySell, ByVal qty As Double,
                                   ByVal price1 As Double, ByVal price2 As Double, ByVal type As OrdType, ByVal validity As OrdValidity,
                                   ByVal isClickAndDeal As Boolean, ByVal intISH As Integer, ByVal intMSO As Integer,
                                   ByVal isGATOrder As Boolean, ByVal execDate As Date, ByVal showStatus As Boolean,
                                   ByVal lngHPI As Long, ByVal isCloseOrder As Boolean, ByVal isConditional As Boolean) As clsNewOrd
        Dim order As New clsNewOrd(dispCode, GetReqID())
        order.InstrumentId = instrID
        order.OrderBS = side
        order.OrderCount = qty
        order.OrderType = type
        order.IsGATOrder = isGATOrder
        order.RequestedPrice = price1
        ' The price the server gets as Pr1; a click-and-deal market order sends its price there,
        ' which is what a re-quote needs (ReOrder).
        order.OrderReqPrice2 = If(isClickAndDeal And type = OrdType.Market, price1, price2)
        Select Case type
            Case OrdType.Limit
                order.LimitPrice = price1
            Case OrdType.Stop_
                order.StopPrice = price1
            Case OrdType.OCO
                ' A buy OCO limits below the market and stops above it; a sell the other way.
                order.LimitPrice = If(side = BuySell.Buy, price2, price1)
                order.StopPrice = If(side = BuySell.Buy, price1, price2)
        End Select
        Dim instr As clsInstr = Globals.oInstData.getInstrByInstrID(instrID)
        If instr IsNot Nothing Then order.InstrSpreadBetSize = instr.SpreadBettingSize

        If isGATOrder Then
            order.AddNewGATOrder(dispCode, side, qty, price1, price2, CStr(CInt(type)), validity, execDate, order.strReqID, intMSO)
        Else
            order.AddNewOrder(dispCode, side, qty, price1, price2, CStr(CInt(type)), validity, isClickAndDeal, order.strReqID, intISH, intMSO, lngHPI, isCloseOrder)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Applies an execution signal (clsInstrData's "s"): the tracked order takes the status and,
    ''' when executed, the price. A final status ends its tracking; a cancelled click-and-deal
    ''' market order is offered again at the new price (execPrice) in the re-quote window.
    ''' </summary>
    Public Sub UpdateOrderStatus(ByVal ordID As Long, ByVal status As OrdStatus, ByVal execPrice As Double)
        Dim order As clsNewOrd = GetOrdItem(ordID)
        If order Is Nothing Then
            SyncLock earlyStatuses
                earlyStatuses(ordID) = New KeyValuePair(Of OrdStatus, Double)(status, execPrice)
            End SyncLock
        Else
            ApplyStatus(order, status, execPrice)
        End If
        RaiseEvent OrderStatusUpdated(ordID, status)
    End Sub

    ''' <summary>
    ''' Sends the cancellation of a pending order; the returned request carries its status
    ''' (NotSent when it could not be sent).
    ''' </summary>
    Public Function CancelOrder(ByVal ordID As Long, ByVal dispCode As String) As clsNewOrd
        Dim request As New clsNewOrd(dispCode, GetReqID())
        request.lngOrdID = ordID
        ShowCancelError(request, request.CancelOrder(ordID, request.strReqID))
        Return request
    End Function

    Public Function CancelGATOrder(ByVal ordID As Long, ByVal dispCode As String) As clsNewOrd
        Dim request As New clsNewOrd(dispCode, GetReqID())
        request.lngOrdID = ordID
        request.IsGATOrder = True
        ShowCancelError(request, request.CancelGATOrder(ordID, request.strReqID))
        Return request
    End Function

    Public Sub RemoveOrderItem(ByVal ord As clsNewOrd)
        CollNewOrders.Remove(ord)
        CollNewGATOrders.Remove(ord)
    End Sub

    Private Function GetOrdItem(ByVal ordID As Long) As clsNewOrd
        Try
            Return CollNewOrders.Concat(CollNewGATOrders).ToList().FirstOrDefault(Function(ord As clsNewOrd) ord.lngOrdID = ordID)
        Catch ex As InvalidOperationException
            ' A reply parsed on another thread changed a collection meanwhile.
            Return GetOrdItem(ordID)
        End Try
    End Function

    Private Sub ApplyStatus(ByVal order As clsNewOrd, ByVal status As OrdStatus, ByVal execPrice As Double)
        If status = OrdStatus.Executed Then order.ExecutionPrice = execPrice
        order.OrderStatus = status
        If status = OrdStatus.Executed OrElse status = OrdStatus.Cancelled Then
            RemoveOrderItem(order)
            order.RaiseStatusCheckingStoped()
            If status = OrdStatus.Cancelled AndAlso order.OrderType = OrdType.Market AndAlso order.OrderReqPrice2 <> 0 AndAlso execPrice <> 0 Then
                order.RequestedPrice = execPrice
                order.ShowNewPriceWindow()
            End If
        End If
    End Sub

    ''' <summary>
    ''' An order joins a collection once its reply is parsed: a status that came first is applied
    ''' now, and a timed order refreshes the timed orders list.
    ''' </summary>
    Private Sub NewOrdersCollChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.NewItems Is Nothing Then Exit Sub
        For Each order As clsNewOrd In e.NewItems
            Dim early As KeyValuePair(Of OrdStatus, Double)
            Dim found As Boolean
            SyncLock earlyStatuses
                found = earlyStatuses.TryGetValue(order.lngOrdID, early)
                If found Then earlyStatuses.Remove(order.lngOrdID)
            End SyncLock
            ' Applied after this event, as it removes the order from the collection again.
            If found Then Application.Current.Dispatcher.BeginInvoke(Sub() ApplyStatus(order, early.Key, early.Value))
        Next
        If sender Is CollNewGATOrders AndAlso Globals.oGATOrdersData IsNot Nothing Then Globals.oGATOrdersData.UpdateOrders()
    End Sub

    Private Sub ShowCancelError(ByVal request As clsNewOrd, ByVal result As Integer)
        If result <> 0 Then
            request.OrderStatus = OrdStatus.NotSent
            ' -2 and -3: the order is no longer known or no longer cancellable here.
            DeltaFormsManager.ShowDialogWindow(If(result = -2 OrElse result = -3, My.Resources.OrderAlreadyCanceled, GetErrorDescr(result)), My.Resources.CancelOrder & " " & request.DispCode, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
        End If
    End Sub
End Class
