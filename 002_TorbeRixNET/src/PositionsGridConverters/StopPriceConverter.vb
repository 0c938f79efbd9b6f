' Multi-binding converter that builds the stop-loss text of a position grid cell from values(0).
' It formats the value the same way the take-profit converter does, then appends trailing-stop
' details when the position has any. ConvertBack is not supported.
Imports System.Windows.Data
Imports System.Windows

Namespace PositionsGridConverters
    Public Class StopPriceConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim stopLoss As String = String.Empty
            Dim CNYCurrency As String = ""

            ' An unset or non-position first value gives an empty string.
            If values(0) IsNot DependencyProperty.UnsetValue AndAlso TypeOf values(0) Is clsPosition Then
                Dim pos = DirectCast(values(0), clsPosition)

                If pos.IsResultInAccountCurrency Then
                    CNYCurrency = pos.ClnCurrency

                Else
                    CNYCurrency = pos.strPosCurrID

                End If

                ' Result-based values show as a grouped two-decimal amount plus the account or
                ' position currency; otherwise as a price with the instrument's rounding.
                If pos.IsTakeProfitStopLossInResult Then
                    stopLoss = String.Format("{0:###,##0.00} {1}", pos.StopLossCell, CNYCurrency)

                Else
                    stopLoss = pos.StopLossCell.ToString(FormatDouble(pos.CurInstrument.intRound))
                End If

                ' A nonzero intTrPips appends the pip count and dblPosSPrxOnSrvr, e.g. "1.2000
                ' (15; 1.2015)" for a stop of 1.2000, 15 pips and a server price of 1.2015.
                If pos.intTrPips <> 0 Then
                    stopLoss = String.Format("{0} ({1}; {2})", stopLoss, pos.intTrPips, pos.dblPosSPrxOnSrvr.ToString(FormatDouble(pos.CurInstrument.intRound)))

                End If

            End If

            Return stopLoss

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()

        End Function
    End Class
End Namespace
