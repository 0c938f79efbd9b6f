Imports System.ComponentModel
Imports Infragistics.Windows.DockManager

''' <summary>
''' The shell window that the login opens: the quotes lists, positions, orders and charts in a
''' dock manager, and the main menu. It handles the application events that concern the whole
''' platform and, when it closes, logs the client out.
''' </summary>
Public Class MainWindow
    Inherits Controls.MyWindowClass

    ''' <summary>
    ''' Set by ForceClose, so closing asks nothing and the application goes on (a new login).
    ''' </summary>
    Public Shared isForceClosing As Boolean
    Public Shared flgDontShowCloseMessage As Boolean

    ''' <summary>
    ''' The arrangement of the panes as the window opens, which an empty LoadDockingLayout restores.
    ''' </summary>
    Private defaultLayout As String
    Private isInstrumentsNotLoadedShown As Boolean

    Public Sub New()
        isForceClosing = False
        ' The user's skins, before the panes that use their resources are made.
        If String.IsNullOrEmpty(Globals.UserSettings.ChartSkinName) Then Globals.UserSettings.ChartSkinName = Globals.Company.DefaultChartSkin
        SkinManager.LoadDefaultChartsSkin()
        SkinManager.ApplySkin(If(String.IsNullOrEmpty(Globals.UserSettings.SkinName), Globals.Company.DefaultSkin, Globals.UserSettings.SkinName), False)
        InitializeComponent()

        defaultLayout = XamDockManager1.SaveLayout()
        If Globals.Company.HideLevel2 Then
            ContentPane_L2Orders.Visibility = Visibility.Collapsed
            btnLevel2Orders.Visibility = Visibility.Collapsed
        End If
        If Not Globals.oClnPrms.isMasterAccount Then btnMasterAccount.Visibility = Visibility.Collapsed
        ' A master account's view computes its schemes' totals, which the split preview and close-all read.
        If Globals.oClnPrms.isMasterAccount Then ContentPane_MasterAccount.Content = New MasterAccountClientsView

        Dim instruments As New ListCollectionView(Globals.oInstData.Collection)
        instruments.SortDescriptions.Add(New SortDescription("DispCode", ListSortDirection.Ascending))
        listChartInstruments.ItemsSource = instruments

        ' The owner of the price windows, which keeps them out of the task bar.
        Globals.hiddenWindow = New HiddenToolWindow
        Globals.hiddenWindow.Show()

        AddHandler XamDockManager1.InitializePaneContent, AddressOf XamDockManager1_InitializePaneContent
        AddHandler Globals.DeltaEvents.AddChart, AddressOf AddChart
        AddHandler Globals.DeltaEvents.LoadDockingLayout, AddressOf LoadDockingLayout
        AddHandler Globals.DeltaEvents.ShowLevel2Orders, AddressOf ShowLevel2Orders
        AddHandler Globals.DeltaEvents.InstrumentsNotLoaded, AddressOf InstrumentsNotLoaded
        AddHandler Globals.DeltaEvents.ChatRequestReceived, AddressOf ChatRequestReceived
        AddHandler Globals.DeltaEvents.SignalReceived, AddressOf SignalReceived
    End Sub

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not Globals.UserSettings.MainWindowSettings.Expanded Then Collapse()
        Globals.DeltaEvents.RaiseCloseLoadingForm()
        If Globals.FirstRun Then
            Dispatcher.BeginInvoke(New Action(Sub() ReadyTutorials.FirstSteps()), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        ElseIf Globals.UserSettings.NewFeaturesVersion < ReadyTutorials.NewFeaturesVersion Then
            Dispatcher.BeginInvoke(New Action(Sub() ReadyTutorials.NewFeatures()), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        End If
        ' The new features are shown once a version, and not to a new user.
        Globals.UserSettings.NewFeaturesVersion = ReadyTutorials.NewFeaturesVersion
    End Sub

    ''' <summary>
    ''' Logs the client out: the grids and data classes save and stop, the settings are saved. The
    ''' application ends unless the window was force closed for a new login.
    ''' </summary>
    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler Globals.DeltaEvents.AddChart, AddressOf AddChart
        RemoveHandler Globals.DeltaEvents.LoadDockingLayout, AddressOf LoadDockingLayout
        RemoveHandler Globals.DeltaEvents.ShowLevel2Orders, AddressOf ShowLevel2Orders
        RemoveHandler Globals.DeltaEvents.InstrumentsNotLoaded, AddressOf InstrumentsNotLoaded
        RemoveHandler Globals.DeltaEvents.ChatRequestReceived, AddressOf ChatRequestReceived
        RemoveHandler Globals.DeltaEvents.SignalReceived, AddressOf SignalReceived
        Try
            Globals.DeltaEvents.RaiseSaveGridCustomization()
            Globals.DeltaEvents.RaiseLogOutEvent()
            Globals.UserSettings.SaveUserSettings()
        Catch ex As Exception
            Util1.WriteToErrorLog("MainWindow closing, log out error: " & ex.Message)
        End Try
        For Each chart As ChartWindow In Globals.collCharts.ToList()
            CloseChart(chart)
        Next
        If Globals.hiddenWindow IsNot Nothing Then Globals.hiddenWindow.Close()
        If Not isForceClosing Then Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Shows every pane in its place and the window at the size it had before Collapse.
    ''' </summary>
    Public Sub Expand()
        Globals.UserSettings.MainWindowSettings.Expanded = True
        colCharts.Width = New GridLength(2, GridUnitType.Star)
        rowTrading.Height = New GridLength(1, GridUnitType.Star)
        TabGroup_Charts.Visibility = Visibility.Visible
        TabGroup_Trading.Visibility = Visibility.Visible
        MinWidth = 840
        MinHeight = 400
        MaxWidth = Double.PositiveInfinity
        SetWindowMaxHeight()
        If ExpandedWidth > 0 Then
            Width = ExpandedWidth
            Height = ExpandedHeight
        End If
    End Sub

    ''' <summary>
    ''' Shrinks the window to the quotes lists; Expand restores the size it had.
    ''' </summary>
    Public Sub Collapse()
        If Globals.UserSettings.MainWindowSettings.Expanded OrElse ExpandedWidth = 0 Then
            ExpandedWidth = ActualWidth
            ExpandedHeight = ActualHeight
        End If
        Globals.UserSettings.MainWindowSettings.Expanded = False
        WindowState = WindowState.Normal
        colCharts.Width = New GridLength(0)
        rowTrading.Height = New GridLength(0)
        TabGroup_Charts.Visibility = Visibility.Collapsed
        TabGroup_Trading.Visibility = Visibility.Collapsed
        MinWidth = 250
        MaxWidth = 450
        Width = 350
    End Sub

    ''' <summary>
    ''' Closes the window without the exit question.
    ''' </summary>
    Public Sub ForceClose()
        isForceClosing = True
        Close()
    End Sub

