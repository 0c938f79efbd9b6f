' Shows a level 2 quantity as text. For Majors and Crosses it is shown in "K" units of BASE_LOT,
' and for other kinds as a plain whole number. Unresolved bindings or a formatting failure yield
' "0".
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports TorbeRix.NET.Classes

Namespace Level2Converters

    Public Class QuantityCellConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values As Object(), ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each binding As Object In values
                If binding Is DependencyProperty.UnsetValue Then
                    Return "0"
                End If
            Next

            Dim qty As Double = CDbl(values(0))
            ' The kind binding is converted through CInt, so it must carry a numeric value
            ' matching an InstrumentKind member.
            Dim ins_kind As InstrumentKind = CType(CInt(values(1)), InstrumentKind)

            Try
                If ins_kind = InstrumentKind.Majors Or ins_kind = InstrumentKind.Crosses Then
                    ' The "0" format rounds to no decimals, so a quantity of 2.6 base lots shows
                    ' as "3K".
                    Return String.Format("{0:0}K", qty / BASE_LOT)
                Else
                    ' Example: a quantity of 250.4 shows as "250".
                    Return qty.ToString("0")
                End If
            Catch ex As Exception
                Return "0"
            End Try
        End Function


        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As System.Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
