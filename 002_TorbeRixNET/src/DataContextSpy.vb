Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' A class that allows a DataTemplate to "see" an element's DataContext, by 
''' binding a UIElement.DataContext property to it.
''' </summary>
''' <remarks>
''' Normally, data templates cannot "see" the DataContext that their elements
''' exist in.  This class functions as a sort of "spy" that watches what that 
''' data context is, then makes that data context available to bindings in 
''' the template.  To have the template see the DataContext, a DataContextSpy is 
''' proxy-bound to the DataContext, then the template binds its various values
''' to the the DataContextSpy's DataContext value.
''' </remarks>
Public Class DataContextSpy
    Inherits Freezable

    ''' <summary>
    ''' Sharing FrameworkElement's DataContext property keeps its metadata, so this object can
    ''' inherit a DataContext through the Freezable inheritance context, for example when placed
    ''' in an element's resources.
    ''' </summary>
    Public Shared ReadOnly DataContextProperty As DependencyProperty =
        FrameworkElement.DataContextProperty.AddOwner(GetType(DataContextSpy))

    Public Sub New()
        ' A Binding with no path and no source resolves to the inherited DataContext, so the
        ' spy mirrors its surroundings.
        BindingOperations.SetBinding(Me, DataContextProperty, New Binding)
    End Sub

    Public Property DataContext As Object
        Get
            Return GetValue(DataContextProperty)
        End Get
        Set(value As Object)
            SetValue(DataContextProperty, value)
        End Set
    End Property

    Protected Overrides Function CreateInstanceCore() As Freezable
        ' Clone and CloneCurrentValue call this, so copying a spy throws.
        Throw New NotSupportedException
    End Function
End Class