#Region "Charts"

    ''' <summary>
    ''' A chart of the instrument with this feed code, or with isPortfolio the result chart of the
    ''' account, docked in the charts tab group or floating as the settings say.
    ''' </summary>
    Private Sub AddChart(ByVal feedCode As String, ByVal isPortfolio As Boolean)
        Try
            Dim instr As clsInstr = Nothing
            If Not isPortfolio Then
                instr = Globals.oInstData.GetInstrByFCode(feedCode)
                If instr Is Nothing Then Exit Sub
            End If
            Dim chartPane As New ContentPane
            SetChartPane(chartPane, instr, ChartIntervals.min5)
            If Globals.UserSettings.ChartFloating Then
                Dim newSplitPane As New SplitPane()
                XamDockManager.SetFloatingSize(newSplitPane, New Size(550, 350))
                XamDockManager.SetInitialLocation(newSplitPane, InitialPaneLocation.DockableFloating)
                XamDockManager1.Panes.Add(newSplitPane)
                newSplitPane.Panes.Add(chartPane)
            Else
                TabGroup_Charts.Items.Add(chartPane)
            End If
            chartPane.Activate()
        Catch ex As Exception
            Util1.WriteToErrorLog("MainWindow AddChart error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts a new chart of the instrument (Nothing: the account's result chart) into the pane.
    ''' </summary>
    Private Sub SetChartPane(ByVal chartPane As ContentPane, ByVal instr As clsInstr, ByVal interval As ChartIntervals)
        Dim chart As New ChartWindow
        If instr Is Nothing Then
            chart.SetHistoryResultChart()
        Else
            chart.Interval = interval
            chart.Instrument = instr
        End If
        chartPane.Content = chart
        chartPane.SetBinding(ContentPane.HeaderProperty, New Binding("Header") With {.Source = chart})
        ' Closing the pane takes it out, which closes the chart (ChartWindow mainGrid_Unloaded).
        chartPane.CloseAction = PaneCloseAction.RemovePane
        AddHandler chart.ChartClosed, AddressOf ChartClosed
        Globals.collCharts.Add(chart)
    End Sub

    Private Sub ChartClosed(ByVal sender As Object, ByVal e As EventArgs)
        CloseChart(DirectCast(sender, ChartWindow), False)
    End Sub

    ''' <summary>
    ''' Takes the chart's pane out of the window (closing its floating window when it was the last
    ''' pane there) and disposes of the chart, unless the chart raised ChartClosed from its own Dispose.
    ''' </summary>
    Private Sub CloseChart(ByVal chart As ChartWindow, Optional ByVal disposeChart As Boolean = True)
        RemoveHandler chart.ChartClosed, AddressOf ChartClosed
        Globals.collCharts.Remove(chart)
        Dim chartPane As ContentPane = TryCast(chart.Parent, ContentPane)
        If chartPane IsNot Nothing Then
            Dim container As ItemsControl = TryCast(LogicalTreeHelper.GetParent(chartPane), ItemsControl)
            If container IsNot Nothing Then
                container.Items.Remove(chartPane)
                Dim toolWindow As PaneToolWindow = TryCast(LogicalTreeHelper.GetParent(container), PaneToolWindow)
                If toolWindow IsNot Nothing AndAlso container.Items.Count = 0 Then toolWindow.Close()
            End If
            chartPane.Content = Nothing
        End If
        If disposeChart Then chart.Dispose()
    End Sub

    ''' <summary>
    ''' Restores the pane arrangement of a saved layout, or with an empty one the arrangement the
    ''' window opened with. The charts of a saved layout replace the open ones.
    ''' </summary>
    Private Sub LoadDockingLayout(ByVal layout As String)
        Try
            If String.IsNullOrEmpty(layout) Then
                XamDockManager1.LoadLayout(defaultLayout)
            Else
                For Each chart As ChartWindow In Globals.collCharts.ToList()
                    CloseChart(chart)
                Next
                XamDockManager1.LoadLayout(layout)
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("MainWindow LoadDockingLayout error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A chart pane of a saved layout, named ChartPane_instrumentID_interval_n (frmLayoutManager);
    ''' instrument ID 0 is the account's result chart.
    ''' </summary>
    Private Sub XamDockManager1_InitializePaneContent(ByVal sender As Object, ByVal e As InitializePaneContentEventArgs)
        Dim parts() As String = e.NewPane.Name.Split("_"c)
        If parts.Length < 3 OrElse parts(0) <> "ChartPane" Then Exit Sub
        Dim interval As ChartIntervals = ChartIntervals.min5
        [Enum].TryParse(parts(2), interval)
        Dim instr As clsInstr = Nothing
        If parts(1) <> "0" Then
            instr = Globals.oInstData.getInstrByInstrID(CLng(parts(1)))
            If instr Is Nothing Then Exit Sub
        End If
        SetChartPane(e.NewPane, instr, interval)
        TabGroup_Charts.Items.Add(e.NewPane)
    End Sub

#End Region

#Region "Application events"

    Private Sub ShowLevel2Orders(ByVal sender As Object, ByVal e As EventArgs)
        ContentPane_L2Orders.Visibility = Visibility.Visible
        ContentPane_L2Orders.Activate()
    End Sub

    ''' <summary>
    ''' The instruments could not be loaded again after a new login; one message at a time.
    ''' </summary>
    Private Sub InstrumentsNotLoaded(ByVal sender As Object, ByVal e As EventArgs)
        Dispatcher.BeginInvoke(New Action(
            Sub()
                If isInstrumentsNotLoadedShown Then Exit Sub
                isInstrumentsNotLoadedShown = True
                DeltaFormsManager.ShowDialogWindow(My.Resources.ErrorLoadingPlatform, String.Empty, DeltaDialogTypeEnum.OK, False, Me.Name, MessageTypeEnum.Warning)
                isInstrumentsNotLoadedShown = False
            End Sub))
    End Sub

    ''' <summary>
    ''' The support opened a chat with the client: the chat pane shows and takes the session.
    ''' </summary>
    Private Sub ChatRequestReceived(ByVal chatID As String)
        Dispatcher.BeginInvoke(New Action(
            Sub()
                Dim chatControl As Chat = ShowChat()
                chatControl.ChatRequestReceived(chatID)
                chatControl.Blink()
            End Sub))
    End Sub

    ''' <summary>
    ''' A notice of an order's new status or of a price signal; a signal also sounds.
    ''' </summary>
    Private Sub SignalReceived(ByVal message As String, ByVal type As OrdType, ByVal isSignal As Boolean)
        Globals.NewOrderNotificationManager.EnqueueMessage(message)
        If isSignal Then System.Media.SystemSounds.Exclamation.Play()
    End Sub

    Private Function ShowChat() As Chat
        If ContentPane_Chat.Content Is Nothing Then ContentPane_Chat.Content = New Chat
        ContentPane_Chat.Visibility = Visibility.Visible
        ContentPane_Chat.Activate()
        Return DirectCast(ContentPane_Chat.Content, Chat)
    End Function

