Imports System.Globalization

Namespace Converters
    ''' <summary>
    ''' Visible when the value equals the parameter, else collapsed.
    ''' </summary>
    Public Class ShowWhenEqualConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Object.Equals gives True when both are Nothing and compares boxed values with their
            ' own Equals. A string ConverterParameter written in XAML therefore matches only a
            ' string value, never an enum or number of the same text.
            Return If(Object.Equals(value, parameter), Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' One-way only: a binding that writes back gets NotSupportedException.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
