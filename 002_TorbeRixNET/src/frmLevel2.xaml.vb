' Builds the level-2 window around a clsLevel2ViewModel and handles its controls. The constructor
' binds the instrument combo to a filtered view of the instruments and the provider combo to the
' model's liquidity providers. It also binds both offer grids to views of the model's offers,
' which IsOfferShown narrows by the selected tab and provider. It restores the buy grid's saved
' layout and subscribes the handlers that Level2_Closing removes. Tab and provider changes refresh
' those views. Order buttons check quantity, market hours and limit price before calling
' oLevel2Data.CreateNewOrder, and menu items open related windows for the current instrument or
' for an offer carried in the menu item's Tag.
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Controls
Imports TorbeRix.NET.Controls

Partial Public Class frmLevel2
    Inherits MyWindowClass

#Region "declaration"
    ''' <summary>
    ''' Instruments listed in the instrument combo: only Majors, Crosses and Metals pass its filter.
    ''' </summary>
    Private lcv As System.Windows.Data.ListCollectionView

    ''' <summary>
    ''' Views over the model's buy and sell offers, filtered by IsOfferShown and also handed to the
    ''' model. The filter reads the tab and provider, so the views must be refreshed when either
    ''' changes.
    ''' </summary>
    Private lcvBuyOffers As System.Windows.Data.ListCollectionView
    Private lcvSellOffers As System.Windows.Data.ListCollectionView

    ''' <summary>
    ''' Buy grid layout as built from XAML, captured before any saved layout is loaded over it.
    ''' </summary>
    Private offersGridDefaultCustomization As String
    Private counter As Integer = 0

    ''' <summary>
    ''' Set once the grids' row double-clicks are passed on as DeltaEvents.DataRecordPresenterDoubleClick.
    ''' </summary>
    Private Shared recordDoubleClickRegistered As Boolean

