''' <summary>
''' One category path of the category tree, from the root down, one level per element.
''' </summary>
Public Class EndNodeData
    Public Property Category As String()
End Class
