Namespace Controls

    ''' <summary>
    ''' The small close button of the chart's trading window; Parameter is what it closes (the
    ''' position on the chart).
    ''' </summary>
    Public Class CloseButton
        Inherits Button

        Public Shared ReadOnly ParameterProperty As DependencyProperty =
            DependencyProperty.Register("Parameter", GetType(Object), GetType(CloseButton))

        Public Property Parameter As Object
            Get
                Return GetValue(ParameterProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(ParameterProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Takes its look from the theme (Themes/Generic.xaml).
        ''' </summary>
        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(CloseButton), New FrameworkPropertyMetadata(GetType(CloseButton)))
        End Sub

        ''' <summary>
        ''' A position is closed through the close-position window; with no position nothing happens.
        ''' </summary>
        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            Dim position = TryCast(Parameter, clsPosition)
            If position IsNot Nothing Then
                DeltaFormsManager.OpenClosePosition(position)
            End If
        End Sub
    End Class

End Namespace
