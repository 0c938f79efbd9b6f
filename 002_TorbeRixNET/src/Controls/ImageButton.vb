' A Button that exposes three ImageSource dependency properties, ImageSource, ImageSourceHover and
' ImageSourcePressed, and raises PropertyChanged when they are set through their CLR properties.
' The static constructor makes WPF look up a default style keyed on ImageButton. The TemplatePart
' attribute declares that the template should contain an Image named PART_Image. The class reads
' none of the images itself, so how they are shown is left to that template.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Namespace Controls
<TemplatePart(Name:="PART_Image", Type:=GetType(Image))> _
Public Class ImageButton : Inherits Button : Implements INotifyPropertyChanged


    Public Shared ReadOnly ImageSourceProperty As DependencyProperty = DependencyProperty.Register("ImageSource", GetType(ImageSource), GetType(ImageButton))
    Public Shared ReadOnly ImageSourceHoverProperty As DependencyProperty = DependencyProperty.Register("ImageSourceHover", GetType(ImageSource), GetType(ImageButton))
    Public Shared ReadOnly ImageSourcePressedProperty As DependencyProperty = DependencyProperty.Register("ImageSourcePressed", GetType(ImageSource), GetType(ImageButton))


    ''' <summary>
    ''' Without this override the control would use the plain Button style; with it, a theme style
    ''' targeting ImageButton supplies the template.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ImageButton), New FrameworkPropertyMetadata(GetType(ImageButton)))
    End Sub



    Public Property ImageSource() As ImageSource
        Get
            ' Only writes through these setters raise PropertyChanged; bindings write the
            ' dependency property directly.
            Return Me.GetValue(ImageButton.ImageSourceProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageSourceProperty, value)
            OnPropertyChanged("ImageSource")
        End Set
    End Property

    Public Property ImageSourceHover() As ImageSource
        Get
            Return Me.GetValue(ImageButton.ImageSourceHoverProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageSourceHoverProperty, value)
            OnPropertyChanged("ImageSourceHover")
        End Set
    End Property


    Public Property ImageSourcePressed() As ImageSource
        Get
            Return Me.GetValue(ImageButton.ImageSourcePressedProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageSourcePressedProperty, value)
            OnPropertyChanged("ImageSourcePressed")
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            ' Handler exceptions are swallowed, so a setter never fails because of a listener.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub


End Class

End Namespace
