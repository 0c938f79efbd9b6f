' Hosts an Infragistics XamDataGrid that shows orders from the shared oOrdrData collection through
' a ListCollectionView. It persists the grid's column layout to a per-user XML file, and it can
' restore the layout the XAML defines. The constructor fixes the order of setup: it captures the
' default layout, then applies the saved layout, then binds the data and asks for an update.
' Shared class handlers catch clicks on every DataRecordPresenter in the application. They walk up
' the visual tree to reach the owning instance, so a double-click on an order opens its
' conditional orders.
Imports System.Windows
Imports System.Windows.Controls

Imports Infragistics.Windows.Persistence
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events

Imports System.Windows.Data
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Windows.Input

Partial Public Class AttachToOrdersGrid
        Inherits UserControl
        Implements INotifyPropertyChanged

    ''' <summary>
    ''' Gives Nothing when oOrdrData is not set, so callers must check before using the collection.
    ''' </summary>
    Public ReadOnly Property OrdersCollection As System.Collections.ObjectModel.ObservableCollection(Of clsOrder)
        Get
            If Not oOrdrData Is Nothing Then
                Return oOrdrData.Collection
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Serializes the grid's current customizations again on every read; it is not a cached value.
    ''' </summary>
    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return Me.XamDataGrid_Orders.SaveCustomizations()
        End Get
    End Property

    ''' <summary>
    ''' Shared by every instance, so a right-click in any grid clears the selection left by the
    ''' previous right-click, even one in another grid.
    ''' </summary>
    Shared selectedDRP As DataRecordPresenter
    Dim ordersLCV As ListCollectionView
    Dim instrumentLCV As ListCollectionView

    Dim _DateFrom As DateTime
    Dim _DateTo As DateTime
    Dim _OrderType As Integer
    Dim _OrderStatus As String
    Dim _selectedInstrument As clsInstr
    Dim _filters As Boolean
    Dim _dayOrders As Boolean
    Dim _pendingOrders As Boolean
    Dim _baseOrders As Boolean
    Dim _loading As Boolean
    ''' <summary>
    ''' Raises PropertyChanged on every assignment, including one that sets the same value again.
    ''' </summary>
    Public Property Loading As Boolean
        Get
            Return _loading
        End Get
        Set(ByVal value As Boolean)
            _loading = value
            OnPropertyChanged("Loading")
        End Set
    End Property

    ''' <summary>
    ''' Holds the layout the XAML defines; LoadDefaultGridsLayout reapplies it when asked.
    ''' </summary>
    Dim gridDefaultCustomization As String = String.Empty

    Public Sub New()

        MyBase.New()

        Me.InitializeComponent()

        ' In the designer, the code returns here so that no data source, file or event is touched.
        If DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If

        ' Only one of dblOrdCount and ordStake stays visible, chosen by Company.SpreadBetting.
        If Company.SpreadBetting Then
            Dim field = Me.FieldLayout_OrdersGrid.Fields("dblOrdCount")
            If field IsNot Nothing Then
                field.Visibility = Windows.Visibility.Collapsed
            End If
        Else 'cfd
            Dim field = Me.FieldLayout_OrdersGrid.Fields("ordStake")
            If field IsNot Nothing Then
                field.Visibility = Windows.Visibility.Collapsed
            End If
        End If

        AddHandler oOrdrData.OrdersLoaded, Sub()
                                               Dim refresh = Sub()
                                                             End Sub
                                               ' ApplicationIdle priority makes the delegate run
                                               ' only after pending input and rendering work on the
                                               ' UI thread is done.
                                               Application.Current.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ApplicationIdle, refresh)
                                           End Sub
        AddHandler XamDataGrid_Orders.InitializeRecord, AddressOf XamDataGrid_Orders_InitializeRecord
        AddHandler DeltaEvents.LoadDefaultGridsLayout, AddressOf DeltaEvents_LoadDefaultGridsLayout
        AddHandler DeltaEvents.SaveGridCustomization, AddressOf DeltaEvents_SaveGridCustomization

        ' This must run before the saved file is loaded; otherwise the user's layout would be
        ' stored as the default.
        gridDefaultCustomization = XamDataGrid_Orders.SaveCustomizations

        ' Reads the same file that DeltaEvents_SaveGridCustomization writes. If the file cannot be
        ' loaded, it is deleted so the next start falls back to the default layout.
        Dim path As String = UserSettingsPath & "\OrdersGrid.xml"
        If IO.File.Exists(path) Then
            Try
                Using ms As New System.IO.StreamReader(path)
                    ' The file text passes through clsLayoutsHolder.SetGridLayoutVersionFormat
                    ' before the grid parses it.
                    XamDataGrid_Orders.LoadCustomizations(clsLayoutsHolder.SetGridLayoutVersionFormat(ms.ReadToEnd()))
                    ms.Close()
                End Using
            Catch ex As Exception
                WriteToErrorLog("Error while loading PositionsGrid Layout : " & ex.Message)
                Try
                    IO.File.Delete(path)
                    WriteToErrorLog("User settings file deleted: " & path)
                Catch ex2 As Exception

                End Try
            End Try
        End If

        ' Class handlers fire for every DataRecordPresenter in the application, so they are
        ' registered once. A right-click selects the record in any grid; a double-click is
        ' passed to the control that contains the record.
        If Not _classHandlersRegistered Then
            _classHandlersRegistered = True
            Windows.EventManager.RegisterClassHandler(GetType(DataRecordPresenter), _
                UIElement.PreviewMouseRightButtonDownEvent, New MouseButtonEventHandler(AddressOf Presenter_PreviewMouseRightButtonDown))
            Windows.EventManager.RegisterClassHandler(GetType(DataRecordPresenter), _
                Control.MouseDoubleClickEvent, New MouseButtonEventHandler(AddressOf Class_MouseDoubleClick))
        End If


        'Orders Grid
        ordersLCV = New ListCollectionView(oOrdrData.Collection)
        ' The grid binds to the view rather than to the collection itself. Changes to the
        ' observable collection that UpdateOrders makes therefore reach the grid through the view.
        XamDataGrid_Orders.DataSource = ordersLCV
        RefreshOrdersGrid()

        DayOrdersDate = Date.Today

    End Sub

    Private Sub RefreshOrdersGrid()
        oOrdrData.UpdateOrders()
    End Sub

    ''' <summary>
    ''' An empty or null layout leaves the grid unchanged. A layout that fails to parse is logged,
    ''' and no exception reaches the caller.
    ''' </summary>
    Public Sub SetGridLayout(ByVal layout As String)
        Try
            If Not String.IsNullOrEmpty(layout) Then
                Me.XamDataGrid_Orders.LoadCustomizations(layout)
            End If
        Catch ex As Exception
            WriteToErrorLog("OrdersGrid.SetGridLayout: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' If the storyboard resource cannot be found, Blink does nothing.
    ''' </summary>
    Public Sub Blink()
        Dim animationStoryboard As Storyboard = TryCast(TryFindResource("StoryboardBorderBlinking"), Storyboard)
        If animationStoryboard IsNot Nothing Then
            animationStoryboard.Begin(Me)
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRefresh.Click
        RefreshOrdersGrid()
    End Sub

    Private Sub HelpExecuted(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim windowHelp As Help
        ' The control's Name must match a Help member; its integer value becomes FORMID. Otherwise
        ' the fixed form ID in the else branch is used.
        If [Enum].TryParse(Me.Name, windowHelp) Then
            Process.Start(redirectASP & "ID=" & 6 & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & CInt(windowHelp))
        Else
            Process.Start(redirectASP & "ID=" & 6 & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & 10)
        End If
    End Sub

    Private Sub XamDataGrid_Orders_FieldChooserOpening(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldChooserOpeningEventArgs)
        Try
            ' Places the chooser at the mouse position, converted to screen coordinates, and then
            ' pulls it back on screen. For example, with Screen.Height 1080, a window height of
            ' 400 and Top 900, 900 + 400 exceeds 1080, so Top becomes 1080 - 400 - 50 = 630.
            Dim p As Point = DirectCast(e.Source, XamDataGrid).PointToScreen(Mouse.GetPosition(Me))
            e.ToolWindow.Top = p.Y
            e.ToolWindow.Left = p.X
            If e.ToolWindow.Top + e.ToolWindow.Height > Screen.Height Then
                e.ToolWindow.Top = Screen.Height - e.ToolWindow.Height - 50
            End If
            If e.ToolWindow.Left + e.ToolWindow.Width > Screen.Width Then
                e.ToolWindow.Left = Screen.Width - e.ToolWindow.Width - 30
            End If

        Catch ex As Exception
            'ignore

        End Try
    End Sub

    'DOUBLE CLICK ON RECORD PRESENTER
    Private Sub DataGrid_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Acts only when the presenter belongs to this control's grid and its record carries a
        ' clsOrder. Double-clicks on grid headers or on other grids fall through without effect.
        Dim drp As DataRecordPresenter = TryCast(sender, DataRecordPresenter)
        If drp IsNot Nothing AndAlso drp.DataPresenter Is Me.XamDataGrid_Orders AndAlso TypeOf DirectCast(drp, FrameworkElement).DataContext Is DataRecord Then
            Dim rec As DataRecord = TryCast(DirectCast(drp, FrameworkElement).DataContext, DataRecord)
            If rec IsNot Nothing AndAlso TypeOf rec.DataItem Is clsOrder Then
                Dim order As clsOrder = TryCast(rec.DataItem, clsOrder)
                If order Is Nothing Then Exit Sub
                DeltaFormsManager.OpenConditionalOrders(order)
            End If
        End If
    End Sub

    Private Sub ButtonLoadTree_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If TypeOf sender Is Control Then
            Dim btn = DirectCast(sender, Control)
            ' The button's Tag must hold the order; any other Tag value is ignored.
            Dim order = TryCast(btn.Tag, clsOrder)
            If order Is Nothing Then Exit Sub

            DeltaFormsManager.OpenConditionalOrders(order)

        End If
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal name As String)
        ' An exception thrown by a listener is swallowed, so a faulty binding cannot break the
        ' setter that raised the event.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub XamDataGrid_Orders_InitializeRecord(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeRecordEventArgs)
        ' Each record is re-placed under the current sort as it is initialized, so new orders
        ' appear in sorted position instead of at the end.
        e.Record.RefreshSortPosition()
    End Sub

    Private Sub DeltaEvents_LoadDefaultGridsLayout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim action = Sub()
                         If gridDefaultCustomization IsNot String.Empty Then
                             XamDataGrid_Orders.LoadCustomizations(gridDefaultCustomization)
                         End If
                     End Sub
        action()
    End Sub

    Private Sub DeltaEvents_SaveGridCustomization(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim action = Sub()
                         Try
                             ' FileMode.Create truncates any existing file, so each save replaces
                             ' the previous layout completely.
                             Using ms As New System.IO.FileStream(UserSettingsPath & "\OrdersGrid.xml", System.IO.FileMode.Create)
                                 XamDataGrid_Orders.SaveCustomizations(ms)
                                 ms.Close()
                             End Using
                         Catch ex As Exception
                             WriteToErrorLog("Error occurred while saving OrdersGrid: " & ex.Message)
                         End Try
                     End Sub
        action()
    End Sub

    Private timer1 As New System.Windows.Forms.Timer
    Private DayOrdersDate As Date

    ''' <summary>
    ''' Shared, so RegisterClassHandler runs only once per process no matter how many grids are
    ''' created.
    ''' </summary>
    Private Shared _classHandlersRegistered As Boolean

    ''' <summary>
    ''' Climbs visual parents from the sender to the nearest enclosing AttachToOrdersGrid. Returns
    ''' Nothing when the sender is not a DependencyObject or lies outside any such control.
    ''' </summary>
    Private Shared Function FindOwner(ByVal sender As Object) As AttachToOrdersGrid
        Dim d As DependencyObject = TryCast(sender, DependencyObject)
        While d IsNot Nothing
            Dim owner As AttachToOrdersGrid = TryCast(d, AttachToOrdersGrid)
            If owner IsNot Nothing Then Return owner
            d = System.Windows.Media.VisualTreeHelper.GetParent(d)
        End While
        Return Nothing
    End Function

    Private Shared Sub Class_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim owner As AttachToOrdersGrid = FindOwner(sender)
        ' Presenters outside an AttachToOrdersGrid find no owner and are ignored.
        If owner IsNot Nothing Then owner.DataGrid_MouseDoubleClick(sender, e)
    End Sub

    Private Shared Sub Presenter_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Deselects the previous presenter first, so only one right-clicked record stays selected.
        ' When the sender is not a DataRecordPresenter, selectedDRP becomes Nothing and nothing is
        ' selected.
        If selectedDRP IsNot Nothing Then selectedDRP.IsSelected = False
        selectedDRP = TryCast(sender, DataRecordPresenter)
        If selectedDRP IsNot Nothing Then
            selectedDRP.IsSelected = True
            selectedDRP.IsActive = True
        End If
    End Sub

End Class
