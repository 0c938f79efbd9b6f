Imports System.Globalization
Imports System.IO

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
        txtChart.Text = String.Format("{0} - {1} {2}", ChartName, Util1.EnumDescription(interval), bidAsk)
    End Sub

    ''' <summary>
    ''' The instrument's code; the account's P/L chart has no instrument.
    ''' </summary>
    Private ReadOnly Property ChartName As String
        Get
            Return If(instrument IsNot Nothing, instrument.DispCode, My.Resources.PLChart)
        End Get
    End Property

    ''' <summary>
    ''' Writes a header line and the candles whose start falls from the first chosen day to the end
    ''' of the last one, in the chart's own line format; a date left empty sets no bound.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sfd As New Microsoft.Win32.SaveFileDialog()
        sfd.DefaultExt = ".csv"
        sfd.Filter = "Chart data (*.csv)|*.csv|All files (*.*)|*.*"
        sfd.FileName = String.Format("{0}_{1}_{2}", ChartName, interval, bidAsk)
        If Not sfd.ShowDialog(Me).GetValueOrDefault() Then Exit Sub

        Dim fromDay As Date = If(dateFrom.SelectedDate.HasValue, dateFrom.SelectedDate.Value.Date, Date.MinValue)
        Dim toDay As Date = If(dateTo.SelectedDate.HasValue, dateTo.SelectedDate.Value.Date.AddDays(1), Date.MaxValue)
        Dim lines As New List(Of String) From {"Date,Open,High,Low,Close,Volume"}
        Dim candleStart As Date
        For Each line As String In candlesData.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If Date.TryParseExact(line.Split(","c)(0).Trim(), "dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, candleStart) _
                AndAlso candleStart >= fromDay AndAlso candleStart < toDay Then
                lines.Add(line)
            End If
        Next

        Try
            File.WriteAllLines(sfd.FileName, lines)
            Close()
        Catch ex As Exception
            Util1.WriteToErrorLog("ExportChart.btnExport_Click: " & ex.Message)
            DeltaFormsManager.ShowDialogWindow(ex.Message, Title, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Error)
        End Try
    End Sub
End Class
