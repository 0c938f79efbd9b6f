' Holds the order-entry logic of the level-2 market-depth window: quantity and limit-price state,
' fee estimates, quantity checks against the liquidity provider, and handlers that keep the buy
' and sell offer grids in step. Setting Quantity, LimitPrice or PriceDifferenceInPips raises
' change notifications for the computed fee and validity properties. Those properties read the
' view model's CurrentInstrument through GetL2Fee or CheckQuantity. Handlers subscribed in the
' constructor are detached in Level2_Closing, which also saves the buy grid's layout. Column
' order, grouping and visibility are copied between the two grids, with columns mirrored so the
' grids face each other.
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Controls
Imports TorbeRix.NET.Classes

Partial Public Class frmLevel2
    Inherits TorbeRix.NET.Controls.MyWindowClass

#Region "declaration"
    ''' <summary>
    ''' Order size: counted in lots for Majors and Crosses, which GetL2Fee and CheckQuantity scale
    ''' up to units, and in plain units for other instrument kinds.
    ''' </summary>
    Private _quantity As Double
    Private minQuantity As Double
    Private maxQuantity As Double

    ''' <summary>
    ''' Position in the current instrument, reloaded when the instrument changes or when a matching
    ''' position is added to oPosData.
    ''' </summary>
    Private _currentPosition As clsPosition
    ''' <summary>
    ''' Price for the Limit tab and the reference price for FeeLimitOrder; in GetL2Fee a value of
    ''' zero or less falls back to the level-2 bid.
    ''' </summary>
    Private _limitPrice As Double
    Private _l2ViewModel As clsLevel2ViewModel
    ''' <summary>
    ''' Result of the last CreateNewOrder call made by an order button; a click on the status bar
    ''' clears it.
    ''' </summary>
    Private _lastNewOrder As clsLevel2NewOrder
    ''' <summary>
    ''' When True, the market and limit fee properties return the fee for one unit in the
    ''' instrument's currency instead of the total in the client currency.
    ''' </summary>
    Private _priceDifferenceInPips As Boolean ' for double click diff

    Private Delegate Sub SimpleDelegate()
#End Region

