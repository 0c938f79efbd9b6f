' Three WPF value converters for one-way bindings: one swaps Visible and Collapsed, one builds a
' bitmap from a format string passed as the binding parameter plus the bound value, and one hands
' the value through unchanged. Every ConvertBack throws NotSupportedException, so none of them can
' be used in a two-way binding.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Media.Imaging
Imports System.Windows

Namespace Converters

    Public Class VisibleToCollapsedConverter
        Implements System.Windows.Data.IValueConverter
        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' Only a real Visibility value is inverted: Visible becomes Collapsed, while both
            ' Collapsed and Hidden become Visible. DependencyProperty.UnsetValue, Nothing and any
            ' other type fall through to the final Collapsed, so an element bound to a missing
            ' value stays hidden.
            If ((value IsNot DependencyProperty.UnsetValue) AndAlso (TypeOf (value) Is Visibility)) Then
                If (CType(value, Visibility) = Visibility.Visible) Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New System.NotSupportedException
        End Function
    End Class


    Public Class CategoryImageSourceConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

            Dim strResult As String = String.Empty

            Try
                ' The parameter acts as the format and the bound value fills its slot, e.g.
                ' parameter "Images/{0}.png" with value 3 gives "Images/3.png". A null parameter
                ' makes String.Format throw, which is caught below.
                strResult = String.Format(parameter, value)
                If strResult IsNot String.Empty Then
                    ' The URI is built as relative, so a format that produces an absolute URI
                    ' throws and is logged instead of loading.
                    Dim uri As New Uri(strResult, UriKind.Relative)
                    If uri IsNot Nothing Then
                        Dim bImage As New BitmapImage(uri)
                        If bImage IsNot Nothing Then
                            Return bImage
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure in formatting, URI parsing or image creation is logged and
                ' swallowed, so the binding receives Nothing rather than an exception.
                Util1.WriteToErrorLog("CategoryImageSourceConverter error : " & ex.Message)
            End Try

            Return Nothing

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New System.NotSupportedException
        End Function

    End Class

    Public Class InstrToInstrConverter
        Implements System.Windows.Data.IValueConverter

        ''' <summary>
        ''' Returns the bound object itself; no copy or conversion is made.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return value

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New System.NotSupportedException
        End Function
    End Class

End Namespace
