' Binding converter that passes a clsPosition through only when its IntIsVisble flag is nonzero,
' yielding Nothing for hidden positions and for any value that isn't a position. Converting back
' is not supported.
Imports System.Windows.Data

Namespace PositionsGridConverters
    Public Class IsPositionVisibleConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim pos As clsPosition = TryCast(value, clsPosition)
            If pos IsNot Nothing AndAlso pos.IntIsVisble <> 0 Then
                Return pos
            Else
                Return Nothing
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
