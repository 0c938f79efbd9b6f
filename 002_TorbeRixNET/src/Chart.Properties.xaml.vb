' Partial ChartWindow code that holds the control's bindable state and the routines that save
' chart settings, switch intervals and push live prices into the chart. Saving copies the
' designer's areas and formulas into MenuItemsState and XML-serializes it into a per-instrument
' .cht file under the user settings folder. Switching intervals either fetches new data from the
' server with a URL built from the instrument id and an interval code, or derives a multiple of a
' base interval through odf.ddm.Compose. RestoreMainInterval maps those derived intervals back to
' their base. Price changes flow from InstrumentPriceUpdated through UpdateBidAsk into
' odf.SetBidAsk.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports ValraNor.Finance.DataProvider
Imports System
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Xml.Serialization
Imports ValraNor.Finance
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.Themes
Imports UIControls
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Windows.Forms
Imports CGData

Partial Public Class ChartWindow
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Does nothing while DontSaveLoadSettings is set. If the first block fails, the error is
    ''' logged and serialization still runs, so the file may hold a partly refreshed MenuItemsState.
    ''' </summary>
    Public Sub SaveChartMenuItemsState()
        If DontSaveLoadSettings Then Exit Sub
        Dim ChartMenuItemsStateXMLFileName As String
        Try
            MenuItemsState.NumberOfIndicators = odf.Designer.AreaCount
            MenuItemsState.Indicators = odf.Designer.OverlayFormulas
            MenuItemsState.IndicatorsInAreas = odf.Designer.DefaultFormulas
            odf.ddm.Restore_MainInterval()
            odf.SetSaveCache()
            odf.SetSaveDrawing()
            odf.Skin_saveToFile()
        Catch ex As Exception
            WriteToErrorLog("DChart.SaveChartMenuItemsState: " & ex.Message)
        End Try

        ' MenuItemsState must be a ChartMenuItemsStateClass that XmlSerializer can write, because
        ' the serializer is built for that exact type.
        Dim allowedIndicatorsXMLSerializer As XmlSerializer = New XmlSerializer(GetType(ChartMenuItemsStateClass))
        Try
            If Not Directory.Exists(Globals.UserSettingsPath) Then
                Directory.CreateDirectory(Globals.UserSettingsPath)
            End If
            ' One file per instrument. For example, instrument id 42 gives
            ' "<UserSettingsPath>\Chart\Cache\42.cht". With no instrument, every such chart shares
            ' 0.cht.
            If Instrument IsNot Nothing Then
                ChartMenuItemsStateXMLFileName = String.Format("{0}\Chart\Cache\{1}.cht", Globals.UserSettingsPath, Instrument.lngInstrID.ToString)
            Else
                ChartMenuItemsStateXMLFileName = String.Format("{0}\Chart\Cache\0.cht", Globals.UserSettingsPath)
            End If
            ' The earlier check creates only the root settings folder. FileStream fails if the
            ' Chart\Cache subfolder is missing.
            If Not Directory.Exists(String.Format("{0}\Chart\Cache", Globals.UserSettingsPath)) Then
                Directory.CreateDirectory(String.Format("{0}\Chart\Cache", Globals.UserSettingsPath))
            End If
            ' FileMode.Create truncates any earlier file, so the file holds only the latest saved
            ' state.
            Using f As FileStream = New FileStream(ChartMenuItemsStateXMLFileName, FileMode.Create)
                allowedIndicatorsXMLSerializer.Serialize(f, MenuItemsState)
                f.Close()
            End Using
        Catch ex As Exception
            WriteToErrorLog("Error while serializing chart menu items state : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exposes the global instrument collection. The combo handler falls back to its first entry
    ''' when nothing is selected.
    ''' </summary>
    Public ReadOnly Property InstrumentsCollection() As ObservableCollection(Of clsInstr)
        Get
            Return Globals.oInstData.Collection
        End Get
    End Property

    ''' <summary>
    ''' Backed by a dependency property. The setter also raises OnPropertyChanged, but a binding
    ''' that writes the dependency property directly goes through SetValue and skips that
    ''' notification.
    ''' </summary>
    Public Property Instrument() As clsInstr
        Get
            Return GetValue(InstrumentProperty)
        End Get
        Set(ByVal value As clsInstr)
            SetValue(InstrumentProperty, value)
            OnPropertyChanged("Instrument")

        End Set
    End Property

    ''' <summary>
    ''' Field-backed and compared by reference, so the change event fires only when a different
    ''' object is assigned.
    ''' </summary>
    Public Property ComboInstrument() As clsInstr
        Get
            Return _comboInstrument
        End Get
        Set(value As clsInstr)
            If value IsNot _comboInstrument Then
                _comboInstrument = value
                OnPropertyChanged("ComboInstrument")
            End If
        End Set
    End Property

    Public Property IsTickChart() As Boolean
        Get
            Return GetValue(IsTickChartProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsTickChartProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When true, SaveChartMenuItemsState returns at once without touching the designer or the
    ''' file.
    ''' </summary>
    Public Property DontSaveLoadSettings() As Boolean
        Get
            Return GetValue(DontSaveLoadSettingsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(DontSaveLoadSettingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Raises the change event on every assignment, even when the value is unchanged.
    ''' </summary>
    Public Property DisplayCode() As String
        Get
            Return _dipslayCode
        End Get
        Set(value As String)
            _dipslayCode = value
            OnPropertyChanged("DisplayCode")
        End Set
    End Property

    Public Property Header() As String
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As String)
            SetValue(HeaderProperty, value)
            OnPropertyChanged("Header")
        End Set
    End Property

    Public Property Interval() As ChartIntervals
        Get
            Return GetValue(IntervalProperty)
        End Get
        Set(ByVal value As ChartIntervals)
            SetValue(IntervalProperty, value)
            OnPropertyChanged("Interval")
        End Set
    End Property

    Public Property IsChartLoadingData() As Boolean
        Get
            Return _isChartLoadingData
        End Get
        Set(value As Boolean)
            _isChartLoadingData = value
            OnPropertyChanged("IsChartLoadingData")
        End Set
    End Property

    Public Property MenuItemsState() As ChartMenuItemsStateClass
        Get
            Return _menuItemsState
        End Get
        Set(value As ChartMenuItemsStateClass)
            _menuItemsState = value
            OnPropertyChanged("MenuItemsState")
        End Set
    End Property

    Public Property IsHistoryResultChart() As Boolean
        Get
            Return _isHistoryResultChart
        End Get
        Set(value As Boolean)
            _isHistoryResultChart = value
            OnPropertyChanged("IsHistoryResultChart")
        End Set
    End Property

    Public Property ShowToDateMode() As Boolean
        Get
            Return _showToDateMode
        End Get
        Set(value As Boolean)
            _showToDateMode = value
            OnPropertyChanged("ShowToDateMode")
        End Set
    End Property

    ''' <summary>
    ''' Read together with ShowToDateMode by UpdateBidAsk to decide whether live prices redraw the
    ''' chart.
    ''' </summary>
    Public Property ShowToDate() As Date
        Get
            Return _showToDate
        End Get
        Set(value As Date)
            _showToDate = value
            OnPropertyChanged("ShowToDate")
        End Set
    End Property

    Public Property SpeedBarCompactView() As Boolean
        Get
            Return _speedBarCompactView
        End Get
        Set(value As Boolean)
            _speedBarCompactView = value
            OnPropertyChanged("SpeedBarCompactView")
        End Set
    End Property

    ''' <summary>
    ''' The position on the chart (curPosition), which the trading window's close button closes.
    ''' </summary>
    Public ReadOnly Property PositionOnChart() As clsPosition
        Get
            Return curPosition
        End Get
    End Property

    ''' <summary>
    ''' Handler for an instrument's PropertyChanged event. Only changes to "Ask" or "Bid" refresh
    ''' the chart. Every other property name is ignored.
    ''' </summary>
    Public Sub InstrumentPriceUpdated(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Ask" Or e.PropertyName = "Bid" Then
            UpdateBidAsk()
        End If
    End Sub

    ''' <summary>
    ''' Works in two modes. A position history chart receives the position's profit or loss. Any
    ''' other chart receives the current instrument's bid and ask, stamped with the server time.
    ''' </summary>
    Public Sub UpdateBidAsk()
        Dim updateChart As Boolean
        If IsPositionHistoryChart Then
            ' Once the position is closed, no further values are pushed, so the last plotted value
            ' stays.
            If positionIsClosed Then Exit Sub
            If curPosition IsNot Nothing Then
                Dim plError As DTError
                ' The P/L is rounded to 2 decimals and passed as both bid and ask, with the update
                ' flag always True.
                Dim pl As Double = Math.Round(curPosition.GetPL(plError), 2)
                odf.SetBidAsk(pl, pl, Globals.oClnPrms.ServerDateTime, True)
            End If
        Else
            ' Prices are still passed, but without a redraw, when the chart is pinned to an
            ' earlier day. For example, with ShowToDateMode on and ShowToDate two days before the
            ' server date, updateChart is False. With the mode off, or with ShowToDate on or after
            ' the server date, it is True.
            updateChart = Not (ShowToDateMode And ShowToDate.Date < Globals.oClnPrms.ServerDateTime.Date)
            If curInstrument IsNot Nothing Then
                odf.SetBidAsk(curInstrument.Bid, curInstrument.Ask, Globals.oClnPrms.ServerDateTime, updateChart)
            End If
        End If
    End Sub

    ''' <summary>
    ''' String overload: the text must parse as a ChartIntervals name such as "min5", or as a
    ''' numeric value, which Enum.TryParse also accepts. Null or unparsable text is ignored
    ''' silently.
    ''' </summary>
    Public Sub ChangeInterval(ByVal strInterval As String)
        Dim i As ChartIntervals
        If strInterval IsNot Nothing Then
            If [Enum].TryParse(strInterval, i) Then
                ChangeInterval(i)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns at once without an Instrument. A non-empty dateToString appends "&amp;DT=" and
    ''' suppresses the "&amp;DF=" part built from odf.ddm.GenerateDF.
    ''' </summary>
    Public Sub ChangeInterval(ByVal interval_ As ChartIntervals, Optional ByVal dateToString As String = "")
        If Instrument Is Nothing Then Exit Sub
        If IsPositionHistoryChart Then
            lastRecalculatedCandle = 0
        End If
        Dim quarara As String = ""
        Dim datatypeDF As String = ""
        Dim datatypeD As String = ""
        Dim BAdat As String = ""
        If dateToString <> "" Then datatypeD = "&DT=" & dateToString
        IsTickChart = False
        newCandleChecker.Interval = 500
        ' Shares never get a 1-minute chart. A min1 request becomes min5, and that adjusted value
        ' is what ends up in Me.Interval.
        If Instrument.Kind = TorbeRix.NET.InstrumentKind.Shares And interval_ = ChartIntervals.min1 Then interval_ = ChartIntervals.min5
        If Instrument IsNot Nothing Then

            ' "&BAdat=Ask" is added only when the bid/ask menu state is Middle, and in addition
            ' the instrument is an index, share or future, or the client spread equals 1. The
            ' parentheses make Middle required in every case.
            If (Instrument.Kind = TorbeRix.NET.InstrumentKind.Indices Or Instrument.Kind = TorbeRix.NET.InstrumentKind.Shares Or Instrument.Kind = TorbeRix.NET.InstrumentKind.Futures Or Globals.oClnPrms.dblClnSpread = 1) AndAlso MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Middle Then
                BAdat = "&BAdat=Ask"
            End If
            ' Only the Tick interval keeps tick data. Any other interval turns it off and empties
            ' PriceActivityCollection unless SaveTickDataForm still needs it.
            If interval_ = ChartIntervals.Tick Then
                Instrument.SaveTickData = True
            Else
                Instrument.SaveTickData = False
                If Instrument.SaveTickData = False And Instrument.SaveTickDataForm = False Then
                    Instrument.PriceActivityCollection.Clear()
                End If
            End If
            ' Server intervals set odf's interval code and request data. For example, instrument
            ' 42 on hour1 with no date gives "...?II=42&IT=60" plus any BAdat part plus "&DF=" and
            ' the GenerateDF result. Derived intervals fetch nothing here and only call Compose.
            Select Case interval_
                Case ChartIntervals.min1
                    odf.SetInterval("1")

                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=1" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.min5
                    odf.SetInterval("5")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=5" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.min30
                    odf.SetInterval("30")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=30" & BAdat & datatypeDF & datatypeD, False)

                Case ChartIntervals.hour1
                    odf.SetInterval("60")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=60" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.hour4
                    odf.SetInterval("4")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=4" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.day1
                    odf.SetInterval("24")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=24" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.week
                    odf.SetInterval("7")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=7" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.month
                    odf.SetInterval("33")
                    If dateToString = "" Then
                        datatypeDF = "&DF=" & odf.ddm.GenerateDF
                    End If
                    SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=33" & BAdat & datatypeDF & datatypeD, False)
                Case ChartIntervals.Tick
                    IsTickChart = True
                    SetTickGraphic()

                ' Derived intervals are multiples of the base that RestoreMainInterval returns to.
                ' The first Compose argument is the multiple, and the sub-interval mode follows
                ' it: 2 gives First, 3 gives Second, 4 gives Third. For example, min10 is 2 × min5
                ' and hour12 is 3 × hour4.
                Case ChartIntervals.min2
                    odf.ddm.Compose(2, New TimeSpan(0, 2, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.First
                Case ChartIntervals.min3
                    odf.ddm.Compose(3, New TimeSpan(0, 3, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Second
                Case ChartIntervals.min4
                    odf.ddm.Compose(4, New TimeSpan(0, 4, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Third
                Case ChartIntervals.min10
                    odf.ddm.Compose(2, New TimeSpan(0, 10, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.First
                Case ChartIntervals.min15
                    odf.ddm.Compose(3, New TimeSpan(0, 15, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Second
                Case ChartIntervals.min20
                    odf.ddm.Compose(4, New TimeSpan(0, 20, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Third
                Case ChartIntervals.hour2
                    odf.ddm.Compose(2, New TimeSpan(2, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.First
                Case ChartIntervals.hour3
                    odf.ddm.Compose(3, New TimeSpan(3, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Second
                Case ChartIntervals.hour8
                    odf.ddm.Compose(2, New TimeSpan(8, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.First
                Case ChartIntervals.hour12
                    odf.ddm.Compose(3, New TimeSpan(12, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Second
                Case ChartIntervals.hour16
                    odf.ddm.Compose(4, New TimeSpan(16, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Third
                Case ChartIntervals.day2
                    odf.ddm.Compose(2, New TimeSpan(2, 0, 0, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.First
                Case ChartIntervals.day3
                    odf.ddm.Compose(3, New TimeSpan(3, 0, 0, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Second
                Case ChartIntervals.day4
                    odf.ddm.Compose(4, New TimeSpan(4, 0, 0, 0, 0))
                    odf.ddm.subIntervalMode = SubIntervalMode.Third
            End Select
        End If
        ' Set after the Select, so it records the interval actually used, including the
        ' min1-to-min5 change for shares and the derived intervals.
        Me.Interval = interval_
        odf.Designer.NeedRebind()
        odf.TopLevel = False

        ' A frozen chart is unfrozen and frozen again so the freeze is reapplied after the
        ' interval switch.
        If freezed Then
            UnFreezeChart()
            FreezeChart()
        End If
        ' Each interval change clears the designer's end time and turns Y autoscale back on for
        ' the main area.
        odf.Designer.EndTime = DateTime.MinValue
        odf.Designer.Chart.MainArea.AxisY.AutoScale = True
    End Sub

    ''' <summary>
    ''' Returns when no sub-interval mode is active. Otherwise it maps each derived interval back to
    ''' the base it multiplies: min2–4 go to min1, min10–20 to min5, hour2–3 to hour1, hour8–16 to
    ''' hour4, and day2–4 to day1. Any other interval is left as is.
    ''' </summary>
    Public Sub RestoreMainInterval()
        If odf.ddm.subIntervalMode = SubIntervalMode.None Then Exit Sub

        If Me.Interval = ChartIntervals.min2 Or Me.Interval = ChartIntervals.min3 Or Me.Interval = ChartIntervals.min4 Then
            ChangeInterval(ChartIntervals.min1)
        ElseIf Me.Interval = ChartIntervals.min10 Or Me.Interval = ChartIntervals.min15 Or Me.Interval = ChartIntervals.min20 Then
            ChangeInterval(ChartIntervals.min5)
        ElseIf Me.Interval = ChartIntervals.hour2 Or Me.Interval = ChartIntervals.hour3 Then
            ChangeInterval(ChartIntervals.hour1)
        ElseIf Me.Interval = ChartIntervals.hour8 Or Me.Interval = ChartIntervals.hour12 Or Me.Interval = ChartIntervals.hour16 Then
            ChangeInterval(ChartIntervals.hour4)
        ElseIf Me.Interval = ChartIntervals.day2 Or Me.Interval = ChartIntervals.day3 Or Me.Interval = ChartIntervals.day4 Then
            ChangeInterval(ChartIntervals.day1)

        End If
    End Sub

    ''' <summary>
    ''' Autoscale is forced on only when the instrument differs from the last one loaded, so
    ''' returning to ticks on the same instrument keeps the user's scale choice.
    ''' </summary>
    Public Sub SetTickGraphic()
        If Instrument IsNot Nothing Then
            If lastLoadedInstrumentID <> Instrument.lngInstrID Then
                lastLoadedInstrumentID = Instrument.lngInstrID
                MenuItemsState.AutoScale = True
            End If
        End If
        odf.SetTickGraph()
        Dim dataparam As String = setLastNTicks()
        ' Old points are cleared before DataReady loads the data built from setLastNTicks, so
        ' earlier candle data does not mix with the tick series.
        odf.ddm.ClearAllPoints()
        odf.DataReady(dataparam)
        RefreshPosHistoryChart()
        odf.TopLevel = False
    End Sub

    ''' <summary>
    ''' Turns this window into the account's profit-and-loss chart. It sets a fixed instrument id, a
    ''' daily interval and a zero spread, copies the user's skin, and uses one area. Data comes from
    ''' URL_DChartHR, keyed by the client account id. Saved menu state is then loaded and its grid
    ''' and scale flags are aligned with the skin and odf. The candle checker is started if it is
    ''' not running.
    ''' </summary>
    Public Sub SetHistoryResultChart()
        IsHistoryResultChart = True
        instrumentID = 10012
        Me.DisplayCode = My.Resources.Resources.PLChart
        spread = 0
        Me.Interval = ChartIntervals.day1

        ' The skin is applied only when the user has one. Its three row brushes fill the statistic
        ' control's rows 0 to 2.
        If Globals.UserSettings.ChartSkin IsNot Nothing Then
            odf.Designer.QuararaSkin = Globals.UserSettings.ChartSkin
            odf.Designer.StatisticControl.RowBrushs(0) = Globals.UserSettings.ChartSkin.RowBrush1
            odf.Designer.StatisticControl.RowBrushs(1) = Globals.UserSettings.ChartSkin.RowBrush2
            odf.Designer.StatisticControl.RowBrushs(2) = Globals.UserSettings.ChartSkin.RowBrush3
            odf.Designer.StatisticControl.ForeColor = Globals.UserSettings.ChartSkin.AxisX.LabelBrush.Color
            odf.Designer.StatisticControl.FrameColor = Globals.UserSettings.ChartSkin.AxisX.MajorTick.LinePen.Color
        End If
        odf.Designer.AreaCount = 1
        odf.Skin_saveToFile()
        odf.SetGraphic(instrumentID, "24", Me.DisplayCode, spread, "", 2)
        SetChartData(Globals.strURLServer & Globals.URL_DChartHR & "?CA=" & Globals.oClnPrms.clnAccSID & "&TC=2", False)
        LoadChartMenuItemsState()
        MenuItemsState.CorectGridX(Globals.UserSettings.ChartSkin.AxisX.MinorTick.Visible)
        MenuItemsState.CorectGridY(odf.GridYVisible)
        MenuItemsState.CorectScaleYLeft(odf.ScaleYLeft)
        If Not newCandleChecker.Enabled Then newCandleChecker.Start()
    End Sub

    ''' <summary>
    ''' Any exception from setting StockBars is swallowed, so the call simply has no effect and the
    ''' caller is not told.
    ''' </summary>
    Public Sub SetStockBarsInView(stockBarsCount As Integer)
        Try
            odf.Designer.StockBars = stockBarsCount
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ignored while IsChartLoadingData is True. Otherwise the current instrument's settings are
    ''' saved before switching to a different object.
    ''' </summary>
    Private Sub XamComboEditor1_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If IsChartLoadingData = False Then ' Load inst atomaticly if user is not changed instrument(if the chart isn't loading inst)
            If Instrument IsNot Nothing And Instrument IsNot ComboInstrument Then ' Save Chart settings before change
                SaveChartMenuItemsState()
            End If
            ' When the combo is empty, the chart falls back to the first instrument in the
            ' collection. If the collection is empty, Instrument stays unchanged. If reading the
            ' first entry throws, Instrument becomes Nothing.
            If ComboInstrument IsNot Nothing Then ' Load inst
                Instrument = ComboInstrument
            ElseIf InstrumentsCollection.Count > 0 Then ' Load inst atomaticly
                Dim inst As clsInstr = Nothing
                Try
                    inst = InstrumentsCollection(0)
                Catch ex As Exception
                    WriteToErrorLog("no instrument to display in combo: " & ex.Message)
                End Try
                Instrument = inst
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the toggle buttons' states into odf. IsChecked is a nullable Boolean, so "= True"
    ''' treats an indeterminate (Nothing) toggle as unchecked and sends False.
    ''' </summary>
    Private Sub CorrectStates()
        If toggle_autoscale.IsChecked = True Then
            odf.SetAutoscale(True)
        Else : odf.SetAutoscale(False)
        End If
        If toggle_gridX.IsChecked = True Then
            odf.ShowGridX(True)
        Else : odf.ShowGridX(False)
        End If
        If toggle_gridY.IsChecked = True Then
            odf.ShowGridY(True)
        Else : odf.ShowGridY(False)
        End If
    End Sub
End Class
