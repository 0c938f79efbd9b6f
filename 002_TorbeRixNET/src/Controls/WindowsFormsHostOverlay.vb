' Declares a content control whose only behaviour is taking its default style from the style keyed
' by its own type.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
    Public Class WindowsFormsHostOverlay
        Inherits ContentControl

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(WindowsFormsHostOverlay), New FrameworkPropertyMetadata(GetType(WindowsFormsHostOverlay)))
        End Sub


        Public Sub New()
        End Sub
    End Class
End Namespace
