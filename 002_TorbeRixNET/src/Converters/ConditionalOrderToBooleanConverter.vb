' Converts a conditional order into a Boolean for WPF bindings. The result is True only when the
' value is a clsConditionalOrder whose Level is non-zero. Binding back is not supported.
Namespace Converters
Public Class ConditionalOrderToBooleanConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A value that is not an order, including Nothing, gives False, because TypeOf is False
        ' for Nothing.
        If Not TypeOf value Is clsConditionalOrder Then Return False
        Dim condOdr As clsConditionalOrder = CType(value, clsConditionalOrder)
        If condOdr Is Nothing OrElse condOdr.Level = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
End Namespace
