Imports System.Globalization

Namespace Controls

    ''' <summary>
    ''' For a Visibility target: Visible when the value's text equals the parameter. For any other
    ''' target: the image whose URI the parameter holds.
    ''' </summary>
    Public Class ImageTextConverter
        Implements IValueConverter

        ''' <summary>
        ''' The target type picks the mode, so the same parameter is either compared as text or
        ''' loaded as an image URI.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If targetType Is GetType(Visibility) Then
                ' Both sides are compared as text, so a value of 5 with a parameter of "5" gives
                ' Visible. A Nothing value always collapses.
                Return If(value IsNot Nothing AndAlso value.ToString() = CStr(parameter), Visibility.Visible, Visibility.Collapsed)
            End If
            ' Building the Uri throws on a Nothing or malformed parameter. The catch turns that
            ' into Nothing, so the target shows no image instead of breaking the binding.
            Try
                Return New BitmapImage(New Uri(CStr(parameter), UriKind.RelativeOrAbsolute))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    Public Class InverseBooleanConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' CBool(Nothing) is False, so a missing value converts to True. Because Convert and
            ' ConvertBack are the same negation, two-way bindings round-trip.
            Return Not CBool(value)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Not CBool(value)
        End Function
    End Class

    ''' <summary>
    ''' True collapses, False shows.
    ''' </summary>
    Public Class InverseBooleanToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(CBool(value), Visibility.Collapsed, Visibility.Visible)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Only exactly Visible maps back to False, so Hidden and Collapsed both give True. A
            ' Nothing value throws here.
            Return Not value.Equals(Visibility.Visible)
        End Function
    End Class

    ''' <summary>
    ''' The parameter is a minimum: a Visibility target is Visible when the value reaches it, any
    ''' other target gets the value raised to it.
    ''' </summary>
    Public Class MinValueConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim number As Double
            ' The minimum is read with the invariant culture, so a parameter such as "0.5" parses
            ' the same under any UI culture. The value below is read with the binding's culture.
            Dim minimum As Double = System.Convert.ToDouble(parameter, CultureInfo.InvariantCulture)
            ' An empty or unparsable value becomes Double.MinValue. A Visibility target then
            ' collapses, and a number target gets the minimum itself.
            If value Is Nothing OrElse Not Double.TryParse(value.ToString(), NumberStyles.Any, culture, number) Then number = Double.MinValue
            If targetType Is GetType(Visibility) Then
                ' With a parameter of 5, a value of 3 collapses and a value of 7 is Visible.
                Return If(number >= minimum, Visibility.Visible, Visibility.Collapsed)
            End If
            ' An Object target gets a Double back. Other types go through ChangeType: for example,
            ' an Int32 target with value 7.5 and minimum 5 rounds to the nearest even integer, 8.
            Return System.Convert.ChangeType(Math.Max(number, minimum), If(targetType Is GetType(Object), GetType(Double), targetType), culture)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Shows the chart's zoom control while the bound flag is True.
    ''' </summary>
    Public Class ZoomControlVistibilityConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' CBool(Nothing) is False, so an unset flag hides the zoom control.
            Return If(CBool(value), Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Only Visible maps back to True. A Nothing value throws.
            Return value.Equals(Visibility.Visible)
        End Function
    End Class

End Namespace
