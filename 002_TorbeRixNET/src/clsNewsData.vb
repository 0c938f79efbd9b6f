''' <summary>
''' The news stories of the client, Globals.oNewsData.
''' </summary>
Public Class clsNewsData
    Public ReadOnly Property Collection As New ObservableCollectionEx(Of clsNews)

    ''' <summary>
    ''' Fills NewsContent of the story with this ID.
    ''' </summary>
    Public Sub GetNewsContent(ByVal newsID As Long)
        ' SKELETON: issue 7
    End Sub
End Class
