''' <summary>
''' The client's price alerts (oSignalsData), for all instruments or the selected one.
''' </summary>
Public Class frmSignals
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 7
    End Sub

    Private _selectedInstrument As clsInstr
    Public Property SelectedInstrument As clsInstr
        Get
            Return _selectedInstrument
        End Get
        Set(ByVal value As clsInstr)
            _selectedInstrument = value
            OnPropertyChanged("SelectedInstrument")
        End Set
    End Property
End Class
