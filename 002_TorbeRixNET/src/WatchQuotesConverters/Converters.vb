' Two WPF binding converters for a quotes tile. One turns an enabled flag into a black or red
' brush. The other builds the quantity tooltip from four bound values: quantity, instrument, bid
' and ask. It reads the client currency, lot size and currency conversion from shared global
' state, values a buy at the ask and a sell at the bid, and rounds each to two decimals. Both
' converters work one way only, so converting back throws NotSupportedException.
Imports TorbeRix.NET.DeltaUserSettings

Namespace WatchQuotesConverters
Public Class IsEnabledToForeground
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Any value that CBool accepts works: True gives black text and False gives red.
        If CBool(value) Then
            Return System.Windows.Media.Brushes.Black
        Else
            Return System.Windows.Media.Brushes.Red
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

Public Class QtyTooltipConverter
    Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' Until the first two bindings resolve, WPF passes UnsetValue, and returning an empty
        ' string keeps the tooltip blank instead of reaching the casts below.
        If values(0) Is System.Windows.DependencyProperty.UnsetValue Or values(1) Is System.Windows.DependencyProperty.UnsetValue Then Return ""

        Dim tooltipString As String = String.Empty
        Dim buyValue As String = String.Empty
        Dim sellValue As String = String.Empty

        ' The bindings are expected in this order: quantity, instrument, bid, ask.
        Dim qty As Double = CDbl(values(0))
        Dim instr As clsInstr = CType(values(1), clsInstr)
        Dim bid As Double = CDbl(values(2))
        Dim ask As Double = CDbl(values(3))

        Dim value As Double
        Dim valuerounded As Double
        Dim er As DTError = DTError.NoError

        If Not instr Is Nothing Then
            If instr.Kind = InstrumentKind.Majors Or instr.Kind = InstrumentKind.Crosses Then
                ' For majors and crosses the quantity is counted in lots, so here it becomes
                ' units; for example, 0.5 lots become 0.5 times BASE_LOT.
                qty = qty * Globals.BASE_LOT
                If Not instr.FirstCurrency = Globals.oClnPrms.strClnCurrency Then
                    ' The buy value uses the ask and the sell value uses the bid. Each is
                    ' converted from the instrument currency into the client currency, rounded to
                    ' two decimals and grouped, so 12345.678 shows as 12,345.68.
                    value = calc.CurrConvert(instr.Currency, qty * ask, Globals.oClnPrms.strClnCurrency, "BS", er)
                    valuerounded = CDbl(Math.Round(value, 2))
                    buyValue = valuerounded.ToString("###,##0.00")

                    value = 0
                    value = calc.CurrConvert(instr.Currency, qty * bid, Globals.oClnPrms.strClnCurrency, "BS", er)
                    valuerounded = CDbl(Math.Round(value, 2))
                    sellValue = valuerounded.ToString("###,##0.00")
                Else
                    ' When no conversion is needed, the scaled unit quantity itself is shown
                    ' rather than being multiplied by a price.
                    buyValue = qty
                    sellValue = qty
                End If

                ' The forex tooltip is the lot-size line, then a blank line, then the buy and sell
                ' lines, each ending with the client currency code.
                tooltipString = String.Concat("1 lot = ", Globals.oClnPrms.lngOneLot, vbNewLine)
                tooltipString = String.Concat(tooltipString, vbNewLine, String.Format("{0} {1} {2} {3}", My.Resources.Buy, My.Resources.Value, buyValue, Globals.oClnPrms.strClnCurrency))
                tooltipString = String.Concat(tooltipString, vbNewLine, String.Format("{0} {1} {2} {3}", My.Resources.Sell, My.Resources.Value, sellValue, Globals.oClnPrms.strClnCurrency))

            Else
                ' Other kinds keep the quantity as given and value it directly at the ask and the
                ' bid, converting only when the first currency differs from the client currency.
                value = qty * ask
                If Not instr.FirstCurrency = Globals.oClnPrms.strClnCurrency Then
                    value = calc.CurrConvert(instr.Currency, value, Globals.oClnPrms.strClnCurrency, "BS", er)
                End If
                valuerounded = CDbl(Math.Round(value, 2))
                buyValue = valuerounded.ToString("###,##0.00")

                value = qty * bid
                If Not instr.FirstCurrency = Globals.oClnPrms.strClnCurrency Then
                    value = calc.CurrConvert(instr.Currency, value, Globals.oClnPrms.strClnCurrency, "BS", er)
                End If
                valuerounded = CDbl(Math.Round(value, 2))
                sellValue = valuerounded.ToString("###,##0.00")

                tooltipString = String.Format("{0} {1} {2} {3}", My.Resources.Buy, My.Resources.Value, buyValue, Globals.oClnPrms.strClnCurrency)
                tooltipString = String.Concat(tooltipString, vbNewLine, String.Format("{0} {1} {2} {3}", My.Resources.Sell, My.Resources.Value, sellValue, Globals.oClnPrms.strClnCurrency))
            End If
        End If
        ' With no instrument the result stays an empty string.
        Return tooltipString
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

End Namespace
