Imports System.Globalization

Namespace ChartConverters
    ''' <summary>
    ''' Checks an interval menu item: values(0) is the item's Tag (a ChartIntervals name), values(1)
    ''' the chart's Interval.
    ''' </summary>
    Public Class ChartMenuIntervalIsCheckedConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' Returns a Boolean that checks the menu item when its Tag names the same ChartIntervals
        ''' value as the chart's current Interval.
        ''' </summary>
        Public Function Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim itemInterval As ChartIntervals
            ' Fewer than two values, or a second value that is not a ChartIntervals (such as
            ' UnsetValue before the binding resolves), gives False instead of failing in the
            ' DirectCast below.
            If values.Length < 2 OrElse Not TypeOf values(1) Is ChartIntervals Then Return False
            ' AndAlso means the comparison runs only when the Tag parses. A Nothing or unparsable
            ' Tag gives False, and numeric text also parses to that underlying value.
            Return [Enum].TryParse(Of ChartIntervals)(CStr(values(0)), itemInterval) AndAlso itemInterval = DirectCast(values(1), ChartIntervals)
        End Function

        ''' <summary>
        ''' Only one-way bindings can use this converter, because a two-way binding calls
        ''' ConvertBack and it always throws.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
