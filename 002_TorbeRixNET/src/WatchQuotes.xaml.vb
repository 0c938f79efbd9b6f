' Shows one instrument's quote tile and sends market orders from its Buy and Sell buttons. Setting
' Instrument, by code or binding, runs a dependency-property callback that looks up the
' instrument's position, and a PositionsUpdated subscription made in the constructor repeats that
' lookup on the UI dispatcher. Quantity holds the traded amount, while QuantityDisplay converts it
' to and from a stake when the company uses spread betting. After an order is created, the
' control's IsEnabled is bound to that order's status and NewOrderSent is raised. The other
' handlers open order, chart, position and information windows for the current instrument.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Infragistics.Controls.Editors

Partial Public Class WatchQuotes
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Dependency Properties"
    ''' <summary>
    ''' Registered without metadata, so until set these read as the default of their property types.
    ''' </summary>
    Public Shared ReadOnly OrderStatusProperty As DependencyProperty = DependencyProperty.Register( _
                                 "OrderStatus", _
                                 GetType(OrdStatus), _
                                 GetType(frmWatchQuotesWindow) _
                         )
    Public Shared ReadOnly OrderExecutingProperty As DependencyProperty = DependencyProperty.Register( _
                                 "OrderExecuting", _
                                 GetType(Boolean), _
                                 GetType(frmWatchQuotesWindow) _
                         )

    ''' <summary>
    ''' The callback refreshes CurInstrPosition on every change of Instrument, including a value set
    ''' by a binding, which bypasses the CLR setter below.
    ''' </summary>
    Public Shared ReadOnly InstrumentProperty As DependencyProperty = DependencyProperty.Register( _
                "Instrument", _
                GetType(clsInstr), _
                GetType(WatchQuotes), _
                   New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf DependencyInstrumentChangedEventHandler)))

    Private _Instrument As clsInstr

#End Region

#Region "Variables"

    Private _quantity As Double
    Private _orderExecuting As Boolean
    ''' <summary>
    ''' Scratch multiplier, recomputed at the start of every QuantityDisplay get and set:
    ''' Globals.BASE_LOT for Majors and Crosses, otherwise 1.
    ''' </summary>
    Private tempLot As Double = 1

    Private myHandler As PropertyChangedEventHandler
    Private _curInstrPosition As clsPosition
    Private _snapedToChart As Boolean
#End Region

    ''' <summary>
    ''' Initialize WatchQuotes User Control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me.InitializeComponent()
        ' No Instrument is set yet, so with spread betting on the setter stores Quantity 0;
        ' otherwise Quantity is 1.
        Me.QuantityDisplay = 1 ' 1 Lot
        AddHandler Globals.oPosData.PositionsUpdated, Sub()
                                                          ' BeginInvoke queues the refresh on the application
                                                          ' dispatcher, so Instrument (a dependency property)
                                                          ' is read and CurInstrPosition updated on the UI
                                                          ' thread whichever thread raised PositionsUpdated.
                                                          Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                                                                                   If Instrument IsNot Nothing Then
                                                                                                                                       CurInstrPosition = Globals.oPosData.GetPosItem(Instrument.DispCode)
                                                                                                                                   End If
                                                                                                                               End Sub)
                                                      End Sub
    End Sub
#Region "Properties"

    Public Property Instrument As clsInstr
        Get
            Return GetValue(InstrumentProperty)
        End Get
        Set(ByVal value As clsInstr)
            ' SetValue fires the callback that refreshes CurInstrPosition; PropertyChanged is
            ' raised as well for INotifyPropertyChanged listeners.
            SetValue(InstrumentProperty, value)
            OnPropertyChanged("Instrument")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the current instrument position.
    ''' </summary>
    ''' <value>Current instrument position.</value>
    ''' <returns>Returns the current instrument position.</returns>
    ''' <remarks>This property is bounded to the UI.</remarks>
    Public Property CurInstrPosition As clsPosition
        Get
            Return _curInstrPosition
        End Get
        Set(ByVal value As clsPosition)
            _curInstrPosition = value
            OnPropertyChanged("CurInstrPosition")
            ' closePosOK is derived from the position, so its listeners are notified with it.
            OnPropertyChanged("closePosOK")
        End Set
    End Property

    ''' <summary>
    ''' Gets if close position contextmenu should be visible.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property closePosOK As Boolean
        Get
            ' True only for an existing position whose count is nonzero, positive or negative.
            If CurInstrPosition IsNot Nothing Then
                If CurInstrPosition.dblPosCount <> 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets quantity
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Quantity() As Object
        Get
            Return _quantity
        End Get
        Set(ByVal value As Object)
            ' The Object value is converted to Double on assignment, so a value that cannot
            ' convert fails here.
            _quantity = value
            OnPropertyChanged("Quantity")
            OnPropertyChanged("QuantityDisplay")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the quantity displayed on the UI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This property is bounded to the UI</remarks>
    Public Property QuantityDisplay As Object
        Get
            ' Under spread betting the display is a stake: Quantity times tempLot divided by
            ' SpreadBettingSize. Taking tempLot as 1000 and SpreadBettingSize as 500, Quantity 1.5
            ' gives 1500 / 500 = 3.
            If Globals.Company.SpreadBetting Then
                ' A missing instrument or a size of 0 returns 0 instead of dividing by zero.
                If Me.Instrument IsNot Nothing AndAlso Instrument.SpreadBettingSize <> 0 Then
                    tempLot = 1
                    If Instrument.Kind = InstrumentKind.Majors Or Instrument.Kind = InstrumentKind.Crosses Then
                        tempLot = Globals.BASE_LOT
                    End If
                    ' Reading can change Quantity: a nonzero amount below the minimum stake is
                    ' raised to SpreadBettingSize / tempLot, firing notifications from inside this
                    ' getter. With the numbers above, Quantity 0.2 (200 < 500) becomes 0.5 and
                    ' displays 1.
                    If Quantity * tempLot < Instrument.SpreadBettingSize And Quantity <> 0 Then
                        Quantity = Instrument.SpreadBettingSize / tempLot
                    End If
                    Return (Quantity * tempLot) / Instrument.SpreadBettingSize
                Else
                    Return 0
                End If
            Else
                ' Without spread betting the display is Quantity itself.
                Return Quantity
            End If
        End Get
        Set(ByVal value As Object)
            ' Inverse of the getter. With tempLot 1000 and SpreadBettingSize 500, entering 3
            ' stores 3 * 500 / 1000 = 1.5.
            If Globals.Company.SpreadBetting Then
                If Me.Instrument IsNot Nothing Then
                    tempLot = 1
                    If Instrument.Kind = InstrumentKind.Majors Or Instrument.Kind = InstrumentKind.Crosses Then
                        tempLot = Globals.BASE_LOT
                    End If
                    ' An amount below one tempLot stores 0: entering 1 gives 500 < 1000, so
                    ' Quantity is 0 and Buy/Sell rejects it; a SpreadBettingSize of 0 also stores
                    ' 0.
                    If value * Instrument.SpreadBettingSize < tempLot Then 'lot is 1000 and spreadbetting is 500
                        Quantity = 0
                    Else
                        Quantity = value * Instrument.SpreadBettingSize / tempLot
                    End If
                Else
                    Quantity = 0
                End If
            Else
                Quantity = value
            End If
            OnPropertyChanged("QuantityDisplay")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the status of the order.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This property is bounded to the UI.</remarks>
    Public Property OrderStatus As OrdStatus
        Get
            Return CType(GetValue(OrderStatusProperty), OrdStatus)
        End Get
        Set(ByVal value As OrdStatus)
            SetValue(OrderStatusProperty, value)
            OnPropertyChanged("OrderStatus")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets if an order is executing.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This property is bounded to the UI.</remarks>
    Public Property OrderExecuting As Boolean
        Get
            Return GetValue(OrderExecutingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(OrderExecutingProperty, value)
            OnPropertyChanged("OrderExecuting")
        End Set
    End Property

    Public ReadOnly Property GeneralSettings As DeltaUserSettings.clsUserSettings
        Get
            Return Globals.UserSettings
        End Get
    End Property

    ''' <summary>
    ''' Gets client's currency.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns currency.</returns>
    ''' <remarks>Needed for Currency symbol</remarks>
    Public ReadOnly Property ClientCurrency As String
        Get
            Return Globals.oClnPrms.strClnCurrency
        End Get
    End Property

    Public ReadOnly Property CompanyInformation As CompanyInfo
        Get
            Return Globals.Company
        End Get
    End Property

    Public Property SnapedToChart() As Boolean
        Get
            Return _snapedToChart
        End Get
        Set(ByVal value As Boolean)
            _snapedToChart = value
            OnPropertyChanged("SnapedToChart")
        End Set
    End Property

