' Visibility converter for order status: Requested and RequestForCancellation map to Collapsed and
' every other status to Visible. A converter parameter of "Not" swaps the two results. ConvertBack
' is not supported.
Imports System.Windows.Data
Imports System.Windows
Imports TorbeRix.Library.Business.Enums

Namespace PositionsGridConverters
    Public Class OrderStatusToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' The parameter is compared with the string "Not"; any other parameter, or none, keeps
            ' the normal mapping.
            Dim [IsNot] As Boolean = parameter IsNot Nothing AndAlso parameter = "Not"

            If TypeOf (value) Is OrdStatus Then
                Select Case DirectCast(value, OrdStatus)
                    Case OrdStatus.Requested, OrdStatus.RequestForCancellation
                        If [IsNot] Then
                            Return Visibility.Visible

                        Else
                            Return Visibility.Collapsed

                        End If

                    Case Else
                        If [IsNot] Then
                            Return Visibility.Collapsed

                        Else
                            Return Visibility.Visible

                        End If

                End Select

            End If

            ' A value that isn't an OrdStatus, including Nothing, is collapsed whether or not
            ' "Not" was given.
            Return Visibility.Collapsed

        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()

        End Function
    End Class
End Namespace
