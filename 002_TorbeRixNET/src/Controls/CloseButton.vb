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

        ' SKELETON: issue 8
    End Class

End Namespace
