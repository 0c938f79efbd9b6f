Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.DockManager
Imports System.Xml.Linq
Imports TorbeRix.NET.Controls
Imports Infragistics.Windows.DataPresenter
Imports Microsoft.Win32
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports TorbeRix.NET.MessageBoxes
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

''' <summary>
''' Lets the user keep named snapshots of the main window's arrangement, apply them, overwrite or
''' delete them, and import or export the whole set as a binary file. Row buttons carry their target
''' Layout in Tag, and the handlers pass it to SaveCurrentLayout or ApplyLayout. SaveCurrentLayout
''' reads the open MainWindow's dock manager, its grid controls, the open price watch windows and
''' Globals.UserSettings. ApplyLayout writes the same data back. The list itself is the shared
''' Globals.LayoutsHolder, exposed for binding through PropLayoutsHolder, and SaveLayouts is called
''' on it when this window closes.
''' </summary>
Public Class frmLayoutManager
    Inherits MyWindowClass

    ''' <summary>
    ''' Backing field for LayoutName; it holds the name typed for a new layout and is cleared after
    ''' a successful save.
    ''' </summary>
    Private _layoutName As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim win As System.Windows.Window
        ' Owner ends up as the last MainWindow found among the open windows; if none is open,
        ' Owner stays unset.
        For Each win In Application.Current.Windows
            If TypeOf win Is MainWindow Then
                Me.Owner = win
            End If
        Next
    End Sub

    Private Sub ButtonApply_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' TypeOf ... Is yields False when Tag is Nothing, so a button with no Layout in its
            ' Tag does nothing.
            If TypeOf sender Is Button AndAlso TypeOf CType(sender, Button).Tag Is Layout Then
                Dim layout = CType(CType(sender, Button).Tag, Layout)
                If layout IsNot Nothing Then
                    ApplyLayout(layout)
                End If
            End If
        Catch ex As Exception
            ' Failures are only written to the error log; the user gets no message.
            Util1.WriteToErrorLog("frmDockingLayoutManager Apply: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If TypeOf sender Is Button AndAlso TypeOf CType(sender, Button).Tag Is Layout Then
                Dim layout = CType(CType(sender, Button).Tag, Layout)
                ' The layout is removed only after the user answers Yes. The Contains check means
                ' a layout no longer in the shared list is ignored rather than removed twice.
                If DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.LayoutRemoveWarning, layout.Name), "Warning", DeltaDialogTypeEnum.YesNo, False, Me.Name, MessageTypeEnum.Question) = DeltaDialogResult.Yes Then
                    If Globals.LayoutsHolder.UserLayouts.Contains(layout) Then
                        Globals.LayoutsHolder.UserLayouts.Remove(layout)
                    End If
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmDockingLayoutManager Remove: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonSaveCurrent_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' An empty name only shows a prompt. The name box is cleared only when the save
            ' succeeds, so after a failure the user can retry with the same name.
            If String.IsNullOrEmpty(Me.LayoutName) Then
                DeltaFormsManager.ShowDialogWindow(My.Resources.LayoutEnterName, "Warning!", DeltaDialogTypeEnum.Ok, False, Me.Name, MessageTypeEnum.Info)
            ElseIf SaveCurrentLayout(Me.LayoutName) Then
                Me.LayoutName = String.Empty
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmDockingLayoutManager SaveCurrent: " & ex.Message)
        End Try
    End Sub

    Private Sub ButtonChangeCurrent_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If TypeOf sender Is Button AndAlso TypeOf CType(sender, Button).Tag Is Layout Then
                Dim layout = CType(CType(sender, Button).Tag, Layout)
                ' Overwriting requires an open MainWindow; without one the click does nothing and
                ' shows no message.
                Dim mainWin = CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow)
                If mainWin IsNot Nothing AndAlso layout IsNot Nothing Then
                    If DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.LayoutOverwriteWarning, layout.Name), "Warning", DeltaDialogTypeEnum.YesNo, False, Me.Name, MessageTypeEnum.Question) = DeltaDialogResult.Yes Then
                        ' The overload fills the existing Layout in place, so it stays at its
                        ' position in the list and is not added again. The returned success flag
                        ' is not checked.
                        SaveCurrentLayout(layout)
                    End If
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmDockingLayoutManager SaveCurrent: " & ex.Message)
        End Try
    End Sub

    Private Sub LayoutManagerForm_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs)
        Try
            ' Adds, removes and overwrites made in this window are written out here, through
            ' SaveLayouts with no path.
            Globals.LayoutsHolder.SaveLayouts()
        Catch ex As Exception
            Util1.WriteToErrorLog("LayoutManagerForm_Closing: " & ex.Message)
        End Try
    End Sub

#Region " XamDataGrid1 Binding Section "

    Public Property LayoutName As String
        Get
            Return _layoutName
        End Get
        Set(value As String)
            _layoutName = value
            ' Raising the notification lets the bound name box empty itself when LayoutName is
            ' cleared from code after a save.
            OnPropertyChanged("LayoutName")
        End Set
    End Property

    ''' <summary>
    ''' Gives XAML bindings access to the shared holder, so the grid lists the same UserLayouts that
    ''' the buttons change.
    ''' </summary>
    Public ReadOnly Property PropLayoutsHolder As clsLayoutsHolder
        Get
            Return Globals.LayoutsHolder
        End Get
    End Property

    Private Sub XamDataGrid1_PreviewMouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim d As System.Windows.DependencyObject = CType(e.OriginalSource, System.Windows.DependencyObject)
            ' Walk up the logical and visual parents until we find either a row or we get to 
            ' the root visual parent of the control.
            Dim ar As DataRecordPresenter
            ' GetAncestorFromType climbs from the clicked element toward the root. Nothing means
            ' the click landed outside any data record, for example on empty grid space.
            ar = CType(Infragistics.Windows.Utilities.GetAncestorFromType(d, GetType(DataRecordPresenter), True), DataRecordPresenter)

            If ar Is Nothing Then
                ' Clears the active record so that no row stays highlighted after clicking blank
                ' space.
                XamDataGrid1.ActiveRecord = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

    Private Sub txtBox_Name_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then
            ' Pressing Enter in the name box behaves like the Save button. Nothing is passed for
            ' sender and args because that handler uses neither.
            ButtonSaveCurrent_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub ImageResetLayout_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Raises both reset events: the docking event with an empty layout string, then the
        ' default grid layouts event. Saved user layouts are left untouched.
        Globals.DeltaEvents.RaiseLoadDockingLayout("")
        Globals.DeltaEvents.RaiseLoadDefaultGridsLayout()
    End Sub

#Region " Load & Save Layouts "

    ''' <summary>
    ''' A new Layout joins the shared list only if filling it succeeds, so a failed capture leaves
    ''' the list unchanged.
    ''' </summary>
    Private Shared Function SaveCurrentLayout(layoutName As String) As Boolean
        Try
            Dim layout As New Layout()
            layout.Name = layoutName
            If SaveCurrentLayout(layout) Then
                Globals.LayoutsHolder.UserLayouts.Add(layout)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLayoutManager.SaveCurrentLayout(name): " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The capture order matters. Chart panes are renamed before the dock manager is serialized, so
    ''' the saved docking data carries names that identify each chart. After that come the grid
    ''' layouts, the user settings, the price windows and finally the main window placement.
    ''' </summary>
    Private Shared Function SaveCurrentLayout(ByRef platformLayout As Layout) As Boolean
        Try
            Dim mainWin = CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow)
            If mainWin IsNot Nothing Then
                ' Only panes whose content is a ChartWindow are kept. They are copied into a
                ' collection so each pane can be reached by index i, which also becomes part of
                ' its name.
                Dim contPanes1 As IEnumerable(Of ContentPane) = mainWin.XamDockManager1.GetPanes(PaneNavigationOrder.VisibleOrder).Where(Function(p) (TypeOf CType(p, ContentPane).Content Is ChartWindow))
                Dim contPanes = New ObservableCollection(Of ContentPane)(contPanes1)
                For i As Integer = 0 To contPanes.Count - 1
                    Dim chartPan = TryCast(contPanes(i).Content, ChartWindow)
                    If chartPan IsNot Nothing Then
                        If chartPan.Instrument IsNot Nothing Then
                            ' Resetting the interval first makes the name record the chart's main
                            ' interval rather than any temporary one.
                            chartPan.RestoreMainInterval()      'Restore interval back to initial setting before saving layout
                            ' For example, instrument 17 at interval 5 as the third chart pane (i
                            ' = 2) becomes "ChartPane_17_5_2". The trailing index keeps two charts
                            ' with the same instrument and interval distinct.
                            contPanes(i).Name = String.Format("ChartPane_{0}_{1}_{2}", chartPan.Instrument.lngInstrID.ToString,
                                                              chartPan.Interval.ToString, i.ToString)
                        ElseIf chartPan.IsHistoryResultChart Then
                            ' A history result chart has no instrument, so it is named with 0 and
                            ' 24 plus its index, for example "ChartPane_0_24_1".
                            contPanes(i).Name = String.Format("ChartPane_{0}_{1}_{2}", 0, 24, i.ToString)
                        End If
                    End If
                Next
                ' The serialized docking layout is taken only after the renaming loop, so the new
                ' pane names are included in it.
                Dim layoutStr = mainWin.XamDockManager1.SaveLayout
                platformLayout.PlatformLayout = layoutStr

                For Each pane As ContentPane In mainWin.XamDockManager1.GetPanes(PaneNavigationOrder.VisibleOrder).ToList
                    If pane IsNot Nothing AndAlso pane.Content IsNot Nothing Then
                        ' Matching uses the exact runtime type, so content whose type derives from
                        ' one of these controls falls through unhandled.
                        Select Case pane.Content.GetType()
                            Case GetType(QuotesControl)
                                ' Quotes grid layouts are stored per tab number. If two panes
                                ' share a tab number, the one visited last wins.
                                platformLayout.QuotesGridLayout(CType(pane.Content, QuotesControl).QuotesTabNumber) = CType(pane.Content, QuotesControl).CurrentGridLayout
                            Case GetType(PositionsGrid)
                                platformLayout.PositionsGridLayout = CType(pane.Content, PositionsGrid).CurrentGridLayout
                            Case GetType(AttachToOrdersGrid)
                                platformLayout.OrdersGridLayout = CType(pane.Content, AttachToOrdersGrid).CurrentGridLayout
                            Case GetType(OrdersLevel2Control)
                                platformLayout.L2OrdersGridLayout = CType(pane.Content, OrdersLevel2Control).CurrentGridLayout
                            Case GetType(OrdersGatsbyControl)
                                platformLayout.GATOrdersGridLayout = CType(pane.Content, OrdersGatsbyControl).CurrentGridLayout
                        End Select
                    End If
                Next

                'Local user settings.
                For i As Integer = 0 To platformLayout.TabIsInTileView.Length - 1
                    ' Copies only the indices both arrays have. Extra TabIsInTileView slots keep
                    ' whatever values the layout already held.
                    If Globals.UserSettings.QuotesControlSettingsArray.Length > i Then
                        platformLayout.TabIsInTileView(i) = Globals.UserSettings.QuotesControlSettingsArray(i).IsInTileView
                    End If
                Next
                platformLayout.TileWidth = Globals.UserSettings.TileWidth
                platformLayout.WatchWinWidth = Globals.UserSettings.WatchWinWidth
                platformLayout.MainWindowExpanded = Globals.UserSettings.MainWindowSettings.Expanded

                'We save Windows, not UserControls.
                If platformLayout.PriceWindows IsNot Nothing Then
                    ' Clearing first makes the list reflect only the windows open now, which
                    ' matters when an existing layout is overwritten.
                    platformLayout.PriceWindows.Clear()
                End If
                For Each win In Application.Current.Windows
                    If TypeOf win Is frmWatchQuotesWindow Then
                        Dim w = CType(win, frmWatchQuotesWindow)
                        ' The list is created on first use, so a layout with no open watch windows
                        ' may keep PriceWindows as Nothing.
                        If platformLayout.PriceWindows Is Nothing Then platformLayout.PriceWindows = New System.Collections.ObjectModel.ObservableCollection(Of PriceWindowLayout)
                        Dim winLayout As New PriceWindowLayout
                        ' Only the instrument id and placement string are stored; ApplyLayout uses
                        ' the id to look the instrument up again and reopen the window there.
                        winLayout.InstrumentID = w.Instrument.lngInstrID
                        winLayout.Placement = w.GetPlacementString
                        platformLayout.PriceWindows.Add(winLayout)
                    End If
                Next
                'Main Window
                platformLayout.MainWindowPlacementString = mainWin.GetPlacementString
            End If
            ' Also reached when no MainWindow is open, in which case the layout is reported as
            ' saved without any capture.
            Return True
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLayoutManager.SaveCurrentLayout(layout): " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The docking event is raised first so the panes exist before their grid layouts are applied.
    ''' The order continues with user settings, expand or collapse, price windows, and finally the
    ''' main window placement.
    ''' </summary>
    Public Shared Sub ApplyLayout(platformLayout As Layout)
        Try
            Globals.DeltaEvents.RaiseLoadDockingLayout(platformLayout.PlatformLayout)

            Dim mainWin = CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow)
            If mainWin IsNot Nothing Then
                mainWin.XamDockManager1.GetPanes(PaneNavigationOrder.VisibleOrder).ToList.ForEach(
                    Sub(p)
                        If p IsNot Nothing AndAlso p.Content IsNot Nothing Then
                            Select Case p.Content.GetType()
                                Case GetType(QuotesControl)
                                    ' Exit Sub here leaves only the lambda for this pane; the
                                    ' remaining panes and the rest of ApplyLayout still run.
                                    If platformLayout.QuotesGridLayout Is Nothing Then Exit Sub
                                    CType(p.Content, QuotesControl).SetGridLayout(platformLayout.QuotesGridLayout(CType(p.Content, QuotesControl).QuotesTabNumber))
                                Case GetType(PositionsGrid)
                                    CType(p.Content, PositionsGrid).SetGridLayout(platformLayout.PositionsGridLayout)
                                Case GetType(AttachToOrdersGrid)
                                    CType(p.Content, AttachToOrdersGrid).SetGridLayout(platformLayout.OrdersGridLayout)
                                Case GetType(OrdersLevel2Control)
                                    CType(p.Content, OrdersLevel2Control).SetGridLayout(platformLayout.L2OrdersGridLayout)
                                    ' The company setting overrides the layout: the Level 2 pane
                                    ' gets its grid layout but is collapsed whenever HideLevel2 is
                                    ' set.
                                    If Globals.Company IsNot Nothing AndAlso Globals.Company.HideLevel2 Then p.Visibility = Windows.Visibility.Collapsed
                                Case GetType(OrdersGatsbyControl)
                                    CType(p.Content, OrdersGatsbyControl).SetGridLayout(platformLayout.GATOrdersGridLayout)
                            End Select
                        End If
                    End Sub)
            End If

            'Local user settings.
            For i As Integer = 0 To Globals.UserSettings.QuotesControlSettingsArray.Length - 1
                ' The copy is bounded by both array lengths, so tabs beyond the saved array keep
                ' their current tile view setting.
                If platformLayout.TabIsInTileView.Length > i Then
                    Globals.UserSettings.QuotesControlSettingsArray(i).IsInTileView = platformLayout.TabIsInTileView(i)
                End If
            Next
            Globals.UserSettings.TileWidth = platformLayout.TileWidth
            Globals.UserSettings.WatchWinWidth = platformLayout.WatchWinWidth

            'Expand/Collapse
            If platformLayout.MainWindowExpanded And Not Globals.UserSettings.MainWindowSettings.Expanded Then
                CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow).Expand()
            ElseIf Not platformLayout.MainWindowExpanded And Globals.UserSettings.MainWindowSettings.Expanded Then
                CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow).Collapse()
            End If

            'PriceWindows
            If platformLayout.PriceWindows IsNot Nothing Then
                ' Saved windows whose instrument id can no longer be found are skipped without
                ' notice.
                For Each plWin In platformLayout.PriceWindows
                    Dim instr = Globals.oInstData.getInstrByInstrID(plWin.InstrumentID)
                    If instr IsNot Nothing Then
                        DeltaFormsManager.OpenPriceWindow(instr, plWin.Placement)
                    End If
                Next
            End If

            'Close PriceWindows that are not in the layout
            For Each win In Application.Current.Windows
                ' Any watch window whose instrument is not in the layout is closed. When the
                ' layout has no PriceWindows list, every watch window is closed.
                If TypeOf win Is frmWatchQuotesWindow Then
                    Dim w = CType(win, frmWatchQuotesWindow)
                    If platformLayout.PriceWindows Is Nothing Then
                        w.Close()
                    Else
                        Try
                            ' A failure while checking one window is swallowed, so the remaining
                            ' windows are still processed.
                            Dim res = platformLayout.PriceWindows.Where(Function(p) p.InstrumentID = w.Instrument.lngInstrID)
                            Dim layoutsCollection = New ObservableCollection(Of PriceWindowLayout)(res)
                            If layoutsCollection.Count = 0 Then
                                w.Close()
                            Else
                                layoutsCollection.Clear()
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
            'Main Window
            If Not String.IsNullOrEmpty(platformLayout.MainWindowPlacementString) Then
                mainWin.SetCustomPlacement(platformLayout.MainWindowPlacementString)
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog($"frmLayoutManger.ApplyLayout: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Additional Buttons"

    ''' <summary>
    ''' The file holds a whole serialized clsLayoutsHolder, not a single layout. Its layouts are
    ''' appended to the shared list. If the user declines to clear, the existing layouts stay and
    ''' the two sets are merged, with no check for duplicate names.
    ''' </summary>
    Private Sub ImportLayout(filePath As String)
        Try
            Dim serializer As New BinaryFormatter
            Dim dlHolder As clsLayoutsHolder
            Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
                dlHolder = CType(serializer.Deserialize(stream), clsLayoutsHolder)
                stream.Close()
            End Using
            ' The flag is set on the temporary deserialized holder only; the layouts copied from
            ' it land in Globals.LayoutsHolder.
            dlHolder.DontSaveOnLogout = True
            If Globals.LayoutsHolder.UserLayouts.Count > 0 Then
                If DeltaFormsManager.ShowDialogWindow(My.Resources.ClearCurrentLayoutsMessage, My.Resources.Warning, DeltaDialogTypeEnum.YesNo, False, Me.Name, MessageTypeEnum.Question) = DeltaDialogResult.Yes Then
                    Globals.LayoutsHolder.UserLayouts.Clear()
                End If
            End If
            For Each layout In dlHolder.UserLayouts
                Globals.LayoutsHolder.UserLayouts.Add(layout)
            Next
        Catch ex As Exception
            ' Unlike the other handlers, an import failure is shown to the user as well as logged.
            DeltaFormsManager.ShowDialogWindow("Error while loading layout file " & Environment.NewLine & filePath, "", DeltaDialogTypeEnum.Ok, False, "", MessageTypeEnum.Info)
            Util1.WriteToErrorLog("frmLayoutManager ImportLayout error: " & ex.Message)
        End Try
    End Sub

    Private Sub mi_ImportLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim filePath As String = String.Empty
        Try
            Dim importDialog As New OpenFileDialog()
            importDialog.DefaultExt = ".dat"
            importDialog.Filter = "Layout (*.dat)|*.dat|All files (*.*)|*.*"
            ' ShowDialog returns a nullable Boolean, and Value is True only when the user
            ' confirmed a file.
            If importDialog.ShowDialog.Value Then
                filePath = importDialog.FileName
                ' CheckFileExists is a dialog option, not a check of the chosen file; it makes the
                ' dialog itself require an existing file.
                If importDialog.CheckFileExists Then
                    ImportLayout(importDialog.FileName)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("layoutManager importLayoutClick: " & ex.Message)
        End Try
    End Sub

    Private Sub mi_ExportLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim exportDialog As New SaveFileDialog()
            exportDialog.DefaultExt = ".dat"
            exportDialog.Filter = "Layout (*.dat)|*.dat|All files (*.*)|*.*"
            If exportDialog.ShowDialog.Value Then
                ' Exports the entire shared holder, with all user layouts, to the chosen path.
                Globals.LayoutsHolder.SaveLayouts(exportDialog.FileName)
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("layoutManager exportLayoutClick: " & ex.Message)
        End Try
    End Sub

    Private Sub mi_RestoreDefaultLayouts_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Restoring defaults is an import from the default file, so it asks the same
            ' clear-or-merge question when user layouts exist.
            ImportLayout(clsLayoutsHolder.defaultLayoutPath)
        Catch ex As Exception
            Util1.WriteToErrorLog("layoutManager restoreDefaultLayoutsClick: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
