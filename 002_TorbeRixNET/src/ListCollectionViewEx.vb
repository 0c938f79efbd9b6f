Imports System.Collections
Imports System.Windows.Data

Public Class ListCollectionViewEx
    Inherits ListCollectionView

    Public Sub New(list As IList)
        MyBase.New(list)
    End Sub

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    Protected Overrides Sub RefreshOverride()
        MyBase.RefreshOverride()
    End Sub

    Public Overrides Function DeferRefresh() As IDisposable
        Return MyBase.DeferRefresh()
    End Function

    ''' <summary>
    ''' Once the view already holds maxCount items, every further item not already in the view is
    ''' rejected before the base filter runs, which caps the view's length.
    ''' </summary>
    Public Overrides Function PassesFilter(ByVal item As Object) As Boolean
        If Me.Count >= maxCount AndAlso Not Me.Contains(item) Then
            Return False
        End If

        Return MyBase.PassesFilter(item)
    End Function

    ''' <summary>
    ''' Defaults to five items.
    ''' </summary>
    Private _maxCount As Integer = 5
    Public Property maxCount() As Integer
        Get
            Return _maxCount
        End Get
        Set(ByVal value As Integer)
            _maxCount = value
        End Set
    End Property

End Class
