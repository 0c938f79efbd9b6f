''' <summary>
''' Changes the quantity and price of a level-2 offer or order of the client: the change is sent as
''' a limit order carrying the ID of the one it replaces.
''' </summary>
Public Class frmLevel2ChangeOrder
    Inherits Controls.MyWindowClass

    Private instrument As clsInstr
    Private side As BuySell = BuySell.Buy
    Private stpID As Long
    Private provider As clsLevel2Provider
    Private _quantity As Double
    Private _limitPrice As Double
    Private _lastNewOrder As clsLevel2NewOrder

    Public Sub New(ByVal level2Offer As clsLevel2Offer, ByVal displayCode As String, ByVal instrRound As Integer, ByVal provider As clsLevel2Provider)
        InitializeComponent()
        ID = level2Offer.ID
        Init(oInstData.getInstrByDCode(displayCode), level2Offer.BS, level2Offer.Quantity, Math.Round(level2Offer.Price, instrRound), level2Offer.StpID, provider)
    End Sub

    Public Sub New(ByVal level2Order As clsLevel2Order, ByVal provider As clsLevel2Provider)
        InitializeComponent()
        ID = level2Order.ID
        Init(oInstData.getInstrByInstrID(level2Order.InstID), level2Order.BuySell, level2Order.LeftCount, level2Order.PriceReq1, level2Order.STP, provider)
    End Sub

    ''' <summary>
    ''' Quantities of majors and crosses are shown in lots, as in the level-2 window.
    ''' </summary>
    Private Sub Init(ByVal instr As clsInstr, ByVal bs As String, ByVal units As Double, ByVal price As Double, ByVal stp As Long, ByVal provider As clsLevel2Provider)
        instrument = instr
        If bs IsNot Nothing AndAlso bs.ToUpper = "S" Then side = BuySell.Sell
        stpID = stp
        Me.provider = provider
        Quantity = If(IsInLots(), units / BASE_LOT, units)
        LimitPrice = price
    End Sub

    ''' <summary>
    ''' The ID of the offer or order being changed.
    ''' </summary>
    Public Property ID As Long

    Public Property Quantity As Double
        Get
            Return _quantity
        End Get
        Set(ByVal value As Double)
            _quantity = value
            OnPropertyChanged("Quantity")
        End Set
    End Property

    Public Property LimitPrice As Double
        Get
            Return _limitPrice
        End Get
        Set(ByVal value As Double)
            _limitPrice = value
            OnPropertyChanged("LimitPrice")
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

    Private Function IsInLots() As Boolean
        Return instrument IsNot Nothing AndAlso (instrument.Kind = InstrumentKind.Majors Or instrument.Kind = InstrumentKind.Crosses)
    End Function

    ''' <summary>
    ''' The quantity must suit the provider's step and limits (in units), as in the level-2 window.
    ''' The window closes once the change is sent.
    ''' </summary>
    Private Sub btnChange_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If instrument Is Nothing Then Exit Sub
        Dim units As Double = If(IsInLots(), Quantity * BASE_LOT, Quantity)
        If provider IsNot Nothing AndAlso (units Mod provider.Divisior <> 0 Or units > provider.MaxQuantity Or units < provider.MinQuantity) Then
            Dim lot As Double = If(IsInLots(), BASE_LOT, 1)
            DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.QtyProvider, (provider.MinQuantity / lot).ToString("###,##0"), (provider.MaxQuantity / lot).ToString("###,##0")), "", DeltaDialogTypeEnum.Ok, Nothing, "", MessageTypeEnum.Info)
            Exit Sub
        End If

        LastNewOrder = oLevel2Data.CreateNewOrder(instrument, OrdType.Limit, side, CLng(Quantity), LimitPrice, stpID, ID)
        If LastNewOrder IsNot Nothing AndAlso LastNewOrder.Status <> OrdStatus.NotSent Then Close()
    End Sub
End Class
