' Shows statistics for the candlestick series of one attached chart: the average and largest
' open–close and high–low spans, the chart interval, the visible date range and the instrument's
' display code. AttachChart stores the chart, subscribes to its ChartClosed event and runs
' Recalculate, which the refresh button also calls. Results are pushed into string properties that
' raise PropertyChanged for binding. When the chart closes this window closes too, and both
' closing paths unhook the ChartClosed handler.
Imports System.ComponentModel
Imports System.Windows
Imports ValraNor.Finance
Imports TorbeRix.NET.Controls

Public Class InstrumentStatistic
    Inherits MyWindowClass
    Implements INotifyPropertyChanged

#Region "Private fields"
    Private avgOpenClose As String
    Private avgHighLow As String
    Private maxOpenClose As String
    Private maxHighLow As String
    Private _chartInterval As String
    Private _fromDate As String
    Private _toDate As String
    Private _dispCode As String

    ''' <summary>
    ''' The chart the statistics are read from; Nothing until AttachChart runs, so a refresh before
    ''' that throws inside Recalculate and is only logged.
    ''' </summary>
    Private chart As ChartWindow
#End Region

#Region " ** CustomControl Constructor/Destructors"

    Public Sub New()
        InitializeComponent()

        ' try to find Main Window
        For Each wnd As Window In Application.Current.Windows
            If wnd.Name = "MainWindow" Then
                Me.Owner = wnd
            End If
        Next
    End Sub
#End Region

    Public Sub AttachChart(ByVal c As ChartWindow)
        ' Unhook the previous chart first so that only the current chart's closing closes this
        ' window.
        If Not chart Is Nothing Then
            RemoveHandler chart.ChartClosed, AddressOf ChartClosedEventHandler
        End If

        chart = c
        AddHandler chart.ChartClosed, AddressOf ChartClosedEventHandler

        Recalculate()
    End Sub

    Private Sub ChartClosedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim c As ChartWindow = sender

        ' Unsubscribe before closing so the chart's event no longer reaches this window.
        RemoveHandler c.ChartClosed, AddressOf ChartClosedEventHandler

        Me.Close()
    End Sub

    Private Sub Recalculate()
        Try
            Dim formulaDataToFind As FormulaData = Nothing

            '' check if there is Candlestick
            For Each f As FormulaData In chart.odf.Designer.Chart.MainArea.FormulaDataArray
                If f.RenderType = FormulaRenderType.Candlestick Then
                    formulaDataToFind = f
                    Exit For
                End If
            Next

            If Not (formulaDataToFind Is Nothing) Then
                Dim maxOC As Double
                Dim avgOC As Double
                Dim maxHL As Double
                Dim avgHL As Double

                Dim closeValues() As Double = formulaDataToFind.GetInViewData()
                Dim open() As Double = formulaDataToFind.GetInViewData("O")
                Dim high() As Double = formulaDataToFind.GetInViewData("H")
                Dim low() As Double = formulaDataToFind.GetInViewData("L")
                ' Loop only over indices present in all four arrays, so series of unequal length
                ' cannot overrun an index.
                Dim minLen = Math.Min(Math.Min(closeValues.Length, open.Length), Math.Min(high.Length, low.Length))

                Dim sumOC As Double = 0
                Dim sumHL As Double = 0
                Dim OC As Double
                Dim HL As Double

                Dim intRound As Integer = chart.Instrument.intRound
                Dim intRound_Pips As Integer = chart.Instrument.intRound_Pips

                Dim currencyString = chart.Instrument.Currency

                ' maxOC and maxHL start at the Double default of 0, so an empty view leaves all
                ' four results at 0.
                For i = 0 To minLen - 1
                    OC = Math.Abs(open(i) - closeValues(i))
                    HL = high(i) - low(i)

                    sumOC += OC
                    sumHL += HL
                    maxOC = Math.Max(OC, maxOC)
                    maxHL = Math.Max(HL, maxHL)
                Next

                ' Guard against dividing by zero when no bars are in view.
                If minLen > 0 Then
                    avgOC = sumOC / minLen
                    avgHL = sumHL / minLen
                End If

                ' Rounding happens before the pip scaling below: with intRound 4 and intRound_Pips
                ' 4, a span of 0.0025 stays 0.0025 and then becomes 0.0025 × 10^4, i.e. 25 pips.
                maxOC = Math.Round(maxOC, intRound)
                maxHL = Math.Round(maxHL, intRound)
                avgOC = Math.Round(avgOC, intRound)
                avgHL = Math.Round(avgHL, intRound)

                ' Only Crosses and Majors instruments are shown in pips, with the Pips resource as
                ' the unit; all others keep the rounded price difference and the instrument's
                ' currency.
                If chart.Instrument.Kind = InstrumentKind.Crosses Or chart.Instrument.Kind = InstrumentKind.Majors Then
                    maxOC = maxOC * Math.Pow(10, intRound_Pips)
                    maxHL = maxHL * Math.Pow(10, intRound_Pips)
                    avgOC = avgOC * Math.Pow(10, intRound_Pips)
                    avgHL = avgHL * Math.Pow(10, intRound_Pips)
                    currencyString = My.Resources.Resources.Pips
                End If

                ' These properties are set one after another, so if a later step throws, the
                ' earlier ones already show new values while the rest keep their old ones.
                MaximumOpenClose = maxOC & " " & currencyString
                MaximumHighLow = maxHL & " " & currencyString
                AverageOpenClose = avgOC & " " & currencyString
                AverageHighLow = avgHL & " " & currencyString
                ChartInterval = EnumDescription(chart.Interval)
                FromDate = chart.odf.Designer.Chart.MainArea.AxisX.StartTime.ToString()
                SetMaxXAccordingVisibleChartArea()
                DispCode = chart.Instrument.DispCode
            End If

        Catch ex As Exception
            WriteToErrorLog("InstrumentStatistic.Recalculate failed: " & ex.Message)
        End Try
    End Sub

    Private Sub SetMaxXAccordingVisibleChartArea()
        Dim windowMaxDate = chart.odf.Designer.Chart.MainArea.AxisX.EndTime
        Dim xValues As Double() = chart.odf.Designer.Chart.DataProvider("DATE")
        ' The last DATE value is taken as the newest data point; an empty array makes this index
        ' -1 and throws, which Recalculate catches and logs.
        Dim dataMaxdate = DateTime.FromOADate(xValues(xValues.Length - 1))

        ' ToDate gets the earlier of the visible axis end and the last data date, so empty space
        ' to the right of the data is not reported.
        If windowMaxDate <= dataMaxdate Then
            ToDate = windowMaxDate
        Else
            ToDate = dataMaxdate
        End If
    End Sub

