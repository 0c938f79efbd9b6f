' A WPF user control that hosts a Windows Forms chart designer, odf, inside WindowsFormsHost1 and
' connects it to the shared quote, logout, skin, tutorial and user-setting events in Globals. The
' constructor configures the designer, then attaches the handlers, the background worker, the
' candle timer and the bindings, and binds the instrument combo to a sorted view of the global
' instrument collection. When the control is unloaded, it checks again later and disposes itself
' only if it and its window are still unloaded. FreezeChart replaces the live hosted chart with a
' static bitmap snapshot sized for the main window's DPI.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports ValraNor.Finance
Imports ValraNorObject
Imports ValraNor.Finance.Win

Partial Public Class ChartWindow
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable, INotifyPropertyChanged
    Private RedrawChart As EventsClass.EmptyEventArgsEventHandler = AddressOf OnChartLoaded

    Private instrumentKind As String, instrumentID As String  ' holds current instrument id 
    Private strIntervalTime As String
    Private _dipslayCode As String
    Private title As String
    Private spread As String
    Private aspUrl As String ' asp path
    Private curInstrument As clsInstr
    Private instrumentLCV As ListCollectionView
    Private _isChartLoadingData As Boolean

    Private clickedToggleButton As System.Windows.Controls.Primitives.ToggleButton
    Private arrowToggleButton As System.Windows.Controls.Primitives.ToggleButton
    Private Shadows Event InstrumentChanged As EventHandler

    Public Event ChartClosed As EventHandler

    Private worker As BackgroundWorker = New BackgroundWorker
    Private newCandleChecker As New System.Windows.Forms.Timer
    Private curPosition As clsPosition

    Public odf As New ObjectDesignerForm
    Public Event PositionChanged As PositionChangedEventHandler
    Private freezed As Boolean = False


    Public lastRecalculatedCandle As Double

    Private timeForNewCandle As Boolean
    Private retryCount As Integer = 0
    Private lastLoadedInstrumentID As Int64 ' holds if the instrument is loaded completly with candles 
    ' And quotes
    Private _comboInstrument As clsInstr
    Private isChartLoadingLatestChartData As Boolean = False
    Private _menuItemsState As ChartMenuItemsStateClass


    Private _isHistoryResultChart As Boolean
    Private _showToDateMode As Boolean
    Private _showToDate As Date
    Private _speedBarCompactView As Boolean
    Private disposedValue As Boolean

    Private _isPositionHistoryChart As Boolean
    Private positionIsClosed

    ''' <summary>
    ''' Any change to Instrument, whether set in code or by a binding, runs
    ''' DependencyInstrumentChangedEventHandler. The constructor also binds watchQuote's instrument
    ''' to this property, so both follow the same instrument.
    ''' </summary>
    Public Shared ReadOnly InstrumentProperty As DependencyProperty = DependencyProperty.Register("Instrument", GetType(clsInstr), GetType(ChartWindow), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf DependencyInstrumentChangedEventHandler)))
    Public Shared ReadOnly IsTickChartProperty As DependencyProperty = DependencyProperty.Register("IsTickChart", GetType(Boolean), GetType(ChartWindow), New PropertyMetadata(False))
    Public Shared ReadOnly DontSaveLoadSettingsProperty As DependencyProperty = DependencyProperty.Register("DontSaveLoadSettings", GetType(Boolean), GetType(ChartWindow), New PropertyMetadata(False))

    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(String), GetType(ChartWindow), New PropertyMetadata("Default"))

    Public Shared ReadOnly IntervalProperty As DependencyProperty = DependencyProperty.Register("Interval", GetType(ChartIntervals), GetType(ChartWindow), New PropertyMetadata(ChartIntervals.min5))


    ''' <summary>
    ''' The whole setup runs inside one Try. An exception is only logged, so the control is still
    ''' created, but every step after the failing one is left undone.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        Try
            ' This is only a starting value. The last constructor step replaces it with
            ' ChartVisibleCandlesCount, so 10 remains in effect only if an earlier step throws.
            odf.Designer.StockBars = 10

            SetMenuItemsHeader()

            AddHandler InstrumentChanged, AddressOf InstrumentChangedEventHandler ' must add the handler here so InstrumentChanged should be after InitializeComponent
            AddHandler odf.Order, AddressOf LimitStopOrder
            AddHandler odf.CommonEvent, AddressOf CommonEventHandler
            AddHandler odf.Market, AddressOf MarketEventHandler
            ' Handlers attached to the shared Globals events keep this control reachable from
            ' those publishers for as long as the handlers stay attached.
            AddHandler Globals.DeltaEvents.LogOutEvent, AddressOf LogOutEventHandler
            AddHandler Globals.DeltaEvents.QuotesReceived, AddressOf QuotesReceivedEventHandler

            AddHandler Globals.DeltaEvents.SetChartSkin, AddressOf SetChartSkin

            AddHandler odf.Designer.FormulaSkinModified, AddressOf FormulaSkinModified_Handler

            'For user settings
            AddHandler Globals.UserSettings.PropertyChanged, AddressOf UserSettings_PropertyChanged

            odf.SetLang(LanguageFlug.ENGLISH)
            odf.SetAppPath(Globals.UserSettingsPath)
            odf.SetNetAddress(Globals.strURLServer & Globals.URL_DChart)
            odf.SetWebPath(Globals.Company.WebSite, Globals.Company.WebSite, Globals.Company.WebSite)

            ' Only a UI culture named bg-BG turns on LoadLanguages. Every other culture leaves the
            ' designer's default.
            If Globalization.CultureInfo.CurrentUICulture.CompareInfo.Name = "bg-BG" Then
                odf.LoadLanguages = True
            End If
            odf.Designer.PriceLineBid.Label = My.Resources.Bid
            odf.Designer.PriceLineAsk.Label = My.Resources.Ask

            odf.SetVisibility(True)
            odf.SetGraphicVisibility(True)
            ' A Form must stop being top-level before it can be placed as a child control, which
            ' the assignment to WindowsFormsHost1.Child below requires.
            odf.TopLevel = False

            WindowsFormsHost1.Child = odf
            LoadDrawingToolBar()
            ' The menu state is created after the designer is configured and receives the same odf
            ' instance.
            MenuItemsState = New ChartMenuItemsStateClass() With {.odf = odf}

            AddHandler worker.DoWork, AddressOf worker_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
            SetChartBindings()
            SetMenuItemsIntervalBinding(menuItem_Interval)

            AddHandler newCandleChecker.Tick, AddressOf newCandleChecker_eventHandler

            ' The view sorts by DispCode ascending for the combo without reordering the shared
            ' global collection itself.
            instrumentLCV = New ListCollectionView(Globals.oInstData.Collection)
            instrumentLCV.SortDescriptions.Add(New System.ComponentModel.SortDescription("DispCode", System.ComponentModel.ListSortDirection.Ascending))
            XamComboEditor1.ItemsSource = instrumentLCV
            ' Position changes are watched only when both the position data and its collection
            ' exist. Otherwise this chart gets no CollectionChanged notifications.
            If Globals.oPosData IsNot Nothing Then
                If Globals.oPosData.Collection IsNot Nothing Then
                    AddHandler Globals.oPosData.Collection.CollectionChanged, AddressOf PositionsCollectionChanged
                End If
            End If

            AddHandler Globals.DeltaEvents.TutorialStateChanged, AddressOf OnTutorialStateChanged


            chartTradingWindow.Width = 250
            ' The height keeps the user's width-to-height ratio. For example, a ratio of 1.25
            ' gives 250 / 1.25 = 200.
            chartTradingWindow.Height = 250 / Globals.UserSettings.widthHeighRatio


            Dim instrumentBiinding = New Binding("Instrument") With {.Source = Me}
            watchQuote.SetBinding(WatchQuotes.InstrumentProperty, instrumentBiinding)

            odf.Designer.StockBars = Globals.UserSettings.ChartVisibleCandlesCount
        Catch ex As Exception
            Util1.WriteToErrorLog("Error in chart constructor: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moving the chart to another pane or tab unloads it too, so it is closed for good only when,
    ''' once the move is done, it is not loaded again and no open window holds it any more.
    ''' </summary>
    Private Sub mainGrid_Unloaded(sender As Object, e As RoutedEventArgs)
        ' Background priority runs the check after pending higher-priority work such as layout. A
        ' control that is loaded again in its new place therefore reports IsLoaded as true by
        ' then.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              Dim host As Window = Window.GetWindow(Me)
                                              If Not IsLoaded AndAlso (host Is Nothing OrElse Not host.IsLoaded) Then Dispose()
                                          End Sub), Threading.DispatcherPriority.Background)
    End Sub

