Imports System.Globalization

Namespace Converters
    ''' <summary>
    ''' Disables the control while its order waits for the server: Requested or
    ''' RequestForCancellation.
    ''' </summary>
    Public Class OrderStatusToIsEnabledConverter
        Implements IValueConverter

        ''' <summary>
        ''' Any value that is not an OrdStatus, Nothing included, skips the Select and reaches
        ''' Return True, so the control stays enabled while the binding has no status yet.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is OrdStatus Then
                Select Case DirectCast(value, OrdStatus)
                    ' Only these two members match; every other OrdStatus leaves the Select
                    ' without a match and also ends at Return True.
                    Case OrdStatus.Requested, OrdStatus.RequestForCancellation
                        Return False
                End Select
            End If
            Return True
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' The converter works one way only: a binding that writes the value back to its source
            ' gets NotSupportedException.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
