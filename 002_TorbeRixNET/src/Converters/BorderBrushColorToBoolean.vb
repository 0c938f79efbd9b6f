' Multi-value converter that looks through the bound values for a brush; whether or not one
' matches, the result it returns is True, and ConvertBack is not supported.
Imports System.Windows.Media

Namespace Converters
    Public Class BorderBrushColorToBoolean
        Implements System.Windows.Data.IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            For Each value As Object In values
                If TypeOf value Is System.Windows.Media.Brush Then
                    ' Is compares references, so this matches only the shared Brushes.Red instance
                    ' itself, not another SolidColorBrush that happens to be red.
                    If TryCast(value, System.Windows.Media.SolidColorBrush) Is System.Windows.Media.Brushes.Red Then
                        Return True
                    End If
                End If
            Next
            Return True
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class
End Namespace
