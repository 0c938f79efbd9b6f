''' <summary>
''' A small owned window, or tile, that shows one instrument's quote through a WatchQuotes child in
''' rootGrid; the instrument is looked up by feed code at construction. The constructor wires
''' keyboard nudging with an accelerating timer, the global instrument-removed and bound-size
''' events, and the instrument's property changes, and it unhooks the global and instrument handlers
''' on Closed. The tile's size lives in rootGrid, which is either bound one-way to the shared
''' WatchWinWidth and WatchWinHeight settings, so every bound tile shares one size, or sized locally
''' with height equal to width divided by widthHeighRatio. Once SourceInitialized switches
''' SizeToContent to WidthAndHeight, the window follows rootGrid. The tile closes itself when its
''' instrument is removed, or when the instrument leaves all quotes tabs while no position is held.
''' </summary>
Public Class frmWatchQuotesWindow
    Inherits TorbeRix.NET.Controls.MyWindowClass

#Region "Variables and Confg"
    Private _Instrument As clsInstr
    ''' <summary>
    ''' Pixels moved per arrow-key nudge; it grows while a key is held and resets to 1 on key up.
    ''' </summary>
    Private moveSize As Double = 1.0

    Private tim As System.Windows.Forms.Timer
    Private isDraging As Boolean
    ''' <summary>
    ''' True when the caller asked for the default size; the tile then takes the saved tile width
    ''' and is offset from other tiles.
    ''' </summary>
    Private DefaultSizeAndPlacementAtOpen As Boolean
    Private isDragMove As Boolean
#End Region

