' Builds WPF BitmapImage objects for XAML markup. One extension re-encodes an in-memory
' System.Drawing bitmap as PNG and decodes it from a stream. The other loads a file relative to
' the running executable's folder. Either input can come from the constructor argument or the
' property.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup
Imports System.Windows.Shapes

Namespace CustomMarkupExtensions

    Public Class BitmapToImageSource : Inherits MarkupExtension

        Public Sub New()
        End Sub

        Public Sub New(ByVal bmp As System.Drawing.Bitmap)
            BitmapResource = bmp
        End Sub

        <ConstructorArgument("bmp")> _
        Public Property BitmapResource As System.Drawing.Bitmap

        Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
            Using memory = New System.IO.MemoryStream()
                BitmapResource.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
                ' Rewind after saving, so the decoder reads from the start of the stream.
                memory.Position = 0

                Dim bitmapimage = New System.Windows.Media.Imaging.BitmapImage()
                bitmapimage.BeginInit()
                bitmapimage.StreamSource = memory
                ' OnLoad decodes everything during EndInit, so the image stays usable after Using
                ' disposes the stream.
                bitmapimage.CacheOption = BitmapCacheOption.OnLoad
                bitmapimage.EndInit()

                Return bitmapimage
            End Using
        End Function

    End Class

    Public Class ImagePathToBitmapImage : Inherits MarkupExtension

        Public Sub New()
        End Sub

        Public Sub New(ByVal imgPath As String)
            ImagePath = imgPath
        End Sub

        <ConstructorArgument("imgPath")> _
        Public Property ImagePath As String

        Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object

            Dim moduleDir As String = System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)
            Dim bmp As BitmapImage = Nothing

            Try
                ' For example, an executable in C:\App with ImagePath "img\a.png" gives
                ' C:\App\img\a.png.
                Dim fullPath = String.Format("{0}\{1}", moduleDir, Me.ImagePath)
                If System.IO.File.Exists(fullPath) Then
                    bmp = New BitmapImage(New Uri(fullPath))
                End If
            Catch ex As Exception
            End Try
            ' Returns Nothing when the file is absent or loading throws.
            Return bmp

        End Function

    End Class

End Namespace
