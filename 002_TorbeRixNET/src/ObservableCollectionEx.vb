Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class ObservableCollectionEx(Of T)
    Inherits ObservableCollection(Of T)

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