#End Region

#Region "Menu"

    ''' <summary>
    ''' Brings the open window of this type forward, or opens one.
    ''' </summary>
    Private Shared Sub ShowWindow(Of T As {Window, New})()
        Dim win As Window = DeltaFormsManager.GetOpenWindow(GetType(T))
        If win Is Nothing Then
            win = New T
            win.Show()
        End If
        If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
        win.Activate()
    End Sub

    Private Sub btnNewOrder_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenNewOrder()
    End Sub

    ''' <summary>
    ''' The instrument picked in the chart button's list gets a chart; the list closes, which
    ''' unchecks the button.
    ''' </summary>
    Private Sub listChartInstruments_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim instr As clsInstr = TryCast(listChartInstruments.SelectedItem, clsInstr)
        If instr Is Nothing Then Exit Sub
        listChartInstruments.SelectedItem = Nothing
        btnChart.IsChecked = False
        Globals.DeltaEvents.RaiseAddChartEvent(instr.FeedCode, False)
    End Sub

    ''' <summary>
    ''' Instruments for the quotes list on top.
    ''' </summary>
    Private Sub btnAddInstruments_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim pane As ContentPane = TryCast(TabGroup_Quotes.SelectedItem, ContentPane)
        Dim quotes As QuotesControl = If(pane Is Nothing, Nothing, TryCast(pane.Content, QuotesControl))
        DeltaFormsManager.OpenAddInstruments(If(quotes Is Nothing, 0, quotes.QuotesTabNumber))
    End Sub

    Private Sub btnConditionalOrders_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenConditionalOrders()
    End Sub

    Private Sub btnPositionHistory_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenPositionHistory()
    End Sub

    Private Sub btnTradingStatistic_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenTradingStatistic()
    End Sub

    Private Sub btnPriceDifference_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenPriceDifference()
    End Sub

    Private Sub btnSignals_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenSignals()
    End Sub

    Private Sub btnLevel2Orders_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Globals.DeltaEvents.RaiseShowLevel2Orders()
    End Sub

    Private Sub btnMyAccounts_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowWindow(Of frmMyAccounts)()
    End Sub

    Private Sub btnMasterAccount_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ContentPane_MasterAccount.Content Is Nothing Then ContentPane_MasterAccount.Content = New MasterAccountClientsView
        ContentPane_MasterAccount.Visibility = Visibility.Visible
        ContentPane_MasterAccount.Activate()
    End Sub

    Private Sub btnWithdrawal_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowWindow(Of Withdrawal.frmWithdrawal)()
    End Sub

    Private Sub btnChangePassword_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim changePasswordWindow As New frmChangePassword
        changePasswordWindow.ShowDialog_Extended()
    End Sub

    Private Sub btnAutoFuturesRollover_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowWindow(Of frmAutoFuturesRollover)()
    End Sub

    Private Sub btnNews_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ContentPane_News.Visibility = Visibility.Visible
        ContentPane_News.Activate()
    End Sub

    Private Sub btnChat_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowChat()
    End Sub

    Private Sub btnSettings_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenSettings()
    End Sub

    Private Sub btnSkinManager_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowWindow(Of frmSkinManager)()
    End Sub

    Private Sub btnLayoutManager_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenLayoutManager()
    End Sub

    Private Sub btnLayoutEditor_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim win As Window = DeltaFormsManager.GetOpenWindow(GetType(frmLayoutEditor))
        If win Is Nothing Then
            win = New frmLayoutEditor(Me)
            win.Show()
        End If
        win.Activate()
    End Sub

    Private Sub btnDeleteCache_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim deleteCacheWindow As New frmDeleteCache
        deleteCacheWindow.Owner = Me
        deleteCacheWindow.ShowDialog()
    End Sub

    Private Sub btnExpandCollapse_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Globals.UserSettings.MainWindowSettings.Expanded Then
            Collapse()
        Else
            Expand()
        End If
    End Sub

    Private Sub btnTutorials_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeltaFormsManager.OpenTutorials()
    End Sub

    ''' <summary>
    ''' Logs out and starts the program again at its login.
    ''' </summary>
    Private Sub btnLogOut_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ForceClose()
        Try
            Process.Start(Globals.StartUpPath & "\TorbeRix.exe")
        Catch ex As Exception
            Util1.WriteToErrorLog("MainWindow, log out TorbeRix.exe process start error: " & ex.Message)
        End Try
        Application.Current.Shutdown()
    End Sub

#End Region
End Class
