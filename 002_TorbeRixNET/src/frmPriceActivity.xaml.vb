''' <summary>
''' The latest quotes of one instrument (clsInstr.PriceActivityCollection).
''' </summary>
Public Class frmPriceActivity
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
    End Sub

    Private _instrument As clsInstr
    Public Property Instrument As clsInstr
        Get
            Return _instrument
        End Get
        Set(ByVal value As clsInstr)
            ' The instrument left keeps no ticks for this window any more.
            If _instrument IsNot Nothing AndAlso _instrument IsNot value Then _instrument.SaveTickDataForm = False
            _instrument = value
            OnPropertyChanged("Instrument")
        End Set
    End Property

    Private Sub PriceActivityWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If _instrument IsNot Nothing Then _instrument.SaveTickDataForm = False
    End Sub
End Class