#End Region

    ''' <summary>
    ''' The market-depth window of the model's instrument: the level-2 instruments to switch to, the
    ''' model's providers and its buy and sell offers, filtered to the provider of the order tab.
    ''' </summary>
    Public Sub New(ByVal l2Model As clsLevel2ViewModel)
        ' Set before InitializeComponent so the view model is already in place when the XAML loads
        ' and its bindings are set up.
        L2ViewModel = l2Model
        InitializeComponent()

        lcv = New System.Windows.Data.ListCollectionView(oInstData.Collection)
        lcv.Filter = Function(item) CType(item, clsInstr).Kind = InstrumentKind.Majors OrElse CType(item, clsInstr).Kind = InstrumentKind.Crosses OrElse CType(item, clsInstr).Kind = InstrumentKind.Metals
        XamCombo_L2Instruments.DisplayMemberPath = "DispCode"
        XamCombo_L2Instruments.ItemsSource = lcv
        XamCombo_CTPY.DisplayMemberPath = "ShortName"
        XamCombo_CTPY.ItemsSource = l2Model.LiquidityProviders

        ' The filters are attached after InitializeComponent because IsOfferShown reads
        ' XamTabControl_OrderType.
        lcvBuyOffers = New System.Windows.Data.ListCollectionView(l2Model.BuyOffers) With {.Filter = AddressOf IsOfferShown}
        lcvSellOffers = New System.Windows.Data.ListCollectionView(l2Model.SellOffers) With {.Filter = AddressOf IsOfferShown}
        l2Model.lcvBuy = lcvBuyOffers
        l2Model.lcvSell = lcvSellOffers
        xamDG_BuyOffers.DataSource = lcvBuyOffers
        xamDG_SellOffers.DataSource = lcvSellOffers

        offersGridDefaultCustomization = xamDG_BuyOffers.SaveCustomizations()
        Dim path As String = UserSettingsPath & "\L2OffersGrid.xml"
        Try
            ' Only the buy grid's saved layout is restored; the sell grid takes it up through the
            ' mirroring handlers when the buy grid loads. A missing file leaves the XAML layout,
            ' and a file that fails to load is logged and ignored.
            If IO.File.Exists(path) Then xamDG_BuyOffers.LoadCustomizations(clsLayoutsHolder.SetGridLayoutVersionFormat(IO.File.ReadAllText(path)))
        Catch ex As Exception
            Util1.WriteToErrorLog("Error while loading L2OffersGrid: " & ex.Message)
        End Try

        ' RegisterClassHandler hooks every DataRecordPresenter in the application and cannot be
        ' removed, so the Shared flag keeps it to one registration per process. Each window then
        ' receives the double-click through DeltaEvents and discards rows from other grids.
        If Not recordDoubleClickRegistered Then
            EventManager.RegisterClassHandler(GetType(DataRecordPresenter), Control.MouseDoubleClickEvent,
                                              New MouseButtonEventHandler(Sub(s, e) Globals.DeltaEvents.RaiseDataRecordPresenterDoubleClick(s, e)))
            recordDoubleClickRegistered = True
        End If
        ' Each of these is removed again in Level2_Closing.
        AddHandler oPosData.Collection.CollectionChanged, AddressOf positionsCollectionChanged
        AddHandler l2Model.Loaded, AddressOf ViewModel_Loaded
        AddHandler l2Model.PropertyChanged, AddressOf L2ViewModel_PropertyChanged
        AddHandler Globals.DeltaEvents.SaveGridCustomization, AddressOf DeltaEvents_SaveGridCustomization
        AddHandler Globals.DeltaEvents.DataRecordPresenterDoubleClick, AddressOf xamDG_MouseDoubleClick
        l2Model.AreSegaSeAboniraiZaQuotesReceived()

        ' Set after the views and handlers exist, so the setter's notifications reach a fully
        ' wired window; 1 means one lot for Majors and Crosses.
        Quantity = 1
    End Sub

    ''' <summary>
    ''' An offer is listed unless it is past the visible rows, and only for the provider of the
    ''' order tab (the smart provider on the Limit tab), unless that is provider 1 (all) or all
    ''' offers are shown.
    ''' </summary>
    Private Function IsOfferShown(ByVal item As Object) As Boolean
        Dim offer As clsLevel2Offer = TryCast(item, clsLevel2Offer)
        ' Non-offer items and offers flagged HideOffer are never listed, whatever the provider.
        If offer Is Nothing OrElse offer.HideOffer Then Return False
        Dim provider As clsLevel2Provider = If(XamTabControl_OrderType.SelectedIndex = 1, L2ViewModel.SmartProvider, L2ViewModel.CurrentProvider)
        ' Example: with provider 5 selected and ShowAllOffers off, an offer with StpID 3 is hidden
        ' and one with StpID 5 is listed; a Nothing provider lists every offer.
        Return provider Is Nothing OrElse provider.ID = 1 OrElse L2ViewModel.ShowAllOffers OrElse offer.StpID = provider.ID
    End Function

#Region "Controls_Events"

    Private Sub XamCombo_L2Instruments_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object))

    End Sub

    ''' <summary>
    ''' Switching tabs changes which provider IsOfferShown and CheckQuantity use (SmartProvider on
    ''' index 1), so both views are refreshed and validity is notified again.
    ''' </summary>
    Private Sub XamTabControl_OrderType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Me.lcvSellOffers IsNot Nothing And Me.lcvBuyOffers IsNot Nothing Then
            Try
                Me.lcvSellOffers.Refresh()
                Me.lcvBuyOffers.Refresh()
            Catch ex As Exception
            End Try
        End If

        OnPropertyChanged("IsQuantityValid")

    End Sub
    ''' <summary>
    ''' The wheel reaches the combo only while its list is open; otherwise the event is marked
    ''' handled before the combo acts on it.
    ''' </summary>
    Private Sub XamCombo_L2Instruments_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
        If Not XamCombo_L2Instruments.IsDropDownOpen Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A new provider changes both the offer filter and the limits CheckQuantity uses.
    ''' </summary>
    Private Sub XamCombo_CTPY_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If Me.lcvSellOffers IsNot Nothing And Me.lcvBuyOffers IsNot Nothing Then
            Try
                Me.lcvSellOffers.Refresh()
                Me.lcvBuyOffers.Refresh()
            Catch ex As Exception
            End Try
        End If

        OnPropertyChanged("IsQuantityValid")
    End Sub

    ''' <summary>
    ''' Places the field chooser at the mouse in screen coordinates, then pulls it back inside
    ''' Screen. Example: a chooser 400 high at mouse Y 900 on a screen 1080 high overruns (1300 &gt;
    ''' 1080), so Top becomes 1080 - 400 - 50 = 630. The right edge is pulled in the same way with a
    ''' margin of 30.
    ''' </summary>
    Private Sub xamDG_BuyOffers_FieldChooserOpening(sender As Object, e As FieldChooserOpeningEventArgs)
        Try
            Dim stPoint As Point = CType(e.Source, XamDataGrid).PointToScreen(Mouse.GetPosition(Me))

            e.ToolWindow.Top = stPoint.Y
            e.ToolWindow.Left = stPoint.X

            If (e.ToolWindow.Top + e.ToolWindow.Height) > Screen.Height Then
                e.ToolWindow.Top = Screen.Height - e.ToolWindow.Height - 50
            End If
            If (e.ToolWindow.Left + e.ToolWindow.Width) > Screen.Width Then
                e.ToolWindow.Left = Screen.Width - e.ToolWindow.Width - 30
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same placement as the buy grid's field chooser.
    ''' </summary>
    Private Sub xamDG_SellOffers_FieldChooserOpening(sender As Object, e As FieldChooserOpeningEventArgs)
        Try

            Dim stPoint As Point = CType(e.Source, XamDataGrid).PointToScreen(Mouse.GetPosition(Me))

            e.ToolWindow.Top = stPoint.Y
            e.ToolWindow.Left = stPoint.X

            If (e.ToolWindow.Top + e.ToolWindow.Height) > Screen.Height Then
                e.ToolWindow.Top = Screen.Height - e.ToolWindow.Height - 50
            End If
            If (e.ToolWindow.Left + e.ToolWindow.Width) > Screen.Width Then
                e.ToolWindow.Left = Screen.Width - e.ToolWindow.Width - 30
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Market buy. It needs a current provider, a quantity that CheckQuantity accepts
    ''' (CheckQuantity shows its own message on failure) and an open market. The order goes at the
    ''' level-2 ask with the current provider's ID, and the result is kept in LastNewOrder.
    ''' </summary>
    Private Sub btnBuy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If (Me.L2ViewModel Is Nothing) = False And (Me.L2ViewModel.CurrentProvider Is Nothing) = False Then
            If Me.CheckQuantity(True) Then
                If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then

                    If Not Me.L2ViewModel.CurrentInstrument.IsMarketOpenBool Then
                        DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Exit Sub
                    End If

                    Me.LastNewOrder = oLevel2Data.CreateNewOrder(Me.L2ViewModel.CurrentInstrument, OrdType.Market, BuySell.Buy, Me.Quantity, Me.L2ViewModel.CurrentInstrument.Level2Ask, Me.L2ViewModel.CurrentProvider.ID, 0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Market sell with the same checks, sent at the level-2 bid.
    ''' </summary>
    Private Sub btnSell_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If (Me.L2ViewModel Is Nothing) = False And (Me.L2ViewModel.CurrentProvider Is Nothing) = False Then
            If Me.CheckQuantity(True) Then
                If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then

                    If Not Me.L2ViewModel.CurrentInstrument.IsMarketOpenBool Then
                        DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Exit Sub
                    End If

                    Me.LastNewOrder = oLevel2Data.CreateNewOrder(Me.L2ViewModel.CurrentInstrument, OrdType.Market, BuySell.Sell, Me.Quantity, Me.L2ViewModel.CurrentInstrument.Level2Bid, Me.L2ViewModel.CurrentProvider.ID, 0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Limit buy, sent with provider ID 0. The quantity is checked against SmartProvider when the
    ''' Limit tab (index 1) is selected, as it always is when xamDG_MouseDoubleClick calls this.
    ''' </summary>
    Private Sub btnLimitBuy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If (Me.L2ViewModel Is Nothing) = False Then
            If Me.CheckQuantity(True) Then
                If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then

                    If Not Me.L2ViewModel.CurrentInstrument.IsMarketOpenBool Then
                        DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Exit Sub
                    End If

                    Dim offer_Ask As Double = Me.L2ViewModel.CurrentInstrument.Ask
                    ' The cap is the lower of Ask and Level2Ask, and the limit must be above 0 and
                    ' no higher than the cap. Example: Ask 1.1050 and Level2Ask 1.1048 give a cap
                    ' of 1.1048, so 1.1049 is refused with " < 1.1048" in the message.
                    If Me.L2ViewModel.CurrentInstrument.Ask > Me.L2ViewModel.CurrentInstrument.Level2Ask Then offer_Ask = Me.L2ViewModel.CurrentInstrument.Level2Ask
                    ' LimitPrice is typed Object, so the comparisons are late-bound and their
                    ' result is converted back to Boolean.
                    If CType(Me.LimitPrice > offer_Ask Or Me.LimitPrice <= 0, Boolean) Then

                        Dim title As String = "Warning"
                        DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.L2LimitPriceRestriction, " < " & offer_Ask.ToString), title, DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Exit Sub
                    End If

                    Me.LastNewOrder = oLevel2Data.CreateNewOrder(Me.L2ViewModel.CurrentInstrument, OrdType.Limit, BuySell.Buy, Me.Quantity, Me.LimitPrice, 0, 0)
                End If
            End If
        End If
    End Sub

    Private Sub btnLimitSell_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If (Me.L2ViewModel Is Nothing) = False Then
            If Me.CheckQuantity(True) Then
                If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then

                    If Not Me.L2ViewModel.CurrentInstrument.IsMarketOpenBool Then
                        DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Exit Sub
                    End If

                    Dim offer_BId As Double = Me.L2ViewModel.CurrentInstrument.Bid
                    ' The floor is the higher of Bid and Level2Bid; a limit sell must be above 0
                    ' and at or above the floor. Example: Bid 1.1040 and Level2Bid 1.1042 give a
                    ' floor of 1.1042, so 1.1041 is refused.
                    If Me.L2ViewModel.CurrentInstrument.Bid < Me.L2ViewModel.CurrentInstrument.Level2Bid Then offer_BId = Me.L2ViewModel.CurrentInstrument.Level2Bid
                    If CType(Me.LimitPrice < offer_BId Or Me.LimitPrice <= 0, Boolean) Then

                        Dim title As String = "Warning"
                        DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.L2LimitPriceRestriction, " > " & offer_BId.ToString), title, DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Exit Sub
                    End If

                    Me.LastNewOrder = oLevel2Data.CreateNewOrder(Me.L2ViewModel.CurrentInstrument, OrdType.Limit, BuySell.Sell, Me.Quantity, Me.LimitPrice, 0, 0)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Raises the global add-chart event for the current instrument's FeedCode, the same as
    ''' menuItem_AddChart_Click.
    ''' </summary>
    Private Sub btnAddChart_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Me.L2ViewModel IsNot Nothing Then
            If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
                Globals.DeltaEvents.RaiseAddChartEvent(Me.L2ViewModel.CurrentInstrument.FeedCode, False)
            End If
        End If
    End Sub

    Private Sub menuItem_Change_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If TypeOf sender Is System.Windows.Controls.MenuItem Then
                ' The offer comes from the menu item's Tag; the change dialog gets the
                ' instrument's DispCode, its rounding digits and SmartProvider.
                Dim offer As clsLevel2Offer = TryCast(CType(sender, Windows.Controls.MenuItem).Tag, clsLevel2Offer)
                If offer IsNot Nothing AndAlso Me.L2ViewModel IsNot Nothing AndAlso Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
                    DeltaFormsManager.OpenChangeL2Order(offer, Me.L2ViewModel.CurrentInstrument.DispCode, Me.L2ViewModel.CurrentInstrument.intRound, Me.L2ViewModel.SmartProvider, Me)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("menuItem_Change_Click eventhandler error: " + ex.Message)
        End Try
    End Sub

    Private Sub menuItem_Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If TypeOf sender Is System.Windows.Controls.MenuItem Then
                Dim offer As clsLevel2Offer = TryCast(CType(sender, Windows.Controls.MenuItem).Tag, clsLevel2Offer)
                If offer IsNot Nothing Then
                    ' Looks the offer up among the known level-2 orders by ID. If none is found, a
                    ' limit order is built from the offer's ID, date, quantity and price so the
                    ' cancel dialog can still open.
                    Dim ord As clsLevel2Order = oLevel2OrdersData.GetOrdItem(offer.ID)
                    If ord Is Nothing Then
                        ord = New clsLevel2Order With {.ID = offer.ID, .ordPlaceDate = offer.OrdDate, .Count = offer.Quantity, .PriceReq1 = offer.Price, .InstDispCode = Me.L2ViewModel.CurrentInstrument.DispCode, .Type = OrdType.Limit}
                    End If
                    If ord IsNot Nothing Then DeltaFormsManager.OpenCancelL2Order(ord, Me)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("menuItem_Cancel_Click eventhandler error: " + ex.Message)
        End Try
    End Sub

    Private Sub menuItem_L2Orders_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DeltaEvents.RaiseShowLevel2Orders()
    End Sub

    Private Sub menuItem_PosHistory_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.L2ViewModel IsNot Nothing AndAlso Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
            TorbeRix.NET.DeltaFormsManager.OpenPositionHistory(Me.L2ViewModel.CurrentInstrument)
        End If
    End Sub

    Private Sub menuItem_AddChart_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.L2ViewModel IsNot Nothing Then
            If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
                Globals.DeltaEvents.RaiseAddChartEvent(Me.L2ViewModel.CurrentInstrument.FeedCode, False)
            End If
        End If
    End Sub

    Private Sub menuItem_PriceWindow_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.L2ViewModel IsNot Nothing Then
            If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
                TorbeRix.NET.DeltaFormsManager.OpenPriceWindow(Me.L2ViewModel.CurrentInstrument, "")
            End If
        End If
    End Sub

    Private Sub menuItem_PriceActivity_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.L2ViewModel IsNot Nothing Then
            If Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
                TorbeRix.NET.DeltaFormsManager.OpenPriceActivity(Me.L2ViewModel.CurrentInstrument)
            End If
        End If
    End Sub

    Private Sub PriceDifferenceDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Acts on double-clicks only; flips the fee display between per-unit and total.
        If e.ClickCount = 2 Then
            Me.PriceDifferenceInPips = Not Me.PriceDifferenceInPips
            Me.OnPropertyChanged("FeeMarketOrder")
        End If
    End Sub

    Private Sub brd_LimitBid_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If (Not Me.L2ViewModel Is Nothing) AndAlso (Not Me.L2ViewModel.CurrentInstrument Is Nothing) Then
            ' Copies the level-2 bid into LimitPrice; the LimitPrice setter notifies the limit fee
            ' and FeeLabel.
            Me.LimitPrice = Me.L2ViewModel.CurrentInstrument.Level2Bid
        End If
    End Sub

    Private Sub brd_LimitAsk_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If (Not Me.L2ViewModel Is Nothing) AndAlso (Not Me.L2ViewModel.CurrentInstrument Is Nothing) Then
            ' Same as the bid border, using the level-2 ask.
            Me.LimitPrice = Me.L2ViewModel.CurrentInstrument.Level2Ask
        End If
    End Sub

    Private Sub StatusBar_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' Any click on the status bar clears the last order result.
        LastNewOrder = Nothing

    End Sub

    Private Sub marketPrice_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.ClickCount = 2 AndAlso Me.L2ViewModel IsNot Nothing AndAlso Me.L2ViewModel.CurrentInstrument IsNot Nothing Then
            ' Opens the full new-order window with Quantity converted by CLng, which rounds halves
            ' to even: 1.5 becomes 2 and 2.5 also becomes 2.
            DeltaFormsManager.OpenNewOrder(L2ViewModel.CurrentInstrument, CLng(Quantity))
        End If
    End Sub
    Private Sub RequiredMarginDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            RequiredMargin = Not RequiredMargin
        End If
    End Sub
    Private Sub btnProvidersInfo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Opens a page through the system's default handler, built from Globals.redirectASP, a
            ' fixed ID and the user's language locale; a failure to launch is only logged.
            System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & 15 & "&LCID=" & CurrentLangLocaleID)

        Catch ex As Exception
            Util1.WriteToErrorLog("Open level2 providers info error: " + ex.Message)
        End Try

    End Sub
#End Region


End Class
