' Shows the ask-minus-bid spread of a level 2 row as text, scaled by a power of ten. Unresolved
' bindings give an empty string, and conversion errors are logged and also give an empty string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Level2Converters

    Public Class SpreadCalculatorConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values As Object(), ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each binding As Object In values
                If binding Is DependencyProperty.UnsetValue Then
                    Return String.Empty
                End If
            Next

            Try
                Dim cBid As Double = CDbl(values(0))
                Dim cAsk As Double = CDbl(values(1))
                Dim Rnd As Integer = CInt(values(2))
                Dim Coeff As Double = CDbl(values(3))
                Dim cRes As Double

                ' The raw difference is first rounded to the instrument's decimals to drop
                ' floating-point noise. It is then multiplied by 10^Coeff and rounded to two
                ' places. Example: bid 1.10000 and ask 1.10025 with Rnd 5 give 0.00025, and Coeff
                ' 4 turns that into 2.5.
                cRes = Math.Round(cAsk - cBid, Rnd)
                cRes = Math.Round(cRes * (10 ^ Coeff), 2)
                ' A crossed quote, where the bid is above the ask, is shown as 0 rather than as a
                ' negative spread.
                If cRes < 0 Then
                    cRes = 0
                End If

                Return cRes.ToString()
            Catch ex As Exception
                WriteToErrorLog("L2Converters.SpreadCalculatorConverter error: " + ex.Message)
            End Try
            Return String.Empty
        End Function 'Convert


        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
