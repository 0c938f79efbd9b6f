' Shows the conditional orders built on one root order as a tree, and routes the user's actions on
' them to a single clsConditionalOrdersModel: add, copy and paste, mark a route, remove, cancel
' and save. The window can also switch to a new-order panel or to lists of base or pending orders
' to attach to, choosing the visible panel through the ViewMode property. The loading entry points
' start a load on the model and then show the tree if any conditional orders came back, or the
' new-order panel if none did. A base order sent from the new-order panel is watched until it is
' Confirmed, and the tree is then loaded from it. Closing with unsaved changes asks the user
' first, and the model is destroyed after the window has closed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports TorbeRix.NET.Controls
Imports TorbeRix.NET.Converters
Imports Infragistics.Windows
Imports Infragistics.Controls.Maps
Imports System.Windows.Threading

Partial Public Class frmConditionalOrders
    Inherits MyWindowClass

    ''' <summary>
    ''' Created by InitializeConditionalOrdersModel in the constructor; the handlers below use it
    ''' without checking for Nothing.
    ''' </summary>
    Private _conditionalOrdersModel As clsConditionalOrdersModel
    Public Property ConditionalOrdersModel() As clsConditionalOrdersModel
        Get
            Return Me._conditionalOrdersModel
        End Get
        Set(ByVal value As clsConditionalOrdersModel)
            Me._conditionalOrdersModel = value
        End Set
    End Property

    Private _viewMode As ConditionalOrdersFormViewMode
    ''' <summary>
    ''' Raising PropertyChanged lets the bindings re-evaluate, so the org chart bound in the
    ''' constructor is visible only while this equals OrdersTree.
    ''' </summary>
    Public Property ViewMode As ConditionalOrdersFormViewMode
        Get
            Return Me._viewMode
        End Get
        Set(value As ConditionalOrdersFormViewMode)
            Me._viewMode = value
            OnPropertyChanged("ViewMode")
        End Set
    End Property

    ''' <summary>
    ''' Set to True when the new-order panel reports a new last order, and cleared on confirmation
    ''' or by ShowOrdersTree; while it is False, status events only unsubscribe.
    ''' </summary>
    Private waitingForConfirmation As Boolean
    ''' <summary>
    ''' OrderID of the order whose route is currently marked, or 0 when none is, so that a second
    ''' click on the same order's button turns marking off.
    ''' </summary>
    Private lastOrderIDMarked As Long

    Private LastAttachRootOrder As Long = 0
    ''' <summary>
    ''' Made on first use by ShowNewOrder and kept for the window's lifetime.
    ''' </summary>
    Private newOrderPanel As NewOrder

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' ShowWhenEqualConverter compares ViewMode with the OrdersTree parameter; Source is the
        ' window itself, so the binding does not depend on the chart's DataContext, which is later
        ' set to the model.
        Dim ordersTreeVisibilityBinding As New Binding("ViewMode")
        ordersTreeVisibilityBinding.Source = Me
        ordersTreeVisibilityBinding.ConverterParameter = ConditionalOrdersFormViewMode.OrdersTree
        ordersTreeVisibilityBinding.Converter = New ShowWhenEqualConverter
        Me.XamOrgChart1.SetBinding(VisibilityProperty, ordersTreeVisibilityBinding)
        ' Makes the window named MainWindow the owner; if no such window exists, Owner stays
        ' unset.
        For Each win As System.Windows.Window In Application.Current.Windows
            If win.Name = "MainWindow" Then Owner = win
        Next

        ' The model must exist before the next line reads its OrdersCollection.
        InitializeConditionalOrdersModel()

        ' The attach grid shows the model's OrdersCollection, so LoadAttachToOrders fills it with
        ' no further wiring.
        attachToOrdersGridControl.XamDataGrid_Orders.DataSource = ConditionalOrdersModel.OrdersCollection
    End Sub

    ''' <summary>
    ''' An lngOrdCndID of 0 means the order is not a conditional order, so the tree is loaded from
    ''' it as the base order; otherwise it is loaded through its conditional order ID. The tree is
    ''' shown as soon as the call returns.
    ''' </summary>
    Public Sub Load(ByVal order As clsOrder)
        If order.lngOrdCndID = 0 Then
            ConditionalOrdersModel.LoadFromBaseOrder(order.lngOrdID)
        Else
            ConditionalOrdersModel.LoadFromCondOrder(order.lngOrdCndID)
        End If
        ShowOrdersTree()
    End Sub

    Public Sub Load(ByVal orderId As Long)
        ' The handler removes itself on its first run, so a BackgroundWorker that is raised again
        ' does not run it twice. The lambda can refer to loadCompletedHandler because it only runs
        ' after the variable has been assigned.
        Dim loadCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler =
            Sub(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
                RemoveHandler CType(sender, System.ComponentModel.BackgroundWorker).RunWorkerCompleted, loadCompletedHandler
                ' For example, an order with no conditional orders gives Count = 0, and the
                ' new-order panel opens with its current instrument.
                If ConditionalOrdersModel.ConditionalOrdersCollection.Count > 0 Then
                    ShowOrdersTree()
                Else
                    ShowNewOrder(Nothing)
                End If
            End Sub
        Dim ret As Integer = ConditionalOrdersModel.LoadFromOrder(orderId, loadCompletedHandler)

        ' Any nonzero return opens the new-order panel at once, without waiting for the completion
        ' handler.
        If ret <> 0 Then
            ShowNewOrder(Nothing)
        End If
    End Sub

    Public Sub OpenNewOrder()
        ShowNewOrder(ConditionalOrdersModel.RootInstrument)
    End Sub

    Public Sub OpenNewOrder(ByVal instrument As clsInstr)
        ShowNewOrder(instrument)
    End Sub

    Public Sub AttachToOrders(ByVal pending As Boolean)
        ShowAttachToOrder(pending)
    End Sub

    Public Sub AttachToOrders(ByVal pending As Boolean, ByVal instrument As clsInstr)
        ShowAttachToOrder(pending, instrument)
    End Sub

    ''' <summary>
    ''' Works like Load(orderId), but loads the instrument's last order tree and falls back to a
    ''' new-order panel preselected with that instrument.
    ''' </summary>
    Public Sub LoadLastOrderTree(ByVal instrument As clsInstr)

        Dim loadCompletedHandler As System.ComponentModel.RunWorkerCompletedEventHandler =
            Sub(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
                RemoveHandler CType(sender, System.ComponentModel.BackgroundWorker).RunWorkerCompleted, loadCompletedHandler
                If ConditionalOrdersModel.ConditionalOrdersCollection.Count > 0 Then
                    ShowOrdersTree()
                Else
                    ShowNewOrder(instrument)
                End If
            End Sub
        Dim ret As Integer = ConditionalOrdersModel.LoadLastOrder(instrument, loadCompletedHandler)

        If ret <> 0 Then ShowNewOrder(instrument)

    End Sub

#Region "Обробники подій"

    Private Sub btnAddOrder_Click(sender As Object, e As RoutedEventArgs)

        If TypeOf sender Is Control Then
            Dim senderButton As Control = CType(sender, Control)
            ' The button's Tag holds the parent order the new child is attached under; the child
            ' starts as a Limit order.
            Dim parentOrder As clsConditionalOrder = senderButton.Tag
            OpenNewConditionalOrderOrder(parentOrder, OrdType.Limit)
        End If

    End Sub

    Private Sub btn_Save_Click(sender As Object, e As RoutedEventArgs)
        SaveOrders()
    End Sub

    ''' <summary>
    ''' Cancellation needs CancelTrue, an executed order ID above 0 and Confirmed status. The cancel
    ''' dialog gets the matching order from oOrdrData if there is one; otherwise a clsOrder is built
    ''' from the conditional order's properties and added to oOrdrData.Collection first. Any
    ''' exception is only logged.
    ''' </summary>
    Private Sub btnCancelOrd_MouseDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim targetOrder As clsConditionalOrder = sender.Tag
            If Not targetOrder.CondOrderProp.CancelTrue Then Exit Sub
            If targetOrder.CondOrderProp.OrdIDExe <= 0 Then
                ' For example, OrdIDExe = 0 shows the order ID text, "= 0" and the not-found text.
                DeltaFormsManager.ShowDialogWindow(My.Resources.OrderID & " = " & CStr(targetOrder.CondOrderProp.OrdIDExe) & " " & My.Resources.NotFound, "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                Exit Sub
            End If
            If targetOrder.CondOrderProp.Status <> OrdStatus.Confirmed Then
                DeltaFormsManager.ShowDialogWindow("You can cancel only Confirmed orders!", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                Exit Sub
            End If

            Dim order As clsOrder = oOrdrData.GetOrdItem(targetOrder.CondOrderProp.OrdIDExe)
            If order IsNot Nothing Then
                DeltaFormsManager.OpenCancelOrder(order)
            Else
                ' Only these fields are copied from the conditional order into the stand-alone
                ' order that is passed to the cancel dialog.
                order = New clsOrder
                order.strInstDispCode = targetOrder.CondOrderProp.DispCode
                order.lngOrdID = targetOrder.CondOrderProp.OrdIDExe
                order.OrdStatus = CType(targetOrder.CondOrderProp.Status, OrdStatus)
                order.intOrdType = targetOrder.CondOrderProp.intOrdType
                order.dblOrdPriceReq1 = targetOrder.CondOrderProp.Price1
                order.dblOrdPriceReq2 = targetOrder.CondOrderProp.Price2
                order.dblOrdCount = targetOrder.CondOrderProp.Count
                order.strOrdBuySell = targetOrder.CondOrderProp.strOrdBuySell
                order.dtOrdDate = targetOrder.CondOrderProp.OrdDate

                If oOrdrData IsNot Nothing Then
                    oOrdrData.Collection.Add(order)
                    DeltaFormsManager.OpenCancelOrder(order)
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("Conditional Orders btnCancelOrd_MouseDown: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Yes lets the window close and discards unsaved changes; any other answer cancels the close.
    ''' Nothing is saved here.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If ConditionalOrdersModel IsNot Nothing AndAlso Not ConditionalOrdersModel.IsAllSaved Then

            Dim responce As DeltaDialogResult = DeltaFormsManager.ShowDialogWindow(My.Resources.UnsavedCondOrders, My.Resources.Warning, DeltaDialogTypeEnum.YesNo, False, Me.Name, MessageTypeEnum.Info)
            If responce = DeltaDialogResult.Yes Then

            Else

                e.Cancel = True

            End If

        End If
    End Sub

    Private Sub ConditionalOrderWindow_Closed(sender As Object, e As EventArgs)
        If ConditionalOrdersModel IsNot Nothing Then
            ' Runs after closing, so the model is released only once the window has really gone.
            ConditionalOrdersModel.Destroy()
        End If
    End Sub

    ''' <summary>
    ''' Only the first Confirmed status received while waiting turns the new order into the tree's
    ''' base. Any event that arrives while not waiting just unsubscribes.
    ''' </summary>
    Private Sub newOrderStatusChanged(newOrder As clsNewOrd, status As OrdStatus)
        If waitingForConfirmation Then
            If status = OrdStatus.Confirmed Then
                waitingForConfirmation = False
                ' BeginInvoke queues the load and the view switch on the application dispatcher,
                ' so the model and ViewMode are changed on that thread whichever thread raised the
                ' event.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                                                                  ConditionalOrdersModel.LoadFromBaseOrder(newOrder.lngOrdID)
                                                                                                                  ShowOrdersTree()
                                                                                                              End Sub))
                ' Unsubscribing here stops later status changes of the same order from reloading
                ' the tree.
                RemoveHandler newOrder.OrderStatusChangedEvent, AddressOf Me.newOrderStatusChanged
            End If
        Else
            RemoveHandler newOrder.OrderStatusChangedEvent, AddressOf Me.newOrderStatusChanged
        End If
    End Sub

    ''' <summary>
    ''' Moves the status subscription from the previous last order to the new one, so only the
    ''' latest sent order is watched; waiting is turned on even when newOrder is Nothing.
    ''' </summary>
    Private Sub newOrder_LastNewOrderChanged(ByVal oldOrder As clsNewOrd, ByVal newOrder As clsNewOrd)

        If oldOrder IsNot Nothing Then
            RemoveHandler oldOrder.OrderStatusChangedEvent, AddressOf Me.newOrderStatusChanged
        End If

        waitingForConfirmation = True

        If newOrder IsNot Nothing Then
            AddHandler newOrder.OrderStatusChangedEvent, AddressOf Me.newOrderStatusChanged
        End If

    End Sub

    Private Sub PasteBorder_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If TypeOf sender Is Border Then
            Dim senderBorder = CType(sender, Border)
            Dim targetOrder As clsConditionalOrder = senderBorder.Tag
            ' The border's Tag is the paste target; totals are recalculated before the tree is
            ' saved.
            ConditionalOrdersModel.PasteToOrder(targetOrder)
            ConditionalOrdersModel.MakeCalculations()
            SaveOrders()
        End If
    End Sub

    Private Sub PasteButton_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is Control Then
            Dim senderButton As Control = CType(sender, Control)
            Dim targetOrder As clsConditionalOrder = senderButton.Tag
            ' Unlike PasteBorder_MouseDown, this saves straight after pasting, with no
            ' MakeCalculations call.
            ConditionalOrdersModel.PasteToOrder(targetOrder)
            SaveOrders()
        End If
    End Sub

    Private Sub btnEndCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnEndCopy.Click
        ConditionalOrdersModel.StopCopy()
    End Sub

    Private Sub btnEndCopy_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ConditionalOrdersModel.StopCopy()
    End Sub

    Private Sub XamOrgChart1_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Escape leaves both copy and route-marking mode, and clearing lastOrderIDMarked lets the
        ' next route click start marking on any order.
        If e.Key = System.Windows.Input.Key.Escape Then
            ConditionalOrdersModel.StopCopy()
            ConditionalOrdersModel.StopMarkRoute()
            lastOrderIDMarked = 0
        End If
    End Sub

    Private Sub PLRouteMarkButton_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If TypeOf sender Is Image Then
            Dim senderImage = CType(sender, Image)
            Dim targetOrder As clsConditionalOrder = senderImage.Tag
            ' Toggle trace: clicking order 5 starts marking and stores 5; clicking 5 again while
            ' route mode is active stops it and resets to 0; clicking 7 while 5 is marked restarts
            ' marking on 7.
            If ConditionalOrdersModel.RouteModeActive = False Or lastOrderIDMarked <> targetOrder.CondOrderProp.OrderID Then
                ConditionalOrdersModel.StartMarkRoute(targetOrder)
                lastOrderIDMarked = targetOrder.CondOrderProp.OrderID
            Else
                ConditionalOrdersModel.StopMarkRoute()
                lastOrderIDMarked = 0
            End If
        End If
    End Sub

    Private Sub MarkButton_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is Control Then
            Dim senderButton As Control = CType(sender, Control)
            Dim targetOrder As clsConditionalOrder = senderButton.Tag
            ' Starts copy mode with this order as the source, which PasteToOrder later uses.
            ConditionalOrdersModel.StartCopy(targetOrder)
        End If
    End Sub

    Private Sub RemoveButton_Click(sender As Object, e As RoutedEventArgs)

        Try
            If DeltaFormsManager.ShowDialogWindow(My.Resources.RemoveCondOrder, My.Resources.Warning, DeltaDialogTypeEnum.YesNo, False, Me.Name, MessageTypeEnum.Info) = DeltaDialogResult.Yes Then


                If Not sender Is Nothing AndAlso TypeOf sender Is Button Then
                    Dim targetOrder As clsConditionalOrder = TryCast(DirectCast(sender, Button).Tag, clsConditionalOrder)

                    If targetOrder IsNot Nothing Then
                        ' An OrderID of 0 means the order was never saved, so it is only deleted
                        ' locally and the IsAllSaved change is raised by hand; a saved order is
                        ' removed through the model. Either way the chart is refitted to the
                        ' smaller tree.
                        If targetOrder.CondOrderProp.OrderID = 0 Then
                            targetOrder.DeleteMe()
                            ConditionalOrdersModel.ForceIsAllSavedPropertyChanged()
                            XamOrgChart1.ScaleToFit()
                        Else
                            ConditionalOrdersModel.RemoveCondOrd(targetOrder)
                            XamOrgChart1.ScaleToFit()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("Conditional Orders Remove error : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Both attach buttons use the tree's root instrument, so the offered base or pending orders
    ''' match it.
    ''' </summary>
    Private Sub btnAttachToBaseOrder_Click(sender As Object, e As RoutedEventArgs)
        ShowAttachToOrder(False, ConditionalOrdersModel.RootInstrument)
    End Sub

    Private Sub btnAttachToPendingOrder_Click(sender As Object, e As RoutedEventArgs)
        ShowAttachToOrder(True, ConditionalOrdersModel.RootInstrument)
    End Sub

    Private Sub btnNewOrder_Click(sender As Object, e As RoutedEventArgs)
        OpenNewOrder()
    End Sub

    Private Sub btnOrdersTree_Click(sender As Object, e As RoutedEventArgs)

        ' With no conditional orders the view is not changed; ViewMode is only re-notified so the
        ' bindings refresh.
        If ConditionalOrdersModel.ConditionalOrdersCollection.Count = 0 Then
            OnPropertyChanged("ViewMode")
            Return
        End If

        Dim targetOrder = ConditionalOrdersModel.ConditionalOrdersCollection(0)
        ' The root instrument is taken from the first conditional order before the tree is shown.
        ConditionalOrdersModel.RootInstrument = targetOrder.CondOrderProp.Instrument
        ShowOrdersTree()

    End Sub

    Private Sub closeNewOrder_Click(sender As Object, e As RoutedEventArgs)
        ShowOrdersTree()
    End Sub

    Private Sub imgAllInstruments_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        DeltaFormsManager.OpenConditionalOrders()
    End Sub

    Private Sub InitializeConditionalOrdersModel()
        ConditionalOrdersModel = New clsConditionalOrdersModel
        ' OrdersLoaded is the point where the chart gets its DataContext and its zoom.
        AddHandler ConditionalOrdersModel.OrdersLoaded, AddressOf ConditionalOrdersModel_OrdersLoaded
    End Sub

    Private Sub OpenNewConditionalOrderOrder(ByVal parentOrder As clsConditionalOrder, ByVal orderType As OrdType)

        ' The limit is checked before the dialog opens; a Nothing parent then does nothing.
        If MaxOrdersCountExceed() Then Return

        If parentOrder IsNot Nothing Then

            ' No child can be added below a branch that contains a cancelled order.
            If parentOrder.HaveCanceledParent Then
                DeltaFormsManager.ShowDialogWindow("You cannot add a new Conditional order as one or more of the orders above have been cancelled.", My.Resources.Warning, DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
                Exit Sub
            End If

            Dim newOrderWindow As frmNewConditionalOrder = New frmNewConditionalOrder(orderType, parentOrder, Nothing)
            newOrderWindow.Owner = Me
            ' The dialog is modal; SaveOrders afterwards returns at once if the dialog left
            ' everything saved.
            newOrderWindow.ShowDialog()
            SaveOrders()

            XamOrgChart1.ScaleToFit()
        End If

    End Sub

    Private Sub ShowOrdersTree()
        ' Clearing the flag means a pending new order's later Confirmed no longer reloads the
        ' tree; its handler unsubscribes on the next status event.
        waitingForConfirmation = False
        ViewMode = ConditionalOrdersFormViewMode.OrdersTree
    End Sub

    ''' <summary>
    ''' Shows the new order panel (made on first use) for the instrument, or for the one it already
    ''' has when instrument is Nothing. Its sent order becomes the base of the tree once confirmed
    ''' (newOrder_LastNewOrderChanged).
    ''' </summary>
    Private Sub ShowNewOrder(ByVal instrument As clsInstr)
        If newOrderPanel Is Nothing Then
            newOrderPanel = New NewOrder
            ' The handler is attached only when the panel is created, so repeated calls do not
            ' stack subscriptions.
            AddHandler newOrderPanel.LastNewOrderChanged, AddressOf newOrder_LastNewOrderChanged
            newOrderContainer.Children.Add(newOrderPanel)
        End If
        If instrument IsNot Nothing Then newOrderPanel.SelectedInstrument = instrument
        ViewMode = ConditionalOrdersFormViewMode.NewOrder
    End Sub

    ''' <summary>
    ''' Both overloads fill OrdersCollection through the model and pick the pending or base list
    ''' view from the same flag; this one passes no instrument.
    ''' </summary>
    Private Sub ShowAttachToOrder(ByVal pendingOrders As Boolean)
        ConditionalOrdersModel.LoadAttachToOrders(pendingOrders)
        If pendingOrders Then ViewMode = ConditionalOrdersFormViewMode.PendingOrders Else ViewMode = ConditionalOrdersFormViewMode.BaseOrders
    End Sub

    Private Sub ShowAttachToOrder(ByVal pendingOrders As Boolean, ByVal instrument As clsInstr)
        ConditionalOrdersModel.LoadAttachToOrders(pendingOrders, instrument)
        If pendingOrders Then ViewMode = ConditionalOrdersFormViewMode.PendingOrders Else ViewMode = ConditionalOrdersFormViewMode.BaseOrders
    End Sub

    Private Function MaxOrdersCountExceed() As Boolean
        ' The limit is inclusive: with MaxCndOrdRestrict = 10 and 10 orders already there, adding
        ' is blocked and the message shows 10.
        If ConditionalOrdersModel.CondOrdersCount >= Globals.oClnPrms.MaxCndOrdRestrict Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.MaxCondOrders & " " & Globals.oClnPrms.MaxCndOrdRestrict.ToString(), My.Resources.Warning, DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
            Return True
        End If
        Return False
    End Function

    Private Sub SaveOrders()
        ' Returns early when nothing has changed, so callers can call this after every edit.
        If ConditionalOrdersModel.IsAllSaved Then Exit Sub

        Dim ret As Integer = ConditionalOrdersModel.SaveOrders()
        ' Return code 2 means the conditional order limit was reached, 0 means success, and any
        ' other value shows the generic error.
        If ret = 2 Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.MaxCondOrders & " " & Globals.oClnPrms.MaxCndOrdRestrict.ToString(), My.Resources.Warning, DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
        ElseIf ret <> 0 Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.UnexpectedError, My.Resources.Warning, DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Info)
        End If
    End Sub

#End Region

    Private Sub XamOrgChart1_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles XamOrgChart1.MouseLeftButtonDown
    End Sub

    Private Sub ConditionalOrdersModel_OrdersLoaded()
        Try
            ' A DataContext of Nothing or one inherited from the window is replaced by the model;
            ' any other context that has been set is kept.
            If Me.XamOrgChart1.DataContext Is Nothing Or TypeOf Me.XamOrgChart1.DataContext Is frmConditionalOrders Then
                Me.XamOrgChart1.DataContext = Me.ConditionalOrdersModel
            End If

            XamOrgChart1.ScaleToFit()

            ' After the fit, zoom is cut by three times the menu bar's share of the grid height.
            ' For example, height 600 and bar 60 give k = 0.1, so zoom 100 gives m = 10 and ends
            ' at 70. A height of 0 skips this to avoid dividing by zero.
            Dim w = mainGrid.ActualHeight
            If w <> 0 Then
                Dim k = topMenuBar.ActualHeight / w
                Dim m = k * XamOrgChart1.ZoomLevel
                XamOrgChart1.ZoomLevel -= 3 * m
            End If

        Catch ex As Exception
            WriteToErrorLog("frmConditionalOrders.ConditionalOrdersModel_OrdersLoaded fails: " & ex.Message)
        End Try
    End Sub


End Class
