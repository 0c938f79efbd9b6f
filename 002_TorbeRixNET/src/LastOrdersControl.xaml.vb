Imports System.ComponentModel

''' <summary>
''' The last orders of one instrument (Globals.oLastOrdersData), on the first tab of
''' frmPositionHistory.
''' </summary>
Public Class LastOrdersControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    Public Sub New()
        InitializeComponent()
        XamDataGrid_LastOrders.DataSource = Globals.oLastOrdersData.LastOrdersCollection
        ' "All instruments" until one is chosen: the callers compare its display code.
        SelectedInstrument = Instruments.FirstOrDefault()
    End Sub

    ''' <summary>
    ''' The instruments to choose from, with "All instruments" first.
    ''' </summary>
    Public ReadOnly Property Instruments As ObservableCollectionEx(Of clsInstrBase)
        Get
            Return Globals.oInstData.CollectionExtended2
        End Get
    End Property

    Private _selectedInstrument As clsInstrBase
    Public Property SelectedInstrument As clsInstrBase
        Get
            Return _selectedInstrument
        End Get
        Set(ByVal value As clsInstrBase)
            _selectedInstrument = value
            OnPropertyChanged("SelectedInstrument")
        End Set
    End Property

    ''' <summary>
    ''' Asks for the orders of SelectedInstrument. The orders of another instrument are dropped
    ''' first, with their time stamp, so the whole list of the new one is loaded.
    ''' </summary>
    Public Sub RefreshLastOrders()
        If SelectedInstrument Is Nothing Then Return
        Dim instrID As String = CStr(SelectedInstrument.lngInstrID)
        With Globals.oLastOrdersData
            If .selectedInstrID <> instrID Then
                .LastOrdersCollection.Clear()
                .lastTimeStamp = ""
                .selectedInstrID = instrID
            End If
            .UpdateLastOrders(instrID)
        End With
    End Sub

    Private Sub cmbInstruments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        RefreshLastOrders()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub
End Class
