''' <summary>
''' The client's trading statistics (clsPosStatData) by instrument and instrument kind.
''' </summary>
Public Class frmPosStat
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 6
    End Sub
End Class
