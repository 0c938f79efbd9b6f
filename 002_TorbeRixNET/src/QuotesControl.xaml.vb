Imports System.ComponentModel
Imports Infragistics.Windows.DataPresenter

''' <summary>
''' One quotes tab: the instruments of tab QuotesTabNumber (bit QuotesTabNumber of their tab mask,
''' in their tab order) as a grid, or as tiles when its QuotesControlSettings says IsInTileView.
''' A price clicked in a row or a tile sends a market order; InstrumentsButton adds instruments to
''' the tab, and an instrument dragged out of the list is handed to InstrArranegementManager.
''' </summary>
Public Class QuotesControl
    Inherits UserControl

    ''' <summary>
    ''' Raised when an order has been sent from this list.
    ''' </summary>
    Public Event NewOrderSent()

    Private _quotesTabNumber As Integer
    Private _lastExecutingOrder As clsNewOrd
    Private instrumentsView As ListCollectionView

    Public Sub New()
        InitializeComponent()
        If DesignerProperties.GetIsInDesignMode(Me) OrElse Globals.oInstData Is Nothing Then Return

        instrumentsView = New ListCollectionView(Globals.oInstData.Collection)
        instrumentsView.Filter = Function(item) (CType(item, clsInstr).CwTabIndxs And (1 << QuotesTabNumber)) <> 0
        instrumentsView.CustomSort = Comparer(Of Object).Create(Function(x, y) CType(x, clsInstr).PositionInTab(QuotesTabNumber).CompareTo(CType(y, clsInstr).PositionInTab(QuotesTabNumber)))
        XamDataGrid1.DataSource = instrumentsView

        AddHandler Globals.DeltaEvents.RefreshQuotesLCV, Sub() Dispatcher.BeginInvoke(New Action(AddressOf RefreshInstruments))
        AddHandler InstrumentsButton.Click, Sub() DeltaFormsManager.OpenAddInstruments(QuotesTabNumber)
        ShowTab()
    End Sub

    ''' <summary>
    ''' The quotes tab (0 to 3) shown, as set by the pane that hosts this list.
    ''' </summary>
    Public Property QuotesTabNumber As Integer
        Get
            Return _quotesTabNumber
        End Get
        Set(ByVal value As Integer)
            _quotesTabNumber = value
            ShowTab()
        End Set
    End Property

    ''' <summary>
    ''' The last order sent from this list; brd_OrderStatus shows its status.
    ''' </summary>
    Public Property LastExecutingOrder As clsNewOrd
        Get
            Return _lastExecutingOrder
        End Get
        Set(ByVal value As clsNewOrd)
            _lastExecutingOrder = value
            brd_OrderStatus.DataContext = value
        End Set
    End Property

    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return XamDataGrid1.SaveCustomizations()
        End Get
    End Property

    Public Sub SetGridLayout(ByVal layout As String)
        Try
            If Not String.IsNullOrEmpty(layout) Then XamDataGrid1.LoadCustomizations(layout)
        Catch ex As Exception
            WriteToErrorLog("QuotesControl.SetGridLayout: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The tile the first-steps tutorial points at; Nothing when no tile is shown.
    ''' </summary>
    Public Function GetTutorialTile() As Infragistics.Controls.Layouts.XamTile
        If XamTileManager1.Items.Count = 0 Then Return Nothing
        Return TryCast(XamTileManager1.Items(0), Infragistics.Controls.Layouts.XamTile)
    End Function

    ''' <summary>
    ''' Shows the grid or the tiles as the tab's settings say, and the tab's instruments.
    ''' </summary>
    Private Sub ShowTab()
        If Globals.UserSettings IsNot Nothing AndAlso QuotesTabNumber < Globals.UserSettings.QuotesControlSettingsArray.Length Then
            Dim settings As DeltaUserSettings.clsQuotesControlSettings = Globals.UserSettings.QuotesControlSettingsArray(QuotesTabNumber)
            XamTileManager1.SetBinding(VisibilityProperty, New Binding("IsInTileView") With {.Source = settings, .Converter = New BooleanToVisibilityConverter})
            XamDataGrid1.SetBinding(VisibilityProperty, New Binding("IsInTileView") With {.Source = settings, .Converter = New Controls.InverseBooleanToVisibilityConverter})
        End If
        RefreshInstruments()
    End Sub

    ''' <summary>
    ''' Filters and orders the instruments again (tab masks or positions changed) and rebuilds the
    ''' tiles: one WatchQuotes per instrument under its display code.
    ''' </summary>
    Private Sub RefreshInstruments()
        If instrumentsView Is Nothing Then Exit Sub
        instrumentsView.Refresh()
        XamTileManager1.Items.Clear()
        For Each instr As clsInstr In instrumentsView
            Dim quotes As New WatchQuotes With {.Instrument = instr}
            AddHandler quotes.NewOrderSent, AddressOf OrderSent
            Dim header As New TextBlock With {.Text = instr.DispCode}
            DockPanel.SetDock(header, Dock.Top)
            Dim tileContent As New DockPanel
            tileContent.Children.Add(header)
            tileContent.Children.Add(quotes)
            XamTileManager1.Items.Add(New Infragistics.Windows.Controls.XamTile With {.Content = tileContent})
        Next
    End Sub

    Private Sub OrderSent(ByVal order As clsNewOrd)
        LastExecutingOrder = order
        RaiseEvent NewOrderSent()
    End Sub

#Region "Grid"
    Private Sub btnGridSell_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SendMarketOrder(TryCast(DirectCast(sender, FrameworkElement).Tag, clsInstr), BuySell.Sell)
    End Sub

    Private Sub btnGridBuy_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SendMarketOrder(TryCast(DirectCast(sender, FrameworkElement).Tag, clsInstr), BuySell.Buy)
    End Sub

    ''' <summary>
    ''' One lot (or unit) at the price shown, as a quote tile's price button does it.
    ''' </summary>
    Private Sub SendMarketOrder(ByVal instr As clsInstr, ByVal side As BuySell)
        If instr Is Nothing Then Exit Sub
        If Not instr.IsMrktOpen Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
            Exit Sub
        End If
        If Not Globals.oNewOrdsData.ConfirmMarketOrder(instr, 1, side, Me.Name) Then Exit Sub
        Dim order As clsNewOrd = Globals.oNewOrdsData.CreateNewOrder(instr.lngInstrID, instr.DispCode, side, 1, If(side = BuySell.Buy, instr.Ask, instr.Bid), 0,
                                                                     OrdType.Market, OrdValidity.GTC, True, 0, 0, False, DateTime.MinValue, True, 0, False, False)
        If order IsNot Nothing Then OrderSent(order)
    End Sub

    Private Function ActiveInstrument() As clsInstr
        Dim record As DataRecord = TryCast(XamDataGrid1.ActiveRecord, DataRecord)
        If record Is Nothing Then Return Nothing
        Return TryCast(record.DataItem, clsInstr)
    End Function

    Private Sub menuItem_NewOrder_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenNewOrder(ActiveInstrument(), 1)
    End Sub

    Private Sub menuItem_Level2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim instr As clsInstr = ActiveInstrument()
        If instr IsNot Nothing AndAlso Globals.oLevel2Data IsNot Nothing Then Globals.oLevel2Data.Subscribe(instr)
    End Sub
#End Region

#Region "Drag"
    ''' <summary>
    ''' While the left button is held over a tile or a row, its instrument is the one dragged; a
    ''' chart or the new order window takes it when the button is released over them.
    ''' </summary>
    Private Sub QuotesControl_PreviewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.PreviewMouseMove
        If e.LeftButton <> MouseButtonState.Pressed OrElse Globals.InstrArranegementManager Is Nothing Then Exit Sub
        Dim source As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        Dim quotes As WatchQuotes = TryCast(Infragistics.Windows.Utilities.GetAncestorFromType(source, GetType(WatchQuotes), True), WatchQuotes)
        Dim instr As clsInstr = If(quotes IsNot Nothing, quotes.Instrument, Nothing)
        If instr Is Nothing AndAlso TypeOf e.OriginalSource Is FrameworkElement Then
            Dim record As DataRecord = TryCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, DataRecord)
            If record IsNot Nothing Then instr = TryCast(record.DataItem, clsInstr)
        End If
        If instr IsNot Nothing Then Globals.InstrArranegementManager.DraggedInstrument = instr
    End Sub

    ''' <summary>
    ''' Released over the list itself: nothing was dragged out.
    ''' </summary>
    Private Sub QuotesControl_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
        If Globals.InstrArranegementManager IsNot Nothing Then Globals.InstrArranegementManager.ClearCurrentDrag()
    End Sub
#End Region
End Class
