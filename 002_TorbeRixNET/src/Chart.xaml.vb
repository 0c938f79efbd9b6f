' Shows a chart for the current instrument, a position history or a history result, and keeps it
' current by loading server data over HTTP on a BackgroundWorker. SetChartData starts
' worker_DoWork, which downloads the text, and worker_RunWorkerCompleted hands it to
' odf.DataReady. InitializeChart sets up odf from the instrument and the cached menu state, then
' starts the newCandleChecker timer. On each tick, newCandleChecker_eventHandler compares server
' time with the last candle's time plus one period and calls GetLatestChartData when a new candle
' is due. The flags freezed, timeForNewCandle, retryCount, isChartLoadingLatestChartData and
' IsChartLoadingData are shared between these steps.
#Region " Imports " 

Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Imports TorbeRix.NET.Classes
Imports TorbeRix.NET.ChartConverters

#End Region

Partial Public Class ChartWindow
    Inherits UserControl
    Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Shows the hosted chart again and hides the static image. worker_RunWorkerCompleted calls
    ''' this just before FreezeChart, so a frozen chart is re-captured with the newly loaded data.
    ''' </summary>
    Private Sub UnFreezeChart()
        Me.WindowsFormsHost1.Visibility = Windows.Visibility.Visible
        Me.FreezeChartImage.Visibility = Windows.Visibility.Collapsed
        freezed = False
    End Sub

    ''' <summary>
    ''' Timer handler with two phases. While timeForNewCandle is False, it polls until server time
    ''' reaches the last candle's time plus one period, then requests data and moves to 6 s retries.
    ''' It keeps retrying while the last package's date has not moved past that threshold. Once the
    ''' date advances, it drops back to 500 ms polling.
    ''' </summary>
    Private Sub newCandleChecker_eventHandler()
        ' A closed position's history chart no longer changes, so it is never refreshed.
        If IsPositionHistoryChart And positionIsClosed Then
            Exit Sub
        End If

        ' In show-to-date mode, a chart that ends before the server's current day gets no new
        ' candles.
        If ShowToDateMode = True Then
            If ShowToDate.Date < Globals.oClnPrms.ServerDateTime.Date Then
                Exit Sub
            End If
        End If

        ' Live instrument charts refresh only while the market is open; history result charts skip
        ' this check.
        If IsHistoryResultChart = False Then
            If Me.curInstrument Is Nothing Then
                Exit Sub
            End If
            If Me.curInstrument.IsMarketOpenBool = False Then
                Exit Sub
            End If
        End If

        Dim candleTime As DateTime
        Dim timeForNewCandleTime As DateTime
        Dim oneCandlePeriod As New TimeSpan

        ' Each period is the interval plus a small margin so the request comes after the server
        ' has closed the candle. For example, a min5 candle stamped 10:05:00 is due at 10:10:07.
        ' Month is handled below; Tick and month leave the period at zero.
        Select Case Me.Interval
            Case ChartIntervals.min1
                oneCandlePeriod = New TimeSpan(0, 1, 2)
            Case ChartIntervals.min2
                oneCandlePeriod = New TimeSpan(0, 2, 2)

            Case ChartIntervals.min3
                oneCandlePeriod = New TimeSpan(0, 3, 2)

            Case ChartIntervals.min4
                oneCandlePeriod = New TimeSpan(0, 4, 2)

            Case ChartIntervals.min5
                oneCandlePeriod = New TimeSpan(0, 5, 7)

            Case ChartIntervals.min10
                oneCandlePeriod = New TimeSpan(0, 10, 7)

            Case ChartIntervals.min15
                oneCandlePeriod = New TimeSpan(0, 15, 7)

            Case ChartIntervals.min20
                oneCandlePeriod = New TimeSpan(0, 20, 7)

            Case ChartIntervals.min30
                oneCandlePeriod = New TimeSpan(0, 31, 0)

            Case ChartIntervals.hour1
                oneCandlePeriod = New TimeSpan(1, 1, 0)

            Case ChartIntervals.hour2
                oneCandlePeriod = New TimeSpan(2, 1, 0)

            Case ChartIntervals.hour3
                oneCandlePeriod = New TimeSpan(3, 1, 0)

            Case ChartIntervals.hour4
                oneCandlePeriod = New TimeSpan(4, 1, 0)

            Case ChartIntervals.hour8
                oneCandlePeriod = New TimeSpan(8, 1, 0)

            Case ChartIntervals.hour12
                oneCandlePeriod = New TimeSpan(12, 1, 0)

            Case ChartIntervals.hour16
                oneCandlePeriod = New TimeSpan(16, 1, 0)

            Case ChartIntervals.day1
                oneCandlePeriod = New TimeSpan(1, 0, 2, 0)

            Case ChartIntervals.day2
                oneCandlePeriod = New TimeSpan(2, 0, 2, 0)

            Case ChartIntervals.day3
                oneCandlePeriod = New TimeSpan(3, 0, 2, 2)

            Case ChartIntervals.day4
                oneCandlePeriod = New TimeSpan(4, 0, 2, 0)

            Case ChartIntervals.week
                oneCandlePeriod = New TimeSpan(5, 1, 0, 0)

        End Select

        Try

            ' With no package loaded yet, nothing is due and the handler does nothing.
            If Not Me.odf.ddm.GetCDP().GetLastPackage() Is Nothing Then
                candleTime = Me.odf.ddm.GetCDP().GetLastPackage().Date
                ' Months vary in length, so the due time is one calendar month later plus one hour
                ' of margin.
                If Me.Interval = ChartIntervals.month Then
                    timeForNewCandleTime = candleTime.AddMonths(1)
                    timeForNewCandleTime = timeForNewCandleTime.AddHours(1)
                Else
                    timeForNewCandleTime = candleTime.Add(oneCandlePeriod)
                End If

                If timeForNewCandle = False Then
                    ' CompareTo >= 0 means server time has reached or passed the due time.
                    If Globals.oClnPrms.ServerDateTime.CompareTo(timeForNewCandleTime) >= 0 Then
                        GetLatestChartData()
                        retryCount = 0
                        timeForNewCandle = True
                        ' Switches to 6 s checks so the retry branch can see whether the new
                        ' candle arrived.
                        newCandleChecker.Interval = 6000
                    End If
                Else
                    If Globals.oClnPrms.ServerDateTime.CompareTo(timeForNewCandleTime) >= 0 Then
                        ' Trace: the first request sets retryCount to 0, and the next three 6 s
                        ' ticks raise it to 3. From the tick after that on, requests repeat every
                        ' 60 s until the candle shows up.
                        If retryCount > 2 Then
                            newCandleChecker.Interval = 60000
                        End If
                        GetLatestChartData()
                        retryCount += 1
                    Else
                        ' The last package date has moved forward, so the next candle is not yet
                        ' due; fast polling resumes and the retry counter resets.
                        timeForNewCandle = False
                        retryCount = 0
                        newCandleChecker.Interval = 500
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so the timer keeps running.
            Util1.WriteToErrorLog("Error in newCandleChecker_eventHandler : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the refresh request as URL_DChart?II=&lt;instrument
    ''' id&gt;&amp;IT=&lt;code&gt;[&amp;BAdat=Ask]&amp;DF=&lt;ddm.GenerateDF&gt;. With no
    ''' Instrument, history result charts use URL_DChartHR instead. Tick charts return without any
    ''' request.
    ''' </summary>
    Private Sub GetLatestChartData()
        If Not Me.Instrument Is Nothing Then
            Dim address As String = Globals.strURLServer & Globals.URL_DChart & "?II=" & Me.Instrument.lngInstrID & "&IT="
            Dim intervalText As String = String.Empty

            ' Several intervals share one IT code. For example, min2 sends 1, min15 sends 5, hour8
            ' sends 4 and day3 sends 24. The Integer values are stored as their text, so
            ' instrument 42 on min10 gives "...?II=42&IT=5&DF=...".
            Select Case Me.Interval

                Case ChartIntervals.min1
                    intervalText = 1

                Case ChartIntervals.min2
                    intervalText = 1

                Case ChartIntervals.min3
                    intervalText = 1

                Case ChartIntervals.min4
                    intervalText = 1

                Case ChartIntervals.min5
                    intervalText = 5

                Case ChartIntervals.min10
                    intervalText = 5

                Case ChartIntervals.min15
                    intervalText = 5

                Case ChartIntervals.min20
                    intervalText = 5

                Case ChartIntervals.min30
                    intervalText = 30

                Case ChartIntervals.hour1, ChartIntervals.hour2, ChartIntervals.hour3
                    intervalText = 60

                Case ChartIntervals.hour4
                    intervalText = 4

                Case ChartIntervals.hour8
                    intervalText = 4

                Case ChartIntervals.hour12
                    intervalText = 4

                Case ChartIntervals.hour16
                    intervalText = 4

                Case ChartIntervals.day1, ChartIntervals.day2, ChartIntervals.day3, ChartIntervals.day4
                    intervalText = 24

                Case ChartIntervals.week
                    intervalText = 7

                Case ChartIntervals.month
                    intervalText = 33

                Case ChartIntervals.Tick
                    Exit Sub

            End Select

            ' For these kinds, or a client spread of 1, ask data is asked of the server by a query
            ' parameter. For other kinds, Ask state is handled locally: setBidChart runs here,
            ' then GotoBid and setAskChart run in worker_RunWorkerCompleted.
            If Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Indices Or Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Shares Or Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Futures Or Globals.oClnPrms.dblClnSpread = 1 Then

                If Me.MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Ask Then

                    intervalText &= "&BAdat=Ask"

                End If

            Else

                If Me.MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Ask Then

                    odf.setBidChart()

                End If

            End If

            ' True marks this as a latest-data refresh, so the completion handler leaves the
            ' user's AutoScale setting alone.
            Me.SetChartData(address & intervalText & "&DF=" & Me.odf.ddm.GenerateDF, True)
            Me.odf.Designer.NeedRebind()
            Me.odf.TopLevel = False

        ElseIf Me.IsHistoryResultChart Then

            ' History result data is keyed by the client account SID rather than an instrument.
            Dim address As String = Globals.strURLServer & Globals.URL_DChartHR & "?CA=" & Globals.oClnPrms.clnAccSID & "&TC=2"
            SetChartData(address, True)

        End If

    End Sub

    ''' <summary>
    ''' Dispatches chart commands by the numeric code in strTip. Codes 3 to 6 open windows for
    ''' Instrument, 11 opens a browser page and 12 the statistics window. Codes 7 to 10 call SendLSP
    ''' on curPosition, and CDbl(data) is read only for 9 and 10. A non-numeric strTip or data
    ''' throws to the caller.
    ''' </summary>
    Private Sub CommonEventHandler(ByVal instrID As String, ByVal strTip As String, ByVal data As String)
        Dim lspError As DTError

        Select Case CInt(strTip)
            Case 3
                DeltaFormsManager.OpenPriceWindow(Me.Instrument, "")
            Case 4
                DeltaFormsManager.OpenPriceActivity(Me.Instrument)
            Case 5
                DeltaFormsManager.OpenPositionHistory(Me.Instrument)
            Case 6
                DeltaFormsManager.OpenSignals(Me.Instrument)
            Case 7
                ' Codes 7 and 9 change the first price argument with mode 1 and keep dblPosSPrx.
                ' Code 7 sends 0 there, while code 9 sends the value from data.
                lspError = Globals.oPosData.SendLSP(Me.curPosition.lngClnPosID, 0, Me.curPosition.dblPosSPrx, 1, 0, False, 0, 1, False)

            Case 8
                ' Codes 8 and 10 keep dblPosLPrx, send 0 or the value from data as the second
                ' price, and use mode 2.
                lspError = Globals.oPosData.SendLSP(Me.curPosition.lngClnPosID, Me.curPosition.dblPosLPrx, 0, 2, 0, False, 0, 1, False)

            Case 9
                lspError = Globals.oPosData.SendLSP(Me.curPosition.lngClnPosID, CDbl(data), Me.curPosition.dblPosSPrx, 1, 0, False, 0, 1, False)
            Case 10
                lspError = Globals.oPosData.SendLSP(Me.curPosition.lngClnPosID, Me.curPosition.dblPosLPrx, CDbl(data), 2, 0, False, 0, 1, False)

            Case 11
                Try
                    ' The page URL is built from redirectASP plus the locale and the instrument's
                    ' FeedCode. A failure to start the process is only logged.
                    Process.Start(Globals.redirectASP & "ID=" & 9 & "&LCID=" & Globals.CurrentLangLocaleID & "&IC=" & curInstrument.FeedCode)
                Catch ex As Exception
                    Util1.WriteToErrorLog("Chart CommonEventHandler instrument info: " & ex.Message)
                End Try

            Case 12
                showInstrumentStatisticWindow()
        End Select

        ' For codes that never called SendLSP, lspError holds its default enum value. On a closed
        ' market, codes 7 and 9 flag the first side on odf and codes 8 and 10 the second.
        If lspError = DTError.ClosedMarket Then
            Select Case CInt(strTip)
                Case 7, 9
                    Me.odf.SetLSfailed(DTLightObjects.CloseMarket.OpenMarket, DTLightObjects.CloseMarket.Undefined)

                Case 8, 10
                    Me.odf.SetLSfailed(DTLightObjects.CloseMarket.Undefined, DTLightObjects.CloseMarket.OpenMarket)

            End Select
        End If
    End Sub

    'Handling Market order
    Private Sub MarketEventHandler(ByVal isSell As Boolean, ByVal instrumentID As String)
        ' Market orders open the order window with both prices at zero; only the side comes from
        ' isSell.
        Dim odertype As BuySell = BuySell.Buy
        If isSell Then
            odertype = BuySell.Sell
        End If

        DeltaFormsManager.OpenNewOrder(Me.curInstrument, 0, 0, OrdType.Market, odertype)
    End Sub

    'Handling Limit/Stop order
    Private Sub LimitStopOrder(ByVal isStop As Boolean, ByVal isSell As Boolean, ByVal clickPrice As Double, ByVal instrCode As String)
        ' The clicked price goes to exactly one field: price for a limit order, stoppx for a stop.
        ' For example, a sell stop at 1.2345 opens OpenNewOrder(curInstrument, 1.2345, 0, Stop_,
        ' Sell).
        Dim ordertype As OrdType
        Dim odertype As BuySell = BuySell.Buy
        ordertype = OrdType.Limit
        If isSell Then
            odertype = BuySell.Sell
        End If

        If isStop Then
            ordertype = OrdType.Stop_
        End If

        Dim price As Double = 0
        Dim stoppx As Double = 0

        If ordertype = OrdType.Limit Then
            price = clickPrice
        ElseIf ordertype = OrdType.Stop_ Then
            stoppx = clickPrice
        End If

        DeltaFormsManager.OpenNewOrder(Me.curInstrument, stoppx, price, ordertype, odertype)
    End Sub

#Region "Private methods"

    ''' <summary>
    ''' Keeps DisplayCode, curInstrument and ComboInstrument in step with Instrument, then
    ''' re-initializes. With no Instrument, InitializeChart does nothing.
    ''' </summary>
    Private Sub InstrumentChangedEventHandler(ByVal s As Object, ByVal e As EventArgs)
        If Not Me.Instrument Is Nothing Then
            Me.DisplayCode = Me.Instrument.DispCode
            Me.curInstrument = Me.Instrument

            If Not Me.ComboInstrument Is Nothing Then
                If Me.Instrument.DispCode <> Me.ComboInstrument.DispCode Then
                    Me.ComboInstrument = Me.Instrument
                End If
            Else
                Me.ComboInstrument = Me.Instrument
            End If
        End If

        InitializeChart()
    End Sub

    ''' <summary>
    ''' The header is recomputed by ChartHeaderConverter whenever the interval, display code,
    ''' bid/ask state or history flag changes. The control's IsEnabled is the inverse of
    ''' IsChartLoadingData, so it is disabled while a load runs.
    ''' </summary>
    Private Sub SetChartBindings()
        Dim headerbindings As New MultiBinding()

        headerbindings.Converter = New ChartHeaderConverter()

        Dim intervalBinding As New Binding()
        intervalBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        intervalBinding.Source = Me
        intervalBinding.Path = New PropertyPath("Interval")
        headerbindings.Bindings.Add(intervalBinding)

        Dim codeBinding As New Binding()
        codeBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        codeBinding.Source = Me
        codeBinding.Path = New PropertyPath("DisplayCode")
        headerbindings.Bindings.Add(codeBinding)

        Dim isBidBinding As New Binding()
        isBidBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        isBidBinding.Source = Me
        isBidBinding.Path = New PropertyPath("MenuItemsState.BidAskMiddle")
        headerbindings.Bindings.Add(isBidBinding)

        Dim isPositionHistoryBinding As New Binding()
        isPositionHistoryBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        isPositionHistoryBinding.Source = Me
        isPositionHistoryBinding.Path = New PropertyPath("IsPositionHistoryChart")
        headerbindings.Bindings.Add(isPositionHistoryBinding)

        Me.SetBinding(HeaderProperty, headerbindings)

        Dim loadingBinding As New Binding()
        loadingBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        loadingBinding.Source = Me
        loadingBinding.Path = New PropertyPath("IsChartLoadingData")
        loadingBinding.Converter = New Converters.BooleanInvertor()

        Me.SetBinding(IsEnabledProperty, loadingBinding)
    End Sub

    ''' <summary>
    ''' Walks the menu tree depth first, so children are bound before their parent. Items with a Tag
    ''' are checked when ChartMenuIntervalIsCheckedConverter matches the Tag to Interval. An
    ''' untagged item is checked when any of its child items is checked, so a submenu shows the
    ''' active interval.
    ''' </summary>
    Private Sub SetMenuItemsIntervalBinding(ByVal menu_Item As MenuItem)
        For Each menu_Item1 As MenuItem In menu_Item.Items.OfType(Of MenuItem)()

            If Not menu_Item1.Items Is Nothing AndAlso menu_Item1.Items.Count > 0 Then
                SetMenuItemsIntervalBinding(menu_Item1)
            End If

            If Not menu_Item1.Tag Is Nothing Then

                Dim intervalbindings As New MultiBinding()
                intervalbindings.Converter = New ChartMenuIntervalIsCheckedConverter()

                Dim intervalBinding As New Binding()
                intervalBinding.Source = Me
                intervalBinding.Path = New PropertyPath("Interval")

                Dim intervalItemBinding As New Binding()
                intervalItemBinding.Source = menu_Item1
                intervalItemBinding.Path = New PropertyPath("Tag")

                intervalbindings.Bindings.Add(intervalItemBinding)
                intervalbindings.Bindings.Add(intervalBinding)

                menu_Item1.SetBinding(MenuItem.IsCheckedProperty, intervalbindings)

            ElseIf Not menu_Item1.Items Is Nothing Then

                Dim isCheckedBindings As New MultiBinding()
                isCheckedBindings.Converter = New Converters.OrBooleanConverter()

                For Each item As Object In menu_Item1.Items.OfType(Of MenuItem)()
                    Dim binding As New Binding()
                    binding.Source = item
                    binding.Path = New PropertyPath("IsChecked")
                    isCheckedBindings.Bindings.Add(binding)
                Next

                menu_Item1.SetBinding(MenuItem.IsCheckedProperty, isCheckedBindings)

            End If

        Next
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and puts the whole response body into e.Result, using the shared
    ''' cookie container for the session. On any exception the error is logged and e.Result stays
    ''' Nothing, so the completion handler skips the data step.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(TryCast(e.Argument, String))
            request.CookieContainer = Globals.CookieContainer
            Using response As System.Net.HttpWebResponse = request.GetResponse(), rstream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
                e.Result = rstream.ReadToEnd
            End Using
        Catch ex As Exception
            Util1.WriteToErrorLog("AddInstrument, DoWork : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a finished download. Data is applied only when the result is non-empty text. A full
    ''' load turns AutoScale on, while a latest-data refresh keeps it.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            If Not e.Result Is Nothing AndAlso TypeOf e.Result Is String Then

                Dim data As String = DirectCast(e.Result, String)

                If data <> String.Empty Then

                    If Not Me.isChartLoadingLatestChartData Then

                        Me.MenuItemsState.AutoScale = True

                    End If

                    If Not Me.Instrument Is Nothing Then
                        ' Same kinds as in GetLatestChartData: when the server was not asked for
                        ' ask data, odf switches to bid before the data is applied.
                        If Not Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Indices And Not Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Shares And Not Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Futures And Not Globals.oClnPrms.dblClnSpread = 1 Then
                            If Me.MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Ask Then
                                Me.odf.ddm.GotoBid()
                            End If
                        End If
                    End If

                    ' A position history chart must redraw its position overlay after every data
                    ' load.
                    Me.odf.DataReady(data)

                    If Me.IsPositionHistoryChart Then
                        RefreshPosHistoryChart()
                    End If

                End If
            End If

            If Not Me.Instrument Is Nothing Then
                If Not Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Indices And Not Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Shares And Not Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Futures And Not Globals.oClnPrms.dblClnSpread = 1 Then
                    If Me.MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Ask Then
                        odf.setAskChart()
                    End If
                End If
            End If

            ' If another instrument was chosen in the combo while loading, it is applied only now,
            ' so that load is not skipped by the busy worker.
            If Not Me.Instrument Is Nothing And Not Me.ComboInstrument Is Nothing Then
                If Me.Instrument.DispCode <> Me.ComboInstrument.DispCode Then
                    Me.Instrument = Me.ComboInstrument
                End If
            End If

            UpdateBidAsk()
            If Me.freezed Then
                UnFreezeChart()
                FreezeChart()
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chart.worker_RunWorkerCompleted: " & ex.Message)
        End Try

        ' These flags are cleared outside the Try, so the control is re-enabled even after an
        ' error.
        Me.isChartLoadingLatestChartData = False
        Me.IsChartLoadingData = False
    End Sub

    ''' <summary>
    ''' Returns "ex" if the dialog cannot be shown. Otherwise it returns FileName whatever the
    ''' dialog result was, so callers must handle a cancelled dialog.
    ''' </summary>
    Private Function openFileName(ByVal extFilter As String, ByVal message As String) As String
        Dim ofd As New Microsoft.Win32.OpenFileDialog()
        ofd.DefaultExt = extFilter
        ofd.Filter = message

        Try
            Dim res = ofd.ShowDialog()
        Catch ex As Exception
            Return "ex"
        End Try

        Return ofd.FileName.ToString
    End Function

    ''' <summary>
    ''' Same contract as openFileName: "ex" on failure, and FileName without checking the dialog
    ''' result.
    ''' </summary>
    Private Function saveFileName(ByVal extFilter As String, ByVal message As String) As String
        Dim sfd As New Microsoft.Win32.SaveFileDialog()
        sfd.DefaultExt = extFilter
        sfd.Filter = message

        Try
            Dim res = sfd.ShowDialog()
        Catch ex As Exception
            Return "ex"
        End Try
        Return sfd.FileName
    End Function

    ''' <summary>
    ''' Clears check marks two levels deep only; deeper items keep their state.
    ''' </summary>
    Private Sub uncheckAllSubItem(ByVal mainItem As MenuItem)
        For Each item As MenuItem In mainItem.Items
            item.IsChecked = False
            If item.HasItems Then
                For Each subItem As MenuItem In item.Items
                    subItem.IsChecked = False
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only one load runs at a time. A request made while the worker is busy is dropped, not
    ''' queued.
    ''' </summary>
    Private Sub SetChartData(ByVal address As String, Optional ByVal getLatestChartData As Boolean = False)
        If Not worker.IsBusy Then
            Me.isChartLoadingLatestChartData = getLatestChartData
            worker.RunWorkerAsync(address)
            Me.IsChartLoadingData = True
        End If
    End Sub

    ''' <summary>
    ''' Turns the instrument's price activity into CSV bar lines, newest first, each line starting
    ''' with a newline. The last tick is the first reference. Walking back, each earlier tick whose
    ''' price and timestamp text both differ from the reference becomes a bar: date, its price,
    ''' high, low, reference price, then 0. That tick then becomes the reference.
    ''' </summary>
    Private Function setLastNTicks() As String
        Dim result As String = String.Empty
        If Not Me.Instrument Is Nothing Then
            Dim i As Double
            Dim high As Double
            With Me.Instrument.PriceActivityCollection
                Dim n As Integer = 1
                Dim index_stop As Integer = .Count - 1
                ' Fewer than two ticks gives an empty result. If BidAskMiddle is neither Bid nor
                ' Ask, i and high keep their earlier values.
                If .Count > 1 Then
                    n = .Count - 2
                    While n >= 0
                        If Me.MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Bid Then
                            i = .Item(n).dblBid
                            high = .Item(index_stop).dblBid
                        ElseIf Me.MenuItemsState.BidAskMiddle = ValraNor.Finance.DataProvider.BidAskState.Ask Then
                            i = .Item(n).dblAsk
                            high = .Item(index_stop).dblAsk
                        End If

                        Dim tempHigh As Double = If(high > i, high, i)
                        Dim tempLow As Double = If(high < i, high, i)

                        ' Trace with prices 1.10, 1.10, 1.12 (last): n=1 gives
                        ' "...,1.10,1.12,1.10,1.12, 0" and becomes the reference. n=0 equals that
                        ' price and is skipped.
                        If i <> high And .Item(n).tickDate.ToString <> .Item(index_stop).tickDate.ToString Then
                            result &= Environment.NewLine() & String.Format("{0},{1},{2},{3},{4}, 0", calc.Loc2SrvDT(.Item(n).tickDate), calc.Loc2SrvDbl(i), calc.Loc2SrvDbl(tempHigh), calc.Loc2SrvDbl(tempLow), calc.Loc2SrvDbl(high))
                            index_stop = n
                        End If
                        n -= 1
                    End While
                End If
            End With
        End If

        Return result
    End Function

    Public Sub ForceInitializeChart()
        InitializeChart()
    End Sub

    ''' <summary>
    ''' Sets up instrument charts only; history result charts and a missing Instrument skip the
    ''' whole body. Errors are logged, not thrown.
    ''' </summary>
    Private Sub InitializeChart()
        Try
            If Not Me.Instrument Is Nothing And Not Me.IsHistoryResultChart Then
                Me.ShowToDateMode = False

                ' The new-candle timer is started once and left running across re-initializations.
                If Not newCandleChecker.Enabled Then
                    newCandleChecker.Start()
                End If

                instrumentID = Me.Instrument.lngInstrID
                title = Me.Instrument.DispCode
                spread = Me.Instrument.dblSpread
                instrumentKind = Me.Instrument.intKind

                If Not Globals.UserSettings.ChartSkin Is Nothing Then
                    Me.odf.Designer.QuararaSkin = Globals.UserSettings.ChartSkin
                    Me.odf.Designer.StatisticControl.RowBrushs(0) = Globals.UserSettings.ChartSkin.RowBrush1
                    Me.odf.Designer.StatisticControl.RowBrushs(1) = Globals.UserSettings.ChartSkin.RowBrush2
                    Me.odf.Designer.StatisticControl.RowBrushs(2) = Globals.UserSettings.ChartSkin.RowBrush3
                    Me.odf.Designer.StatisticControl.ForeColor = Globals.UserSettings.ChartSkin.AxisX.LabelBrush.Color
                    Me.odf.Designer.StatisticControl.FrameColor = Globals.UserSettings.ChartSkin.AxisX.MajorTick.LinePen.Color
                End If

                Me.odf.Skin_saveToFile()

                ' Uses the MenuItemsState held before LoadChartMenuItemsState below replaces it.
                Me.odf.ddm.bidAskState = Me.MenuItemsState.BidAskMiddle

                ' Metals are charted with twice the instrument spread; for example, a spread of
                ' 0.5 becomes 1.0.
                Dim chartSpread As Double = Me.Instrument.dblSpread
                If Me.Instrument.Kind = Global.TorbeRix.NET.InstrumentKind.Metals Then
                    chartSpread = chartSpread * 2
                End If

                Dim round As Integer = Me.Instrument.RoundProperty
                ' Position history charts always show two decimals, whatever the instrument's
                ' rounding.
                If Me.IsPositionHistoryChart Then
                    round = 2
                End If

                Me.odf.SetGraphic(CStr(Me.Instrument.lngInstrID), _
                    "05", _
                    Me.Instrument.DispCode, _
                    chartSpread, _
                    Me.Instrument.Kind.ToString, _
                    round)

                ' Must run before the Corect* calls and ChangeInterval, because they read the
                ' state loaded here.
                Me.LoadChartMenuItemsState()

                If Not Globals.UserSettings.ChartSkin Is Nothing Then Me.MenuItemsState.CorectGridX(Globals.UserSettings.ChartSkin.AxisX.MinorTick.Visible)
                Me.MenuItemsState.CorectGridY(Me.odf.GridYVisible)
                Me.MenuItemsState.CorectScaleYLeft(Me.odf.ScaleYLeft)
                ' Re-applying the current interval triggers the data load for the new setup.
                Me.ChangeInterval(Me.Interval, "")

                AddHandler curInstrument.PropertyChanged, AddressOf InstrumentPriceUpdated

                InitializePositionLimitStop()
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("DChart error, InitializeChart : " & ex.Message)
        End Try
    End Sub

    Public Sub RaiseInstrumentChangedEvent()
        RaiseEvent InstrumentChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shared callback for a dependency property change; it forwards to the instance's
    ''' InstrumentChanged event with null sender and args.
    ''' </summary>
    Private Shared Sub DependencyInstrumentChangedEventHandler(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If TypeOf d Is ChartWindow Then
            Dim chartControl = DirectCast(d, ChartWindow)
            chartControl.RaiseInstrumentChangedEvent()
        End If
    End Sub

    ''' <summary>
    ''' Restores the per-instrument menu state from UserSettingsPath\Chart\Cache\&lt;instrument
    ''' id&gt;.cht, or 0.cht with no instrument. The deserialized state is linked to odf and
    ''' normalized with CorectStates. A missing file, an error or a null result all end in a fresh
    ''' default state. With DontSaveLoadSettings set, nothing happens, including the RedrawCharts
    ''' subscription.
    ''' </summary>
    Public Sub LoadChartMenuItemsState()
        If Me.DontSaveLoadSettings Then Exit Sub

        Dim fileName As String

        Dim xs As XmlSerializer = New XmlSerializer(GetType(ChartMenuItemsStateClass))
        Try
            If Not Me.Instrument Is Nothing Then
                fileName = String.Format("{0}\Chart\Cache\{1}.cht", Globals.UserSettingsPath, Me.Instrument.lngInstrID.ToString)
            Else
                fileName = String.Format("{0}\Chart\Cache\0.cht", Globals.UserSettingsPath)
            End If

            If System.IO.File.Exists(fileName) Then
                Using fs As FileStream = New FileStream(fileName, FileMode.Open)
                    Dim readerSettings As New XmlReaderSettings()
                    ' DTDs are rejected and no external resources are resolved while reading the
                    ' cached XML.
                    readerSettings.DtdProcessing = DtdProcessing.Prohibit
                    readerSettings.XmlResolver = Nothing
                    Using reader As XmlReader = XmlReader.Create(fs, readerSettings)
                        Me.MenuItemsState = DirectCast(xs.Deserialize(reader), ChartMenuItemsStateClass)
                    End Using
                    If Not Me.MenuItemsState Is Nothing Then
                        Me.MenuItemsState.odf = Me.odf
                    End If
                    Me.MenuItemsState.CorectStates()
                    fs.Close()
                End Using
            Else
                Me.MenuItemsState = New ChartMenuItemsStateClass With {.odf = Me.odf}
                Me.MenuItemsState.CorectStates()
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Error while Deserialize chart menu items state : " & ex.Message)
        End Try

        If Me.MenuItemsState Is Nothing Then
            Me.MenuItemsState = New ChartMenuItemsStateClass With {.odf = Me.odf}
            Me.MenuItemsState.CorectStates()
        End If

        ' Subscribes to the global redraw event each time the state is loaded.
        AddHandler Globals.DeltaEvents.RedrawCharts, RedrawChart

    End Sub

#End Region

End Class
