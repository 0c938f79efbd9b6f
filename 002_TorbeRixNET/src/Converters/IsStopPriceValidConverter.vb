' Validates a stop price for a WPF multi-binding whose values are the instrument, the buy/sell
' side and the stop price, in that order. Unset bindings, a missing instrument, a zero FakeBid or
' FakeAsk, and any exception all count as valid, while a zero stop is invalid. A sell stop must
' sit at least two OriginalSpreads below FakeBid, and a buy stop at least two above FakeAsk.
Imports System.Windows

Namespace Converters
    Public Class IsStopPriceValidConverter
        Implements Windows.Data.IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                For Each value As Object In values
                    If value Is DependencyProperty.UnsetValue Then
                        Return True
                    End If
                Next

                Dim instrument As clsInstrExtended = TryCast(values(0), clsInstrExtended)
                Dim stop_ As Double = CDbl(values(2))
                If stop_ = 0.0# Then
                    Return False
                End If
                If instrument Is Nothing Then
                    Return True
                End If
                Dim ask As Double = instrument.FakeAsk
                Dim bid As Double = instrument.FakeBid
                Dim spread As Double = instrument.OriginalSpread
                If bid = 0.0# Or ask = 0.0# Then
                    Return True
                End If
                Dim isSell As Boolean = CBool(values(1) = BuySell.Sell)
                If isSell Then
                    If stop_ > (bid - 2 * spread) Then
                        Return False
                    End If
                Else
                    ' Example: ask 1.2002 and spread 0.0002 put the lowest accepted buy stop at
                    ' 1.2006.
                    If stop_ < (ask + 2 * spread) Then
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
