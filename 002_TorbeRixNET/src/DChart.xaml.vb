' Chart user control that hands skin, drawing-tool, interval and limit/stop display settings to
' the odf designer, and tracks the current position of the chart's instrument so its limit, stop
' and average prices are drawn through odf.SetLSP. The position held in curPosition is kept in
' step from three sources: the limit/stop menu and toggles, the global positions collection's
' CollectionChanged event, and the position's own PropertyChanged and LSPStatusChangedEvent.
' Before curPosition is replaced or cleared, the handlers on the old position are removed so that
' a dropped position no longer redraws this chart. Global quote and logout events feed the
' profit/loss curve of history result charts and save menu state. Dispose removes every
' subscription and closes odf, in that order.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports TorbeRix.NET.clsInstr
Imports ValraNor.Finance
Imports ValraNor.Finance.Objects
Imports ValraNor.Finance.DataProvider
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Media.Animation

Partial Public Class ChartWindow
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Backing store for positionsCollection; SetPositionHistoryChart reads its first entry to
    ''' choose the interval and its last entry to choose the bid/ask side.
    ''' </summary>
    Private _positionsCollection As ObservableCollectionEx(Of clsPosHistParam)

    ''' <summary>
    ''' Applies the skin to the designer, copies its colours into the statistics table, rebinds,
    ''' saves the skin, syncs the grid and scale menu items, then recolours drawing objects; an
    ''' exception at any step skips the remaining steps and is only logged.
    ''' </summary>
    Public Sub SetChartSkin(ByVal skin As FormulaSkin)
        Try
            'set theme
            odf.Designer.QuararaSkin = skin

            'set table color
            odf.Designer.StatisticControl.RowBrushs(0) = skin.RowBrush1 'table back color
            odf.Designer.StatisticControl.RowBrushs(1) = skin.RowBrush2 'data back color
            odf.Designer.StatisticControl.RowBrushs(2) = skin.RowBrush3 'name back color
            odf.Designer.StatisticControl.ForeColor = skin.AxisX.LabelBrush.Color 'labels color
            odf.Designer.StatisticControl.FrameColor = skin.AxisX.MajorTick.LinePen.Color 'table frame color

            ' Rebind after all table colours are assigned so the designer redraws once with the
            ' complete new set.
            odf.Designer.NeedRebind()

            'save settings to file
            odf.Skin_saveToFile()

            'update menu items
            MenuItemsState.CorectGridX(Globals.UserSettings.ChartSkin.AxisX.MinorTick.Visible)
            MenuItemsState.CorectGridY(odf.GridYVisible)
            MenuItemsState.CorectScaleYLeft(odf.ScaleYLeft)

            ' Every drawing object is reset to the default drawing colour, so per-object colours
            ' do not survive a skin change; items are expected to be BaseObject, and any other
            ' item makes TryCast return Nothing, ending the loop in the Catch below.
            For Each Item As Object In odf.Manager.Objects
                TryCast(Item, BaseObject).LinePen.Color = ValraNor.Finance.FormulaSkin.DefaultDrawingObjectsColor
                ' Text objects also carry a font brush, which gets the same default colour so text
                ' matches its lines.
                If TypeOf (Item) Is LineGroupTextObject Then
                    TryCast(Item, LineGroupTextObject).ObjectFont.TextBrush.Color = ValraNor.Finance.FormulaSkin.DefaultDrawingObjectsColor
                End If
            Next

        Catch ex As Exception
            WriteToErrorLog("DChart setChartSkin error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the cached .chd chart files from the user's chart cache folder; a missing folder
    ''' counts as success, and a file that cannot be deleted is logged and skipped without turning
    ''' the result into an error.
    ''' </summary>
    Private Sub menuItem_DeleteCache_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim hasError As Boolean
        Try
            If System.IO.Directory.Exists(Globals.UserSettingsPath & "\chart\cache") = True Then
                Dim fn As String
                For Each fn In System.IO.Directory.GetFiles(Globals.UserSettingsPath & "\chart\cache")
                    Dim fi As New System.IO.FileInfo(fn)
                    ' Case-insensitive compare, so ".CHD" and ".chd" are both removed and any
                    ' other extension is left alone.
                    If String.Compare(fi.Extension, ".chd", True) = 0 Then
                        ' delete chart
                        Try
                            System.IO.File.Delete(fn)
                        Catch ex As System.Exception
                            WriteToErrorLog("Erorr deleting file: " & ex.Message)
                        End Try

                    End If
                Next
            End If
        Catch ex As Exception
            ' Only a failure while checking or listing the folder reaches here; it selects the
            ' error dialog below.
            hasError = True
        End Try

        If hasError Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.UnexpectedError, "Error", DeltaDialogTypeEnum.None, False, "", MessageTypeEnum.Info)
        Else
            DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.CacheDeletedSuccessfully, "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
        End If

    End Sub

    Private Sub btn_deleteObject_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        odf.DeleteObject()
    End Sub

    Private Sub btn_setColours_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        odf.ShowColors()
    End Sub


    ''' <summary>
    ''' IsChecked is a nullable Boolean; True selects absolute latest values, and both False and
    ''' Nothing fall to relative.
    ''' </summary>
    Private Sub toggle_lastValuesOfIndicators_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If toggle_lastValuesOfIndicators.IsChecked Then
            odf.Designer.LatestValueType = LatestValueType.Absolute
        Else
            odf.Designer.LatestValueType = LatestValueType.Relative
        End If
    End Sub

    ''' <summary>
    ''' The clicked tool's Tag must hold an ObjectInit; the button is unchecked at once and the tool
    ''' is handed to the designer's tool panel, while the button is remembered for
    ''' WindowsFormsHost1_MouseDown.
    ''' </summary>
    Private Sub drawingTool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If TypeOf sender Is ToggleButton Then
            clickedToggleButton = DirectCast(sender, ToggleButton)
            If clickedToggleButton IsNot Nothing Then
                clickedToggleButton.IsChecked = False
                odf.ToolPanel.WPF_SetButton(DirectCast(clickedToggleButton.Tag, ObjectInit))
            End If
        End If
    End Sub

    Private Sub btnGuide_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub btnOptionColor_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        odf.ShowColors()
    End Sub

    ''' <summary>
    ''' A tracked position whose count has dropped to zero is released first, so the lookup below
    ''' can pick up whatever position now exists for the instrument; visibility is then taken from
    ''' MenuItemsState.ShowLimitStop.
    ''' </summary>
    Private Sub menuItem_LimitStopPosition_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If curPosition IsNot Nothing Then
            If curPosition.dblPosCount = 0 Then
                RemoveHandler curPosition.PropertyChanged, AddressOf UpdatePosLimitStop
                RemoveHandler curPosition.LSPStatusChangedEvent, AddressOf LSPStatusChangedEventHandler
                curPosition = Nothing
                OnPropertyChanged("PositionOnChart")
            End If
        End If
        ' Also covers the case where nothing was tracked yet, such as the first time limit/stop
        ' display is switched on.
        If curPosition Is Nothing Then InitializePositionLimitStop()

        odf.Designer.LimitStopPositionVisible = MenuItemsState.ShowLimitStop
        odf.Designer.NeedRebind()
    End Sub

    ''' <summary>
    ''' Both toggle states run the same menu handler, which reads the desired visibility from
    ''' MenuItemsState rather than from the sender.
    ''' </summary>
    Private Sub toggle_showLimitStopPosition_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        menuItem_LimitStopPosition_Click(Nothing, Nothing)
    End Sub

    Private Sub toggle_showLimitStopPosition_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        menuItem_LimitStopPosition_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Finds or refreshes the position for the current instrument; history result charts and charts
    ''' without an instrument never track one.
    ''' </summary>
    Private Sub InitializePositionLimitStop()

        If curInstrument Is Nothing Or IsHistoryResultChart Then
            Exit Sub
        End If

        ' With nothing tracked, a failed lookup leaves curPosition Nothing and sends no SetLSP, so
        ' earlier levels stay as drawn.
        If curPosition Is Nothing Then
            curPosition = Globals.oPosData.GetPosItem(curInstrument.DispCode)
            OnPropertyChanged("PositionOnChart")
            If curPosition IsNot Nothing Then
                AddHandler curPosition.PropertyChanged, AddressOf UpdatePosLimitStop
                AddHandler curPosition.LSPStatusChangedEvent, AddressOf LSPStatusChangedEventHandler
                ' Arguments are limit price, stop price, average price and an open flag that is
                ' True only for a positive count.
                odf.SetLSP(curPosition.dblPosLPrx, curPosition.dblPosSPrx, curPosition.dblAverPrice, curPosition.dblPosCount > 0)
            End If
        Else
            ' Reference comparison; a position for the same instrument object is kept with its
            ' handlers, and any other instrument triggers detach and lookup.
            If curPosition.CurInstrument IsNot curInstrument Then

                RemoveHandler curPosition.PropertyChanged, AddressOf UpdatePosLimitStop
                RemoveHandler curPosition.LSPStatusChangedEvent, AddressOf LSPStatusChangedEventHandler

                curPosition = Globals.oPosData.GetPosItem(curInstrument.DispCode)
                OnPropertyChanged("PositionOnChart")
                If curPosition IsNot Nothing Then
                    AddHandler curPosition.PropertyChanged, AddressOf UpdatePosLimitStop
                    AddHandler curPosition.LSPStatusChangedEvent, AddressOf LSPStatusChangedEventHandler
                    odf.SetLSP(curPosition.dblPosLPrx, curPosition.dblPosSPrx, curPosition.dblAverPrice, curPosition.dblPosCount > 0)
                Else
                    ' No position for the new instrument, so zeros and False clear the levels left
                    ' from the previous instrument.
                    odf.SetLSP(0, 0, 0, False)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps each request status to a code for odf.SetLSfailed: Cancelled 2, Confirmed 1, LSP_ERROR
    ''' 5, and any other status 0. For example, a confirmed limit with a cancelled stop sends (1,
    ''' 2).
    ''' </summary>
    Private Sub LSPStatusChangedEventHandler(ByVal limitStatus As LSP_REQ_STATUS, ByVal stopStatus As LSP_REQ_STATUS, ByVal trsStatus As LSP_REQ_STATUS)
        Dim limitIntValue As Byte = 0
        Dim stopIntValue As Byte = 0

        Select Case limitStatus
            Case LSP_REQ_STATUS.CANCELLED
                limitIntValue = 2
            Case LSP_REQ_STATUS.CONFIRMED
                limitIntValue = 1
            Case LSP_REQ_STATUS.LSP_ERROR
                limitIntValue = 5
        End Select

        Select Case stopStatus
            Case LSP_REQ_STATUS.CANCELLED
                stopIntValue = 2
            Case LSP_REQ_STATUS.CONFIRMED
                stopIntValue = 1
            Case LSP_REQ_STATUS.LSP_ERROR
                stopIntValue = 5
        End Select

        odf.SetLSfailed(limitIntValue, stopIntValue)

    End Sub

    ''' <summary>
    ''' Only changes to the four values that SetLSP draws cause a redraw; other property changes on
    ''' the position are ignored.
    ''' </summary>
    Private Sub UpdatePosLimitStop(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If curPosition Is Nothing = False And (e.PropertyName = "dblPosLPrx" Or e.PropertyName = "dblPosSPrx" Or e.PropertyName = "dblAverPrice" Or e.PropertyName = "dblPosCount") Then
            odf.SetLSP(curPosition.dblPosLPrx, curPosition.dblPosSPrx, curPosition.dblAverPrice, curPosition.dblPosCount > 0)
        End If
    End Sub

    ''' <summary>
    ''' Standard dispose pattern; managed cleanup runs only when disposing, and disposedValue is set
    ''' in every case, so a later Dispose call does nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                ' dispose of managed resources (things like other forms and controls)
                If Me.Instrument IsNot Nothing Then
                    Instrument.SaveTickData = False
                    Instrument.SaveTickData = False
                    ' SaveTickData was just set to False, so the price activity list is cleared
                    ' only when SaveTickDataForm is also False.
                    If Instrument.SaveTickData = False And Instrument.SaveTickDataForm = False Then Instrument.PriceActivityCollection.Clear()

                    RemoveHandler Instrument.PropertyChanged, AddressOf InstrumentPriceUpdated
                End If

                If curPosition IsNot Nothing Then
                    RemoveHandler curPosition.PropertyChanged, AddressOf UpdatePosLimitStop
                    RemoveHandler curPosition.LSPStatusChangedEvent, AddressOf LSPStatusChangedEventHandler
                End If

                ' The global position data or its collection may be Nothing; both are checked
                ' before the handler is removed.
                If Not Globals.oPosData Is Nothing Then
                    If Not Globals.oPosData.Collection Is Nothing Then
                        RemoveHandler Globals.oPosData.Collection.CollectionChanged, AddressOf PositionsCollectionChanged
                    End If
                End If

                RemoveHandler Globals.DeltaEvents.QuotesReceived, AddressOf QuotesReceivedEventHandler
                RemoveHandler Globals.DeltaEvents.LogOutEvent, AddressOf LogOutEventHandler

                'Dispose of the object designer
                If odf IsNot Nothing Then
                    ' Menu state is saved and the candle timer stopped while odf is still open;
                    ' any failure here is logged and disposal still completes.
                    Try
                        SaveChartMenuItemsState()
                        newCandleChecker.Stop()
                        odf.Close()
                    Catch ex As Exception
                        WriteToErrorLog("Error DChart Dispose : " + ex.Message)
                    End Try
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Public entry point; finalization is suppressed because the cleanup has already run.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged subscribers are swallowed, so a failing binding cannot
    ''' break the caller.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As System.Exception
        End Try
    End Sub

#Region " Implementing INotifyPropertyChanged "
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

    ''' <summary>
    ''' After a drawing tool was picked, a mouse press on the chart host unchecks that tool and
    ''' checks the arrow button again; both buttons must exist.
    ''' </summary>
    Private Sub WindowsFormsHost1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not clickedToggleButton Is Nothing And Not arrowToggleButton Is Nothing Then
            clickedToggleButton.IsChecked = False
            arrowToggleButton.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the border blink storyboard if the resource is found; a missing resource leaves the
    ''' control unchanged.
    ''' </summary>
    Public Sub Blink()
        Dim blinkStoryboard As Storyboard = DirectCast(Me.TryFindResource("StoryboardBorderBlinking"), Storyboard)
        If blinkStoryboard IsNot Nothing Then
            blinkStoryboard.Begin(Me)
        End If
    End Sub

    ''' <summary>
    ''' Only in show-to-date mode: shows the picked date, clears the points being drawn, and reloads
    ''' the current interval ending at that date converted from local to server time.
    ''' </summary>
    Private Sub calendar_ShowToDate_SelectedDatesChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Try
            If ShowToDateMode Then
                txtShowToDate.Text = ShowToDate.ToLongDateString()
                odf.ddm.ClearAllPoints()
                ChangeInterval(Interval, calc.Loc2SrvDateOnly(ShowToDate.Date))
            End If
        Catch ex As Exception
            WriteToErrorLog("chart.calendar_ShowToDate_SelectedDatesChanged, " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hooks the info panel close and the form-closed events once the designer exists, and freezes
    ''' the chart while a tutorial is active.
    ''' </summary>
    Private Sub Chart_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If odf IsNot Nothing AndAlso odf.Designer IsNot Nothing AndAlso odf.Designer.StatisticControl IsNot Nothing Then
            AddHandler odf.Designer.StatisticControl.OnClose, Sub() OnInfoPanelStateChanged(False)
            If Tutorial.SomeActiveTutorial Then
                FreezeChart()
            End If
            AddHandler odf.FormClosed, AddressOf OnChartWindowClosed
        End If
        If MenuItemsState IsNot Nothing Then
            ' Assigning InfoPanel to itself runs its setter again, so the current value is applied
            ' again after load.
            MenuItemsState.InfoPanel = MenuItemsState.InfoPanel
        End If
        OnPropertyChanged("IsChartDocked")
    End Sub

    ''' <summary>
    ''' Fills interval and area headers from localized format strings; for example, IntervalMinutes
    ''' with 5 gives the five-minute label, and the single-area item uses ChartArea with no
    ''' argument.
    ''' </summary>
    Private Sub SetMenuItemsHeader()
        Try
            menuItem_2min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 2)
            menuItem_3min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 3)
            menuItem_4min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 4)
            menuItem_5min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 5)
            menuItem_10min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 10)
            menuItem_15min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 15)
            menuItem_20min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 20)
            menuItem_30min.Header = String.Format(My.Resources.Resources.IntervalMinutes, 30)
            menuItem_2hour.Header = String.Format(My.Resources.Resources.IntervalHours, 2)
            menuItem_3hour.Header = String.Format(My.Resources.Resources.IntervalHours, 3)
            menuItem_4hour.Header = String.Format(My.Resources.Resources.IntervalHours, 4)
            menuItem_8hour.Header = String.Format(My.Resources.Resources.IntervalHours, 8)
            menuItem_12hour.Header = String.Format(My.Resources.Resources.IntervalHours, 12)
            menuItem_16hour.Header = String.Format(My.Resources.Resources.IntervalHours, 16)
            menuItem_2days.Header = String.Format(My.Resources.Resources.IntervalDays, 2)
            menuItem_3days.Header = String.Format(My.Resources.Resources.IntervalDays, 3)
            menuItem_4days.Header = String.Format(My.Resources.Resources.IntervalDays, 4)
            menuItem_1Areas.Header = String.Format(My.Resources.Resources.ChartArea)
            menuItem_2Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 2)
            menuItem_3Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 3)
            menuItem_4Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 4)
            menuItem_5Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 5)
            menuItem_6Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 6)
            menuItem_7Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 7)
            menuItem_8Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 8)
            menuItem_9Areas.Header = String.Format(My.Resources.Resources.ChartAreas, 9)
        Catch ex As Exception
            WriteToErrorLog("DChart.SetMenuItemsHeader: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For history result charts that are not loading, each quote batch recalculates the
    ''' profit/loss and passes it to updateChartData as both values; a calculation error is logged
    ''' and the chart is left unchanged.
    ''' </summary>
    Private Sub QuotesReceivedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Dim plResult As Double
        Dim resultError As DTError
        Try
            If IsHistoryResultChart And Not IsChartLoadingData Then
                plResult = calc.GetChartPLResult(resultError)
                If resultError = DTError.NoError Then
                    odf.updateChartData(plResult, plResult)
                Else
                    WriteToErrorLog("GetChartPLResult error: " & resultError.ToString())
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("DChart.QuotesReceivedEventHandler: " & ex.Message)
        End Try
    End Sub

    Private Sub LogOutEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        SaveChartMenuItemsState()
    End Sub

    ''' <summary>
    ''' Completes a drag from the instrument list: once the left button is no longer pressed, the
    ''' dragged instrument becomes this chart's Instrument and the drag is cleared so it is not
    ''' applied twice.
    ''' </summary>
    Private Sub Chart_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If e.LeftButton <> MouseButtonState.Pressed AndAlso Globals.InstrArranegementManager.DraggedInstrument IsNot Nothing Then
            Instrument = Globals.InstrArranegementManager.DraggedInstrument
            Globals.InstrArranegementManager.ClearCurrentDrag()
        End If
    End Sub

    ''' <summary>
    ''' At button-up the left button already reads as released, so the shared handler can accept the
    ''' drop here as well.
    ''' </summary>
    Private Sub Chart_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Chart_MouseMove(sender, e)
    End Sub

    ''' <summary>
    ''' While tracking, removal of that exact position clears the drawn levels; while not tracking,
    ''' adding a position for the same instrument object starts tracking it.
    ''' </summary>
    Private Sub PositionsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Try
            If curPosition IsNot Nothing Then
                If e.OldItems IsNot Nothing Then
                    For Each oldItem As Object In e.OldItems
                        If oldItem Is curPosition Then
                            RemoveHandler curPosition.PropertyChanged, AddressOf UpdatePosLimitStop
                            RemoveHandler curPosition.LSPStatusChangedEvent, AddressOf LSPStatusChangedEventHandler
                            odf.SetLSP(0, 0, 0, False)
                            curPosition = Nothing
                            OnPropertyChanged("PositionOnChart")
                            Exit For
                        End If
                    Next
                End If
            Else
                If e.NewItems IsNot Nothing Then
                    ' New items are cast to clsPosition; an item of another type throws, and the
                    ' exception is logged by the Catch below.
                    For Each newItem As clsPosition In e.NewItems
                        If newItem.CurInstrument Is curInstrument Then
                            InitializePositionLimitStop()
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog("DChart.PositionsCollectionChanged: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A change to the skin asks every open chart to redraw through the global event.
    ''' </summary>
    Private Sub FormulaSkinModified_Handler()
        Globals.DeltaEvents.RaiseRedrawCharts()
    End Sub

    ''' <summary>
    ''' Plain property with no change notice; set it before calling SetPositionHistoryChart, which
    ''' reads it.
    ''' </summary>
    Public Property positionsCollection As ObservableCollectionEx(Of clsPosHistParam)
        Get
            Return _positionsCollection
        End Get
        Set(value As ObservableCollectionEx(Of clsPosHistParam))
            _positionsCollection = value
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged so bindings can react when the chart switches to position history
    ''' mode.
    ''' </summary>
    Public Property IsPositionHistoryChart As Boolean
        Get
            Return _isPositionHistoryChart
        End Get
        Set(value As Boolean)
            _isPositionHistoryChart = value
            OnPropertyChanged("IsPositionHistoryChart")
        End Set
    End Property


    ''' <summary>
    ''' Set the current chart to be a position history chart
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetPositionHistoryChart()
        ' Resets indicators, turns off settings and cache saving, and picks the interval from the
        ' age of the first entry's order date against server time. A closed position more than
        ' 1000 hours old gets day1, or week beyond 1000 days. An open one under 12 hours old gets
        ' min5, or Tick under 10 minutes. Otherwise hour1 is kept. For example, a closed position
        ' ordered 50 days ago is 1200 hours old and gets day1; an open one from 3 hours ago is 180
        ' minutes old and gets min5.
        Try
            Dim isPositionOpen As Boolean
            MenuItemsState.NumberOfIndicators = 1
            MenuItemsState.Indicators = ""
            MenuItemsState.CorectStates()

            DontSaveLoadSettings = True
            odf.dontSaveCache = True
            IsPositionHistoryChart = True
            Me.Interval = ValraNor.Finance.ChartIntervals.hour1
            ' An empty collection keeps hour1 and leaves the bid/ask side unchanged.
            If positionsCollection.Count > 0 Then
                Dim curPos = positionsCollection.Item(0)
                ' The closed state comes from the first entry's current count being zero.
                positionIsClosed = (curPos.dblCurrPosCnt = 0)
                Dim serverTime As Date = Globals.oClnPrms.ServerDateTime

                If positionIsClosed Then
                    If DateDiff(DateInterval.Hour, curPos.OrdDate, serverTime) > 1000 Then
                        Me.Interval = ValraNor.Finance.ChartIntervals.day1
                        If DateDiff(DateInterval.Day, curPos.OrdDate, serverTime) > 1000 Then
                            Me.Interval = ValraNor.Finance.ChartIntervals.week
                        End If
                    End If
                Else
                    If DateDiff(DateInterval.Hour, curPos.OrdDate, serverTime) < 12 Then
                        Me.Interval = ValraNor.Finance.ChartIntervals.min5
                        If DateDiff(DateInterval.Minute, curPos.OrdDate, serverTime) < 10 Then
                            Me.Interval = ValraNor.Finance.ChartIntervals.Tick
                        End If
                    End If
                End If

                ' The last entry decides the side: a negative current count selects Bid, and zero
                ' or positive selects Ask; CorectStates is called again so the menu shows the new
                ' side.
                isPositionOpen = positionsCollection(positionsCollection.Count - 1).dblCurrPosCnt < 0
                If isPositionOpen Then
                    MenuItemsState.BidAskMiddle = BidAskState.Bid
                    MenuItemsState.CorectStates()
                Else
                    MenuItemsState.BidAskMiddle = BidAskState.Ask
                    MenuItemsState.CorectStates()
                End If
            End If


        Catch ex As Exception
            WriteToErrorLog("DChart.SetPositionHistoryChart error: " + ex.Message)
        End Try

    End Sub


End Class
