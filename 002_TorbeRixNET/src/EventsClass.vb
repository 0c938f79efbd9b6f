''' <summary>
''' The application-wide event hub, Globals.DeltaEvents. Each event is raised through its Raise
''' method, so any class can raise it.
''' </summary>
Public Class EventsClass
    ''' <summary>
    ''' Parameterless delegate used only by RedrawCharts, so its handlers take no sender or
    ''' arguments, unlike the EventHandler events.
    ''' </summary>
    Public Delegate Sub EmptyEventArgsEventHandler()

    ''' <summary>
    ''' Every EventHandler event here is raised with this hub as sender and EventArgs.Empty, so
    ''' handlers get no data through their arguments.
    ''' </summary>
    Public Event LogOutEvent As EventHandler
    Public Event QuotesReceived As EventHandler
    Public Event SaveGridCustomization As EventHandler
    Public Event LoadDefaultGridsLayout As EventHandler
    ''' <summary>
    ''' Handlers receive the skin object read from the user settings, not the name that
    ''' RaiseSetChartSkin is given.
    ''' </summary>
    Public Event SetChartSkin(ByVal skin As ValraNor.Finance.FormulaSkin)
    Public Event TutorialStateChanged(ByVal sender As Tutorial, ByVal isEnabled As Boolean)
    Public Event RedrawCharts As EmptyEventArgsEventHandler
    Public Event PositionsChanged As EventHandler
    Public Event RefreshPositionsGrid As EventHandler
    Public Event UpdatePositionsCollection(ByVal refreshGrid As Boolean)
    Public Event InstrumentRemoved(ByVal instr As clsInstr)
    Public Event WatchWinBindedStateChanged As EventHandler
    Public Event AFRChange As EventHandler
    Public Event CloseLoadingForm As EventHandler
    ''' <summary>
    ''' Forwards the original sender and mouse arguments unchanged instead of using the hub as
    ''' sender.
    ''' </summary>
    Public Event DataRecordPresenterDoubleClick As MouseButtonEventHandler
    Public Event WaitEvent As EventHandler
    Public Event SocialNetLoginSucceed(ByVal email As String)
    ''' <summary>
    ''' MainWindow's handler ignores feedCode when isPortfolio is True and opens the account's
    ''' result chart; for an unknown feed code it opens nothing.
    ''' </summary>
    Public Event AddChart(ByVal feedCode As String, ByVal isPortfolio As Boolean)
    ''' <summary>
    ''' MainWindow queues the message for the order notification manager and plays a sound only when
    ''' isSignal is True.
    ''' </summary>
    Public Event SignalReceived(ByVal message As String, ByVal type As OrdType, ByVal isSignal As Boolean)
    Public Event InstrumentsNotLoaded As EventHandler
    Public Event UpdateNewsCollection As EventHandler
    Public Event ChatRequestReceived(ByVal request As String)
    Public Event RefreshQuotesLCV As EventHandler
    ''' <summary>
    ''' An empty or Nothing layout makes MainWindow restore its opening arrangement; a non-empty one
    ''' first closes the open charts.
    ''' </summary>
    Public Event LoadDockingLayout(ByVal layout As String)
    Public Event ShowLevel2Orders As EventHandler
    Public Event StopDataClasses As EventHandler

    Public Sub RaiseLogOutEvent()
        ' RaiseEvent with no subscribers does nothing, so every Raise method can be called before
        ' any window has attached handlers.
        RaiseEvent LogOutEvent(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseQuotesReceivedEvent()
        RaiseEvent QuotesReceived(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseSaveGridCustomization()
        ' MainWindow_Closed raises this before RaiseLogOutEvent, so grids save their customization
        ' while their data is still loaded.
        RaiseEvent SaveGridCustomization(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseLoadDefaultGridsLayout()
        RaiseEvent LoadDefaultGridsLayout(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The name is one of the chart skins (BlueRed, DarkBlue, ...); the handlers get the skin
    ''' itself, chosen the way SkinManager chooses the default one. The colours saved from the skin
    ''' used before (allChartsSkin.chs) are dropped, so they do not cover the chosen skin.
    ''' </summary>
    Public Sub RaiseSetChartSkin(ByVal skinName As String)
        ' The name is stored first, because the handlers read Globals.UserSettings.ChartSkin only
        ' after LoadDefaultChartsSkin has run.
        Globals.UserSettings.ChartSkinName = skinName
        ' The file is deleted before the load call, not after it, so the skin that is loaded is
        ' not built from the old colours.
        If IO.File.Exists(Globals.UserSettingsPath & "\allChartsSkin.chs") Then IO.File.Delete(Globals.UserSettingsPath & "\allChartsSkin.chs")
        SkinManager.LoadDefaultChartsSkin()
        RaiseEvent SetChartSkin(Globals.UserSettings.ChartSkin)
    End Sub

    Public Sub RaiseTutorialStateChanged(ByVal sender As Tutorial, ByVal isEnabled As Boolean)
        RaiseEvent TutorialStateChanged(sender, isEnabled)
    End Sub

    Public Sub RaiseRedrawCharts()
        RaiseEvent RedrawCharts()
    End Sub

    Public Sub RaisePositionsChanged()
        RaiseEvent PositionsChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseRefreshPositionsGrid()
        RaiseEvent RefreshPositionsGrid(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseInstrumentRemoved(ByVal instr As clsInstr)
        RaiseEvent InstrumentRemoved(instr)
    End Sub

    Public Sub RaiseWatchWinBindedStateChanged()
        RaiseEvent WatchWinBindedStateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseAFRChange()
        RaiseEvent AFRChange(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseCloseLoadingForm()
        ' MainWindow_Loaded raises this once the shell window is up.
        RaiseEvent CloseLoadingForm(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseDataRecordPresenterDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        RaiseEvent DataRecordPresenterDoubleClick(sender, e)
    End Sub

    Public Sub RaiseWaitEvent()
        RaiseEvent WaitEvent(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseSocialNetLoginSucceedEvent(ByVal email As String)
        RaiseEvent SocialNetLoginSucceed(email)
    End Sub

    Public Sub RaiseAddChartEvent(ByVal feedCode As String, ByVal isPortfolio As Boolean)
        RaiseEvent AddChart(feedCode, isPortfolio)
    End Sub

    Public Sub RaiseSignalReceivedEvent(ByVal message As String, ByVal type As OrdType, ByVal isSignal As Boolean)
        RaiseEvent SignalReceived(message, type, isSignal)
    End Sub

    Public Sub RaiseInstrumentsNotLoaded()
        RaiseEvent InstrumentsNotLoaded(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseUpdateNewsCollection()
        RaiseEvent UpdateNewsCollection(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseChatRequestReceived(ByVal request As String)
        ' Handlers run synchronously on the raiser's thread; MainWindow's handler therefore queues
        ' its chat work on its own Dispatcher.
        RaiseEvent ChatRequestReceived(request)
    End Sub

    Public Sub RaiseRefreshQuotesLCV()
        RaiseEvent RefreshQuotesLCV(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseLoadDockingLayout(ByVal layout As String)
        RaiseEvent LoadDockingLayout(layout)
    End Sub

    Public Sub RaiseShowLevel2Orders()
        RaiseEvent ShowLevel2Orders(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseStopDataClasses()
        ' Handlers run in the order they were attached, and all of them finish before this method
        ' returns.
        RaiseEvent StopDataClasses(Me, EventArgs.Empty)
    End Sub
End Class
