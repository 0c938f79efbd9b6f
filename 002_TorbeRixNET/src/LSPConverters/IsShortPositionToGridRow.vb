' Turns a Boolean bound value into a grid row number, 1 or 3, with the converter parameter
' deciding which row a true value lands on; only the forward direction is supported.
Imports System.Windows
Imports System.Windows.Data
Namespace LSPConverters
Public Class IsShortPositionToGridRow
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' An unset binding value is rejected rather than read as false.
        If value Is DependencyProperty.UnsetValue Then
            Throw New NotSupportedException()
        End If

        Dim bIsLong As Boolean = CBool(value)
        ' Worked example: with parameter "L", true gives row 3 and false gives row 1; any other
        ' parameter, including Nothing, swaps these, so true gives 1 and false gives 3.
        Select Case CStr(parameter)
            Case "L"
                If bIsLong Then
                    Return 3
                End If
                Return 1
            Case Else
                If bIsLong Then
                    Return 1
                End If
                Return 3
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
