''' <summary>
''' The last orders (tab 0) and the position history (tab 1, clsPosHistory) of an instrument.
''' </summary>
Public Class frmPositionHistory
    Inherits Controls.MyWindowClass

    ''' <summary>
    ''' Follows the history load as frmTest does: a chunk the server held back (flag 2) is asked
    ''' for again, and new rows (flag 1) are already in the bound collection.
    ''' </summary>
    Private WithEvents chunkTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}

    Public Sub New()
        InitializeComponent()
        chunkTimer.Start()
    End Sub

    Public Sub New(ByVal instrument As clsInstrBase)
        Me.New()
        SelectedInstrument = instrument
        LastOrdersGrid.SelectedInstrument = instrument
        RefreshLastOrders()
    End Sub

    Public ReadOnly Property Instruments As ObservableCollectionEx(Of clsInstrBase)
        Get
            Return Globals.oInstData.CollectionExtended2
        End Get
    End Property

    Private _posHistory As clsPosHistory
    Public ReadOnly Property PosHistory As clsPosHistory
        Get
            Return _posHistory
        End Get
    End Property

    Private _selectedInstrument As clsInstrBase
    Public Property SelectedInstrument As clsInstrBase
        Get
            Return _selectedInstrument
        End Get
        Set(ByVal value As clsInstrBase)
            If value Is _selectedInstrument Then Return
            _selectedInstrument = value
            OnPropertyChanged("SelectedInstrument")
            RefreshPosHistory()
        End Set
    End Property

    Public Sub RefreshLastOrders()
        LastOrdersGrid.RefreshLastOrders()
    End Sub

    ''' <summary>
    ''' Loads the history of SelectedInstrument from its start again.
    ''' </summary>
    Public Sub RefreshPosHistory()
        If SelectedInstrument Is Nothing OrElse oInstData.getInstrByInstrID(SelectedInstrument.lngInstrID) Is Nothing Then Return
        If _posHistory Is Nothing Then
            _posHistory = New clsPosHistory(SelectedInstrument)
            OnPropertyChanged("PosHistory")
        Else
            _posHistory.ChangeInstrument(SelectedInstrument)
        End If
    End Sub

    Private Sub btnMore_Click(sender As Object, e As RoutedEventArgs)
        If _posHistory IsNot Nothing Then _posHistory.GetNextPosHistChunk()
    End Sub

    Private Sub chunkTimer_Tick(sender As Object, e As EventArgs) Handles chunkTimer.Tick
        If _posHistory Is Nothing Then Return
        If _posHistory.flgNewPosHistLoaded = 2 Then
            ' Cleared before the request, so a failed reply does not repeat it; a busy load keeps
            ' the flag for the next tick.
            _posHistory.flgNewPosHistLoaded = 0
            If _posHistory.GetNextPosHistChunk() = DTError.BackgroundWorkerBusy Then _posHistory.flgNewPosHistLoaded = 2
        ElseIf _posHistory.flgNewPosHistLoaded = 1 Then
            _posHistory.flgNewPosHistLoaded = 0
        End If
    End Sub

    Private Sub PositionHistoryWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        chunkTimer.Stop()
    End Sub
End Class