#End Region

#Region "Methods"
#Region "Buy - Sell"

    ''' <summary>
    ''' Raised with the market order a price button has sent (the quotes list shows its status).
    ''' </summary>
    Public Event NewOrderSent(ByVal order As clsNewOrd)

    ''' <summary>
    ''' Handles the Buy/Sell Click Events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnBuySell_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim order As clsNewOrd
        Dim orderSide As BuySell
        Dim price As Double
        ' Zero, negative and a cleared editor (see xamNumInputQuantity_ValueChanged) are rejected,
        ' with stake wording under spread betting.
        If Me.Quantity <= 0 Then
            Dim msg As String = My.Resources.Resources.WrongCount
            If Globals.Company.SpreadBetting Then
                msg = My.Resources.Resources.WrongStake
            End If
            DeltaFormsManager.ShowDialogWindow(msg, "", 0, False, "", MessageTypeEnum.Info)
            Return
        End If
        If Me.Instrument IsNot Nothing Then
            ' A closed market ends the click with a dialog and no order.
            If Instrument.IsMrktOpen = False Then
                DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.MarketIsClosed, My.Resources.Resources.NewOrderWarning, CType(0, DeltaDialogTypeEnum), False, Me.Name, MessageTypeEnum.Info)
            Else
                ' The side comes from the clicked button's Name, so the names btnBuy and btnSell
                ' must match the markup; any other sender sends nothing.
                If TypeOf (sender) Is Button Then
                    If CType(sender, Button).Name = "btnSell" Then
                        orderSide = BuySell.Sell
                    ElseIf CType(sender, Button).Name = "btnBuy" Then
                        orderSide = BuySell.Buy
                    Else
                        Return
                    End If
                Else
                    Return
                End If

                ' When ConfirmMarketOrder returns False the click ends without an order.
                If (Globals.oNewOrdsData.ConfirmMarketOrder(Instrument, Quantity, orderSide, Me.Name)) Then
                    price = 0 '' preparation - will be overwritten
                    ' A buy takes the displayed ask and a sell the displayed bid, read from the
                    ' quote controls at the moment of the click.
                    If orderSide = BuySell.Buy Then
                        price = quoteDisplayAsk.Price
                    ElseIf orderSide = BuySell.Sell Then
                        price = quoteDisplayBid.Price
                    End If
                    'Place Market order
                    order = Globals.oNewOrdsData.CreateNewOrder(Instrument.lngInstrID, Instrument.DispCode, _
                                                                                      orderSide, Quantity, price, 0, OrdType.Market, OrdValidity.GTC, True, 0, 0, _
                                                                                      False, DateTime.MinValue, True, 0, False, False)
                    ' When CreateNewOrder returns Nothing, the enabled state is left alone and no
                    ' event is raised.
                    If (order IsNot Nothing) Then
                        SetVisualStatesBinding(order)
                        RaiseEvent NewOrderSent(order)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds this control's IsEnabled to the order's OrderStatus through the converter, so the tile
    ''' follows that order's status; a later order's binding replaces this one, as SetBinding on the
    ''' same property does.
    ''' </summary>
    Private Sub SetVisualStatesBinding(ByVal newOrder As clsNewOrd)
        If newOrder IsNot Nothing Then
            Dim myBinding As New Binding("OrderStatus")
            myBinding.Source = newOrder
            myBinding.Converter = New TorbeRix.NET.Converters.OrderStatusToIsEnabledConverter
            SetBinding(WatchQuotes.IsEnabledProperty, myBinding)
        End If
    End Sub


