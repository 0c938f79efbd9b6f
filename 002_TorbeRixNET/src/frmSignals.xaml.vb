Imports TorbeRix.NET.Signals

''' <summary>
''' The client's price alerts (oSignalsData). New alerts are made for SelectedInstrument; new, edit
''' and delete go to the server through oSignalsData.UpdateSignals, whose reply refreshes the list.
''' </summary>
Public Class frmSignals
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        AddHandler oSignalsData.SignalsLoaded, AddressOf SignalsLoaded
        AddHandler Closed, Sub() RemoveHandler oSignalsData.SignalsLoaded, AddressOf SignalsLoaded
    End Sub

    Public ReadOnly Property Signals As ObservableCollectionEx(Of clsSignals)
        Get
            Return oSignalsData.Collection
        End Get
    End Property

    Public ReadOnly Property Instruments As ObservableCollectionEx(Of clsInstr)
        Get
            Return oInstData.Collection
        End Get
    End Property

    Public ReadOnly Property SignalsSettings As DeltaUserSettings.clsSignalsSettings
        Get
            Return UserSettings.SignalsSettings
        End Get
    End Property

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

    Private _selectedSignal As clsSignals
    Public Property SelectedSignal As clsSignals
        Get
            Return _selectedSignal
        End Get
        Set(ByVal value As clsSignals)
            _selectedSignal = value
            OnPropertyChanged("SelectedSignal")
        End Set
    End Property

    Private _message As String
    ''' <summary>
    ''' The error of the last server reply, empty when it succeeded.
    ''' </summary>
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
            OnPropertyChanged("Message")
        End Set
    End Property

    Private Sub SignalsLoaded(ByVal message As String)
        Me.Message = message
    End Sub

    ''' <summary>
    ''' Opens the edit window on the alert, or points the open one at it.
    ''' </summary>
    Private Sub EditSignal(ByVal signal As clsSignals)
        Dim editWin As frmEditSignal = DeltaFormsManager.GetOpenWindow(GetType(frmEditSignal))
        If editWin Is Nothing Then
            editWin = New frmEditSignal(signal)
        Else
            editWin.ChangeSignal(signal)
        End If
        editWin.Show()
        editWin.Activate()
    End Sub

    ''' <summary>
    ''' A new alert (ID 0) starts as "below 0", which never fires while it is being edited; the edit
    ''' window asks for the condition and the price.
    ''' </summary>
    Private Sub NewSignal(ByVal mailOrSound As Integer)
        If SelectedInstrument Is Nothing Then Exit Sub
        Dim signal As New clsSignals With {.sigID = 0, .sigMailOrSound = mailOrSound, .sigCond = 2, .sigPrice = 0, .sigRepeat = 1, .sigTimeGap = 1, .sigNote = ""}
        signal.sigInstrDispCode = SelectedInstrument.DispCode
        EditSignal(signal)
    End Sub

    Private Sub btnNewSound_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        NewSignal(1)
    End Sub

    Private Sub btnNewMail_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        NewSignal(0)
    End Sub

    Private Sub btnEdit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If SelectedSignal IsNot Nothing Then EditSignal(SelectedSignal)
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If SelectedSignal Is Nothing Then Exit Sub
        If DeltaFormsManager.ShowDialogWindow(SelectedSignal.instrDcode & " " & SelectedSignal.strSignalCond & " " & SelectedSignal.sigPrice, My.Resources.Delete, DeltaDialogTypeEnum.YesNo) = DeltaDialogResult.Yes Then
            oSignalsData.UpdateSignals("?flg=R&sID=" & SelectedSignal.sigID, False)
        End If
    End Sub
End Class
