' Two one-way converters style a withdrawal by its WithdrawalStatus: one picks the text brush, the
' other underlines the Requested and RequestForCancellation statuses.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace RequestsGridConverters

Public Class WStatusToForeground
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not value Is DependencyProperty.UnsetValue AndAlso TypeOf value Is WithdrawalStatus Then
            Select Case CType(value, WithdrawalStatus)
                Case WithdrawalStatus.Cancelled
                    ' TryFindResource returns Nothing when the key is missing, so an absent brush
                    ' resource yields no brush rather than an exception.
                    Return Application.Current.TryFindResource("ValueDecreaseForeground")
                Case WithdrawalStatus.Executed
                    Return Application.Current.TryFindResource("ValueIncreaseForeground")
                Case Else
                    ' Every other status is drawn silver, while values that are not a
                    ' WithdrawalStatus fall through to black below.
                    Return Brushes.Silver
            End Select
        End If

        Return Brushes.Black
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Both converters are one-way; ConvertBack always throws.
        Throw New NotSupportedException
    End Function
End Class

Public Class WStatusToTextDecoration
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not value Is DependencyProperty.UnsetValue AndAlso TypeOf value Is WithdrawalStatus Then
            Select Case CType(value, WithdrawalStatus)
                Case WithdrawalStatus.Requested
                    Return TextDecorations.Underline
                Case WithdrawalStatus.RequestForCancellation
                    Return TextDecorations.Underline
            End Select
        End If

        ' Nothing means no decoration, which covers every other status and any non-status input.
        Return Nothing
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

End Namespace
