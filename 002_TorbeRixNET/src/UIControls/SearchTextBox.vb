Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Global.UIControls
    ''' <summary>
    ''' A text box that raises Search when the user presses Enter in it. Setting Text from code
    ''' raises nothing.
    ''' </summary>
    Public Class SearchTextBox
        Inherits TextBox

        ''' <summary>
        ''' Bubble routing lets a handler on any ancestor element receive Search as well, with
        ''' Source set to this box.
        ''' </summary>
        Public Shared ReadOnly SearchEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Search", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(SearchTextBox))

        ''' <summary>
        ''' Add and remove go through the routed event system on SearchEvent, so handlers attached
        ''' in XAML and in code share one list.
        ''' </summary>
        Public Custom Event Search As RoutedEventHandler
            AddHandler(ByVal value As RoutedEventHandler)
                Me.AddHandler(SearchEvent, value)
            End AddHandler
            RemoveHandler(ByVal value As RoutedEventHandler)
                Me.RemoveHandler(SearchEvent, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            ' The base text box handles the key first. Search is raised after it whether or not
            ' the base marked the key as handled.
            MyBase.OnKeyDown(e)
            If e.Key = Key.Enter Then
                ' Raised on the element directly, with this box as both sender and Source.
                Me.RaiseEvent(New RoutedEventArgs(SearchEvent, Me))
            End If
        End Sub
    End Class
End Namespace