#Region "Public properties"
    ''' <summary>
    ''' Typed Object for binding but stored in a Double, so the assigned value is converted on
    ''' assignment. The computed fee and validity properties have no setters, so they are notified
    ''' from here whenever the quantity changes.
    ''' </summary>
    Public Property Quantity As Object
        Get
            Return _quantity
        End Get
        Set(ByVal value As Object)
            _quantity = value
            OnPropertyChanged("Quantity")
            OnPropertyChanged("FeeMarketOrder")
            OnPropertyChanged("FeeLimitOrder")
            OnPropertyChanged("IsQuantityValid")
            OnPropertyChanged("FeeLabel")
            OnPropertyChanged("FeePriceDifference")
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Quantity; IsQuantityValid is not notified because CheckQuantity does not
    ''' read the price.
    ''' </summary>
    Public Property LimitPrice As Object
        Get
            Return _limitPrice
        End Get
        Set(ByVal value As Object)
            _limitPrice = value
            OnPropertyChanged("LimitPrice")
            OnPropertyChanged("FeeMarketOrder")
            OnPropertyChanged("FeeLimitOrder")
            OnPropertyChanged("FeeLabel")
        End Set
    End Property
    Public Property L2ViewModel As clsLevel2ViewModel
        Get
            Return _l2ViewModel
        End Get
        Set(ByVal value As clsLevel2ViewModel)
            _l2ViewModel = value
            OnPropertyChanged("L2ViewModel")
        End Set
    End Property

    Public Property LastNewOrder As clsLevel2NewOrder
        Get
            Return _lastNewOrder
        End Get
        Set(ByVal value As clsLevel2NewOrder)
            _lastNewOrder = value
            OnPropertyChanged("LastNewOrder")

        End Set
    End Property

    ''' <summary>
    ''' Flipped by PriceDifferenceDoubleClick; the market and limit fee properties switch between
    ''' per-unit and total figures with it.
    ''' </summary>
    Public Property PriceDifferenceInPips As Boolean
        Get
            Return _priceDifferenceInPips
        End Get
        Set(ByVal value As Boolean)
            _priceDifferenceInPips = value
            OnPropertyChanged("PriceDifferenceInPips")
            OnPropertyChanged("FeeMarketOrder")
            OnPropertyChanged("FeeLimitOrder")
        End Set
    End Property

    Public Property CurrentPosition As clsPosition
        Get
            Return _currentPosition
        End Get
        Set(ByVal value As clsPosition)
            _currentPosition = value
            OnPropertyChanged("CurrentPosition")

        End Set
    End Property

    Private _RequiredMargin As Boolean
    ''' <summary>
    ''' Flipped only by RequiredMarginDoubleClick; nothing in this class reads it.
    ''' </summary>
    Public Property RequiredMargin() As Boolean
        Get
            Return _RequiredMargin
        End Get
        Set(ByVal value As Boolean)
            _RequiredMargin = value
            OnPropertyChanged("RequiredMargin")
        End Set
    End Property

    ''' <summary>
    ''' Instance property returning UserSettings, which makes the settings reachable as a binding
    ''' path on the window.
    ''' </summary>
    Public ReadOnly Property GeneralSettings As DeltaUserSettings.clsUserSettings
        Get
            Return UserSettings
        End Get
    End Property

    ''' <summary>
    ''' Market-order fee priced at the level-2 bid for both buy and sell; per-unit or total
    ''' depending on PriceDifferenceInPips.
    ''' </summary>
    Public ReadOnly Property FeeMarketOrder() As Double
        Get
            Return GetL2Fee(Quantity, L2ViewModel.CurrentInstrument.Level2Bid, PriceDifferenceInPips)
        End Get
    End Property
    ''' <summary>
    ''' Limit-order fee at LimitPrice; a LimitPrice of zero makes GetL2Fee use the level-2 bid
    ''' instead.
    ''' </summary>
    Public ReadOnly Property FeeLimitOrder() As Double
        Get
            Return GetL2Fee(Quantity, LimitPrice, PriceDifferenceInPips)
        End Get
    End Property
    ''' <summary>
    ''' Always the per-unit figure, whatever PriceDifferenceInPips says.
    ''' </summary>
    Public ReadOnly Property FeePriceDifference As Double
        Get
            Return GetL2Fee(Quantity, L2ViewModel.CurrentInstrument.Level2Bid, True)
        End Get
    End Property
    ''' <summary>
    ''' Total fee in the client currency for the selected tab: index 0 prices at the level-2 bid,
    ''' any other tab at LimitPrice. A result of 3.456 becomes "3.46" followed by a space and
    ''' ClnCurrency.
    ''' </summary>
    Public ReadOnly Property FeeLabel As String
        Get
            Dim result As Double
            If XamTabControl_OrderType.SelectedIndex = 0 Then
                result = GetL2Fee(Quantity, L2ViewModel.CurrentInstrument.Level2Bid, False)
            Else
                result = GetL2Fee(Quantity, LimitPrice, False)
            End If
            Return Math.Round(result, 2).ToString + " " + ClnCurrency
        End Get
    End Property

    ''' <summary>
    ''' Estimates the level-2 fee for l2cnt at ordPrice1. Returns the total converted into the
    ''' client currency or, when InPips is set, the fee for one unit converted into the instrument's
    ''' Currency. A non-positive count or price gives 0. Any exception is logged and also gives 0.
    ''' </summary>
    Private Function GetL2Fee(ByVal l2cnt As Double, ByVal ordPrice1 As Double, Optional ByVal InPips As Boolean = False) As Double
        Try
            Dim CurCode As String
            Dim ChargeRate As Double
            Dim dblOrdAmntCoeff As Double
            Dim dblOrdAmntCoeffP As Double
            Dim IsBaseCurr As Boolean

            IsBaseCurr = False

            ' A non-positive price falls back to the level-2 bid; if that is still not positive,
            ' or the count is not, the fee is 0.
            If ordPrice1 <= 0 Then ordPrice1 = L2ViewModel.CurrentInstrument.Level2Bid
            If (l2cnt <= 0 Or ordPrice1 <= 0) Then
                Return 0
            End If

            ' Majors and Crosses: the count is in lots, and the fee is a rate per million units of
            ' the currency given by the first three letters of DispCode. Example: 2 lots with
            ' lngOneLot 100000 is 200000 units, above 10000, so the Q100000000 entry applies. A
            ' coefficient of 20 gives 200000 * 20 / 1000000 = 4, or 0.00002 per unit.
            If (L2ViewModel.CurrentInstrument.Kind = InstrumentKind.Majors Or L2ViewModel.CurrentInstrument.Kind = InstrumentKind.Crosses) Then
                CurCode = L2ViewModel.CurrentInstrument.DispCode.Substring(0, 3)
                l2cnt *= oClnPrms.lngOneLot

                ' The tier depends on the unit count: up to 10000 units uses the T2*Q10000 entry,
                ' larger amounts use T2*Q100000000. If GetThisItem finds no entry, both
                ' coefficients stay 0 before conversion.
                If l2cnt <= 10000 Then
                    Dim oL2Fee As clsL2Fee
                    oL2Fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T2" & "*" & "Q10000")
                    If oL2Fee IsNot Nothing Then
                        ChargeRate = oL2Fee.dblL2FeeCoeff
                        dblOrdAmntCoeff = l2cnt * (ChargeRate / 1000000)
                        dblOrdAmntCoeffP = ChargeRate / 1000000
                    End If
                Else
                    Dim oL2Fee As clsL2Fee
                    oL2Fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T2" & "*" & "Q100000000")
                    If oL2Fee IsNot Nothing Then
                        ChargeRate = oL2Fee.dblL2FeeCoeff
                        dblOrdAmntCoeff = l2cnt * (ChargeRate / 1000000)
                        dblOrdAmntCoeffP = ChargeRate / 1000000
                    End If
                End If
            Else
                ' Other kinds: the count is in plain units and the fee is in the instrument's
                ' Currency, scaled by twice the spread. The tier depends on count times price: 50
                ' at 100 is 5000, so T5*Q10000 applies. With dblSpread 0.01 and a coefficient of
                ' 0.5 the fee is 50 * 0.02 * 0.5 = 0.5, or 0.01 per unit.
                CurCode = L2ViewModel.CurrentInstrument.Currency
                If l2cnt * ordPrice1 <= 10000 Then
                    Dim oL2Fee As clsL2Fee
                    oL2Fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T5" & "*" & "Q10000")
                    If oL2Fee IsNot Nothing Then
                        ChargeRate = oL2Fee.dblL2FeeCoeff
                        dblOrdAmntCoeff = l2cnt * (L2ViewModel.CurrentInstrument.dblSpread * 2) * ChargeRate
                        dblOrdAmntCoeffP = (L2ViewModel.CurrentInstrument.dblSpread * 2) * ChargeRate
                    End If
                Else
                    Dim oL2Fee As clsL2Fee
                    oL2Fee = GetThisItem(oLevel2OrdersData.collL2Fees, "T5" & "*" & "Q100000000")
                    If oL2Fee IsNot Nothing Then
                        ChargeRate = oL2Fee.dblL2FeeCoeff
                        dblOrdAmntCoeff = l2cnt * (L2ViewModel.CurrentInstrument.dblSpread * 2) * ChargeRate
                        dblOrdAmntCoeffP = (L2ViewModel.CurrentInstrument.dblSpread * 2) * ChargeRate
                    End If
                End If
            End If

            Dim convError As DTError

            ' Per-unit path: converts into the instrument's Currency and returns before the total
            ' is converted.
            If InPips = True Then
                dblOrdAmntCoeffP = calc.CurrConvert(CurCode, dblOrdAmntCoeffP, L2ViewModel.CurrentInstrument.Currency, "BS", convError)
                Return dblOrdAmntCoeffP
            End If


            ' Total path: converts into the client currency, the same one FeeLabel appends through
            ' ClnCurrency.
            dblOrdAmntCoeff = calc.CurrConvert(CurCode, dblOrdAmntCoeff, Globals.oClnPrms.strClnCurrency, "BS", convError)
            Return dblOrdAmntCoeff

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2ViewModel.GetL2Tax error: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Checks Quantity against the provider that would take the order: CurrentProvider on the
    ''' Market tab, SmartProvider on the Limit tab (index 1). When message is set, a failed check
    ''' also shows the provider's allowed range. Returns True if there is no view model or current
    ''' provider, and also after an exception, which is only logged. Returns False if the Limit tab
    ''' has no smart provider.
    ''' </summary>
    Private Function CheckQuantity(Optional ByVal message As Boolean = False) As Boolean
        If (Me.L2ViewModel IsNot Nothing) AndAlso (Me.L2ViewModel.CurrentProvider IsNot Nothing) Then

            Try
                Dim oTmpProvider As clsLevel2Provider = Me.L2ViewModel.CurrentProvider

                If Me.XamTabControl_OrderType.SelectedIndex = 1 Then
                    oTmpProvider = Me.L2ViewModel.SmartProvider
                End If

                If oTmpProvider Is Nothing Then Return False

                ' Majors and Crosses are entered in lots, so they are scaled by BASE_LOT into the
                ' units the provider limits use; the dialog divides the limits back into lots for
                ' display.
                Dim qty As Double = Me.Quantity
                If Me.L2ViewModel.CurrentInstrument.Kind = InstrumentKind.Majors Or Me.L2ViewModel.CurrentInstrument.Kind = InstrumentKind.Crosses Then
                    qty *= BASE_LOT
                End If

                ' Valid only if the unit count is a multiple of Divisior and lies between
                ' MinQuantity and MaxQuantity inclusive. Example: with Divisior 1000 and a range
                ' of 1000 to 5000000, 2500 fails because 2500 Mod 1000 is 500, while 3000 passes.
                If qty Mod oTmpProvider.Divisior <> 0 Or qty > oTmpProvider.MaxQuantity Or qty < oTmpProvider.MinQuantity Then
                    If message Then
                        If Me.L2ViewModel.CurrentInstrument.Kind = InstrumentKind.Majors Or Me.L2ViewModel.CurrentInstrument.Kind = InstrumentKind.Crosses Then
                            DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.Resources.QtyProvider, (oTmpProvider.MinQuantity / BASE_LOT).ToString("###,##0"), (oTmpProvider.MaxQuantity / BASE_LOT).ToString("###,##0")), "", DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        Else
                            DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.Resources.QtyProvider, oTmpProvider.MinQuantity.ToString("###,##0"), oTmpProvider.MaxQuantity.ToString("###,##0")), "", DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
                        End If
                    End If
                    Return False
                End If

            Catch ex As Exception
                Util1.WriteToErrorLog("Level2 form CheckQuantity, " + ex.Message)
            End Try
        End If
        Return True
    End Function
    Public ReadOnly Property ClnCurrency As String
        Get
            Return oClnPrms.strClnCurrency
        End Get
    End Property

    ''' <summary>
    ''' Computed on each read; the window raises its notification when the quantity, tab, provider
    ''' or loaded state changes so bindings read it again.
    ''' </summary>
    Public ReadOnly Property IsQuantityValid As Boolean
        Get
            Return CheckQuantity()
        End Get
    End Property