#End Region

#Region "Menu Events"

    Private Sub menuItem_NewOrder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Instrument IsNot Nothing Then
            ' Passes the display code and 1; the title double-click below passes the instrument
            ' object instead.
            DeltaFormsManager.OpenNewOrder(Instrument.DispCode, 1)
        End If
    End Sub

    Private Sub menuItemTile_NewConditionalOrder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Instrument IsNot Nothing Then
            DeltaFormsManager.OpenConditionalOrders(Instrument)
        End If
    End Sub

    Private Sub menuItem_Chart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Instrument IsNot Nothing Then
            ' The chart is requested by feed code through the global event, not opened here.
            Globals.DeltaEvents.RaiseAddChartEvent(Instrument.FeedCode, False)
        End If
    End Sub

    Private Sub menuItem_Information_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub menuItem_PriceActivity_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DeltaFormsManager.OpenPriceActivity(Instrument)
    End Sub

    Private Sub menuItem_PositionHistory_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DeltaFormsManager.OpenPositionHistory(Instrument)
    End Sub

#Region "ASP"
    Private Sub menuItemTile_InstrInfo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Instrument IsNot Nothing Then
            ' Query string on Globals.redirectASP: ID is the number of ASP.InstrInfo, LCID the
            ' current locale, IC the feed code, U the account type; Process.Start hands the URL to
            ' the system's default handler.
            Process.Start(Globals.redirectASP + "ID=" + CStr(ASP.InstrInfo) + "&LCID=" + Globals.CurrentLangLocaleID + "&IC=" + Instrument.FeedCode + "&U=" + CStr(Globals.oClnPrms.accType))
        End If
    End Sub

