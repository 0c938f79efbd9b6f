''' <summary>
''' Holds a name and a path for a sound as two plain read/write string properties, with no checks;
''' both stay Nothing until they are assigned.
''' </summary>
Public Class clsSound
    Private _SoundName As String
    Private _SoundPath As String
    Public Property SoundName() As String
        Get
            Return _SoundName
        End Get
        Set(ByVal value As String)
            _SoundName = value
        End Set
    End Property
    Public Property SoundPath() As String
        Get
            Return _SoundPath
        End Get
        Set(ByVal value As String)
            _SoundPath = value
        End Set
    End Property
End Class
