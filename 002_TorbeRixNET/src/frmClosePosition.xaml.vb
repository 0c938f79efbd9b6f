''' <summary>
''' Closes a position, or with isMACloseAll the position of every client of a master account,
''' with a market order.
''' </summary>
Public Class frmClosePosition
    Inherits Controls.MyWindowClass

    Public Sub New(ByVal position As clsPosition, ByVal isMACloseAll As Boolean)
        Me.Position = position
        Me.isMACloseAll = isMACloseAll
        InitializeComponent()
        ' SKELETON: issue 6
    End Sub

    Public ReadOnly Property Position As clsPosition
    Public Property isMACloseAll As Boolean
End Class