#Region "Freeze chart"
    ''' <summary>
    ''' The GDI import frees the bitmap handle that GetHbitmap creates, because the garbage
    ''' collector does not release that handle.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    Private Sub FreezeChart()
        ' A designer that is disposed or being disposed cannot be drawn, so the chart stays live
        ' and is not marked frozen.
        If odf.IsDisposed Or odf.Disposing Then
            Exit Sub
        End If

        Dim dpiXMultiplier As Double
        Dim dpiYMultiplier As Double

        ' M11 and M22 are the device-pixel scale factors of the main window. At 1.5, a 400 by 300
        ' designer gives a 600 by 450 bitmap, while the image keeps 400 by 300 as its size.
        Dim s = PresentationSource.FromVisual(Application.Current.MainWindow)

        Dim m As Matrix = s.CompositionTarget.TransformToDevice
        dpiXMultiplier = m.M11
        dpiYMultiplier = m.M22

        ' If either scaled side rounds to 0, no snapshot is taken. The image then keeps whatever
        ' Source it already had but is still shown below.
        If Convert.ToInt32(odf.Width * dpiXMultiplier) <> 0 AndAlso Convert.ToInt32(odf.Height * dpiYMultiplier) <> 0 Then
            Dim odfImage As New Bitmap(Convert.ToInt32(odf.Width * dpiXMultiplier), Convert.ToInt32(odf.Height * dpiYMultiplier))

            FreezeChartImage.Width = odf.Width
            FreezeChartImage.Height = odf.Height
            odf.DrawToBitmap(odfImage, odf.Bounds)
            ' The Finally deletes the handle even when the conversion throws, so a failed freeze
            ' does not leak the GDI object.
            Dim hBitmap As IntPtr = odfImage.GetHbitmap()
            Dim bitmapsrc As System.Windows.Media.Imaging.BitmapSource
            Try
                bitmapsrc = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
            Finally
                DeleteObject(hBitmap)
            End Try
            ' A frozen BitmapSource cannot be changed and can be used from any thread, which suits
            ' a snapshot that stays fixed.
            bitmapsrc.Freeze()

            FreezeChartImage.Source = bitmapsrc

            odfImage.Dispose()
            odfImage = Nothing
        End If

        ' Hosted Windows Forms content draws above WPF content in the same area, so the host must
        ' be hidden for the snapshot to be seen. Hidden keeps its layout space, unlike Collapsed.
        FreezeChartImage.Visibility = Visibility.Visible
        WindowsFormsHost1.Visibility = Visibility.Hidden
        freezed = True

    End Sub
#End Region


End Class
