' A window for inspecting and editing saved grid layouts for the grids hosted in the main window.
' The user opens a layouts file, and its first layout becomes SelectedLayout, which is applied at
' once through frmLayoutManager.ApplyLayout. A list built from the GridTypes enum shows one row
' per grid kind; activating a row opens a text editor holding that kind's stored customization
' string, and the editor's Tag remembers which grid is being edited. Editor buttons copy text from
' the live grid (SaveCustomizations), push text into the live grid (LoadCustomizations), or store
' it into SelectedLayout and apply it. Menu items save the whole holder back to LastOpenFile or to
' a new path.
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Helpers
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

''' <summary>
''' Public properties raise PropertyChanged through OnPropertyChanged when set, so anything
''' observing this window through INotifyPropertyChanged sees the new values.
''' </summary>
Public Class frmLayoutEditor
    Inherits Controls.MyWindowClass
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Path used by Save; it stays Nothing until Open or Save As assigns it.
    ''' </summary>
    Private _lastOpenFile As String = Nothing

    ''' <summary>
    ''' mainWin is stored before anything else because the Get/Set helpers reach the grids through
    ''' its content panes; the width is capped at Screen.Width.
    ''' </summary>
    Public Sub New(win As MainWindow)
        mainWin = win
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        LoadLayoutsGrids()
        Me.MaxWidth = Screen.Width
    End Sub
    Private _layouts As clsLayoutsHolder
    ''' <summary>
    ''' Replaced as a whole when a file is opened; miSave and miSaveAs do nothing while it is
    ''' Nothing.
    ''' </summary>
    Public Property Layouts As clsLayoutsHolder
        Get
            Return _layouts
        End Get
        Set(value As clsLayoutsHolder)
            _layouts = value
            OnPropertyChanged("Layouts")
        End Set
    End Property
    Public Property LastOpenFile As String
        Get
            Return _lastOpenFile
        End Get
        Set(value As String)
            _lastOpenFile = value
            OnPropertyChanged("LastOpenFile")
        End Set
    End Property
    Private _selectedLayout As Layout
    ''' <summary>
    ''' Setting this also calls frmLayoutManager.ApplyLayout with the new value, so every selection
    ''' change, including the automatic pick after opening a file, takes effect immediately.
    ''' </summary>
    Public Property SelectedLayout As Layout
        Get
            Return _selectedLayout
        End Get
        Set(value As Layout)
            _selectedLayout = value
            OnPropertyChanged("SelectedLayout")
            frmLayoutManager.ApplyLayout(value)
        End Set
    End Property
    ''' <summary>
    ''' Main window whose content panes hold the grids that are read from and written to here.
    ''' </summary>
    Private mainWin As MainWindow
    ''' <summary>
    ''' Exposes the same shared UserSettings object that the quote-panel toggle handlers change.
    ''' </summary>
    Public ReadOnly Property GeneralSettings As DeltaUserSettings.clsUserSettings
        Get
            Return UserSettings
        End Get
    End Property
    Public Property GridsLayouts As New ObservableCollectionEx(Of GridLayout)
    ''' <summary>
    ''' Builds one GridLayout row per GridTypes value, in enum order; Clear comes first so a second
    ''' call does not duplicate rows.
    ''' </summary>
    Private Sub LoadLayoutsGrids()
        If GridsLayouts Is Nothing Then GridsLayouts = New ObservableCollectionEx(Of GridLayout)
        GridsLayouts.Clear()
        For Each version In [Enum].GetValues(GetType(GridTypes))
            GridsLayouts.Add(New GridLayout With {.Type = version})
        Next
    End Sub

    ''' <summary>
    ''' Reads the live customization string from the grid matching type and, when
    ''' setToSelectedLayout is True, also copies it into SelectedLayout. Each case casts the pane
    ''' content to one specific control, so a pane holding anything else throws; the error is shown
    ''' and logged and the result stays empty. There is no L2Orders case, so that value, like any
    ''' other unmatched value, returns String.Empty. The only call in this class passes False.
    ''' </summary>
    Private Function GetCurrentLayout(type As GridTypes, setToSelectedLayout As Boolean) As String
        Dim res As String = String.Empty
        Try
            Select Case type
                Case GridTypes.Quotes0
                    res = DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_0.Content, QuotesControl).XamDataGrid1, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.QuotesGridLayout(0) = res
                Case GridTypes.Quotes1
                    res = DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_1.Content, QuotesControl).XamDataGrid1, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.QuotesGridLayout(1) = res
                Case GridTypes.Quotes2
                    res = DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_2.Content, QuotesControl).XamDataGrid1, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.QuotesGridLayout(2) = res
                Case GridTypes.Quotes3
                    res = DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_3.Content, QuotesControl).XamDataGrid1, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.QuotesGridLayout(3) = res
                Case GridTypes.Positions
                    res = DirectCast(DirectCast(mainWin.ContentPane_Positions.Content, PositionsGrid).XamDataGrid_Positions, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.PositionsGridLayout = res
                Case GridTypes.Orders
                    res = DirectCast(DirectCast(mainWin.ContentPane_Orders.Content, AttachToOrdersGrid).XamDataGrid_Orders, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.OrdersGridLayout = res
                Case GridTypes.GATOrders
                    res = DirectCast(DirectCast(mainWin.ContentPane_TimeOrders.Content, OrdersGatsbyControl).XamDataGrid_GATOrders, Infragistics.Windows.DataPresenter.DataPresenterBase).SaveCustomizations
                    If setToSelectedLayout Then SelectedLayout.GATOrdersGridLayout = res
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            WriteToErrorLog("frmLayoutEditor GetCurrentLayout: " & ex.Message)
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Loads a customization string into the live grid matching type. When layoutText is Nothing,
    ''' the string stored in SelectedLayout for that grid is used instead; an empty string is passed
    ''' through as given. L2Orders has no case here, so nothing happens for it. Failures are shown
    ''' and logged.
    ''' </summary>
    Private Sub SetCurrentLayout(type As GridTypes, Optional layoutText As String = Nothing)
        Try
            Select Case type
                Case GridTypes.Quotes0
                    DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_0.Content, QuotesControl).XamDataGrid1, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.QuotesGridLayout(0), layoutText))
                Case GridTypes.Quotes1
                    DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_1.Content, QuotesControl).XamDataGrid1, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.QuotesGridLayout(1), layoutText))
                Case GridTypes.Quotes2
                    DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_2.Content, QuotesControl).XamDataGrid1, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.QuotesGridLayout(2), layoutText))
                Case GridTypes.Quotes3
                    DirectCast(DirectCast(mainWin.ContentPane_QuoteGrid_3.Content, QuotesControl).XamDataGrid1, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.QuotesGridLayout(3), layoutText))
                Case GridTypes.Positions
                    DirectCast(DirectCast(mainWin.ContentPane_Positions.Content, PositionsGrid).XamDataGrid_Positions, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.PositionsGridLayout, layoutText))
                Case GridTypes.Orders
                    DirectCast(DirectCast(mainWin.ContentPane_Orders.Content, AttachToOrdersGrid).XamDataGrid_Orders, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.OrdersGridLayout, layoutText))
                Case GridTypes.GATOrders
                    DirectCast(DirectCast(mainWin.ContentPane_TimeOrders.Content, OrdersGatsbyControl).XamDataGrid_GATOrders, DataPresenterBase).LoadCustomizations(If(layoutText Is Nothing, SelectedLayout.GATOrdersGridLayout, layoutText))
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            WriteToErrorLog("frmLayoutEditor SetCurrentLayout: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the editor with the string SelectedLayout stores for this grid kind, labelled with the
    ''' enum name. If SelectedLayout is Nothing, the property read throws before Edit runs, so the
    ''' editor stays hidden and the Tag keeps its earlier value.
    ''' </summary>
    Private Sub EditLayout(type As GridTypes)
        Try
            Select Case type
                Case GridTypes.Quotes0
                    Edit(SelectedLayout.QuotesGridLayout(0), type.ToString())
                Case GridTypes.Quotes1
                    Edit(SelectedLayout.QuotesGridLayout(1), type.ToString())
                Case GridTypes.Quotes2
                    Edit(SelectedLayout.QuotesGridLayout(2), type.ToString())
                Case GridTypes.Quotes3
                    Edit(SelectedLayout.QuotesGridLayout(3), type.ToString())
                Case GridTypes.Positions
                    Edit(SelectedLayout.PositionsGridLayout, type.ToString())
                Case GridTypes.Orders
                    Edit(SelectedLayout.OrdersGridLayout, type.ToString())
                Case GridTypes.L2Orders
                    Edit(SelectedLayout.L2OrdersGridLayout, type.ToString())
                Case GridTypes.GATOrders
                    Edit(SelectedLayout.GATOrdersGridLayout, type.ToString())
            End Select
            ' The Tag is set only after the editor is filled, and the Save, Get and Set handlers
            ' cast it back with CType to know which grid they target.
            txtEditor.Tag = type
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            WriteToErrorLog("frmLayoutEditor EditLayout: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the editor panel and fills its text and caption; it does not set the Tag.
    ''' </summary>
    Private Sub Edit(text As String, title As String)
        gridEditor.Visibility = Windows.Visibility.Visible
        txtEditor.Text = text
        txtEditorLabel.Text = title
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed here, so a failing subscriber
    ''' cannot break a property setter.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads a whole layouts holder from the chosen file and remembers the path for Save.
    ''' ShowDialog returns a nullable Boolean, and Value is True only when the user confirms.
    ''' </summary>
    Private Sub miOpen_Click(sender As Object, e As RoutedEventArgs) Handles miOpen.Click
        Dim openDialog As OpenFileDialog = New OpenFileDialog()
        If openDialog.ShowDialog.Value AndAlso openDialog.CheckFileExists Then
            Layouts = clsLayoutsHolder.LoadLayouts(openDialog.FileName, False, False)
            Layouts.DontSaveOnLogout = True
            LastOpenFile = openDialog.FileName
            ' Choosing the first user layout goes through the SelectedLayout setter, so it is also
            ' applied at once; an empty list leaves the previous selection in place.
            If Layouts.UserLayouts.Count > 0 Then SelectedLayout = Layouts.UserLayouts(0)
        End If
    End Sub
    Private Sub miSave_Click(sender As Object, e As RoutedEventArgs) Handles miSave.Click
        If Layouts Is Nothing Then Return
        ' Writes to LastOpenFile, the path from the last Open or Save As.
        Layouts.SaveLayouts(LastOpenFile)
    End Sub
    Private Sub miSaveAs_Click(sender As Object, e As RoutedEventArgs) Handles miSaveAs.Click
        If Layouts Is Nothing Then Return
        Dim saveDialog As SaveFileDialog = New SaveFileDialog()
        If saveDialog.ShowDialog.Value Then
            ' The path is recorded before writing, so later plain Saves go to the new file.
            LastOpenFile = saveDialog.FileName
            Layouts.SaveLayouts(saveDialog.FileName)
        End If
    End Sub
    Private Sub miClose_Click(sender As Object, e As RoutedEventArgs) Handles miClose.Click
        Close()
    End Sub
    Private Sub ButtonGet_Click(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub ButtonSet_Click(sender As Object, e As RoutedEventArgs)
        ' The button's Tag must hold a GridTypes value; passing no text makes SetCurrentLayout
        ' load the string stored in SelectedLayout into that grid.
        SetCurrentLayout(CType(DirectCast(sender, Button).Tag, GridTypes))
    End Sub
    ''' <summary>
    ''' Commits the editor text into the SelectedLayout slot named by the Tag, then applies it to
    ''' the live grid and closes the editor. The store must happen before SetCurrentLayout, because
    ''' that call reads the string back from SelectedLayout. A Nothing Tag converts to the enum
    ''' member with value 0. On an exception the editor stays open with its text.
    ''' </summary>
    Private Sub editorSaveButton_Click(sender As Object, e As RoutedEventArgs) Handles editorSaveButton.Click
        Try
            Dim type As GridTypes = CType(txtEditor.Tag, GridTypes)
            Select Case type
                Case GridTypes.Quotes0
                    SelectedLayout.QuotesGridLayout(0) = txtEditor.Text
                Case GridTypes.Quotes1
                    SelectedLayout.QuotesGridLayout(1) = txtEditor.Text
                Case GridTypes.Quotes2
                    SelectedLayout.QuotesGridLayout(2) = txtEditor.Text
                Case GridTypes.Quotes3
                    SelectedLayout.QuotesGridLayout(3) = txtEditor.Text
                Case GridTypes.Positions
                    SelectedLayout.PositionsGridLayout = txtEditor.Text
                Case GridTypes.Orders
                    SelectedLayout.OrdersGridLayout = txtEditor.Text
                Case GridTypes.L2Orders
                    SelectedLayout.L2OrdersGridLayout = txtEditor.Text
                Case GridTypes.GATOrders
                    SelectedLayout.GATOrdersGridLayout = txtEditor.Text
            End Select
            ' Runs with no text, so it reads the string just stored above.
            SetCurrentLayout(type)
            txtEditor.Text = String.Empty
            txtEditor.Tag = Nothing
            gridEditor.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            WriteToErrorLog("frmLayoutEditor EditLayout: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Discards the edit; neither SelectedLayout nor the live grid is changed.
    ''' </summary>
    Private Sub editorCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles editorCancelButton.Click
        gridEditor.Visibility = Windows.Visibility.Collapsed
        txtEditor.Text = String.Empty
        txtEditor.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Each of these four handlers flips IsInTileView on the shared settings entry whose index
    ''' matches the button's number, from 0 to 3.
    ''' </summary>
    Private Sub toggleQuotePanel0_Click(sender As Object, e As RoutedEventArgs) Handles toggleQuotePanel0.Click
        UserSettings.QuotesControlSettingsArray(0).IsInTileView = Not UserSettings.QuotesControlSettingsArray(0).IsInTileView
    End Sub
    Private Sub toggleQuotePanel1_Click(sender As Object, e As RoutedEventArgs) Handles toggleQuotePanel1.Click
        UserSettings.QuotesControlSettingsArray(1).IsInTileView = Not UserSettings.QuotesControlSettingsArray(1).IsInTileView
    End Sub
    Private Sub toggleQuotePanel2_Click(sender As Object, e As RoutedEventArgs) Handles toggleQuotePanel2.Click
        UserSettings.QuotesControlSettingsArray(2).IsInTileView = Not UserSettings.QuotesControlSettingsArray(2).IsInTileView
    End Sub
    Private Sub toggleQuotePanel3_Click(sender As Object, e As RoutedEventArgs) Handles toggleQuotePanel3.Click
        UserSettings.QuotesControlSettingsArray(3).IsInTileView = Not UserSettings.QuotesControlSettingsArray(3).IsInTileView
    End Sub

    ''' <summary>
    ''' Activating a row in the grid-kind list opens the editor for that row's grid kind. Records
    ''' that are not DataRecords, or whose item is not a GridLayout, are ignored.
    ''' </summary>
    Private Sub XamDataGrid1_RecordActivatedDirect(sender As Object, e As Events.RecordActivatedEventArgs) Handles XamDataGrid1.RecordActivatedDirect
        If TypeOf e.Record Is DataRecord Then
            Dim activeRecord As DataRecord = DirectCast(e.Record, DataRecord)
            Dim selectedGridLayout As GridLayout = TryCast(activeRecord.DataItem, GridLayout)
            If selectedGridLayout IsNot Nothing Then
                EditLayout(selectedGridLayout.Type)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the editor text with the live grid's current customization string without touching
    ''' SelectedLayout, because False is passed. For L2Orders the text becomes empty.
    ''' </summary>
    Private Sub editorGetFromGrid_Click(sender As Object, e As RoutedEventArgs) Handles editorGetFromGrid.Click
        Try
            Dim type As GridTypes = CType(txtEditor.Tag, GridTypes)
            Dim text As String = GetCurrentLayout(type, False)
            txtEditor.Text = text
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            WriteToErrorLog("frmLayoutEditor editorGetFromGrid_Click: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Previews the editor text on the live grid without storing it; SelectedLayout changes only
    ''' through the Save button. Empty text is passed as an empty string rather than Nothing, so it
    ''' is not replaced by the stored string.
    ''' </summary>
    Private Sub editorSetToGrid_Click(sender As Object, e As RoutedEventArgs) Handles editorSetToGrid.Click
        Try
            Dim type As GridTypes = CType(txtEditor.Tag, GridTypes)
            Dim text As String = txtEditor.Text
            SetCurrentLayout(type, text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            WriteToErrorLog("frmLayoutEditor editorGetFromGrid_Click: " & ex.Message)
        End Try

    End Sub
End Class