#End Region

#Region "Private"

    ''' <summary>
    ''' Reacts only to CurrentInstrument. The position is looked up by the new DispCode, and all
    ''' four fee properties are notified again because each reads the instrument's prices and kind.
    ''' They are notified even when the lookup fails.
    ''' </summary>
    Private Sub L2ViewModel_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "CurrentInstrument" Then
            Try
                Me.CurrentPosition = oPosData.GetPosItem(Me.L2ViewModel.CurrentInstrument.DispCode)
            Catch ex As Exception
                Util1.WriteToErrorLog("frmLevel2.ViewModel_Loaded error: " & ex.Message)
            End Try

            Me.OnPropertyChanged("FeeMarketOrder")
            Me.OnPropertyChanged("FeeLimitOrder")
            Me.OnPropertyChanged("FeeLabel")
            Me.OnPropertyChanged("FeePriceDifference")
        End If
    End Sub

    ''' <summary>
    ''' Writes the buy grid's layout to L2OffersGrid.xml in the user settings folder, replacing any
    ''' earlier file. Only the buy grid is saved because the constructor restores only that grid,
    ''' and the sell grid takes its layout from it through the mirroring handlers.
    ''' </summary>
    Private Sub DeltaEvents_SaveGridCustomization(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Using outputStream As New System.IO.FileStream(UserSettingsPath & "\L2OffersGrid.xml", System.IO.FileMode.Create)
                Me.xamDG_BuyOffers.SaveCustomizations(outputStream)
                outputStream.Close()
            End Using

        Catch ex As Exception
            Util1.WriteToErrorLog("Error occurred while saving L2OffersGrid: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adopts a newly added position whose FeedCode matches the current instrument; if several
    ''' match in one change, the last one wins.
    ''' </summary>
    Private Sub positionsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Try
            If e.NewItems IsNot Nothing Then
                For Each pos As clsPosition In e.NewItems
                    If pos.FeedCode = Me.L2ViewModel.CurrentInstrument.FeedCode Then
                        Me.CurrentPosition = pos
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Raised by the view model when it has loaded. Validity is notified so bindings run
    ''' CheckQuantity against the loaded providers, and the position is fetched by DispCode.
    ''' </summary>
    Private Sub ViewModel_Loaded(ByVal sender As clsLevel2ViewModel)
        Try
            OnPropertyChanged("IsQuantityValid")
            Me.CurrentPosition = oPosData.GetPosItem(Me.L2ViewModel.CurrentInstrument.DispCode)

        Catch ex As Exception
            Util1.WriteToErrorLog("frmLevel2.ViewModel_Loaded error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Arrives through DeltaEvents.DataRecordPresenterDoubleClick, which is raised for any
    ''' DataRecordPresenter in the application, so rows that are not in this window's two offer
    ''' grids are ignored first. Acts only on the Limit tab (index 1). The offer's price becomes
    ''' LimitPrice, then a sell offer (BS "S", any case) places a limit sell and any other offer a
    ''' limit buy, with the same checks as the buttons.
    ''' </summary>
    Private Sub xamDG_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim row As DataRecordPresenter = TryCast(sender, DataRecordPresenter)

            If row IsNot Nothing Then
                If Not Me.xamDG_SellOffers.Records.Contains(row.Record) And Not Me.xamDG_BuyOffers.Records.Contains(row.Record) Then Return

                If TypeOf (row.DataContext) Is DataRecord Then
                    Dim drecord As DataRecord = TryCast(row.DataContext, DataRecord)

                    If drecord IsNot Nothing AndAlso TypeOf (drecord.DataItem) Is clsLevel2Offer Then
                        Dim offer As clsLevel2Offer = TryCast(drecord.DataItem, clsLevel2Offer)

                        If offer IsNot Nothing Then
                            Dim Direction As BuySell = BuySell.Buy
                            If offer.BS.ToUpper = "S" Then Direction = BuySell.Sell

                            If Me.XamTabControl_OrderType.SelectedIndex <> 1 Then Return
                            If Me.L2ViewModel IsNot Nothing Then
                                Me.LimitPrice = offer.Price

                                If Direction = BuySell.Buy Then
                                    btnLimitBuy_Click(Nothing, Nothing)
                                Else
                                    btnLimitSell_Click(Nothing, Nothing)

                                End If
                            End If
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form xamDG_MouseDoubleClick: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Detaches the five handlers the constructor added with AddHandler. Several publishers are
    ''' global objects whose handler lists would otherwise keep this window referenced and receiving
    ''' events after it closes. The buy grid's layout is then saved. Unsubscribe runs after the Try
    ''' block, so it still runs if detaching or saving throws.
    ''' </summary>
    Private Sub Level2_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            RemoveHandler oPosData.Collection.CollectionChanged, AddressOf positionsCollectionChanged
            RemoveHandler Me.L2ViewModel.Loaded, AddressOf ViewModel_Loaded
            RemoveHandler Me.L2ViewModel.PropertyChanged, AddressOf L2ViewModel_PropertyChanged
            RemoveHandler Globals.DeltaEvents.SaveGridCustomization, AddressOf DeltaEvents_SaveGridCustomization
            RemoveHandler Globals.DeltaEvents.DataRecordPresenterDoubleClick, AddressOf xamDG_MouseDoubleClick

            Me.L2ViewModel.RemoveHandlers()

            Using outputStream As New System.IO.FileStream(UserSettingsPath & "\L2OffersGrid.xml", IO.FileMode.Create)
                Me.xamDG_BuyOffers.SaveCustomizations(outputStream)
                outputStream.Close()
            End Using

        Catch ex As Exception
            Util1.WriteToErrorLog("Error occurred while saving L2OffersGrid: " + ex.Message)
        End Try
        Me.L2ViewModel.Unsubscribe()
    End Sub
    ''' <summary>
    ''' Copies a column's visibility onto the same-named column of the buy grid, after forcing
    ''' columns that may never be hidden back to visible. First throws if the buy grid has no column
    ''' with that name, and the error is logged.
    ''' </summary>
    Private Sub fieldSellOffersPropChange(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            If e.PropertyName = "Visibility" Then
                Dim field As Infragistics.Windows.DataPresenter.Field = sender
                If field.Settings.AllowHiding = AllowFieldHiding.Never Then
                    field.Visibility = Visibility.Visible
                End If
                Dim field2 As Infragistics.Windows.DataPresenter.Field = (From p As Infragistics.Windows.DataPresenter.Field In Me.xamDG_BuyOffers.FieldLayouts(0).Fields Where p.Name = field.Name).First

                field2.Visibility = field.Visibility
                Exit Sub
            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form fieldSellOffersPropChange error: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of fieldSellOffersPropChange: copies visibility from the buy grid to the sell
    ''' grid.
    ''' </summary>
    Private Sub fieldBuyOffersPropChange(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            If e.PropertyName = "Visibility" Then
                Dim field As Infragistics.Windows.DataPresenter.Field = sender
                If field.Settings.AllowHiding = AllowFieldHiding.Never Then
                    field.Visibility = Visibility.Visible
                End If
                Dim field2 As Infragistics.Windows.DataPresenter.Field = (From p As Infragistics.Windows.DataPresenter.Field In Me.xamDG_SellOffers.FieldLayouts(0).Fields Where p.Name = field.Name).First
                field2.Visibility = field.Visibility
                Exit Sub
            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form fieldBuyOffersPropChange error: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the buy grid as a mirror image of the sell grid. The buy field at index i takes
    ''' column maxColumn - c, where c is the column of the sell field at the same index, and keeps
    ''' that field's row and spans. Example: sell columns 0, 1, 2 give maxColumn 2, so the sell
    ''' field at column 0 lands at buy column 2 and the one at column 2 lands at column 0. Both
    ''' layouts must list the same fields in the same order.
    ''' </summary>
    Private Sub xamDG_SellOffers_FieldPositionChanged(ByVal sender As Object, ByVal e As FieldPositionChangedEventArgs)
        Try
            Dim maxColumnIndex As Integer
            Dim targetFieldIndex As Integer

            For Each f As Field In Me.xamDG_SellOffers.FieldLayouts(0).Fields
                If f.ActualPosition.Column > maxColumnIndex Then
                    maxColumnIndex = f.ActualPosition.Column
                End If
            Next
            For Each f As Field In Me.xamDG_BuyOffers.FieldLayouts(0).Fields
                targetFieldIndex = Me.xamDG_BuyOffers.FieldLayouts(0).Fields.IndexOf(f)
                If targetFieldIndex >= 0 Then
                    f.ActualPosition = New Infragistics.Windows.DataPresenter.FieldPosition(maxColumnIndex - Me.xamDG_SellOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.Column, Me.xamDG_SellOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.Row, Me.xamDG_SellOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.ColumnSpan, Me.xamDG_SellOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.RowSpan)
                End If
            Next

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form xamDG_SellOffers_FieldPositionChanged error: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reverse direction: the sell grid mirrors the buy grid. This also runs when the buy grid
    ''' loads, so the restored buy layout shapes the sell grid.
    ''' </summary>
    Private Sub xamDG_BuyOffers_FieldPositionChanged(ByVal sender As Object, ByVal e As FieldPositionChangedEventArgs)
        Try
            Dim maxColumnIndex As Integer
            Dim targetFieldIndex As Integer

            For Each f As Field In Me.xamDG_BuyOffers.FieldLayouts(0).Fields
                If f.ActualPosition.Column > maxColumnIndex Then
                    maxColumnIndex = f.ActualPosition.Column
                End If
            Next

            For Each f As Field In Me.xamDG_SellOffers.FieldLayouts(0).Fields
                targetFieldIndex = Me.xamDG_SellOffers.FieldLayouts(0).Fields.IndexOf(f)
                If targetFieldIndex >= 0 Then
                    f.ActualPosition = New Infragistics.Windows.DataPresenter.FieldPosition(maxColumnIndex - Me.xamDG_BuyOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.Column, Me.xamDG_BuyOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.Row, Me.xamDG_BuyOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.ColumnSpan, Me.xamDG_BuyOffers.FieldLayouts(0).Fields(targetFieldIndex).ActualPosition.RowSpan)
                End If
            Next

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form xamDG_BuyOffers_FieldPositionChanged error: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the sell grid's grouping and sorting onto the buy grid. Price does not take its own
    ''' direction: it gets Descending unless an earlier non-Price entry set a direction, which Price
    ''' then inherits. Example: [Price ascending] becomes Price descending; [A ascending, Price
    ''' descending] becomes both ascending.
    ''' </summary>
    Private Sub xamDG_SellOffers_Grouped(ByVal sender As Object, ByVal e As GroupedEventArgs)
        Try

            Me.xamDG_BuyOffers.FieldLayouts(0).SortedFields.Clear()
            Dim direct As ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Descending

            For Each f As FieldSortDescription In e.Groups
                If f.FieldName <> "Price" Then direct = f.Direction
                Me.xamDG_BuyOffers.FieldLayouts(0).SortedFields.Add(New FieldSortDescription(f.FieldName, direct, f.IsGroupBy))
            Next
        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form xamDG_SellOffers_Grouped error: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the buy grid's grouping and sorting onto the sell grid unchanged, directions
    ''' included.
    ''' </summary>
    Private Sub xamDG_BuyOffers_Grouped(ByVal sender As Object, ByVal e As GroupedEventArgs)
        Try
            Me.xamDG_SellOffers.FieldLayouts(0).SortedFields.Clear()


            For Each f As FieldSortDescription In e.Groups
                Me.xamDG_SellOffers.FieldLayouts(0).SortedFields.Add(New FieldSortDescription(f.FieldName, f.Direction, f.IsGroupBy))
            Next

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 Form xamDG_BuyOffers_Grouped error: " + ex.Message)
        End Try
    End Sub


#End Region

#Region "Controls_Events"

    ''' <summary>
    ''' Runs the buy-to-sell mirroring once at load; the handler does not read its arguments, so
    ''' Nothing is passed.
    ''' </summary>
    Private Sub xamDG_BuyOffers_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        xamDG_BuyOffers_FieldPositionChanged(Nothing, Nothing)
    End Sub

#End Region


End Class
