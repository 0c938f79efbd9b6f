Imports System.ComponentModel

''' <summary>
''' Finds client accounts of the master account (oMasterAccount.Clients) by name or number and adds
''' the checked ones to a scheme. Clients already in the scheme are shown checked and cannot be
''' changed here. DontSaveSettings tells the caller that clients were added.
''' </summary>
Public Class SearchAccountsWindow
    Inherits Controls.MyWindowClass

    Private ReadOnly scheme As clsMAScheme
    Private ReadOnly clients As New List(Of clsMAClientToAdd)

    Public Sub New(ByVal scheme As clsMAScheme)
        Me.scheme = scheme
        For Each cln As clsMAClient In Globals.oMasterAccount.Clients
            Dim inScheme As Boolean = Globals.oMasterAccount.CheckClientInTheCurrentScheme(scheme, cln.ClnID) IsNot Nothing
            clients.Add(New clsMAClientToAdd With {.ClnID = cln.ClnID, .AccsID = cln.AccsID, .ExtNumber = If(cln.ExtNumber, ""), .Name = If(cln.Name, ""),
                        .Currency = cln.Currency, .TypeTrader = cln.TypeTrader, .Units = 1, .isActive = True, .IsChecked = inScheme, .IsEnabled = Not inScheme})
        Next
        ClientsView = CollectionViewSource.GetDefaultView(clients)
        ClientsView.Filter = Function(c) CType(c, clsMAClientToAdd).SearchedClientContains(SearchText)
        InitializeComponent()
    End Sub

    Public ReadOnly Property ClientsView As ICollectionView

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(ByVal value As String)
            _searchText = value
            OnPropertyChanged("SearchText")
            ClientsView.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The new clients take the priorities after the scheme's last one, in list order.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim toAdd As List(Of clsMAClientToAdd) = clients.Where(Function(c) c.IsChecked And c.IsEnabled).ToList()
        If toAdd.Count = 0 Then Exit Sub
        Dim priority As Integer = scheme.ClientAccounts.Count
        For Each cln As clsMAClientToAdd In toAdd
            priority += 1
            cln.Priority = priority
        Next
        If Globals.oMasterAccount.AddClientsToScheme(scheme.SchemeID, toAdd) Then
            DontSaveSettings = True
            Close()
        Else
            DeltaFormsManager.ShowDialogWindow("Communication error, please try again", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Close()
    End Sub
End Class
