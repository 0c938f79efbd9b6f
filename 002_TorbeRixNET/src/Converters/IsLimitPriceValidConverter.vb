' Validates a limit price for a WPF multi-binding whose values are the instrument, the buy/sell
' side and the limit price, in that order. Unset bindings, a missing instrument, a zero FakeBid or
' FakeAsk, and any exception all count as valid, while a zero limit is invalid. A sell limit must
' sit at least two OriginalSpreads above FakeBid, and a buy limit at least two below FakeAsk.
Imports System.Windows

Namespace Converters
    Public Class IsLimitPriceValidConverter
        Implements Windows.Data.IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                For Each value As Object In values
                    If value Is DependencyProperty.UnsetValue Then
                        Return True
                    End If
                Next

                Dim instrument As clsInstrExtended = TryCast(values(0), clsInstrExtended)
                Dim limit_ As Double = CDbl(values(2))
                If limit_ = 0.0# Then
                    Return False
                End If
                If instrument Is Nothing Then
                    Return True
                End If
                Dim bid As Double = instrument.FakeBid
                Dim ask As Double = instrument.FakeAsk
                If bid = 0.0# OrElse ask = 0.0# Then
                    Return True
                End If
                Dim spread As Double = instrument.OriginalSpread
                Dim isSell As Boolean = CBool(values(1) = BuySell.Sell)
                If isSell Then
                    ' Example: bid 1.2000 and spread 0.0002 give a floor of 1.2004, so a sell
                    ' limit of 1.2003 is rejected and 1.2004 passes.
                    If limit_ < (bid + 2 * spread) Then
                        Return False
                    End If
                Else
                    If limit_ > (ask - 2 * spread) Then
                        Return False
                    End If
                End If

                Return True
            Catch ex As Exception
                Return True
            End Try

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
