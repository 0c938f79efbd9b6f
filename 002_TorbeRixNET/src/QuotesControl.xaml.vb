''' <summary>
''' One quotes tab: the instruments of tab QuotesTabNumber as a grid, or as tiles when its
''' QuotesControlSettings says IsInTileView.
''' </summary>
Public Class QuotesControl
    Inherits UserControl

    ''' <summary>
    ''' Raised when an order has been sent from this list.
    ''' </summary>
    Public Event NewOrderSent()

    Public Property QuotesTabNumber As Integer
    Public Property LastExecutingOrder As clsNewOrd

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 5
    End Sub

    Public ReadOnly Property CurrentGridLayout As String
        Get
            Return XamDataGrid1.SaveCustomizations()
        End Get
    End Property

    Public Sub SetGridLayout(ByVal layout As String)
        Try
            If Not String.IsNullOrEmpty(layout) Then XamDataGrid1.LoadCustomizations(layout)
        Catch ex As Exception
            WriteToErrorLog("QuotesControl.SetGridLayout: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The tile the first-steps tutorial points at; Nothing when no tile is shown.
    ''' </summary>
    Public Function GetTutorialTile() As Infragistics.Controls.Layouts.XamTile
        ' SKELETON: issue 5
        Return Nothing
    End Function
End Class