#Region "New and Dispose"

    ''' <summary>
    ''' When CustomWindowPlacement is not empty, it is applied at SourceInitialized.
    ''' </summary>
    Public Sub New(InstrFeedCode As String, Optional ByVal CustomWindowPlacement As String = "", Optional ByVal SetDefaultSize As Boolean = True)
        Me.Instrument = Globals.oInstData.GetInstrByFCode(InstrFeedCode)
        ' An unknown feed code ends construction before InitializeComponent, so no handlers are
        ' wired.
        If Instrument Is Nothing Then
            Me.Close()
            Exit Sub
        End If

        ' The name comes from the instrument ID, so every tile of the same instrument gets the
        ' same name.
        Me.Name = "priceWindow_" & Instrument.lngInstrID.ToString

        If (String.IsNullOrEmpty(CustomWindowPlacement) = False) Or SetDefaultSize Then
            ' DontSaveSettings stays True from here until SourceInitialized, after any custom
            ' placement has been applied there.
            Me.DontSaveSettings = True
            AddHandler Me.SourceInitialized, Sub()
                                                 If String.IsNullOrEmpty(CustomWindowPlacement) = False Then Me.SetCustomPlacement(CustomWindowPlacement)
                                                 Me.DontSaveSettings = False
                                             End Sub
        End If
        DefaultSizeAndPlacementAtOpen = SetDefaultSize

        Me.InitializeComponent()

        Me.Owner = Globals.hiddenWindow
        ' Sizing is manual during construction; SourceInitialized switches to WidthAndHeight once
        ' rootGrid has its size.
        Me.SizeToContent = System.Windows.SizeToContent.Manual

        tim = New System.Windows.Forms.Timer()
        ' Each 10 ms tick while a key is down adds 0.15 to the step, up to 200. After about 100
        ' ticks each nudge moves roughly 16 pixels instead of 1.
        tim.Interval = 10
        AddHandler tim.Tick, Sub()
                                 If moveSize < 200 Then
                                     moveSize += 0.15
                                 End If
                             End Sub
        AddHandler Me.KeyDown, Sub(s As Object, e As System.Windows.Input.KeyEventArgs)

                                   Select Case e.Key
                                       Case System.Windows.Input.Key.Left
                                           Me.Left -= moveSize

                                       Case System.Windows.Input.Key.Right
                                           Me.Left += moveSize

                                       Case System.Windows.Input.Key.Up
                                           Me.Top -= moveSize

                                       Case System.Windows.Input.Key.Down
                                           Me.Top += moveSize
                                   End Select

                                   ' Starting a timer that is already running leaves it running,
                                   ' so key repeats keep accelerating.
                                   tim.Start()
                               End Sub

        AddHandler Me.KeyUp, Sub()
                                 tim.Stop()
                                 moveSize = 1.0
                             End Sub

        AddHandler Globals.DeltaEvents.InstrumentRemoved, AddressOf InstrumentRemovedHandler

        AddHandler Globals.DeltaEvents.WatchWinBindedStateChanged, AddressOf WatchWinBindedStateChanged

        ' Global event sources outlive the tile, so these handlers are removed on Closed to stop
        ' the closed tile from still being referenced and called.
        AddHandler Me.Closed, Sub()
                                  RemoveHandler Globals.DeltaEvents.InstrumentRemoved, AddressOf InstrumentRemovedHandler
                                  RemoveHandler Globals.DeltaEvents.WatchWinBindedStateChanged, AddressOf WatchWinBindedStateChanged
                              End Sub
        ' The tile closes when its instrument leaves every quotes tab and has no position.
        AddHandler Instrument.PropertyChanged, AddressOf InstrumentPropertyChanged_EventHandler
        AddHandler Me.Closed, Sub() RemoveHandler Instrument.PropertyChanged, AddressOf InstrumentPropertyChanged_EventHandler

        ' In bound mode, rootGrid takes its size from the shared settings. Otherwise a
        ' default-sized tile takes the saved width; for example, width 300 with a ratio of 1.5
        ' gives height 200.
        If Globals.UserSettings.WatchWinBindedSize Then
            BindWindowSize()
        Else
            If DefaultSizeAndPlacementAtOpen Then
                rootGrid.Width = Globals.UserSettings.WatchWinWidth
                rootGrid.Height = rootGrid.Width / Globals.UserSettings.widthHeighRatio
            End If
        End If

        If DefaultSizeAndPlacementAtOpen Then
            ' A default-placed tile that shares Left or Top with another open tile is shifted 25
            ' pixels on that axis. This happens only while the coordinate is under 400, so tiles
            ' cascade near the top-left.
            For i As Integer = 0 To System.Windows.Application.Current.Windows.Count - 1
                If TypeOf System.Windows.Application.Current.Windows(i) Is frmWatchQuotesWindow And Not System.Windows.Application.Current.Windows(i) Is Me Then
                    If Me.Left = System.Windows.Application.Current.Windows(i).Left Then
                        If Me.Left < 400 Then Me.Left += 25
                    End If
                    If Me.Top = System.Windows.Application.Current.Windows(i).Top Then
                        If Me.Top < 400 Then Me.Top += 25
                    End If
                End If
            Next
        End If


        AddHandler Me.MouseLeftButtonDown, Sub(s As Object, e As System.Windows.Input.MouseButtonEventArgs)

                                               If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
                                                   isDragMove = True
                                               End If
                                           End Sub
        AddHandler Me.MouseLeftButtonUp, Sub(s As Object, e As System.Windows.Input.MouseButtonEventArgs)

                                             isDragMove = False
                                         End Sub
        ' The quote content is added last, after rootGrid's size has been set.
        rootGrid.Children.Add(New WatchQuotes() With {.Instrument = Me.Instrument})
    End Sub
#End Region


    Private Sub MyWindowClass_SourceInitialized(ByVal sender As Object, ByVal e As System.EventArgs)
        ' For a tile restored at its own size, rootGrid takes the window width less 2, and the
        ' height follows the ratio.
        If Globals.UserSettings.WatchWinBindedSize = False And Me.DefaultSizeAndPlacementAtOpen = False Then
            rootGrid.Width = Me.Width - 2
            rootGrid.Height = rootGrid.Width / Globals.UserSettings.widthHeighRatio
        End If
        Me.SizeToContent = System.Windows.SizeToContent.WidthAndHeight
    End Sub

#Region "Properties"
    Public Property Instrument() As clsInstr
        Get
            Return _Instrument
        End Get
        Set(ByVal value As clsInstr)
            _Instrument = value
            Me.OnPropertyChanged("Instrument")
        End Set
    End Property


    Public ReadOnly Property GeneralSettings() As DeltaUserSettings.clsUserSettings
        Get
            Return Globals.UserSettings
        End Get
    End Property
#End Region

#Region "EvnHanding"

    Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()

    End Sub

    ''' <summary>
    ''' The comparison is by reference, so only the exact removed instrument object closes this
    ''' tile.
    ''' </summary>
    Private Sub InstrumentRemovedHandler(ByVal instr As clsInstr)
        If Instrument Is Nothing = False Then
            If instr Is Instrument Then Me.Close()
        End If
    End Sub


    Private Sub img_AddChart_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Me.Instrument Is Nothing Then Exit Sub
        ' The add-chart event is raised with the feed code and False as its second argument.
        Globals.DeltaEvents.RaiseAddChartEvent(Me.Instrument.FeedCode, False)
    End Sub

    Private Sub img_NewOrder_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Me.Instrument Is Nothing Then Exit Sub
        ' Opens an order for quantity 1 by display code; the title double-click below passes the
        ' instrument object instead.
        DeltaFormsManager.OpenNewOrder(Instrument.DispCode, 1)
    End Sub

    Private Sub MyWindowClass_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Foreground = System.Windows.Media.Brushes.Black
    End Sub

    Private Sub MyWindowClass_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Foreground = System.Windows.Media.Brushes.Gray
    End Sub


    Private Sub InstrumentPropertyChanged_EventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "CwTabIndxs" Then
            ' This check runs only when CwTabIndxs changes, and any position under the display
            ' code keeps the tile open.
            If Instrument.CwTabIndxs = 0 And Globals.oPosData.GetPosItem(Instrument.DispCode) Is Nothing Then
                Me.Close()
                Exit Sub
            End If
        End If
    End Sub

    Private Sub border_Title_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Only double-clicks act, and an exception from opening the order is caught so the tile
        ' stays as it is.
        If Not e.ClickCount = 2 Then Exit Sub
        Try
            DeltaFormsManager.OpenNewOrder(Instrument, 1)
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Private Sub menuItemTile_Level2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.Instrument Is Nothing Then Exit Sub
        ' The level 2 subscription is skipped when no level 2 data source exists.
        If Globals.oLevel2Data Is Nothing = False Then
            Globals.oLevel2Data.Subscribe(Instrument)
        End If
    End Sub

    Private Sub Thumb_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If Globals.UserSettings.WatchWinBindedSize = False Then
            ' In local mode the new width is clamped between MIN_TILE_WIDTH and MAX_TILE_WIDTH,
            ' the height follows the ratio, and the width is saved as the shared default. In bound
            ' mode the drag changes the shared width, which resizes every bound tile through its
            ' binding.
            Dim newSize As Double = rootGrid.Width + e.HorizontalChange
            If newSize > Globals.UserSettings.MAX_TILE_WIDTH Then
                rootGrid.Width = Globals.UserSettings.MAX_TILE_WIDTH
            Else
                If newSize < Globals.UserSettings.MIN_TILE_WIDTH Then
                    rootGrid.Width = Globals.UserSettings.MIN_TILE_WIDTH
                Else
                    rootGrid.Width = newSize
                End If
            End If
            rootGrid.Height = rootGrid.Width / Globals.UserSettings.widthHeighRatio

            Globals.UserSettings.WatchWinWidth = rootGrid.Width
        Else
            Globals.UserSettings.WatchWinWidth += e.HorizontalChange
        End If
    End Sub

    Private Sub WatchWinBindedStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Globals.UserSettings.WatchWinBindedSize Then
            BindWindowSize()
        Else
            ' Assigning the current values as local values replaces the one-way bindings, so the
            ' tile keeps its present size but stops following the shared settings.
            rootGrid.Width = rootGrid.Width
            rootGrid.Height = rootGrid.Height
        End If
    End Sub

    Private Sub BindWindowSize()
        ' These are one-way bindings from the shared settings object to rootGrid's Width and
        ' Height, so changing either setting resizes every tile bound this way.
        Dim MainWinWidthBinding As New System.Windows.Data.Binding("WatchWinWidth")
        MainWinWidthBinding.Mode = System.Windows.Data.BindingMode.OneWay
        MainWinWidthBinding.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged

        MainWinWidthBinding.Source = Globals.UserSettings
        rootGrid.SetBinding(System.Windows.FrameworkElement.WidthProperty, MainWinWidthBinding)

        MainWinWidthBinding = New System.Windows.Data.Binding("WatchWinHeight")
        MainWinWidthBinding.Mode = System.Windows.Data.BindingMode.OneWay
        MainWinWidthBinding.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged

        MainWinWidthBinding.Source = Globals.UserSettings
        rootGrid.SetBinding(System.Windows.FrameworkElement.HeightProperty, MainWinWidthBinding)
    End Sub

    Private Sub checkBoxWindowBindedSize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The shared width is taken from this tile first, so bound tiles that rebind when the
        ' event fires take on this tile's width.
        Globals.UserSettings.WatchWinWidth = rootGrid.Width
        Globals.DeltaEvents.RaiseWatchWinBindedStateChanged()
    End Sub
End Class

''' <summary>
''' A plain holder that pairs an instrument with its last bid and ask.
''' </summary>
Public Class WatchQuotesClsInstr
    Public Property Instrument() As clsInstr
    Public Property LastBid() As Double
    Public Property LastAsk() As Double
End Class
