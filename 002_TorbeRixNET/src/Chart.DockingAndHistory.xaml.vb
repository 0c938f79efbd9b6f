' Turns the chart's price candles into a profit history for the current position, and moves the
' chart between the main window's docked layout and a floating tool window. RefreshPosHistoryChart
' rewrites the candle arrays held by odf.ddm in place. It keeps lastRecalculatedCandle and
' positionIsClosed between calls, so later calls only convert newer candles. Docking state comes
' from walking the logical tree with GetParent: the chart counts as docked when the root is
' MainWindow, and Undock, Dock, the toggle button and the Escape key all branch on that. The
' show-to-date handlers switch ShowToDateMode and reload data through ChangeInterval.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports TorbeRix.NET.Controls
Imports TorbeRix.NET.Objects
Imports Infragistics
Imports Infragistics.Windows.DockManager
Imports TorbeRix.NET.Objects.WebSocketMessages

Partial Public Class ChartWindow
    Inherits Global.System.Windows.Controls.UserControl

#Region "Methods"


#Region "Private"

    ''' <summary>
    ''' Converts each candle's prices into position profit, (price - average price) * position
    ''' count, using the position that was open at that candle's date. It walks from the newest
    ''' candle backwards and stops at candles already converted by an earlier call.
    ''' </summary>
    Public Sub RefreshPosHistoryChart()
        Try
            ' Nothing is changed unless there are both candles and positions.
            If odf.ddm.dscdp.Count > 0 And positionsCollection.Count > 0 Then
                Dim High() As Double = odf.ddm.dscdp("High"), Low() As Double = odf.ddm.dscdp("Low"), Open() As Double = odf.ddm.dscdp("Open"), Close() As Double = odf.ddm.dscdp("Close"), Dates() As Double = odf.ddm.dscdp("Date")
                ' positionsCollection(0) applies to the newest candles. The backward walk assumes
                ' each higher index holds a position with an earlier OrdDate.
                Dim PosStartPoint As Double = positionsCollection(0).OrdDate.ToOADate
                Dim AvrPr As Double = positionsCollection(0).dblCurrPosAvrPr, PosCnt As Double = positionsCollection(0).dblCurrPosCnt
                Dim i As Integer = 0, CurrPosCnt As Integer = 0
                ' A zero count on the newest position means the position is closed, which later
                ' enables the trimming of candles after the close.
                If PosCnt = 0 Then
                    positionIsClosed = True
                End If
                For j As Integer = odf.ddm.dscdp.Count - 1 To 0 Step -1
                    ' Moves to older positions until the candle is on or after the current
                    ' position's start. Several positions are skipped when they all started after
                    ' this candle.
                    Do While Dates(j) < PosStartPoint
                        i = i + 1
                        ' The candle predates every position, so it is converted with the oldest
                        ' position's values and then becomes the cut point.
                        If i > (positionsCollection.Count - 1) Then
                            High(j) = (High(j) - AvrPr) * PosCnt
                            Low(j) = (Low(j) - AvrPr) * PosCnt
                            Open(j) = (Open(j) - AvrPr) * PosCnt
                            Close(j) = (Close(j) - AvrPr) * PosCnt
                            If Instrument.Currency <> oClnPrms.strClnCurrency Then
                                High(j) = calc.CurrConvert(Instrument.Currency, High(j), oClnPrms.strClnCurrency, "BS", Nothing)
                                Low(j) = calc.CurrConvert(Instrument.Currency, Low(j), oClnPrms.strClnCurrency, "BS", Nothing)
                                Open(j) = calc.CurrConvert(Instrument.Currency, Open(j), oClnPrms.strClnCurrency, "BS", Nothing)
                                Close(j) = calc.CurrConvert(Instrument.Currency, Close(j), oClnPrms.strClnCurrency, "BS", Nothing)
                            End If
                            ' Called with index j to cut the leading candles, which lie before any
                            ' position existed.
                            odf.ddm.CutFirstPackets(j)
                            ' Exit For leaves both the Do loop and the For loop.
                            Exit For
                        Else
                            PosStartPoint = positionsCollection(i).OrdDate.ToOADate
                            AvrPr = positionsCollection(i).dblCurrPosAvrPr
                            PosCnt = positionsCollection(i).dblCurrPosCnt
                        End If
                    Loop
                    ' Candles dated before lastRecalculatedCandle were converted on an earlier
                    ' call, so the walk ends there.
                    If Dates(j) >= lastRecalculatedCandle Then
                        ' While still inside the newest, closed position, this counts the candles
                        ' dated from the close onward. CutLastPackets removes them after the loop.
                        If positionIsClosed And i = 0 Then
                            CurrPosCnt = CurrPosCnt + 1
                        End If
                        ' Example: High 105, AvrPr 100, PosCnt 3 gives 15. For a short count of
                        ' -2, a Low of 95 gives (95 - 100) * -2 = 10.
                        High(j) = (High(j) - AvrPr) * PosCnt
                        Low(j) = (Low(j) - AvrPr) * PosCnt
                        Open(j) = (Open(j) - AvrPr) * PosCnt
                        Close(j) = (Close(j) - AvrPr) * PosCnt
                        ' The profit is in the instrument's currency and is converted to the
                        ' client currency only when the two differ.
                        If Instrument.Currency <> oClnPrms.strClnCurrency Then
                            High(j) = calc.CurrConvert(Instrument.Currency, High(j), oClnPrms.strClnCurrency, "BS", Nothing)
                            Low(j) = calc.CurrConvert(Instrument.Currency, Low(j), oClnPrms.strClnCurrency, "BS", Nothing)
                            Open(j) = calc.CurrConvert(Instrument.Currency, Open(j), oClnPrms.strClnCurrency, "BS", Nothing)
                            Close(j) = calc.CurrConvert(Instrument.Currency, Close(j), oClnPrms.strClnCurrency, "BS", Nothing)
                        End If
                    Else
                        Exit For
                    End If
                Next
                ' Drops the CurrPosCnt trailing candles so a closed position's chart ends at the
                ' close. The guard keeps the cut within the series length.
                If odf.ddm.dscdp.Count >= CurrPosCnt Then
                    odf.ddm.CutLastPackets(CurrPosCnt)
                End If
                If odf.ddm.dscdp.Count > 0 Then
                    lastRecalculatedCandle = odf.ddm.dscdp("Date")(odf.ddm.dscdp.Count - 1) 'save the date for the next calculation of the pos history
                    'in case of closed pos - set the last known profit as the Close of the last candle
                    If positionIsClosed Then
                        ' Here the conversion runs even when the two currencies are the same.
                        odf.ddm.dscdp("Close")(odf.ddm.dscdp.Count - 1) = calc.CurrConvert(Instrument.Currency, positionsCollection(0).dblCurrOrdResOrig, oClnPrms.strClnCurrency, "BS", Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, which can leave the arrays partly converted.
            Util1.WriteToErrorLog("DChart.RefreshPosHistoryChart error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while the chart's ContentPane is docked under MainWindow. It moves that pane into
    ''' a new floating, maximized tool window.
    ''' </summary>
    Public Sub Undock()
        'undock - create a toolwindow
        'get parent type of this usercontrol, firsst should be contentpane
        Try
            If Parent IsNot Nothing AndAlso TypeOf (Parent) Is ContentPane Then
                Dim chartPane As ContentPane = Parent
                Dim _parent = GetParent(Me, Nothing)
                If Not TypeOf (_parent) Is MainWindow Then
                    Return
                End If
                Dim mw As MainWindow = DeltaFormsManager.GetOpenWindow("MainWindow")
                ' The pane must be removed from its current container (split pane, tab group or
                ' unpinned area) before it can be added elsewhere.
                Dim contentPaneParent = LogicalTreeHelper.GetParent(chartPane)
                'remove the chart from the parent
                If TypeOf contentPaneParent Is SplitPane Then
                    CType(contentPaneParent, SplitPane).Panes.Remove(chartPane)
                ElseIf TypeOf contentPaneParent Is TabGroupPane Then
                    CType(contentPaneParent, TabGroupPane).Items.Remove(chartPane)
                ElseIf TypeOf contentPaneParent Is UnpinnedTabArea Then
                    CType(contentPaneParent, UnpinnedTabArea).Items.Remove(chartPane)
                End If
                'create new splitPane - which will be child of it
                Dim newSplitPane As New SplitPane()
                ' The floating size of 550 x 350 matters only until the window is maximized below.
                XamDockManager.SetFloatingSize(newSplitPane, New Size(550, 350))
                XamDockManager.SetInitialLocation(newSplitPane, InitialPaneLocation.DockableFloating)
                ' The new split pane is registered with the dock manager before the chart pane
                ' goes in. The tool window is looked up only after both steps.
                mw.XamDockManager1.Panes.Add(newSplitPane)
                newSplitPane.Panes.Add(chartPane)
                Dim toolWindow As PaneToolWindow = GetParent(newSplitPane, GetType(PaneToolWindow))
                If toolWindow IsNot Nothing Then
                    toolWindow.WindowState = WindowState.Maximized
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("DChart Undock error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a floating chart back into mw.TabGroup_Charts and closes the tool window once it holds
    ''' nothing else. It returns at once if the chart is already docked.
    ''' </summary>
    Public Sub Dock()
        'dock - find and close appropriate tool window
        'get parent type of this usercontrol, firsst should be contentpane
        Try
            If Parent Is Nothing OrElse Not TypeOf (Parent) Is ContentPane Then
                Return
            End If
            Dim chartPane As ContentPane = Parent
            Dim _parent = GetParent(Me, Nothing)
            If TypeOf (_parent) Is MainWindow Then
                Return
            End If
            Dim mw As MainWindow = DeltaFormsManager.GetOpenWindow("MainWindow")
            Dim toolWindow As PaneToolWindow = GetParent(Me, GetType(PaneToolWindow))
            If (toolWindow IsNot Nothing) Then
                Dim forceAddingToTabGroup As Boolean = False
                Dim parentSplitPane As SplitPane = GetParent(Me, GetType(SplitPane))
                If parentSplitPane IsNot Nothing Then
                    ' An unchanged count after Remove means the chart pane is not a direct child
                    ' of this split pane.
                    Dim count = parentSplitPane.Panes.Count
                    parentSplitPane.Panes.Remove(chartPane)
                    If parentSplitPane.Panes.Count = count Then
                        ' In that case, other panes still share the split, so the tool window must
                        ' stay open in the tab-group step.
                        forceAddingToTabGroup = count > 1
                    Else
                        mw.TabGroup_Charts.Items.Add(chartPane)
                        If parentSplitPane.Panes.Count = 0 Then
                            toolWindow.Close()
                        End If
                    End If
                End If
                ' This lookup runs after the split-pane step, so it sees wherever the chart pane
                ' sits by then.
                Dim parentTabGroupPane As TabGroupPane = GetParent(Me, GetType(TabGroupPane))
                If parentTabGroupPane IsNot Nothing Then
                    parentTabGroupPane.Items.Remove(chartPane)
                    mw.TabGroup_Charts.Items.Add(chartPane)
                    ' The window is closed only when the tab group is empty and the split step did
                    ' not mark other panes as remaining.
                    If parentTabGroupPane.Items.Count = 0 And Not forceAddingToTabGroup Then
                        toolWindow.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("DChart Dock error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles by the same root check as IsChartDocked, then notifies bindings of the new state.
    ''' </summary>
    Private Sub btnUndockDock_Click(sender As Object, e As RoutedEventArgs)
        Dim _parent = GetParent(Me, Nothing)
        If TypeOf (_parent) Is MainWindow Then
            Undock()
        Else
            Dock()
        End If
        OnPropertyChanged("IsChartDocked")
    End Sub

    ''' <summary>
    ''' Walks up the logical tree. With no parentType it returns the root element; otherwise it
    ''' returns the first ancestor of that exact type, or Nothing when the root is reached without a
    ''' match.
    ''' </summary>
    Private Function GetParent(item, Optional parentType = Nothing)
        Dim parentItem = System.Windows.LogicalTreeHelper.GetParent(item)
        If parentItem Is Nothing Then
            If parentType Is Nothing Then
                Return item
            Else
                Return Nothing
            End If
        End If
        ' Compares exact types, so a subclass of parentType does not match.
        If parentItem.GetType() Is parentType Then
            Return parentItem
        End If
        Return GetParent(parentItem, parentType)
    End Function

    Private Sub Chart_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Dim _parent = GetParent(Me, Nothing)
        ' Escape only redocks a floating chart; a docked chart ignores it.
        If e.Key = Input.Key.Escape And Not IsChartDocked Then
            btnUndockDock_Click(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' True when the topmost logical ancestor is MainWindow, meaning the chart is in the main
    ''' layout rather than a floating window.
    ''' </summary>
    Public ReadOnly Property IsChartDocked As Boolean
        Get
            Dim _parent = GetParent(Me, Nothing)
            Return TypeOf _parent Is MainWindow
        End Get
    End Property

    Private Sub toggle_showToDate_Checked(sender As Object, e As RoutedEventArgs)
        ' Starts from the server's date with the time part dropped, not the local clock.
        ShowToDate = oClnPrms.ServerDateTime.Date
        txtShowToDate.Text = ShowToDate.ToLongDateString()
        ShowToDateMode = True
    End Sub

    Private Sub toggle_showToDate_Unchecked(sender As Object, e As RoutedEventArgs)
        ResetShowToDate()
    End Sub

    Private Sub resetShowToDateButton_Click(sender As Object, e As RoutedEventArgs)
        ' Clears only the flag; unlike ResetShowToDate, it neither clears points nor reloads.
        ShowToDateMode = False
    End Sub

    Public Sub ResetShowToDate()
        ShowToDateMode = False
        ShowToDate = oClnPrms.ServerDateTime.Date
        ' Points are cleared first so ChangeInterval reloads the current interval from scratch.
        odf.ddm.ClearAllPoints()
        ChangeInterval(Interval, "")
    End Sub

    Private Sub UserSettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "ChartVisibleCandlesCount" Then
            ' Keeps the number of visible candles in step with the user setting.
            odf.Designer.StockBars = UserSettings.ChartVisibleCandlesCount
        End If
    End Sub

    Private Sub showInstrumentStatisticWindow()
        DeltaFormsManager.OpenInstrumentStatistic(Me)
    End Sub

#End Region

#End Region

End Class
