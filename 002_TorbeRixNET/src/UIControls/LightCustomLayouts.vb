Imports System.Windows
Imports System.Windows.Controls

Namespace Global.TorbeRix.UI
    ''' <summary>
    ''' The layout element of the master account view's toolbar. MasterWidth and DetailHeight are
    ''' the sizes the view gives it; the code reads neither.
    ''' </summary>
    Public Class LightCustomLayouts
        Inherits Control

        Public Shared ReadOnly MasterWidthProperty As DependencyProperty = DependencyProperty.Register("MasterWidth", GetType(Double), GetType(LightCustomLayouts))
        Public Shared ReadOnly DetailHeightProperty As DependencyProperty = DependencyProperty.Register("DetailHeight", GetType(Double), GetType(LightCustomLayouts))

        Public Property MasterWidth As Double
            Get
                Return Me.GetValue(MasterWidthProperty)
            End Get
            Set(ByVal value As Double)
                Me.SetValue(MasterWidthProperty, value)
            End Set
        End Property

        Public Property DetailHeight As Double
            Get
                Return Me.GetValue(DetailHeightProperty)
            End Get
            Set(ByVal value As Double)
                Me.SetValue(DetailHeightProperty, value)
            End Set
        End Property
    End Class
End Namespace
