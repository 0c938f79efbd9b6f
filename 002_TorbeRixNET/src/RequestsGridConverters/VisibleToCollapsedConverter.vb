' Inverts visibility for bindings: Visible becomes Collapsed, while Hidden or Collapsed becomes
' Visible, so one element shows exactly when another is not visible.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace RequestsGridConverters
Public Class VisibleToCollapsedConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not value Is DependencyProperty.UnsetValue AndAlso TypeOf value Is Windows.Visibility Then
            If CType(value, Windows.Visibility) = Windows.Visibility.Visible Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End If

        ' Unset values and anything that is not a Visibility fall back to Collapsed, hiding the
        ' target.
        Return Windows.Visibility.Collapsed
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only; a two-way binding reaching this throws.
        Throw New NotSupportedException
    End Function
End Class
End Namespace
