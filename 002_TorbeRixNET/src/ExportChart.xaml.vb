''' <summary>
''' Exports the candles of a chart (one candle a line, as ExportCandlesDataAsString gives them)
''' between two dates to a file.
''' </summary>
Public Class ExportChart
    Inherits Controls.MyWindowClass

    Private ReadOnly instrument As clsInstr
    Private ReadOnly interval As ChartIntervals
    Private ReadOnly bidAsk As ValraNor.Finance.DataProvider.BidAskState
    Private ReadOnly candlesData As String

    Public Sub New(ByVal instrument As clsInstr, ByVal interval As ChartIntervals, ByVal bidAsk As ValraNor.Finance.DataProvider.BidAskState,
                   ByVal candlesData As String, ByVal fromDate As Date, ByVal toDate As Date)
        Me.instrument = instrument
        Me.interval = interval
        Me.bidAsk = bidAsk
        Me.candlesData = candlesData
        DontSaveSettings = True
        InitializeComponent()
        dateFrom.SelectedDate = fromDate
        dateTo.SelectedDate = toDate
        ' SKELETON: issue 8
    End Sub
End Class
