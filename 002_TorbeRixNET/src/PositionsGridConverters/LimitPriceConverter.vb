' Multi-binding converter that turns a position into the take-profit text of a grid cell; only
' values(0) is read, and ConvertBack is not supported.
Imports System.Windows.Data
Imports System.Windows

Namespace PositionsGridConverters
    Public Class LimitPriceConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim takeProfit As String = String.Empty
            Dim CNYCurrency As String = ""

            ' An unset or non-position first value leaves the result as an empty string.
            If values(0) IsNot DependencyProperty.UnsetValue AndAlso TypeOf values(0) Is clsPosition Then
                Dim pos = DirectCast(values(0), clsPosition)

                If pos.IsResultInAccountCurrency Then
                    CNYCurrency = pos.ClnCurrency

                Else
                    CNYCurrency = pos.strPosCurrID

                End If

                ' A result-based take-profit shows as a money amount with grouping and two
                ' decimals plus the account or position currency, e.g. 1234.5 in EUR as "1,234.50
                ' EUR" under an English culture. Otherwise it is a price formatted with the
                ' instrument's rounding.
                If pos.IsTakeProfitStopLossInResult Then
                    takeProfit = String.Format("{0:###,##0.00} {1}", pos.TakeProfitCell, CNYCurrency)

                Else
                    takeProfit = pos.TakeProfitCell.ToString(FormatDouble(pos.CurInstrument.intRound))
                End If

            End If

            Return takeProfit

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()

        End Function
    End Class
End Namespace
