' Holds a grid type and shows its enum text as the name.
Imports System.ComponentModel

Public Class GridLayout

    Public Sub New()

    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Type.ToString()
        End Get
    End Property

    Public Property Type As GridTypes

End Class
