Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Resources
    ''' <summary>
    ''' The object resource LSPRes that the limit/stop and master account windows declare next to
    ''' Resources/LSPResources.xaml; they read no member of it.
    ''' </summary>
    Public Class LSPResources
    End Class

    ''' <summary>
    ''' True gives Visible; anything else gives Collapsed. Back, Visible gives True.
    ''' </summary>
    Public Class BooleanVisibilityConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean AndAlso DirectCast(value, Boolean) Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return TypeOf value Is Visibility AndAlso DirectCast(value, Visibility) = Visibility.Visible
        End Function
    End Class

    ''' <summary>
    ''' Shows a price level or interval as text in the UI culture and reads it back as a Double;
    ''' text that is not a number gives DependencyProperty.UnsetValue, so the source keeps its value.
    ''' </summary>
    Public Class PriceLevelConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then Return String.Empty
            Return System.Convert.ToString(value, culture)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim result As Double
            If Double.TryParse(CStr(value), NumberStyles.Float, culture, result) Then Return System.Convert.ChangeType(result, targetType, culture)
            Return DependencyProperty.UnsetValue
        End Function
    End Class
End Namespace