#Region "Properties"
    Public Property AverageOpenClose() As String
        Get
            Return avgOpenClose
        End Get
        Set(ByVal value As String)
            avgOpenClose = value
            Me.OnPropertyChanged("AverageOpenClose")
        End Set
    End Property

    Public Property AverageHighLow() As String
        Get
            Return avgHighLow
        End Get
        Set(ByVal value As String)
            avgHighLow = value
            Me.OnPropertyChanged("AverageHighLow")
        End Set
    End Property

    Public Property MaximumOpenClose() As String
        Get
            Return maxOpenClose
        End Get
        Set(ByVal value As String)
            maxOpenClose = value
            Me.OnPropertyChanged("MaximumOpenClose")
        End Set
    End Property

    Public Property MaximumHighLow() As String
        Get
            Return maxHighLow
        End Get
        Set(ByVal value As String)
            maxHighLow = value
            Me.OnPropertyChanged("MaximumHighLow")
        End Set
    End Property

    Public Property ChartInterval() As String
        Get
            Return _chartInterval
        End Get
        Set(ByVal value As String)
            _chartInterval = value
            Me.OnPropertyChanged("ChartInterval")
        End Set
    End Property

    Public Property FromDate() As String
        Get
            Return _fromDate
        End Get
        Set(ByVal value As String)
            _fromDate = value
            Me.OnPropertyChanged("FromDate")
        End Set
    End Property

    Public Property ToDate() As String
        Get
            Return _toDate
        End Get
        Set(ByVal value As String)
            _toDate = value
            Me.OnPropertyChanged("ToDate")
        End Set
    End Property

    Public Property DispCode() As String
        Get
            Return _dispCode
        End Get
        Set(ByVal value As String)
            _dispCode = value
            Me.OnPropertyChanged("DispCode")
        End Set
    End Property
#End Region


    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by subscribers are swallowed here, so a failing handler cannot break the
    ''' property setters.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub InstrumentStatistic_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        ' Closing this window on its own also unhooks the chart, so the chart no longer raises its
        ' event into a closed window.
        If Not chart Is Nothing Then
            RemoveHandler chart.ChartClosed, AddressOf ChartClosedEventHandler
        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Recalculate()
    End Sub
End Class
