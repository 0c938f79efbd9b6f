''' <summary>
''' The last orders of one instrument (clsLastOrdersData), on the first tab of frmPositionHistory.
''' </summary>
Public Class LastOrdersControl
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 6
    End Sub

    Public Property SelectedInstrument As clsInstrBase
End Class
