' Turns a bound width into a height by dividing it by the ratio in the global user settings, and
' multiplies to convert back.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class WidthToHeightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' With a ratio of 1.5, a width of 300 gives a height of 200.
        Return value / Globals.UserSettings.widthHeighRatio

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Return Globals.UserSettings.widthHeighRatio * value

    End Function

End Class
End Namespace
