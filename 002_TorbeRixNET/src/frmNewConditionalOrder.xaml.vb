' A WPF window for creating or editing a conditional order (limit, stop or OCO) that hangs under a
' parent conditional order. The constructor picks the instrument from the edited order, or else
' from the parent, and pre-fills quantity, side and prices. Property setters raise change
' notifications for the computed Fee, TradeValueLimit, TradeValueStop and QuantityDisplay values,
' so bound fields recalculate as the user types. Changing side or instrument re-suggests prices
' from the bid/ask spread. Each add button validates the input, then AddOrder writes the fields
' into curOrder, attaches it to the parent's SubOrders and closes the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Infragistics.Windows.DockManager
Imports System.Windows.Automation
Imports TorbeRix.NET.Controls
Imports System.ComponentModel

Public Class frmNewConditionalOrder
    Inherits MyWindowClass

    ''' <summary>
    ''' Order being edited; Nothing means AddOrder creates a new one.
    ''' </summary>
    Dim curOrder As clsConditionalOrder
    ''' <summary>
    ''' Order the new or edited order is attached to; AddOrder reads its IDs and SubOrders without a
    ''' null check.
    ''' </summary>
    Dim parentOrder As clsConditionalOrder

    ''' <summary>
    ''' Sorted view over the shared instrument collection, so the combo is ordered by DispCode
    ''' without reordering the collection itself.
    ''' </summary>
    Dim instrumentLCV As ListCollectionView

    ''' <summary>
    ''' When sendedCurOrder is given, OrderType is reassigned from it and decides which stored
    ''' prices are loaded back into the price fields.
    ''' </summary>
    Public Sub New(ByVal OrderType As TorbeRix.NET.OrdType, ByVal sendedParentOrder As clsConditionalOrder, ByVal sendedCurOrder As clsConditionalOrder)
        parentOrder = sendedParentOrder
        curOrder = sendedCurOrder
        '' This call is required by the designer.
        InitializeComponent()

        ' The edited order's instrument takes priority; for a new order the parent's instrument is
        ' used.
        Dim initDispCode As String = If(curOrder Is Nothing, parentOrder.CondOrderProp.DispCode, curOrder.CondOrderProp.DispCode)
        If Not oInstData.getInstrByDCode(initDispCode) Is Nothing Then
            SelectedInstrument = oInstData.getInstrByDCode(initDispCode)
        End If
        Try
            ' If the DispCode is unknown, the first instrument in the collection is
            ' preselected so the price and fee fields have something to work from.
            If SelectedInstrument Is Nothing AndAlso oInstData.Collection.Count > 0 Then
                XamCombo_Instruments.SelectedItem = oInstData.Collection(0)
            End If
        Catch ex As Exception
            WriteToErrorLog("error opening newConditionalOrderForm : " & ex.Message)
        End Try
        ' FakeInstrument must exist before OrdBuySell is assigned below, because the OrdBuySell
        ' setter calls SuggestLimitStopPrice, which reads FakeBid and FakeAsk when the instrument
        ' matches the parent.
        FakeInstrument = clsConditionalOrdersModel.CondOrderToFakeInstrument(SelectedInstrument, sendedParentOrder)
        If Not curOrder Is Nothing Then
            Quantity = curOrder.CondOrderProp.Count
            If SelectedInstrument IsNot Nothing AndAlso (SelectedInstrument.Kind = InstrumentKind.Majors Or SelectedInstrument.Kind = InstrumentKind.Crosses) Then
                ' Count is stored in base units for Majors and Crosses, so it is divided back into
                ' lots for display; a Count of 3 × BASE_LOT gives Quantity 3.
                Quantity = curOrder.CondOrderProp.Count / BASE_LOT
            End If

            OrderType = curOrder.CondOrderProp.OrderType
            ' Setting the side triggers SuggestLimitStopPrice, and the stored prices assigned next
            ' then overwrite those suggestions.
            OrdBuySell = curOrder.CondOrderProp.OrdBuySell

            If OrderType = TorbeRix.NET.OrdType.Limit Then
                LimitPrice = curOrder.CondOrderProp.Price1
            ElseIf OrderType = TorbeRix.NET.OrdType.Stop_ Then
                StopPrice = curOrder.CondOrderProp.Price1
            ElseIf curOrder.CondOrderProp.OrdBuySell = BuySell.Buy Then
                StopPrice = curOrder.CondOrderProp.Price1
                LimitPrice = curOrder.CondOrderProp.Price2
            Else
                LimitPrice = curOrder.CondOrderProp.Price1
                StopPrice = curOrder.CondOrderProp.Price2
            End If
        Else
            If Not parentOrder Is Nothing Then
                ' A new child takes the side opposite to its parent by negating the enum value,
                ' which relies on Buy and Sell having values that are each other's negation.
                OrdBuySell = CType(parentOrder.CondOrderProp.OrdBuySell * (-1), TorbeRix.NET.BuySell)
                If SelectedInstrument IsNot Nothing Then
                    ' The parent's quantity is copied as the default, converted to lots for Majors
                    ' and Crosses.
                    Dim dat = parentOrder.CondOrderProp.Count
                    If SelectedInstrument.Kind = InstrumentKind.Majors Or SelectedInstrument.Kind = InstrumentKind.Crosses Then
                        Quantity = dat / BASE_LOT
                    Else
                        Quantity = dat
                    End If

                End If
            End If
        End If

        instrumentLCV = New ListCollectionView(oInstData.Collection)
        instrumentLCV.SortDescriptions.Add(New SortDescription("DispCode", ListSortDirection.Ascending))
        XamCombo_Instruments.ItemsSource = instrumentLCV
    End Sub

    <Obsolete> Public Sub ChangeOrder(ByVal oldCondOrd As clsConditionalOrder)
    End Sub

    Private _dontCheckPrice As Boolean
    ''' <summary>
    ''' True when the selected instrument differs from the parent's; the setter raises a
    ''' notification so bindings can react.
    ''' </summary>
    Public Property DontCheckPrice() As Boolean
        Get
            Return _dontCheckPrice
        End Get
        Set(ByVal value As Boolean)
            _dontCheckPrice = value
            OnPropertyChanged("DontCheckPrice")
        End Set
    End Property

    Public Property SelectedInstrument() As clsInstr
        Get
            Return _selectedInstrument
        End Get
        Set(ByVal value As clsInstr)
            ' DontCheckPrice changes only when an instrument, a parent and its properties are all
            ' present; otherwise it keeps its previous value.
            If value Is Nothing = False And parentOrder Is Nothing = False AndAlso Not parentOrder.CondOrderProp Is Nothing Then
                If value.DispCode <> parentOrder.CondOrderProp.DispCode Then
                    DontCheckPrice = True
                Else
                    DontCheckPrice = False
                End If
            End If
            _selectedInstrument = value
            OnPropertyChanged("SelectedInstrument")
        End Set
    End Property
    Private _selectedInstrument As clsInstr

    Private _fakeInstrument As clsInstrExtended
    ''' <summary>
    ''' Built from the selected instrument and the parent order by CondOrderToFakeInstrument, and
    ''' rebuilt whenever the combo selection changes.
    ''' </summary>
    Public Property FakeInstrument() As clsInstrExtended
        Get
            Return _fakeInstrument
        End Get
        Set(ByVal value As clsInstrExtended)
            _fakeInstrument = value
            OnPropertyChanged("FakeInstrument")
        End Set
    End Property
    Private _ordBuySell As BuySell = BuySell.Buy
    ''' <summary>
    ''' Changing the side re-suggests both prices, replacing anything the user typed.
    ''' </summary>
    Public Property OrdBuySell() As BuySell
        Get
            Return _ordBuySell
        End Get
        Set(ByVal value As BuySell)
            _ordBuySell = value
            OnPropertyChanged("OrdBuySell")
            SuggestLimitStopPrice()
        End Set
    End Property


    Private _quantity As Double
    ''' <summary>
    ''' Stored as Double but exposed as Object for binding, so an assigned value is converted
    ''' implicitly and throws if it cannot be. Every price-dependent display is re-notified.
    ''' </summary>
    Public Property Quantity() As Object
        Get
            Return _quantity
        End Get
        Set(ByVal value As Object)
            _quantity = value
            OnPropertyChanged("Quantity")
            OnPropertyChanged("QuantityDisplay")
            OnPropertyChanged("Fee")
            OnPropertyChanged("TradeValueLimit")
            OnPropertyChanged("TradeValueStop")
        End Set
    End Property
    ''' <summary>
    ''' Scratch lot multiplier shared by the QuantityDisplay getter and setter; each recomputes it
    ''' before use.
    ''' </summary>
    Dim tempLot As Double = 1
    ''' <summary>
    ''' In spread betting, the displayed value is the stake per point: Quantity × lot ÷
    ''' SpreadBettingSize. For a non-FX instrument with SpreadBettingSize 10, Quantity 25 displays
    ''' 2.5. Outside spread betting, Quantity is shown unchanged.
    ''' </summary>
    Public Property QuantityDisplay() As Object
        Get
            If Company.SpreadBetting Then
                If SelectedInstrument IsNot Nothing AndAlso SelectedInstrument.SpreadBettingSize <> 0 Then
                    tempLot = 1
                    If SelectedInstrument.Kind = InstrumentKind.Majors Or
                        SelectedInstrument.Kind = InstrumentKind.Crosses Then
                        tempLot = BASE_LOT
                    End If

                    ' Enforces a minimum stake. A nonzero quantity below one SpreadBettingSize in
                    ' units is raised to it, so with size 10 a Quantity of 4 becomes 10 and
                    ' displays 1.
                    If Quantity * tempLot < SelectedInstrument.SpreadBettingSize And Quantity <> 0 Then
                        Quantity = SelectedInstrument.SpreadBettingSize / tempLot
                    End If

                    Return Quantity * tempLot / SelectedInstrument.SpreadBettingSize
                End If
                ' No instrument, or a SpreadBettingSize of zero, shows 0 and avoids dividing by
                ' zero.
                Return 0
            Else
                Return Me.Quantity
            End If
        End Get
        Set(ByVal value As Object)
            If Company.SpreadBetting Then
                If SelectedInstrument IsNot Nothing Then
                    tempLot = 1
                    If SelectedInstrument.Kind = InstrumentKind.Majors Or
                         SelectedInstrument.Kind = InstrumentKind.Crosses Then
                        tempLot = BASE_LOT
                    End If

                    ' Converts the stake back to Quantity. When stake × size is below one lot
                    ' unit, Quantity becomes 0. With size 10 and a non-FX lot of 1, a stake of
                    ' 0.05 gives 0.5, which becomes 0, and a stake of 2 gives Quantity 20.
                    If CDbl(value) * SelectedInstrument.SpreadBettingSize < tempLot Then
                        Quantity = 0
                    Else
                        Quantity = CDbl(value) * SelectedInstrument.SpreadBettingSize / tempLot
                    End If
                Else
                    Quantity = 0
                End If
            Else
                Me.Quantity = value

            End If
            OnPropertyChanged("QuantityDisplay")
        End Set
    End Property


    Private _limitPrice As Double
    ''' <summary>
    ''' Typed Object for binding; changes re-notify the fee and both trade values.
    ''' </summary>
    Public Property LimitPrice() As Object
        Get
            Return _limitPrice
        End Get
        Set(ByVal value As Object)
            _limitPrice = value
            OnPropertyChanged("LimitPrice")

            OnPropertyChanged("Fee")
            OnPropertyChanged("TradeValueLimit")
            OnPropertyChanged("TradeValueStop")
        End Set
    End Property

    Private _stopPrice As Double
    Public Property StopPrice() As Object
        Get
            Return _stopPrice
        End Get
        Set(ByVal value As Object)
            _stopPrice = value
            OnPropertyChanged("StopPrice")
            OnPropertyChanged("Fee")
            OnPropertyChanged("TradeValueLimit")
            OnPropertyChanged("TradeValueStop")
        End Set
    End Property

    ''' <summary>
    ''' Exposes the shared collection unsorted; the combo itself uses instrumentLCV.
    ''' </summary>
    Public ReadOnly Property Instruments() As ObservableCollectionEx(Of clsInstr)
        Get
            Return oInstData.Collection
        End Get
    End Property

    ''' <summary>
    ''' Returns "amount currency" for the fee. The quantity in units is turned into a notional,
    ''' converted to EUR (GBP in spread betting) to feed calc.GetFee, and converted to the client
    ''' currency to be scaled by CondOrdersFeeCoeff. The two parts are summed and rounded to 2
    ''' decimals. With no instrument it returns 0.
    ''' </summary>
    Public ReadOnly Property Fee() As String
        Get

            Dim lngQty As Double
            Dim lng_SBSize As Double = 1

            Dim calcFeeCurr As String = String.Empty


            If Not Me.SelectedInstrument Is Nothing Then
                calcFeeCurr = Me.SelectedInstrument.FirstCurrency
                If SelectedInstrument.Kind = InstrumentKind.Majors Or
                    SelectedInstrument.Kind = InstrumentKind.Crosses Then
                    lng_SBSize = BASE_LOT
                End If

                lngQty = Quantity * lng_SBSize

                If SelectedInstrument.Kind = InstrumentKind.Shares Or
                    SelectedInstrument.Kind = InstrumentKind.Indices Or
                    SelectedInstrument.Kind = InstrumentKind.Metals Then
                    ' The selected tab decides which price the notional uses: tabs 0 and 2 use the
                    ' limit price and tab 1 the stop. For Shares with Quantity 10 and LimitPrice
                    ' 50 on tab 0, the notional is 500 in the instrument's currency.
                    If XamTabControl1.SelectedIndex = 0 Or XamTabControl1.SelectedIndex = 2 Then
                        lngQty *= LimitPrice
                    ElseIf XamTabControl1.SelectedIndex = 1 Then
                        lngQty *= StopPrice
                    End If
                    Dim lngQtyEUR As Double
                    If Not Company.SpreadBetting Then
                        lngQtyEUR = CurrConvert(SelectedInstrument.Currency, lngQty, "EUR", "BS", Nothing)
                    Else
                        lngQtyEUR = CurrConvert(SelectedInstrument.Currency, lngQty, "GBP", "BS", Nothing)
                    End If


                    lngQty = CurrConvert(SelectedInstrument.Currency, lngQty, oClnPrms.strClnCurrency, "BS", Nothing)
                    lngQty = lngQty * oClnPrms.CondOrdersFeeCoeff + calc.GetFee(lngQtyEUR, SelectedInstrument.intFeeType, Nothing)

                    Return String.Format("{0} {1}", Math.Round(lngQty, 2), oClnPrms.strClnCurrency)

                Else

                    ' When the first currency already equals the client currency, the unit count
                    ' is itself the notional. Otherwise, only Majors and Crosses are multiplied by
                    ' the tab's price, and the amount is then taken to be in the instrument's
                    ' Currency.
                    If SelectedInstrument.FirstCurrency <> oClnPrms.strClnCurrency Then

                        If SelectedInstrument.Kind = InstrumentKind.Majors Or
                            SelectedInstrument.Kind = InstrumentKind.Crosses Then
                            If XamTabControl1.SelectedIndex = 0 Or XamTabControl1.SelectedIndex = 2 Then
                                lngQty *= LimitPrice
                            ElseIf XamTabControl1.SelectedIndex = 1 Then
                                lngQty *= StopPrice
                            End If
                        End If
                        calcFeeCurr = Me.SelectedInstrument.Currency

                    End If
                    Dim lngQtyEUR As Double
                    If Not Company.SpreadBetting Then
                        lngQtyEUR = CurrConvert(calcFeeCurr, lngQty, "EUR", "BS", Nothing)
                    Else
                        lngQtyEUR = CurrConvert(calcFeeCurr, lngQty, "GBP", "BS", Nothing)
                    End If
                    lngQty = CurrConvert(calcFeeCurr, lngQty, oClnPrms.strClnCurrency, "BS", Nothing)
                    lngQty = lngQty * oClnPrms.CondOrdersFeeCoeff + calc.GetFee(lngQtyEUR, SelectedInstrument.intFeeType, Nothing)

                    Return String.Format("{0} {1}", Math.Round(lngQty, 2), oClnPrms.strClnCurrency)

                End If

            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Trade value of the limit leg in client currency. Non-FX instruments, and any instrument in
    ''' spread betting, use LimitPrice × Quantity in FirstCurrency. FX outside spread betting uses
    ''' Quantity × BASE_LOT units, priced and switched to Currency only when FirstCurrency differs
    ''' from the client currency.
    ''' </summary>
    Public ReadOnly Property TradeValueLimit() As String
        Get


            If Me.SelectedInstrument Is Nothing Then Return 0
            Dim rc As DTError
            Dim lng As Double = 0
            Dim currency As String = Me.SelectedInstrument.FirstCurrency

            ' Precedence reads as (not Majors and not Crosses) Or SpreadBetting, so only FX
            ' outside spread betting reaches the Else branch.
            If Not (SelectedInstrument.Kind = InstrumentKind.Majors) And Not (SelectedInstrument.Kind = InstrumentKind.Crosses) Or Company.SpreadBetting Then
                lng = LimitPrice * Quantity
            Else


                Dim quantity_SBSize As Double = Quantity * If(SelectedInstrument.Kind = InstrumentKind.Majors Or SelectedInstrument.Kind = InstrumentKind.Crosses, BASE_LOT, 1)
                'get cost in transaction currency
                lng = quantity_SBSize
                'check if instrument currency different from client base currency
                If SelectedInstrument.FirstCurrency <> Globals.oClnPrms.strClnCurrency Then
                    lng = LimitPrice * lng
                    currency = SelectedInstrument.Currency
                End If
            End If

            ' The conversion rate side follows the order side ("B" or "S"). A conversion error
            ' code shows "N/A" instead of a number.
            lng = CurrConvert(currency, lng, Globals.oClnPrms.strClnCurrency, If(OrdBuySell = BuySell.Buy, "B", "S"), rc)

            If rc <> DTError.NoError Then Return "N/A"

            ' On the OCO tab (index 2), both legs are shown together, so the value is prefixed
            ' with the localized Limit label.
            Return String.Format("{0}{1:###,##0.00} {2}", If(Me.XamTabControl1.SelectedIndex = 2, My.Resources.Resources.Limit + " ", ""), lng, Globals.oClnPrms.strClnCurrency)
        End Get

    End Property
    ''' <summary>
    ''' Mirrors TradeValueLimit using StopPrice, with the StopOrder label on the OCO tab.
    ''' </summary>
    Public ReadOnly Property TradeValueStop() As String
        Get

            If Me.SelectedInstrument Is Nothing Then Return 0
            Dim rc As DTError
            Dim lng As Double = 0
            Dim currency As String = Me.SelectedInstrument.FirstCurrency

            If Not (SelectedInstrument.Kind = InstrumentKind.Majors) And Not (SelectedInstrument.Kind = InstrumentKind.Crosses) Or Company.SpreadBetting Then
                lng = StopPrice * Quantity
            Else

                Dim quantity_SBSize As Double = Quantity * If(SelectedInstrument.Kind = InstrumentKind.Majors Or SelectedInstrument.Kind = InstrumentKind.Crosses, BASE_LOT, 1)
                lng = quantity_SBSize
                'check if instrument currency different from client base currency
                If SelectedInstrument.FirstCurrency <> Globals.oClnPrms.strClnCurrency Then
                    lng = StopPrice * lng
                    currency = SelectedInstrument.Currency
                End If
            End If

            lng = CurrConvert(currency, lng, Globals.oClnPrms.strClnCurrency, If(OrdBuySell = BuySell.Buy, "B", "S"), rc)

            If rc <> DTError.NoError Then Return "N/A"

            Return String.Format("{0}{1:###,##0.00} {2}", If(Me.XamTabControl1.SelectedIndex = 2, My.Resources.Resources.StopOrder + " ", ""), lng, Globals.oClnPrms.strClnCurrency)
        End Get
    End Property

    Private Sub XamCombo_Instruments_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object))
        ' Choosing an instrument other than the parent's clears the quantity, so the parent's size
        ' is not carried over to a different instrument. Prices are then re-suggested.
        FakeInstrument = clsConditionalOrdersModel.CondOrderToFakeInstrument(SelectedInstrument, parentOrder)


        If parentOrder Is Nothing = False And SelectedInstrument Is Nothing = False Then
            If parentOrder.CondOrderProp.DispCode <> SelectedInstrument.DispCode Then
                Quantity = 0
            End If
        End If
        SuggestLimitStopPrice()
    End Sub
    ''' <summary>
    ''' Suggests prices three rounded spreads away from the market. With bid 1.1000, ask 1.1002 and
    ''' intRound 4, the spread is 0.0002, so a Buy gets stop 1.1008 and limit 1.0996. A Sell gets
    ''' stop 1.0994 and limit 1.1006. It does nothing without an instrument or a parent, and
    ''' exceptions are logged.
    ''' </summary>
    Private Sub SuggestLimitStopPrice()
        Try
            If SelectedInstrument Is Nothing Or parentOrder Is Nothing Then Return
            Dim ask As Double
            Dim bid As Double
            ' The parent's own instrument uses the fake bid and ask built from the parent order;
            ' any other instrument uses its live quotes.
            If Not SelectedInstrument.DispCode = parentOrder.CondOrderProp.DispCode Then
                bid = SelectedInstrument.Bid
                ask = SelectedInstrument.Ask
            Else
                bid = FakeInstrument.FakeBid
                ask = FakeInstrument.FakeAsk

            End If

            ' The spread is rounded to the instrument's decimal places, so the offsets land on its
            ' price grid.
            Dim spread As Double = Math.Round(ask - bid, SelectedInstrument.intRound)

            If OrdBuySell = BuySell.Buy Then
                StopPrice = ask + 3 * spread
            Else
                StopPrice = bid - 3 * spread
            End If
            If OrdBuySell = BuySell.Buy Then
                LimitPrice = ask - 3 * spread
            Else
                LimitPrice = bid + 3 * spread
            End If
        Catch ex As Exception
            WriteToErrorLog("newConditionalOrder.SuggestLimitStopPrice: " + ex.Message)
        End Try


    End Sub

    Private Sub AddOrder(ByVal OrderType As OrdType)
        Dim lngPrice1 As Double
        Dim lngPrice2 As Double
        Try
            ' Each price input carries a Tag that must compare equal to the text "True" for its
            ' price to be accepted. OCO checks the stop before the limit, so only the first
            ' failing message is shown.
            If OrderType = OrdType.Limit Then
                If Not XamNumInput_Limit.Tag = "True" Then
                    DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.WrongLimitPrice, "", DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
                    Return
                End If
            ElseIf OrderType = OrdType.Stop_ Then
                If Not XamNumInput_Stop.Tag = "True" Then
                    DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.WrongStopPrice, "", DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
                    Return
                End If
            ElseIf OrderType = OrdType.OCO Then
                If Not XamNumInput_Stop.Tag = "True" Then
                    DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.WrongStopPrice, "", DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
                    Return
                End If
                If Not XamNumInput_Limit.Tag = "True" Then
                    DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.WrongLimitPrice, "", DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
                    Return
                End If
            End If

            ' Recorded before curOrder is replaced, so a newly created order is guaranteed a fresh
            ' TreeID below.
            Dim isNewOrder As Boolean = curOrder Is Nothing
            If curOrder Is Nothing Then curOrder = New clsConditionalOrder
            If OrdBuySell = BuySell.Sell And OrderType = OrdType.OCO Then
                lngPrice1 = LimitPrice
                lngPrice2 = StopPrice
            ElseIf OrdBuySell = BuySell.Buy And OrderType = OrdType.OCO Then
                lngPrice1 = StopPrice
                lngPrice2 = LimitPrice
            End If
            If OrderType = OrdType.Limit Then
                lngPrice1 = LimitPrice

            ElseIf OrderType = OrdType.Stop_ Then

                lngPrice1 = StopPrice

            End If
            curOrder.CondOrderProp.OrdInstrID = SelectedInstrument.lngInstrID
            curOrder.CondOrderProp.DispCode = SelectedInstrument.DispCode
            curOrder.CondOrderProp.RootOrdID = parentOrder.CondOrderProp.RootOrdID
            curOrder.CondOrderProp.OrderType = OrderType

            ' A parent that already has a server OrderID is linked by ParentID. Otherwise the
            ' child is linked through the parent's TreeID.
            If parentOrder.CondOrderProp.OrderID <> 0 Then
                curOrder.CondOrderProp.ParentID = parentOrder.CondOrderProp.OrderID
            Else
                curOrder.CondOrderProp.ParentTreeID = parentOrder.CondOrderProp.TreeID
            End If

            ' Count is stored in base units, the inverse of the division in the constructor.
            If SelectedInstrument.Kind = InstrumentKind.Majors Or SelectedInstrument.Kind = InstrumentKind.Crosses Then

                curOrder.CondOrderProp.Count = Quantity * BASE_LOT
            Else
                curOrder.CondOrderProp.Count = Me.Quantity
            End If

            curOrder.CondOrderProp.InstSBSize = SelectedInstrument.SpreadBettingSize
            curOrder.CondOrderProp.Price1 = lngPrice1
            curOrder.CondOrderProp.Price2 = lngPrice2
            ' A fresh TreeID is drawn for a new order, or one without a TreeID, and children
            ' of this order link to it.
            If isNewOrder OrElse curOrder.CondOrderProp.TreeID = 0 Then
                curOrder.CondOrderProp.TreeID = System.Convert.ToInt64(GetReqID())
            End If
            curOrder.CondOrderProp.OrdBuySell = OrdBuySell


            curOrder.Parent = parentOrder
            ' The Contains check keeps an edited child from being added to the parent's SubOrders
            ' a second time.
            If Not parentOrder.SubOrders.Contains(curOrder) Then
                parentOrder.SubOrders.Add(curOrder)
            End If

            Me.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Outside spread betting, Majors and Crosses show the lot size and other kinds show nothing.
    ''' Spread betting always shows the per-point unit. The non-spread-betting path reads
    ''' SelectedInstrument without a null check.
    ''' </summary>
    Public ReadOnly Property QtyTooltip() As String
        Get
            If Not Company.SpreadBetting Then
                If Me.SelectedInstrument.Kind = InstrumentKind.Majors Or
                    Me.SelectedInstrument.Kind = InstrumentKind.Crosses Then

                    Return "1 lot = " & oClnPrms.lngOneLot
                End If

                Return ""
            End If
            Return "£/pt."
        End Get
    End Property


    ''' <summary>
    ''' Returns False with no message when no instrument is selected. A zero quantity shows the
    ''' stake or count message, depending on spread betting.
    ''' </summary>
    Private Function ValidateInputData() As Boolean
        If Me.SelectedInstrument Is Nothing Then Return False
        If Me.Quantity = 0 Then
            DeltaFormsManager.ShowDialogWindow(CType(If(Company.SpreadBetting, My.Resources.Resources.WrongStake, My.Resources.Resources.WrongCount), String), "", DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Each add button validates first and then calls AddOrder with its fixed order type;
    ''' exceptions are logged rather than shown.
    ''' </summary>
    Private Sub btnLimitAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try


            If Not Me.ValidateInputData Then
                Exit Sub
            End If

            AddOrder(OrdType.Limit)
        Catch ex As Exception
            WriteToErrorLog("newConditional Order btnLimitAdd_Click: " + ex.Message)
        End Try
    End Sub

    Private Sub btnStopAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try


            If Not Me.ValidateInputData Then
                Exit Sub
            End If

            AddOrder(OrdType.Stop_)
        Catch ex As Exception
            WriteToErrorLog("newConditional Order btnStopAdd_Click: " + ex.Message)
        End Try
    End Sub

    Private Sub btnOCOAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try


            If Not Me.ValidateInputData Then
                Exit Sub
            End If

            AddOrder(OrdType.OCO)
        Catch ex As Exception
            WriteToErrorLog("newConditional Order btnOCOAdd_Click: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The tab index decides which price Fee uses and whether the trade values carry a label, so
    ''' all three are re-notified.
    ''' </summary>
    Private Sub XamTabControl1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        OnPropertyChanged("Fee")
        OnPropertyChanged("TradeValueLimit")
        OnPropertyChanged("TradeValueStop")
    End Sub
End Class
