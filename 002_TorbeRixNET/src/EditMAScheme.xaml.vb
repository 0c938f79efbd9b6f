' Edits a scheme's name, description and active flag through window-level wrapper properties that
' read and write straight into SelectedScheme, then hands the scheme to the master account on
' save. The constructor subscribes to the global master account's Loaded event to refresh the
' pending/GAT order flag. The Closed handler detaches both subscriptions, so the long-lived global
' object stops holding a reference to this window.
Imports TorbeRix.NET.Controls
Partial Public Class EditMAScheme
    Inherits MyWindowClass

#Region "VARIABLES"

    ''' <summary>
    ''' Starts as an empty scheme so AccountName, Description and IsActiveX can be read before a
    ''' caller assigns SelectedScheme.
    ''' </summary>
    Private _selectedScheme1 As New clsMAScheme
    Private _isValid As Boolean?
    Private _hasPendingOrGATOrders As Boolean
#End Region

#Region "CONSTRUCTORS"

    Public Sub New()
        InitializeComponent()

        Me.Owner = DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
        AddHandler Globals.oMasterAccount.Loaded, AddressOf MasterAccount_Loaded
        AddHandler Me.Closed, AddressOf EditMAScheme_Closed

    End Sub

#End Region

#Region "PROPERTIES"

    Public Property SelectedScheme() As clsMAScheme
        Get
            Return _selectedScheme1
        End Get
        Set(ByVal value As clsMAScheme)
            ' The wrapper properties hold no state of their own, so replacing the scheme must also
            ' announce them for their bindings to reread.
            _selectedScheme1 = value
            OnPropertyChanged("SelectedScheme")
            OnPropertyChanged("IsActiveX")
            OnPropertyChanged("AccountName")
            OnPropertyChanged("Description")
        End Set
    End Property
    Public Property AccountName() As String
        Get
            Return SelectedScheme.Name
        End Get
        Set(ByVal value As String)
            SelectedScheme.Name = value
            OnPropertyChanged("AccountName")
        End Set
    End Property
    Public Property Description() As String
        Get
            Return SelectedScheme.Description
        End Get
        Set(ByVal value As String)
            SelectedScheme.Description = value
            OnPropertyChanged("Description")
        End Set
    End Property
    Public Property IsActiveX() As Boolean
        Get
            Return SelectedScheme.IsActive
        End Get
        Set(ByVal value As Boolean)
            SelectedScheme.IsActive = value
            OnPropertyChanged("IsActiveX")
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it returns Object; it only changes on the master account's
    ''' Loaded event and raises no change notice.
    ''' </summary>
    Public ReadOnly Property HasPendingOrGATOrders()
        Get
            Return _hasPendingOrGATOrders
        End Get
    End Property

#End Region

#Region "EVENT HANDLERS"

    Private Sub SaveOnClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If String.IsNullOrEmpty(AccountName) Then
            DeltaFormsManager.ShowDialogWindow("Name is required.", "", DeltaDialogTypeEnum.Info, False, "", MessageTypeEnum.Info)
            Return
        End If
        Globals.oMasterAccount.NewEditScheme(SelectedScheme)
        Me.Close()
    End Sub

    Private Sub MasterAccount_Loaded()
        _hasPendingOrGATOrders = Globals.oMasterAccount.hasPendingOrders Or Globals.oMasterAccount.hasGATOrders
    End Sub

    Private Sub EditMAScheme_Closed(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler Globals.oMasterAccount.Loaded, AddressOf MasterAccount_Loaded
        RemoveHandler Me.Closed, AddressOf EditMAScheme_Closed
    End Sub

#End Region

End Class
