''' <summary>
''' Shows the price difference between two instruments; several can be open at once.
''' </summary>
Public Class frmPriceDifference
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 6
    End Sub
End Class
