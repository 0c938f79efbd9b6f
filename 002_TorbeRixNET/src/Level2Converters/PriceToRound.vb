' Formats a bound price as text, using a format string built by FormatDouble from the bound
' decimal count. Any unresolved binding gives an empty string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Level2Converters

    Public Class PriceToRound
        Implements IMultiValueConverter

        Public Function Convert(ByVal values As Object(), ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each binding As Object In values
                If binding Is DependencyProperty.UnsetValue Then
                    Return String.Empty
                End If
            Next

            Dim price As Double = CDbl(values(0))
            ' The decimal count arrives as a number and goes through CInt, which rounds a
            ' fractional value to the nearest integer, with halves going to even, before
            ' FormatDouble receives it.
            Dim round As Double = CDbl(values(1))

            Return price.ToString(FormatDouble(CInt(round)))

        End Function


        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
