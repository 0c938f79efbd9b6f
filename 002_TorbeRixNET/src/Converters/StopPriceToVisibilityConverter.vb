' Maps an instrument's bid and ask plus a stop price to a Visibility. The element is shown when
' the stop is above bid minus a tolerance for buys, or below ask plus that tolerance for sells. In
' every other case, and on any error, it is hidden.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports TorbeRix.NET.MarketData

Namespace Converters
    Public Class StopPriceToVisibilityConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                Dim instrument As clsInstr = TryCast(values(0), clsInstr)
                Dim isBuy As Boolean
                Dim intBid As Double
                Dim intAsk As Double
                Dim intTolerancy As Double
                ' values(2) is the stop price, converted before the instrument check. A value that
                ' cannot convert lands in the catch, which returns Hidden.
                Dim intStopPriceOffset As Double = CDbl(values(2))

                If (instrument Is Nothing) Then
                    Return Brushes.Gray
                End If

                intBid = instrument.Bid
                intAsk = instrument.Ask

                ' Without a parameter, the tolerance is the full spread. With "LSP", it is half
                ' the spread and the buy flag is inverted. Example: bid 1.1000, ask 1.1004 and
                ' intRound 4 give 0.0004, so a buy shows for stops above 1.0996. Under LSP, a True
                ' flag means a sell with tolerance 0.0002, shown below 1.1006. Any other parameter
                ' leaves isBuy False and the tolerance at 0.
                If parameter Is Nothing Then
                    isBuy = CBool(values(1))
                    intTolerancy = Math.Round(intAsk - intBid, instrument.intRound)
                ElseIf parameter = "LSP" Then  'stop is calculated by LSP, not relating to bid, or ask
                    isBuy = Not values(1)
                    intTolerancy = Math.Round((intAsk - intBid) / 2, instrument.intRound)
                End If

                If (isBuy) Then
                    If (intStopPriceOffset > intBid - intTolerancy) Then
                        Return Visibility.Visible
                    End If
                Else
                    If (intStopPriceOffset < intAsk + intTolerancy) Then
                        Return Visibility.Visible
                    End If
                End If

                Return Visibility.Hidden
            Catch ex As Exception
                Return Visibility.Hidden
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
