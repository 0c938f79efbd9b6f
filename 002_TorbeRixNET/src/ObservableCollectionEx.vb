Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows.Threading

''' <summary>
''' The data classes change their collections on their workers' threads; each change handler that
''' belongs to a dispatcher (a bound view) is called on that dispatcher's thread, the others on the
''' changing thread.
''' </summary>
Public Class ObservableCollectionEx(Of T)
    Inherits ObservableCollection(Of T)
    Implements INotifyCollectionChanged

    Public Shadows Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

    Protected Overrides Sub OnCollectionChanged(ByVal e As NotifyCollectionChangedEventArgs)
        Dim handlers As NotifyCollectionChangedEventHandler = CollectionChangedEvent
        If handlers IsNot Nothing Then
            Using BlockReentrancy()
                For Each handler As NotifyCollectionChangedEventHandler In handlers.GetInvocationList()
                    Dim owner As DispatcherObject = TryCast(handler.Target, DispatcherObject)
                    If owner IsNot Nothing AndAlso Not owner.CheckAccess() Then
                        owner.Dispatcher.Invoke(handler, Me, e)
                    Else
                        handler(Me, e)
                    End If
                Next
            End Using
        End If
        MyBase.OnCollectionChanged(e)
    End Sub

    ''' <summary>
    ''' Sorts in place by moving items, so bound views keep their items and see Move changes.
    ''' The sort is stable.
    ''' </summary>
    Public Sub Sort(Of TKey)(ByVal keySelector As Func(Of T, TKey), ByVal direction As ListSortDirection)
        Dim sorted As List(Of T)
        If direction = ListSortDirection.Ascending Then
            sorted = Me.OrderBy(keySelector).ToList()
        Else
            sorted = Me.OrderByDescending(keySelector).ToList()
        End If

        For i As Integer = 0 To sorted.Count - 1
            Dim oldIndex As Integer = i
            While Not Object.Equals(Me.Item(oldIndex), sorted(i))
                oldIndex += 1
            End While
            If oldIndex <> i Then Me.Move(oldIndex, i)
        Next
    End Sub
End Class
