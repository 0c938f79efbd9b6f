''' <summary>
''' The last orders (tab 0) and the position history (tab 1) of an instrument.
''' </summary>
Public Class frmPositionHistory
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        ' SKELETON: issue 6
    End Sub

    Public Sub New(ByVal instrument As clsInstrBase)
        Me.New()
        SelectedInstrument = instrument
        LastOrdersGrid.SelectedInstrument = instrument
    End Sub

    Private _selectedInstrument As clsInstrBase
    Public Property SelectedInstrument As clsInstrBase
        Get
            Return _selectedInstrument
        End Get
        Set(ByVal value As clsInstrBase)
            _selectedInstrument = value
            OnPropertyChanged("SelectedInstrument")
            ' SKELETON: issue 6
        End Set
    End Property

    Public Sub RefreshLastOrders()
        ' SKELETON: issue 6
    End Sub

    Public Sub RefreshPosHistory()
        ' SKELETON: issue 6
    End Sub
End Class
