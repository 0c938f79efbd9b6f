Imports System.ComponentModel

''' <summary>
''' The new order panel that frmNewOrder hosts (and frmConditionalOrders shows): market, pending
''' (limit, stop, OCO) and timed orders of the selected instrument, sent through oNewOrdsData. The
''' last order sent and its status show in Grid_Status.
''' </summary>
Public Class NewOrder
    Inherits UserControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event LastNewOrderChanged(ByVal oldOrder As clsNewOrd, ByVal newOrder As clsNewOrd)

    Private _selectedInstrument As clsInstr
    Private _lastNewOrder As clsNewOrd

    Public Sub New()
        InitializeComponent()
        If DesignerProperties.GetIsInDesignMode(Me) Then Return
        LoadInstruments()
        If Not Globals.oClnPrms.isMasterAccount Then btnMADistrib.Visibility = Visibility.Collapsed
    End Sub

#Region "Properties"
    Public Property SelectedInstrument As clsInstr
        Get
            Return _selectedInstrument
        End Get
        Set(ByVal value As clsInstr)
            _selectedInstrument = value
            OnPropertyChanged("SelectedInstrument")
        End Set
    End Property

    ''' <summary>
    ''' The last order sent from this panel; LastNewOrderChanged tells the old and the new one.
    ''' </summary>
    Public Property LastNewOrder As clsNewOrd
        Get
            Return _lastNewOrder
        End Get
        Set(ByVal value As clsNewOrd)
            Dim oldOrder As clsNewOrd = _lastNewOrder
            _lastNewOrder = value
            OnPropertyChanged("LastNewOrder")
            RaiseEvent LastNewOrderChanged(oldOrder, value)
        End Set
    End Property

    ' The order's parameters, edited in the panel; code that sets them refreshes the panel with
    ' OnPropertyChanged("").
    Public Property Quantity As Double = 1
    Public Property PendingType As OrdType = OrdType.Limit
    Public Property LimitPrice As Double
    Public Property StopPrice As Double
    Public Property Validity As OrdValidity = OrdValidity.GTC
    Public Property TimedType As OrdType = OrdType.Market
    Public Property TimedPrice As Double
    Public Property ExecutionDate As Date = Date.Today.AddDays(1)
#End Region

#Region "Open"
    Public Sub OpenNewOrder()
        OpenNewOrder(SelectedInstrument, 0)
    End Sub

    Public Sub OpenNewOrder(ByVal dispCode As String, ByVal quantity As Long)
        OpenNewOrder(Globals.oInstData.getInstrByDCode(dispCode), quantity)
    End Sub

    ''' <summary>
    ''' A market order of the instrument; a quantity of 0 keeps the one shown.
    ''' </summary>
    Public Sub OpenNewOrder(ByVal instrument As clsInstr, ByVal quantity As Long)
        LoadInstruments()
        If instrument IsNot Nothing Then SelectedInstrument = instrument
        If quantity > 0 Then Me.Quantity = quantity
        XamTabControl1.SelectedIndex = 0
        OnPropertyChanged("")
    End Sub

    ''' <summary>
    ''' A market order (tab 0), or a pending one of orderType with its prices (tab 1); the button of
    ''' the side gets the focus.
    ''' </summary>
    Public Sub OpenNewOrder(ByVal instrument As clsInstr, ByVal stopPrice As Double, ByVal limitPrice As Double,
                            ByVal orderType As OrdType, ByVal side As BuySell)
        OpenNewOrder(instrument, 0)
        Dim sideButton As Button = If(side = BuySell.Buy, btnBuy, btnSell)
        If orderType <> OrdType.Market Then
            PendingType = orderType
            Me.StopPrice = stopPrice
            Me.LimitPrice = limitPrice
            XamTabControl1.SelectedIndex = 1
            OnPropertyChanged("")
            sideButton = If(side = BuySell.Buy, btnPendingBuy, btnPendingSell)
        End If
        sideButton.Focus()
    End Sub

    ''' <summary>
    ''' The instruments to choose from, by display code (SortInstrumentsAlphabeticalOrder).
    ''' </summary>
    Private Sub LoadInstruments()
        Dim instruments As List(Of clsInstr) = Globals.oInstData.Collection.ToList()
        Dim selected As clsInstr = SelectedInstrument
        instruments.Sort(New SortInstrumentsAlphabeticalOrder)
        ' The new list may clear the combo's selection, and with it SelectedInstrument.
        XamCombo_MarketInstr.ItemsSource = instruments
        SelectedInstrument = selected
    End Sub
#End Region

#Region "Send"
    Private Sub btnMarket_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim side As BuySell = If(sender Is btnBuy, BuySell.Buy, BuySell.Sell)
        If Not CanSend() OrElse Not Globals.oNewOrdsData.ConfirmMarketOrder(SelectedInstrument, Quantity, side, Me.Name) Then Exit Sub
        Send(side, OrdType.Market, If(side = BuySell.Buy, SelectedInstrument.Ask, SelectedInstrument.Bid), 0, OrdValidity.GTC, False)
    End Sub

    ''' <summary>
    ''' An OCO order sends its upper price first and its lower one second, as clsNewOrd checks them.
    ''' </summary>
    Private Sub btnPending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not CanSend() Then Exit Sub
        Dim price1 As Double = If(PendingType = OrdType.Stop_, StopPrice, LimitPrice)
        Dim price2 As Double = 0
        If PendingType = OrdType.OCO Then
            price1 = Math.Max(LimitPrice, StopPrice)
            price2 = Math.Min(LimitPrice, StopPrice)
        End If
        Send(If(sender Is btnPendingBuy, BuySell.Buy, BuySell.Sell), PendingType, price1, price2, Validity, False)
    End Sub

    ''' <summary>
    ''' A timed market order carries the price shown now.
    ''' </summary>
    Private Sub btnTimed_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not CanSend() Then Exit Sub
        Dim side As BuySell = If(sender Is btnTimedBuy, BuySell.Buy, BuySell.Sell)
        Dim price As Double = TimedPrice
        If TimedType = OrdType.Market Then price = If(side = BuySell.Buy, SelectedInstrument.Ask, SelectedInstrument.Bid)
        Send(side, TimedType, price, 0, OrdValidity.GTC, True)
    End Sub

    ''' <summary>
    ''' A master account's preview of how the quantity shown is split among its active scheme's clients.
    ''' </summary>
    Private Sub btnMADistrib_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not CanSend() Then Exit Sub
        Dim distribWindow As New frmMA_DistribOrder(Quantity, SelectedInstrument)
        distribWindow.Show()
    End Sub

    Private Function CanSend() As Boolean
        If SelectedInstrument Is Nothing Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.UnknownInstrument, My.Resources.NewOrder, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            Return False
        End If
        If Quantity <= 0 Then
            DeltaFormsManager.ShowDialogWindow(If(Globals.Company.SpreadBetting, My.Resources.WrongStake, My.Resources.WrongCount), My.Resources.NewOrder, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A market order is click-and-deal: it carries the price the user clicked.
    ''' </summary>
    Private Sub Send(ByVal side As BuySell, ByVal type As OrdType, ByVal price1 As Double, ByVal price2 As Double, ByVal validity As OrdValidity, ByVal isTimed As Boolean)
        LastNewOrder = Globals.oNewOrdsData.CreateNewOrder(SelectedInstrument.lngInstrID, SelectedInstrument.DispCode, side, Quantity, price1, price2,
                                                           type, validity, type = OrdType.Market, 0, 0, isTimed, ExecutionDate, False, 0, False, False)
    End Sub
#End Region

    Public Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