#End Region
    Private Sub menuItem_DisplayAllLimitStop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub
#End Region

    Private Sub xamNumInputQuantity_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A cleared editor yields DBNull or Nothing; the field is zeroed directly, without
        ' notifications, so a later Buy or Sell click sees 0 and shows the wrong-count message.
        If (xamNumInputQuantity.Value Is DBNull.Value) Or (xamNumInputQuantity.Value Is Nothing) Then
            _quantity = 0
        End If
    End Sub

    Private Sub MyWindowClass_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Text is black while active and gray while inactive.
        Me.Foreground = Brushes.Black
    End Sub

    Private Sub MyWindowClass_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Foreground = Brushes.Gray
    End Sub

    Private Sub border_Title_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Only a double click opens the order window; errors while opening it are ignored.
        If (e.ClickCount = 2) Then
            Try
                DeltaFormsManager.OpenNewOrder(Instrument, 1)
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Sentiment Changed"
    Private Sub SentimentCellButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        sentimentPopup.PlacementTarget = Me.stackBarChartDefault
        sentimentPopup.IsOpen = True
        ' Changing HorizontalOffset and restoring it makes the open popup recompute its placement
        ' against the chart while ending at the original offset.
        Dim tempHOffset As Double = sentimentPopup.HorizontalOffset
        sentimentPopup.HorizontalOffset = tempHOffset + 1
        sentimentPopup.HorizontalOffset = tempHOffset
    End Sub

#End Region

#Region "Position Change"

    Private Sub menuItem_ClosePosition_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Does nothing without a position; the dialog receives the position object and False.
        If CurInstrPosition IsNot Nothing Then
            DeltaFormsManager.OpenClosePosition(CurInstrPosition, False)
        End If
    End Sub

#End Region

#Region "Property Changed"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ' Create the OnPropertyChanged method to raise the event
    Public Sub OnPropertyChanged(ByVal name As String)
        ' Exceptions thrown by listeners are swallowed, so a failing handler cannot break the
        ' setters that call this.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Updates the current instrument's position.
    ''' </summary>
    ''' <param name="d"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Shared Sub DependencyInstrumentChangedEventHandler(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Runs for every change of Instrument, from the setter or a binding; a Nothing instrument
        ' leaves CurInstrPosition as it was.
        If (TypeOf d Is WatchQuotes) Then
            Dim quoteCtrl As WatchQuotes = CType(d, WatchQuotes)
            If quoteCtrl.Instrument IsNot Nothing Then
                quoteCtrl.CurInstrPosition = Globals.oPosData.GetPosItem(quoteCtrl.Instrument.DispCode)

            End If
        End If
    End Sub
#End Region

End Class
