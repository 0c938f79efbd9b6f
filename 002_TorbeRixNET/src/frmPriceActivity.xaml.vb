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
            _instrument = value
            OnPropertyChanged("Instrument")
        End Set
    End Property
End Class
