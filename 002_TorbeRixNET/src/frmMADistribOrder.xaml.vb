' Dialog that splits an order quantity among the client accounts of a master account's active
' scheme. The constructor parents the window to the one named "NewOrder" and then calls
' DistribQty. DistribQty fills DistributedQtyCollection with one DistribOrderQty row per client,
' in priority order. It reports problems through strMessage. Loading and strMessage raise change
' notifications, so bound controls can show progress and messages. Non-master accounts get an
' empty list.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Infragistics.Controls.Grids
Public Class frmMA_DistribOrder
    Inherits Controls.MyWindowClass

    Private _DistributedQty As New ObservableCollectionEx(Of DistribOrderQty)

    Sub New(ByVal QtyToDistrib As Double, ByVal Instrument As clsInstr)
        InitializeComponent()
        ' If more than one window is named "NewOrder", the last one found becomes the owner.
        For Each w As Window In Application.Current.Windows
            If w.Name = "NewOrder" Then
                Me.Owner = w
                Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
            End If
        Next
        DistribQty(QtyToDistrib, Instrument)
    End Sub

    Public Sub DistribQty(ByVal Quantity As Double, ByVal SelectedInstrument As clsInstr)
        Me.Loading = True
        ' Rows and the message are cleared first, so a rejected quantity, a non-master account or
        ' an exception leaves no rows from an earlier call.
        Me.DistributedQtyCollection.Clear()
        Me.strMessage = ""
        If oClnPrms.isMasterAccount Then
            Try
                Dim strMasterName = ""
                Dim oMScheme As clsMAScheme = oMasterAccount.GetMA_ActiveScheme()
                ' Loading is reset here because the early Return skips the reset at the end of the
                ' method.
                If oMScheme.ClientAccounts.Count < 1 Then
                    strMessage = "No clients attached to scheme " & oMScheme.Name
                    Me.Loading = False
                    Return
                End If
                ' Example: with TotalUnits 10, a quantity of 5 produces only the message and no
                ' rows, while 10 or more fills the rows.
                If Quantity >= oMScheme.TotalUnits Then
                    ' Each row's DistribCount is read from the client's OrderQtyToDistrib right
                    ' after this call, so the call stays ahead of the loop.
                    Dim lSlaveQty = oMasterAccount.CalcSlavesOrderQty(Quantity, SelectedInstrument)
                    For Each oClient As clsMASchemeClient In oMScheme.ClientAccountsSortedByPriority_Collection
                        Dim tmp As New DistribOrderQty
                        tmp.ExtNumber = oClient.ExtNumber
                        tmp.Client = oClient.Name
                        tmp.DistribCount = oClient.OrderQtyToDistrib
                        DistributedQtyCollection.Add(tmp)
                    Next

                Else
                    strMessage = "Quantity must be equal or greater than the active scheme total units " & oMScheme.TotalUnits.ToString()
                End If
            Catch ex As Exception
                ' Only the log records a failure, and strMessage is not set; Loading is still
                ' reset below.
                Util1.WriteToErrorLog("frmMA_DistribOrder DistribQty MA Distrib button error: " & ex.Message)
            End Try
        End If
        Me.Loading = False

    End Sub

    Public Property DistributedQtyCollection As ObservableCollection(Of DistribOrderQty)
        Get
            Return _DistributedQty
        End Get
        Set(value As ObservableCollection(Of DistribOrderQty))
            _DistributedQty = value
        End Set
    End Property

    Private _loading As Boolean

    ''' <summary>
    ''' Setting either notifying property raises PropertyChanged through OnPropertyChanged, which is
    ''' not defined in this class, so bindings refresh.
    ''' </summary>
    Public Property Loading As Boolean
        Get
            Return _loading
        End Get
        Set(ByVal value As Boolean)
            _loading = value
            Me.OnPropertyChanged("Loading")
        End Set
    End Property

    Private _Message As String
    Public Property strMessage As String
        Get
            Return _Message
        End Get
        Set(ByVal Value As String)
            _Message = Value
            Me.OnPropertyChanged("strMessage")
        End Set
    End Property

End Class


''' <summary>
''' One row of the distribution: client name, external number and the quantity assigned to that
''' client. Each setter raises PropertyChanged.
''' </summary>
Public Class DistribOrderQty
    Implements INotifyPropertyChanged

    Private _Client As String
    Public Property Client As String
        Get
            Return _Client
        End Get
        Set(ByVal value As String)
            _Client = value
            OnPropertyChanged("Client")
        End Set
    End Property

    Private _ExtNumber As String
    Public Property ExtNumber As String
        Get
            Return _ExtNumber
        End Get
        Set(ByVal value As String)
            _ExtNumber = value
            OnPropertyChanged("ExtNumber")
        End Set
    End Property

    Private _DistribCount As Double
    Public Property DistribCount As Double
        Get
            Return _DistribCount
        End Get
        Set(value As Double)
            _DistribCount = value
            OnPropertyChanged("DistribCount")
        End Set
    End Property

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed, so a failing listener cannot
    ''' make a property setter throw.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
