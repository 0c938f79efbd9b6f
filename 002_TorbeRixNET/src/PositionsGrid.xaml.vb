' Shows the account's positions from oPosData.Collection in a XamDataGrid through a filtered
' ListCollectionView, which hides flat positions that have no logical sub-positions. Class-level
' right-click and double-click handlers keep one shared selectedDRP, and the context-menu handlers
' read the clsPosition behind that row before opening windows or sending a closing order. Logical
' positions can be ticked into PositionsToMergeCollection, which holds one display code at a time,
' and then merged through oPosData. Each quote event re-raises PropertyChanged for the summary and
' tooltip properties, which read totals from oClnPrms and calc. The grid layout is loaded from
' PositionsGrid.xml under UserSettingsPath at construction, saved there on SaveGridCustomization,
' and reset on LoadDefaultGridsLayout to the layout captured before the file was applied.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports TorbeRix.NET.Classes
Imports TorbeRix.NET.MyDeltaLanguage

Partial Public Class PositionsGrid
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Members"

    ''' <summary>
    ''' View over oPosData.Collection that serves as the grid's data source. FilterPositions decides
    ''' which rows it shows, and DeltaEvents_Refresh re-runs that filter.
    ''' </summary>
    Private lcv As ListCollectionView
    ''' <summary>
    ''' Logical positions ticked for merging, in the order they were ticked. The first entry becomes
    ''' the position that is kept, and mergeCheck_MouseDown makes sure every entry shares one
    ''' strDispCode.
    ''' </summary>
    Private PositionsToMergeCollection As ObservableCollection(Of clsPosition) = New ObservableCollection(Of clsPosition)

    ''' <summary>
    ''' Shared by all PositionsGrid instances because the class handlers that set it are Shared. It
    ''' holds the row that the context menu acts on, and it changes on right-click and on
    ''' double-click.
    ''' </summary>
    Private Shared selectedDRP As DataRecordPresenter
    ''' <summary>
    ''' Layout as defined by the control before PositionsGrid.xml is applied.
    ''' LoadDefaultPositionGrid restores it.
    ''' </summary>
    Private gridDefaultCustomization As String = String.Empty
    ''' <summary>
    ''' RegisterClassHandler attaches to the DataRecordPresenter type, not to one instance.
    ''' Registering again from a second PositionsGrid would add the handlers a second time.
    ''' </summary>
    Private Shared classHandlersRegistered As Boolean = False

#End Region

#Region "Properties"
    Public ReadOnly Property PositionsCollection As ObservableCollection(Of clsPosition)
        Get
            ' This is the full shared collection, so it includes the rows that lcv's filter hides.
            Return oPosData.Collection
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        InitializeComponent()

        ' In spread-betting mode the count and pips columns are hidden; otherwise the stake column
        ' is hidden. Each field lookup is checked before use, so a layout without that field is
        ' left as it is.
        If Company.SpreadBetting Then
            Dim fld As Field = FieldLayout_PositionsGrid.Fields("GridPosCount")
            If fld IsNot Nothing Then
                fld.Visibility = Visibility.Collapsed
            End If

            fld = FieldLayout_PositionsGrid.Fields("ResultInPips")
            If fld IsNot Nothing Then
                fld.Visibility = Visibility.Collapsed
            End If
        Else
            Dim fld As Field = FieldLayout_PositionsGrid.Fields("posStake")
            If fld IsNot Nothing Then
                fld.Visibility = Visibility.Collapsed
            End If
        End If

        ' Each quote batch reaches SubDispacherPosGrid, which re-notifies the summary properties.
        AddHandler DeltaEvents.QuotesReceived, AddressOf OnDeltaLivePrice
        lcv = New ListCollectionView(oPosData.Collection)
        XamDataGrid_Positions.DataSource = lcv
        ' The filter is set after the view becomes the data source, so rows for flat positions
        ' drop out from the first display.
        lcv.Filter = AddressOf FilterPositions

        AddHandler DeltaEvents.SaveGridCustomization, AddressOf SaveDefaultPositionGrid
        AddHandler DeltaEvents.LoadDefaultGridsLayout, AddressOf LoadDefaultPositionGrid

        ' Captured before the user file is loaded, so a "load default" request returns to this
        ' layout and not to the saved one.
        gridDefaultCustomization = XamDataGrid_Positions.SaveCustomizations()
        Dim settingsPath As String = UserSettingsPath & "\PositionsGrid.xml"
        If File.Exists(settingsPath) Then
            Try
                Using sr As StreamReader = New StreamReader(settingsPath)
                    ' The stored text is passed through
                    ' clsLayoutsHolder.SetGridLayoutVersionFormat before the grid parses it.
                    XamDataGrid_Positions.LoadCustomizations(clsLayoutsHolder.SetGridLayoutVersionFormat(sr.ReadToEnd()))
                    sr.Close()
                End Using
            Catch ex As Exception
                ' An unreadable layout is logged and its file deleted, so the next start falls
                ' back to the default layout. A failed delete is ignored.
                WriteToErrorLog("Error while loading PositionsGrid Layout : " & ex.Message)

                Try
                    File.Delete(settingsPath)
                    WriteToErrorLog("User settings file deleted: " & settingsPath)

                Catch
                End Try
            End Try
        End If

        ' Class handlers fire for every DataRecordPresenter, with the presenter as sender. They are
        ' registered once. A right-click selects the record in any grid, and a double-click is
        ' passed to the PositionsGrid holding the presenter; both keep selectedDRP pointing at the
        ' row the context menu and double-click act on.
        If Not classHandlersRegistered Then
            classHandlersRegistered = True
            EventManager.RegisterClassHandler(GetType(DataRecordPresenter), PreviewMouseRightButtonDownEvent, New MouseButtonEventHandler(AddressOf DataRecordPresenter_MouseRightButtonDown))
            EventManager.RegisterClassHandler(GetType(DataRecordPresenter), MouseDoubleClickEvent, New MouseButtonEventHandler(AddressOf RouteMouseDoubleClick))
        End If

        ' The refresh request may come from any thread; DeltaEvents_Refresh posts the view refresh
        ' to the dispatcher.
        AddHandler DeltaEvents.RefreshPositionsGrid, AddressOf DeltaEvents_Refresh
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Needs at least two ticked positions. The first id is passed as the logical position and the
    ''' rest are joined with "*"; for example, ticked ids 10, 11 and 12 give "10" and "11*12". The
    ''' ticks and the list are cleared before oPosData.MergeLogicalPositions is called, so the
    ''' selection is gone even if that call fails.
    ''' </summary>
    Private Sub MergeCheckedPositions()
        If PositionsToMergeCollection.Count < 2 Then
            Return
        End If

        Dim LogicalPositionIds As String = ""
        Dim PhysicalPositionIds As String = ""
        LogicalPositionIds = PositionsToMergeCollection(0).lngClnPosID.ToString()
        For i As Integer = 1 To PositionsToMergeCollection.Count - 1
            PhysicalPositionIds = PhysicalPositionIds & PositionsToMergeCollection(i).lngClnPosID.ToString()
            ' The separator goes only between ids, with none after the last one.
            If i < PositionsToMergeCollection.Count - 1 Then
                PhysicalPositionIds = PhysicalPositionIds & "*"
            End If
        Next

        For Each pos As clsPosition In PositionsToMergeCollection
            pos.MergeThisPos = False
        Next

        PositionsToMergeCollection.Clear()

        oPosData.MergeLogicalPositions(LogicalPositionIds, PhysicalPositionIds)
    End Sub

    ''' <summary>
    ''' Returns the first ticked position with the given display code, or Nothing when none is
    ''' ticked. The query results are copied into a collection only so the first item can be
    ''' indexed.
    ''' </summary>
    Private Function GetItemFromMergeCollection(ByVal strDispCode As String) As clsPosition
        Dim itemsList = From pos As clsPosition In PositionsToMergeCollection Where pos.strDispCode = strDispCode
        Dim result = New ObservableCollection(Of clsPosition)(itemsList)

        If result.Count = 0 Then
            Return Nothing
        Else
            Return result(0)
        End If
    End Function

    ''' <summary>
    ''' An empty or Nothing layout is ignored, and a layout the grid rejects is logged rather than
    ''' thrown to the caller.
    ''' </summary>
    Public Sub SetGridLayout(ByVal layout As String)
        Try
            If Not String.IsNullOrEmpty(layout) Then
                XamDataGrid_Positions.LoadCustomizations(layout)
            End If

        Catch ex As Exception
            WriteToErrorLog("Positions.SetGridLayout: " & ex.Message)
        End Try
    End Sub

    Public Sub Blink()
        Dim sb As Storyboard = TryFindResource("StoryboardBorderBlinking")
        ' TryFindResource returns Nothing when the storyboard is not defined, and the
        ' null-conditional call then does nothing.
        sb?.Begin(Me)
    End Sub

#Region "Cell to instr on double click"

    ''' <summary>
    ''' Reached only through RouteMouseDoubleClick, with the clicked DataRecordPresenter as sender.
    ''' The active cell's field name chooses the action. The price columns toggle
    ''' take-profit/stop-loss display, PosCurrID toggles the result currency, and PosValue toggles
    ''' the value currency. Any other cell opens a new order sized to the position.
    ''' </summary>
    Private Sub DataGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If XamDataGrid_Positions.ActiveCell Is Nothing Then
            Return
        End If

        ' The double-clicked row also becomes the row that later context-menu commands use.
        selectedDRP = TryCast(sender, DataRecordPresenter)
        If selectedDRP Is Nothing Then
            Return
        End If

        If selectedDRP.DataContext Is Nothing OrElse Not (TypeOf (selectedDRP.DataContext) Is DataRecord) Then
            Return
        End If

        Dim rec As DataRecord = TryCast(selectedDRP.DataContext, DataRecord)
        If rec Is Nothing OrElse Not (TypeOf (rec.DataItem) Is clsPosition) Then
            Return
        End If

        Dim pos As clsPosition = TryCast(rec.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        If XamDataGrid_Positions.ActiveCell.Field.Name = "dblPosSPrx" Or XamDataGrid_Positions.ActiveCell.Field.Name = "dblPosLPrx" Then

            ' Flat positions do not toggle the price-column mode.
            If pos.dblPosCount = 0 Then Return

            ' The clicked row's flag is flipped, and the new value is copied to every position and
            ' logical sub-position so that all rows show the same mode.
            pos.IsTakeProfitStopLossInResult = Not pos.IsTakeProfitStopLossInResult
            For Each item In oPosData.Collection
                item.IsTakeProfitStopLossInResult = pos.IsTakeProfitStopLossInResult
                If item.LogicalPositions IsNot Nothing Then
                    For Each logicalPos In item.LogicalPositions
                        logicalPos.IsTakeProfitStopLossInResult = pos.IsTakeProfitStopLossInResult
                    Next
                End If
            Next

            e.Handled = True

        ElseIf XamDataGrid_Positions.ActiveCell.Field.Name = "PosCurrID" Then

            pos.IsResultInAccountCurrency = Not pos.IsResultInAccountCurrency
            For Each item In oPosData.Collection
                item.IsResultInAccountCurrency = pos.IsResultInAccountCurrency
                If item.LogicalPositions IsNot Nothing Then
                    For Each logicalPos In item.LogicalPositions
                        logicalPos.IsResultInAccountCurrency = pos.IsResultInAccountCurrency
                    Next
                End If
            Next

            e.Handled = True

        ElseIf XamDataGrid_Positions.ActiveCell.Field.Name = "PosValue" Then

            pos.IsValueInAccCurrency = Not pos.IsValueInAccCurrency
            For Each item In oPosData.Collection
                item.IsValueInAccCurrency = pos.IsValueInAccCurrency
                If item.LogicalPositions IsNot Nothing Then
                    For Each logicalPos In item.LogicalPositions
                        logicalPos.IsValueInAccCurrency = pos.IsValueInAccCurrency
                    Next
                End If
            Next

            e.Handled = True

        Else
            ' For Majors, Crosses and Futures the absolute count is converted to lots. For a
            ' BASE_LOT of 1000, a count of -2500 gives 2.5, which CLng rounds to the even value 2.
            Dim newCount As Long = CLng(Math.Abs(pos.dblPosCount))
            If (pos.IntKind = InstrumentKind.Majors) Or (pos.IntKind = InstrumentKind.Crosses) Or (pos.IntKind = InstrKindEnum.Futures) Then
                newCount = CLng(Math.Abs(pos.dblPosCount) / BASE_LOT)
            End If

            DeltaFormsManager.OpenNewOrder(pos.strDispCode, newCount)

            e.Handled = True

        End If
    End Sub

#End Region

#End Region

#Region "Command handlers"

#Region "Merge"

    ''' <summary>
    ''' The merge tick column and the logical-position date column appear as soon as any top-level
    ''' record is expanded.
    ''' </summary>
    Private Sub XamDataGrid_Positions_RecordExpanded(sender As Object, e As RecordExpandedEventArgs)
        For Each rec As Record In XamDataGrid_Positions.Records
            If rec.IsExpanded Then
                Field_MergeThisPos.Visibility = Visibility.Visible
                Field_LogicPosDate.Visibility = Visibility.Visible
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' The two merge columns are hidden only when no top-level record remains expanded.
    ''' </summary>
    Private Sub XamDataGrid_Positions_RecordCollapsed(sender As Object, e As RecordCollapsedEventArgs)
        For Each rec As Record In XamDataGrid_Positions.Records
            If rec.IsExpanded Then
                Return
            End If
        Next

        Field_MergeThisPos.Visibility = Visibility.Collapsed
        Field_LogicPosDate.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Applies the same check at load, so the merge columns start hidden unless a record is already
    ''' expanded.
    ''' </summary>
    Private Sub XamDataGrid_Positions_Loaded(sender As Object, e As RoutedEventArgs)
        For Each rec As Record In XamDataGrid_Positions.Records
            If rec.IsExpanded Then
                Return
            End If
        Next

        Field_MergeThisPos.Visibility = Visibility.Collapsed
        Field_LogicPosDate.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The Merge item is found by name among the menu's items. It is enabled only when two or more
    ''' positions are ticked, which matches the minimum MergeCheckedPositions requires.
    ''' </summary>
    Private Sub ContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        If sender Is Nothing OrElse Not (TypeOf (sender) Is ContextMenu) Then
            Return
        End If

        Dim MergeMenu As Object = Nothing
        For Each obj In TryCast(sender, ContextMenu).Items
            If TypeOf (obj) Is MenuItem AndAlso TryCast(obj, MenuItem).Name = "menuItem_Merge" Then
                MergeMenu = obj
                Exit For
            End If
        Next

        If MergeMenu Is Nothing Then
            Return
        End If

        ' MergeMenu is typed as Object, so IsEnabled is set through late binding.
        MergeMenu.IsEnabled = PositionsToMergeCollection.Count > 1
    End Sub

    ''' <summary>
    ''' The control's Name is parsed as a Help value to choose the help form id. If the parse fails,
    ''' the id for Help.PositionsGrid is used instead.
    ''' </summary>
    Private Sub HelpExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Dim helpSection As Help = 0
        Dim enumSuccess As Boolean = System.Enum.TryParse(Name, helpSection)
        If enumSuccess Then
            System.Diagnostics.Process.Start(redirectASP & "ID=" & PageTypeEnum.Help & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & CInt(helpSection))
        Else
            System.Diagnostics.Process.Start(redirectASP & "ID=" & PageTypeEnum.Help & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & CInt(Help.PositionsGrid))
        End If
    End Sub


    ''' <summary>
    ''' The row's close button carries its clsPosition in Tag. The position's DontShowClosePosButton
    ''' flag is set first and reset when the market is closed. When the user has turned off the
    ''' close-position window, the order is sent at once through ClosePosition.
    ''' </summary>
    Private Sub ButtonClose_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf (sender) IsNot Control Then Return
        Dim ctrl As Control = CType(sender, Control)

        Dim pos As clsPosition = TryCast(ctrl.Tag, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        pos.DontShowClosePosButton = True

        If Not UserSettings.DontShowClosePositionWindow Then
            DeltaFormsManager.OpenClosePosition(pos, False)
        Else
            If Not pos.CurInstrument.IsMrktOpen Then
                pos.DontShowClosePosButton = False
                DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Message,,
                             Name, MessageTypeEnum.Info)
            Else
                ClosePosition(pos)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes by sending a market order on the opposite side for the absolute grid amount, FX in
    ''' lots. A count above zero sells (-1), a count below zero buys (1), and a zero count sends nothing and
    ''' returns Nothing. A declined confirmation, an unknown instrument or an exception also return
    ''' Nothing, and each of these restores the close button.
    ''' </summary>
    Private Function ClosePosition(ByVal position As clsPosition) As clsNewOrd
        Dim sngBuySell As Integer = 0
        ' The grid shows FX in units, an order takes lots (clsNewOrd multiplies by lngOneLot).
        Dim qty As Double = Math.Abs(position.GridPosCount)
        ' Example: a GridPosCount of -25000 with lngOneLot at 10000 gives qty 2.5 lots, and
        ' because the count is negative the order buys.
        If position.IntKind = InstrumentKind.Majors Or position.IntKind = InstrumentKind.Crosses Then qty = qty / oClnPrms.lngOneLot
        Try
            If position.dblPosCount > 0 Then
                sngBuySell = -1
            ElseIf position.dblPosCount < 0 Then
                sngBuySell = 1
            End If

            If sngBuySell <> 0 Then
                ' The instrument is looked up by id in calc; if it is not found, the user sees a
                ' message, the event is logged and no order is sent.
                Dim instr As clsInstr = calc.getInstrByInstrID(position.lngInstrID)
                If instr IsNot Nothing Then

                    ' If the user declines the confirmation, no order is created and the close
                    ' button flag is reset.
                    If oNewOrdsData.ConfirmMarketOrder(instr, qty, CType(sngBuySell, BuySell), Me.Name) Then
                        Dim ord As clsNewOrd

                        ' For a logical position the call passes 1 and its lngClnPosID, where a
                        ' physical position passes 0 and 0 and the final pair of flags differs.
                        ' All other arguments are the same in both calls.
                        If position.IsLogicalPos Then
                            ord = oNewOrdsData.CreateNewOrder(position.lngInstrID, position.strDispCode,
                                        CType(sngBuySell, BuySell), qty, position.dblCurPrice, 0,
                                        OrdType.Market, OrdValidity.Day, UserSettings.ClickAndDeal,
                                        1, 0, False, Nothing, True, position.lngClnPosID, False, False)
                        Else
                            ord = oNewOrdsData.CreateNewOrder(position.lngInstrID, position.strDispCode,
                                        CType(sngBuySell, BuySell), qty, position.dblCurPrice, 0,
                                        OrdType.Market, OrdValidity.Day, UserSettings.ClickAndDeal,
                                        0, 0, False, Nothing, True, 0, True, False)
                        End If

                        Return ord

                    Else
                        position.DontShowClosePosButton = False
                    End If

                Else
                    position.DontShowClosePosButton = False
                    DeltaFormsManager.ShowDialogWindow(My.Resources.UnknownInstrument, "", DeltaDialogTypeEnum.Message,,
                                Name, MessageTypeEnum.Info)
                    WriteToErrorLog("ClosePosition: The instrument ID = " & position.lngInstrID & " is not subscribed.")
                End If
            End If

        Catch ex As Exception
            WriteToErrorLog("ClosePosition " & ex.Message)
            position.DontShowClosePosButton = False
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a chart for the right-clicked row's feed code. The False flag differs from the True
    ''' sent by imgAddChart_MouseDown.
    ''' </summary>
    Private Sub menuItem_AddChart_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        DeltaEvents.RaiseAddChartEvent(pos.FeedCode, False)
    End Sub

    ''' <summary>
    ''' Opens the LSP window for the right-clicked row's position.
    ''' </summary>
    Private Sub menuItem_LSPos_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)

        DeltaFormsManager.OpenLSPWindow(pos)
    End Sub

    Private Sub menuItem_CondOrders_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        OpenCondOrdersForm(pos)
    End Sub

    ''' <summary>
    ''' The history window opens only when the row's display code resolves to an instrument in
    ''' oInstData.
    ''' </summary>
    Private Sub menuItem_PosHistory_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        Dim instr As clsInstr = oInstData.getInstrByDCode(pos.strDispCode)
        If instr Is Nothing Then
            Return
        End If

        DeltaFormsManager.OpenPositionHistory(instr)
    End Sub

    ''' <summary>
    ''' Follows the same flow as ButtonClose_Click, but the position comes from selectedDRP. The
    ''' returned order is not used.
    ''' </summary>
    Private Sub menuItem_ClosePosition_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        pos.DontShowClosePosButton = True

        If Not UserSettings.DontShowClosePositionWindow Then
            DeltaFormsManager.OpenClosePosition(pos, False)
        Else

            If Not pos.CurInstrument.IsMrktOpen Then
                pos.DontShowClosePosButton = False
                DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Message,,
                             Name, MessageTypeEnum.Info)
            Else
                Dim newOrd As clsNewOrd = ClosePosition(pos)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always opens the close-position window, passing True, whatever the
    ''' DontShowClosePositionWindow setting is.
    ''' </summary>
    Private Sub menuItem_MAClosePosition_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        DeltaFormsManager.OpenClosePosition(pos, True)
    End Sub


    ''' <summary>
    ''' Only logical positions react to the tick. Clicking a ticked one removes it; clicking an
    ''' unticked one adds it, unless it shows nonzero long or short prices.
    ''' </summary>
    Private Sub mergeCheck_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim elem As FrameworkElement = TryCast(sender, FrameworkElement)
        If elem Is Nothing Then Return

        Dim pos As clsPosition = TryCast(elem.Tag, clsPosition)

        If pos.IsLogicalPos Then
            If pos.MergeThisPos Then
                Try
                    PositionsToMergeCollection.Remove(pos)
                    pos.MergeThisPos = False
                Catch ex As Exception
                    WriteToErrorLog("PositionsGrid, mergeCheck_MouseDown, Error while removing position from PositionsToMergeCollection : " & ex.Message)
                End Try
            Else
                If pos.dblPosLPrx <> 0 Or pos.dblPosSPrx <> 0 Then
                    'cannot merge since position profit of open pos are displayed in results
                    DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.LogPosMergeWarning, Environment.NewLine), "", DeltaDialogTypeEnum.Message,, "", MessageTypeEnum.Info)
                    Return
                End If

                ' Ticking a position with another display code first clears the earlier picks. For
                ' example, ticking A1, then A2, then B1 leaves only B1 in the list.
                If PositionsToMergeCollection.Count > 0 Then
                    If pos.strDispCode <> PositionsToMergeCollection(0).strDispCode Then
                        'clear PositionsToMergeCollection if we’ve just select an item that has another DisplayCode
                        For Each selectedItem In PositionsToMergeCollection
                            selectedItem.MergeThisPos = False
                        Next
                        PositionsToMergeCollection.Clear()
                    End If

                    PositionsToMergeCollection.Add(pos)
                    pos.MergeThisPos = True
                Else
                    PositionsToMergeCollection.Add(pos)
                    pos.MergeThisPos = True
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' An empty feed code with True is sent, unlike the row menu command, which sends a feed code
    ''' with False.
    ''' </summary>
    Private Sub imgAddChart_MouseDown(sender As Object, e As MouseButtonEventArgs)
        DeltaEvents.RaiseAddChartEvent(String.Empty, True)
    End Sub

    ''' <summary>
    ''' Positions are reloaded before accounts.
    ''' </summary>
    Private Sub imgRefreshPos_MouseDown(sender As Object, e As MouseButtonEventArgs)
        oPosData.UpdatePositions(True)
        oAccData.UpdateAccounts()
    End Sub

    Private Sub menuItem_PriceWindow_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        ' The lookup result is passed as is, even when the display code finds no instrument.
        DeltaFormsManager.OpenPriceWindow(oInstData.getInstrByDCode(pos.strDispCode), "")
    End Sub

    Private Sub menuItem_PriceActivity_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        DeltaFormsManager.OpenPriceActivity(oInstData.getInstrByDCode(pos.strDispCode))
    End Sub

    Private Sub menuItem_Level2_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        ' Level 2 subscription is skipped when oLevel2Data has not been created.
        If oLevel2Data IsNot Nothing Then
            oLevel2Data.Subscribe(pos.FeedCode)
        End If
    End Sub

    Private Sub menuItem_Merge_Click(sender As Object, e As RoutedEventArgs)
        MergeCheckedPositions()
    End Sub

    ''' <summary>
    ''' For a non-flat position, this opens the LSP window and then makes active the grid cell whose
    ''' presenter holds the clicked text. It does this by comparing the presenter against each cell
    ''' of every sorted record. A failed cast of the sender is logged.
    ''' </summary>
    Private Sub TextSet_MouseDown(sender As Object, e As MouseButtonEventArgs)

        Try

            Dim pos As clsPosition = TryCast(CType(sender, System.Windows.Controls.TextBlock).Tag, clsPosition)
            If pos Is Nothing Then
                Return
            End If
            If pos.dblPosCount = 0 Then
                Return
            End If
            DeltaFormsManager.OpenLSPWindow(pos)

            Dim cvp As CellValuePresenter = GetParentCellValuePresenter(CType(sender, DependencyObject))

            For Each rec As Infragistics.Windows.DataPresenter.DataRecord In Me.XamDataGrid_Positions.RecordManager.Sorted
                For Each dataCell As Infragistics.Windows.DataPresenter.Cell In rec.Cells
                    Dim cvptmp = Infragistics.Windows.DataPresenter.CellValuePresenter.FromCell(dataCell)
                    If cvp Is cvptmp Then
                        XamDataGrid_Positions.ActiveCell = dataCell
                    End If
                Next
            Next

        Catch ex As Exception
            WriteToErrorLog("PositionGrid.TextSet_MouseDown: " & ex.Message)
        End Try
    End Sub

    Private Sub TextCondOrd_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' The sender is late-bound, and its DataContext is expected to expose DataItem. Passing
        ' True limits the form to this position's own conditional order.
        Dim pos As clsPosition = TryCast(sender.DataContext.DataItem, clsPosition)
        If pos IsNot Nothing Then OpenCondOrdersForm(pos, True)
    End Sub

    ''' <summary>
    ''' Walks up the tree one parent at a time, using the logical parent where there is no visual
    ''' parent. It stops at the first CellValuePresenter, or returns Nothing when it reaches a root.
    ''' </summary>
    Public Function GetParentCellValuePresenter(ByVal child As DependencyObject) As CellValuePresenter

        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
        If IsNothing(parent) = True Then
            parent = LogicalTreeHelper.GetParent(child)
            If IsNothing(parent) Then
                Return Nothing
            End If
        End If
        If TypeOf parent Is CellValuePresenter Then
            Return TryCast(parent, CellValuePresenter)
        End If
        Return GetParentCellValuePresenter(parent)

    End Function

    Private Sub menuItem_NewOrder_Click(sender As Object, e As RoutedEventArgs)
        If selectedDRP Is Nothing OrElse selectedDRP.DataRecord Is Nothing Then
            Return
        End If

        Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        ' Opens a new order with a quantity of 1, unlike the double-click path, which uses the
        ' position's size.
        DeltaFormsManager.OpenNewOrder(oInstData.getInstrByDCode(pos.strDispCode), 1)
    End Sub

    Private Sub imgTradingStatistic_MouseDown(sender As Object, e As MouseButtonEventArgs)
        DeltaFormsManager.OpenTradingStatistic()
    End Sub

    Private Sub OpenCondOrdersForm(ByVal pos As clsPosition, Optional ByVal onlyThisOrder As Boolean = False)
        Try
            If Not pos Is Nothing Then
                If pos.isFromCondOrder Then
                    Dim ord As clsOrder = oOrdrData.GetOrdItem(pos.PositionOpenOrdId)
                    If Not ord Is Nothing Then
                        ' Open them via the original order. This covers all the parent-child heirarchy order lines.
                        DeltaFormsManager.OpenConditionalOrders(ord)
                    Else
                        ' Open them via OrderID only. This covers the currently open child order (and no others)
                        DeltaFormsManager.OpenConditionalOrders(pos.PositionOpenOrdId)
                    End If
                Else
                    ' A position not opened by a conditional order shows the instrument's
                    ' conditional orders, unless only its own order was asked for; in that case
                    ' nothing opens.
                    If onlyThisOrder = False Then
                        Dim instr As clsInstr = oInstData.getInstrByDCode(pos.strDispCode)
                        If Not instr Is Nothing Then
                            DeltaFormsManager.OpenConditionalOrders(instr)
                        End If
                    Else
                        Return
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToErrorLog("positions OpenCondOrdersForm " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The summary values are read live from oClnPrms on each access. SubDispacherPosGrid tells
    ''' bindings when to read them again.
    ''' </summary>
    Public ReadOnly Property ProfitLost As Double
        Get
            Return oClnPrms.TotalPL
        End Get
    End Property

    Public ReadOnly Property Equity As Double
        Get
            Return oClnPrms.ClientEquity
        End Get
    End Property

    Public ReadOnly Property ClientCurrency As String
        Get
            Return oClnPrms.strClnCurrency
        End Get
    End Property

    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return XamDataGrid_Positions.SaveCustomizations()
        End Get
    End Property

    Public ReadOnly Property TotalUM As Double
        Get
            ' A NaN total is shown as 0; any other value is rounded to two decimals.
            Dim result = oClnPrms.TotalUsedMargin
            If Not Double.IsNaN(result) Then
                Return Math.Round(result, 2)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property TotalFreeMargin As Double
        Get
            Dim result = oClnPrms.TotalFreeMargin
            If Not Double.IsNaN(result) Then
                Return Math.Round(result, 2)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Free margin as a percentage of the rounded used margin. For example, free 1500 with used
    ''' 1000 gives 150. Zero used margin gives 100, and a NaN free margin gives 0.
    ''' </summary>
    Public ReadOnly Property TotalFMPercent As Double
        Get
            Dim result = oClnPrms.TotalFreeMargin
            If Not Double.IsNaN(result) Then
                If TotalUM <> 0 Then
                    result = (result * 100) / TotalUM
                    Return Math.Round(result, 2)
                Else
                    Return 100
                End If
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property ProfitLostCFD As Double
        Get
            ' A library error is turned into NaN. Rounding keeps NaN, so the tooltip then shows
            ' the culture's NaN text.
            Dim libErr = DTError.NoError
            Dim result = calc.GetPositionPLByInstrumentKind(InstrKindEnum.CFD, libErr)
            If libErr = DTError.NoError Then
                Return result
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    Public ReadOnly Property ProfitLostFX As Double
        Get
            Dim libErr = DTError.NoError
            Dim result = calc.GetPositionPLByInstrumentKind(InstrKindEnum.FX, libErr)
            If libErr = DTError.NoError Then
                Return result
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    Public ReadOnly Property BestExecTotalProfit As Double
        Get
            Dim libErr = DTError.NoError
            Dim result = calc.GetPositionBestExecTotalProfit(libErr)
            If libErr = DTError.NoError Then
                Return result
            Else
                Return Double.NaN
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sums the absolute values of all positions in the client currency. Values already flagged as
    ''' being in the account currency are added as they are; the others go through calc.CurrConvert.
    ''' An exception is logged, and the sum built up to that point is returned.
    ''' </summary>
    Public ReadOnly Property SumValue As Double
        Get
            Dim result As Double = 0
            Dim pos As clsPosition

            Dim liberr As DTError
            Try
                If oPosData IsNot Nothing Then
                    For i As Integer = 0 To oPosData.Collection.Count - 1
                        pos = oPosData.Collection(i)

                        If pos.IsValueInAccCurrency Then
                            result += Math.Abs(pos.PosValue)
                        Else
                            ' When the instrument's first currency differs from the client
                            ' currency, the conversion starts from strPosCurrID; otherwise it
                            ' starts from that first currency.
                            If pos.CurInstrument.FirstCurrency <> oClnPrms.strClnCurrency Then
                                result += Math.Abs(calc.CurrConvert(pos.strPosCurrID, pos.PosValue, oClnPrms.strClnCurrency, "BS", liberr))

                            Else
                                result += Math.Abs(calc.CurrConvert(pos.CurInstrument.FirstCurrency, pos.PosValue, oClnPrms.strClnCurrency, "BS", liberr))

                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                WriteToErrorLog("Positions Grid error calculating SumValue: " & ex.Message)
            End Try

            Return result
        End Get

    End Property

    Public ReadOnly Property TooltipSumValue As String
        Get
            ' Example: 1234567.891 becomes "1,234,567.89" followed by the client currency, using
            ' the current culture's separators.
            Return Math.Round(SumValue, 2).ToString("###,##0.00") & " " & ClientCurrency
        End Get
    End Property

    Public ReadOnly Property TooltipPLCFD As String
        Get
            Return Math.Round(ProfitLostCFD, 2).ToString("###,##0.00") & " " & ClientCurrency
        End Get
    End Property
    Public ReadOnly Property TooltipPLFX As String
        Get
            Return Math.Round(ProfitLostFX, 2).ToString("###,##0.00") & " " & ClientCurrency
        End Get
    End Property
    Public ReadOnly Property TooltipBEstExecProfit As String
        Get
            Return Math.Round(BestExecTotalProfit, 2).ToString("###,##0.00") & " " & ClientCurrency
        End Get
    End Property

    ''' <summary>
    ''' True only when Company exists and is not in spread-betting mode. A missing Company gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property HidePL_CFD_FX As Boolean
        Get
            If Company IsNot Nothing AndAlso Not Company.SpreadBetting Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property GeneralSettings As DeltaUserSettings.clsUserSettings
        Get
            Return UserSettings
        End Get
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Exceptions thrown by listeners are swallowed, so one failing binding does not stop the later
    ''' notifications in SubDispacherPosGrid.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Opens the instrument-info page for the right-clicked row's feed code and the account type. A
    ''' failure to start the process is logged.
    ''' </summary>
    Private Sub menuItem_InstrInfo_Click(sender As Object, e As RoutedEventArgs)

        If Not selectedDRP Is Nothing Then

            Dim pos As clsPosition = TryCast(selectedDRP.DataRecord.DataItem, clsPosition)

            If Not pos Is Nothing Then

                Try
                    System.Diagnostics.Process.Start(redirectASP & "ID=" & PageTypeEnum.InstrumentInfo &
                                                     "&LCID=" & CurrentLangLocaleID &
                                                     "&IC=" & pos.CurInstrument.FeedCode &
                                                     "&U=" & CInt(oClnPrms.accType))
                Catch ex As Exception
                    WriteToErrorLog("PositionsGrid open instrument info error: " & ex.Message)
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Demo accounts get the page with the feed code and account type. Live accounts also get an AC
    ''' value produced by myCript from clnAccSID. Any other account type opens nothing.
    ''' </summary>
    Private Sub image_MouseDown(sender As Object, e As MouseButtonEventArgs)

        Dim pos As clsPosition = TryCast(sender.DataContext.DataItem, clsPosition)
        If pos Is Nothing Then
            Return
        End If

        Dim instr As clsInstr = pos.CurInstrument
        If instr Is Nothing Then
            Return
        End If

        Try
            If oClnPrms.accType = AccountType.Demo Then
                System.Diagnostics.Process.Start(redirectASP & "ID=" & PageTypeEnum.InstrumentInfo &
                                             "&LCID=" & CurrentLangLocaleID &
                                             "&IC=" & instr.FeedCode &
                                             "&U=" & CInt(oClnPrms.accType))
            ElseIf oClnPrms.accType = AccountType.Live Then
                System.Diagnostics.Process.Start(redirectASP & "ID=" & PageTypeEnum.InstrumentInfo &
                                             "&LCID=" & CurrentLangLocaleID &
                                             "&IC=" & instr.FeedCode &
                                             "&AC=" & myCript(oClnPrms.clnAccSID) &
                                             "&U=" & CInt(oClnPrms.accType))
            End If

        Catch ex As Exception
            WriteToErrorLog("Positions Grid open instrument info error: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Private methods"


    Private Sub OnDeltaLivePrice(sender As Object, e As EventArgs)
        SubDispacherPosGrid()
    End Sub


    ''' <summary>
    ''' Notifications go out only while UpdateOnQuotes equals 1. The tooltip strings are raised
    ''' rather than their underlying P/L and sum properties.
    ''' </summary>
    Private Sub SubDispacherPosGrid()
        If UpdateOnQuotes <> 1 Then Return

        OnPropertyChanged("ProfitLost")
        OnPropertyChanged("Equity")
        OnPropertyChanged("TotalFMPercent")
        OnPropertyChanged("TotalFreeMargin")
        OnPropertyChanged("TotalUM")
        OnPropertyChanged("TooltipPLCFD")
        OnPropertyChanged("TooltipPLFX")
        OnPropertyChanged("TooltipSumValue")
        OnPropertyChanged("TooltipBEstExecProfit")

    End Sub

    ''' <summary>
    ''' Non-position items are hidden, and positions with a nonzero count are shown. A flat position
    ''' stays visible only while it has at least one logical sub-position; for example, count 0 with
    ''' two logical positions is shown, and count 0 with none is hidden.
    ''' </summary>
    Private Shared Function FilterPositions(ByVal obj As Object) As Boolean

        If TypeOf obj Is clsPosition Then
            Dim pos As clsPosition = TryCast(obj, clsPosition)
            If pos Is Nothing Then Return False

            If Not pos.dblPosCount = 0 Then
                Return True
            Else
                If pos.LogicalPositions Is Nothing Then
                    Return False
                ElseIf pos.LogicalPositions.Count = 0 Then
                    Return False
                Else
                    Return True
                End If
            End If
        Else
            Return False
        End If
    End Function

    Private Sub SaveDefaultPositionGrid(sender As Object, e As EventArgs)
        SubDispacherSaveDefaultPositionGrid()
    End Sub

    ''' <summary>
    ''' FileMode.Create replaces any earlier file at the same path the constructor loads from.
    ''' </summary>
    Private Sub SubDispacherSaveDefaultPositionGrid()
        Try
            Using _stream As New FileStream(UserSettingsPath & "\PositionsGrid.xml", FileMode.Create)
                XamDataGrid_Positions.SaveCustomizations(_stream)
                _stream.Close()
            End Using
        Catch ex As Exception
            WriteToErrorLog("Error occurred while saving PositionsGrid : " & ex.Message)
        End Try
    End Sub

    Private Sub LoadDefaultPositionGrid(sender As Object, e As EventArgs)
        SubDispacherLoadDefaultPositionGrid()
    End Sub

    ''' <summary>
    ''' Restores the layout captured in the constructor; nothing happens when that capture is empty.
    ''' </summary>
    Private Sub SubDispacherLoadDefaultPositionGrid()
        If Not gridDefaultCustomization = String.Empty Then
            XamDataGrid_Positions.LoadCustomizations(gridDefaultCustomization)
        End If
    End Sub

    ''' <summary>
    ''' Shared, and it runs in the tunnelling phase for any DataRecordPresenter. It deselects the
    ''' previously right-clicked row, which may belong to another grid, then selects and activates
    ''' the new one so the context menu acts on it.
    ''' </summary>
    Private Shared Sub DataRecordPresenter_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        If selectedDRP IsNot Nothing Then
            selectedDRP.IsSelected = False
        End If

        selectedDRP = TryCast(sender, DataRecordPresenter)
        If selectedDRP IsNot Nothing Then
            selectedDRP.IsSelected = True
            selectedDRP.IsActive = True
        End If
    End Sub

    ''' <summary>
    ''' Class handlers fire for presenters in every XamDataGrid. Only those that sit inside a
    ''' PositionsGrid are passed to its instance handler.
    ''' </summary>
    Private Shared Sub RouteMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim grid As PositionsGrid = FindOwningGrid(TryCast(sender, DependencyObject))
        If grid IsNot Nothing Then grid.DataGrid_MouseDoubleClick(sender, e)
    End Sub

    ''' <summary>
    ''' Climbs visual parents until it finds a PositionsGrid, or returns Nothing at the root.
    ''' </summary>
    Private Shared Function FindOwningGrid(ByVal element As DependencyObject) As PositionsGrid
        While element IsNot Nothing AndAlso TypeOf element IsNot PositionsGrid
            element = VisualTreeHelper.GetParent(element)
        End While
        Return TryCast(element, PositionsGrid)
    End Function

    Private Sub DeltaEvents_Refresh()
        ' Posting to the application dispatcher runs the refresh on the UI thread, whichever
        ' thread raised the event.
        Application.Current.Dispatcher.BeginInvoke(Sub() lcv.Refresh(), System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ''' <summary>
    ''' Opens the field chooser at the mouse, kept on screen like the other grids' choosers.
    ''' </summary>
    Private Sub XamDataGrid_Positions_FieldChooserOpening(ByVal sender As Object, ByVal e As FieldChooserOpeningEventArgs)
        Try
            Dim p As Point = DirectCast(e.Source, XamDataGrid).PointToScreen(Mouse.GetPosition(Me))
            e.ToolWindow.Top = p.Y
            e.ToolWindow.Left = p.X
            ' Keeps the chooser on screen. For example, a screen height of 1080, a window height
            ' of 300 and a top of 900 move the top to 1080 - 300 - 50 = 730.
            If e.ToolWindow.Top + e.ToolWindow.Height > Screen.Height Then
                e.ToolWindow.Top = Screen.Height - e.ToolWindow.Height - 50
            End If
            If e.ToolWindow.Left + e.ToolWindow.Width > Screen.Width Then
                e.ToolWindow.Left = Screen.Width - e.ToolWindow.Width - 30
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only for the MergeThisPos and HiddenField fields, and True for every other
    ''' field.
    ''' </summary>
    Private Shared Function CheckFieldVisibility(ByVal f As Field) As Boolean
        Return Not (f.Name = "MergeThisPos" Or f.Name = "HiddenField")
    End Function

#End Region

End Class
