' Code-behind for a WPF view that shows the master account's schemes in one Infragistics grid and
' the client accounts of the selected scheme in another, exposing both to bindings through
' INotifyPropertyChanged. The shared Globals.oMasterAccount holds the data. The constructor
' creates and loads it if absent and subscribes to its Loaded event. That handler copies Schemes
' into SchemeCollection, refreshes the title labels, recomputes per-scheme totals on a background
' task and re-sorts both grids through the dispatcher. Toolbar, menu and double-click handlers
' route to edit, activate, delete and login helpers, several of which refuse changes while pending
' or GAT orders exist.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports TorbeRix.DeltaNotifications
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Threading.Tasks
Imports Infragistics.Controls.Menus

Partial Public Class MasterAccountClientsView
    Implements INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Backing field for SelectedScheme; AddClientOnClick, DistribUnitsOnClick and
    ''' DeleteClientOnClick read it directly, so assigning it here raises no notifications.
    ''' </summary>
    Private _selectedScheme As clsMAScheme
    Private _selectedAccount As clsMASchemeClient
    Private _loadingScheme As Boolean
    Private _loadingSchemeClients As Boolean
    Private _schemeCollection As ObservableCollection(Of clsMAScheme)
    Private _isValid As Nullable(Of Boolean)
    Private _hasPendingOrGATOrders As Boolean

    Public Property SchemeCollection() As ObservableCollection(Of clsMAScheme)
        Get
            Return _schemeCollection
        End Get
        Set(ByVal value As ObservableCollection(Of clsMAScheme))
            _schemeCollection = value
            OnPropertyChanged("SchemeCollection")
        End Set
    End Property

    Public Property SelectedScheme() As clsMAScheme
        Get
            Return _selectedScheme
        End Get
        Set(ByVal value As clsMAScheme)
            ' The three extra notifications are needed because the getters of those properties
            ' read SelectedScheme, so without them bindings would keep showing the previous
            ' scheme's clients, title and delete state.
            _selectedScheme = value
            OnPropertyChanged("SelectedScheme")
            OnPropertyChanged("SelectedSchemeClientAccountsCollection")
            OnPropertyChanged("MasterClientTitleInfo")
            OnPropertyChanged("IsSchemeDeleteValid")
        End Set
    End Property

    Public Property SelectedAccount() As clsMASchemeClient
        Get
            Return _selectedAccount
        End Get
        Set(ByVal value As clsMASchemeClient)
            _selectedAccount = value
            OnPropertyChanged("SelectedAccount")
        End Set
    End Property

    Public Property LoadingScheme() As Boolean
        Get
            Return _loadingScheme
        End Get
        Set(ByVal value As Boolean)
            _loadingScheme = value
            OnPropertyChanged("LoadingScheme")
        End Set
    End Property

    Public Property LoadingSchemeClients() As Boolean
        Get
            Return _loadingSchemeClients
        End Get
        Set(ByVal value As Boolean)
            _loadingSchemeClients = value

            OnPropertyChanged("LoadingSchemeClients")
        End Set
    End Property

    Public Property IsSchemeDeleteValid() As Boolean
        Get
            ' Deletion is allowed only for an existing scheme that is not active; with no
            ' selection the result is False.
            If (SelectedScheme Is Nothing) Then Return False
            Return Not SelectedScheme.IsActive
        End Get
        Private Set(ByVal value As Boolean)
            OnPropertyChanged("IsSchemeDeleteValid")
        End Set
    End Property

    Public Property SelectedSchemeClientAccountsCollection() As ObservableCollection(Of clsMASchemeClient)
        Get
            ' With no selection the clients grid gets Nothing; the setter has no such guard and
            ' requires a selected scheme.
            If (SelectedScheme Is Nothing) Then
                Return Nothing
            End If
            Return SelectedScheme.ClientAccounts
        End Get
        Set(ByVal value As ObservableCollection(Of clsMASchemeClient))
            SelectedScheme.ClientAccounts = value

            OnPropertyChanged("SelectedSchemeClientAccountsCollection")
        End Set
    End Property

    Public ReadOnly Property MasterAccountTitleInfoLabel() As String
        Get
            ' Before the first load SchemeCollection is Nothing, so the title is formatted with a
            ' count of 0.
            If (SchemeCollection Is Nothing) Then Return String.Format(My.Resources.myMasterAccount_Title_Info, 0)
            Return String.Format(My.Resources.myMasterAccount_Title_Info, SchemeCollection.Count)
        End Get
    End Property

    Public ReadOnly Property MasterClientTitleInfo() As String
        Get
            ' Without a selection the format receives 0 in place of a scheme name.
            If (SelectedScheme Is Nothing) Then Return String.Format(My.Resources.myMasterClient_Title_Info, 0)
            Return String.Format(My.Resources.myMasterClient_Title_Info, SelectedScheme.Name)
        End Get
    End Property

    Public ReadOnly Property HasPendingOrGATOrders
        Get
            ' True when the shared master account reports pending orders, GAT orders or both, and
            ' False while it does not exist; the non-short-circuit Or reads both flags.
            Return If(Globals.oMasterAccount IsNot Nothing, Globals.oMasterAccount.hasPendingOrders Or Globals.oMasterAccount.hasGATOrders, False)
        End Get
    End Property

#End Region 'Properties

#Region "Constructor"

    Public Sub New()
        ' The master account data is shared across views, so it is created and loaded only the
        ' first time and then reused.
        If (Globals.oMasterAccount Is Nothing) Then
            Globals.oMasterAccount = New clsMasterAccountData
            Globals.oMasterAccount.Load("WTD=0")
        End If
        ' Each new view adds its own handler to the shared object, so every open instance reloads
        ' its grids when Loaded fires.
        AddHandler Globals.oMasterAccount.Loaded, AddressOf MasterAccount_Loaded
        InitializeComponent()
        ' Requests a load even when the shared object already existed, so reopening the view
        ' fetches current balances.
        RefreshClientBalance()
        ' Set the label of the balance column with the client's currency
        For Each oField In XamDataGridClients.FieldLayouts(0).Fields
            ' Stops at the first field matching the name; the label becomes the PL resource text
            ' followed by the client currency in parentheses, for example " (EUR)" appended for a
            ' EUR client.
            If oField.Name = "Saldo" Then
                oField.Label = My.Resources.PL & " (" & Globals.oClnPrms.strClnCurrency & ")"
                Exit For
            End If
        Next

    End Sub

#End Region 'Constructor

#Region "Methods"


    ''' <summary>
    ''' Picks a default only when nothing is selected and the collection has items: the first active
    ''' scheme wins, otherwise the first scheme. And does not short-circuit, so SchemeCollection
    ''' must not be Nothing here.
    ''' </summary>
    Private Sub GetDefaultSelect()
        If (SelectedScheme Is Nothing And SchemeCollection.Any()) Then
            ' Exit Sub inside the loop makes it pick the first active scheme and skip the fallback
            ' below.
            For Each item In SchemeCollection.Where(Function(item1) item1.IsActive = True)
                SelectedScheme = item
                Exit Sub
            Next
            SelectedScheme = SchemeCollection.FirstOrDefault()
        End If
    End Sub


    ''' <summary>
    ''' Rebinds to the Schemes collection of the shared object, then starts the total recomputation.
    ''' </summary>
    Private Sub Load()

        If Globals.oMasterAccount IsNot Nothing Then
            Me.SchemeCollection = Globals.oMasterAccount.Schemes
            CalculateVirtualFields()
        End If
    End Sub

    ''' <summary>
    ''' The view is not updated here; it is refreshed through MasterAccount_Loaded when the master
    ''' account raises Loaded.
    ''' </summary>
    Private Sub RefreshClientBalance()
        Globals.oMasterAccount.Load("WTD=0")
    End Sub

    Private Sub AddClientOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _selectedScheme Is Nothing Then Exit Sub
        Dim searchWin As New SearchAccountsWindow(_selectedScheme)
        searchWin.ShowDialog()
        ' Totals are recomputed only if the search window has DontSaveSettings set once it closes.
        If (searchWin.DontSaveSettings) Then
            CalculateVirtualFields()
        End If
    End Sub

    Private Sub DistribUnitsOnClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If _selectedScheme Is Nothing Then Exit Sub
        If Not Globals.oMasterAccount.CalcUnitsByDefault(_selectedScheme) Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Calculates the virtual fields for the loaded accounts
    ''' </summary>
    Private Sub CalculateVirtualFields()
        ' Runs as a started Task, so the caller returns at once; the default selection and the
        ' per-scheme sums happen off the calling thread, with schemes processed in parallel, each
        ' touching only its own fields.
        Dim t As New Task(Sub()
                              GetDefaultSelect()
                              Parallel.ForEach(SchemeCollection, Sub(item) CalculateVirtualFields(item))
                          End Sub)
        t.Start()
    End Sub

    ''' <summary>
    ''' AccountsCount counts every client account, while TotalUnits sums Units of active accounts
    ''' only: accounts of 10 (active), 5 (inactive) and 2.5 (active) units give AccountsCount 3 and
    ''' TotalUnits 12.5.
    ''' </summary>
    Private Sub CalculateVirtualFields(schem As clsMAScheme)
        schem.AccountsCount = schem.ClientAccounts.Count
        schem.TotalUnits = schem.ClientAccounts.Aggregate(Of Double)(0, Function(current, itemX) current + (If(itemX.IsActive, itemX.Units, 0)))
    End Sub

    Private Function IsValidatioUnitsChanges() As Boolean
        ' True unless the selected scheme is active and the flag is set; SelectedScheme must not
        ' be Nothing.
        Dim test = Not (SelectedScheme.IsActive And _hasPendingOrGATOrders)
        Return test
    End Function

    ''' <summary>
    ''' After an edit, the first other client whose Priority now equals SelectedAccount's is given
    ''' oldValue, swapping the two. For example, moving a client from 3 to 1 gives the client
    ''' previously at 1 priority 3. The comparison uses SelectedAccount.
    ''' </summary>
    Private Sub SortPriority(editItem As clsMASchemeClient, oldValue As Integer)
        For Each item In SelectedScheme.ClientAccounts
            If item.ClnID <> SelectedAccount.ClnID And item.Priority = SelectedAccount.Priority Then
                item.Priority = oldValue
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The open LoginWindow, else a new one, logs in. Credentials are found by matching ClnID in the master
    ''' account's client list. With no match nothing happens.
    ''' </summary>
    Private Sub SchemeLogin()
        Dim oLoginWindow = CType(DeltaFormsManager.GetOpenWindow(GetType(frmLogin)), frmLogin)
        If oLoginWindow Is Nothing Then oLoginWindow = New frmLogin
        For Each item In Globals.oMasterAccount.Clients
            ' Requires SelectedAccount to be set; credentials come from the master account's
            ' Clients list, and the first ClnID match is used.
            If item.ClnID = SelectedAccount.ClnID Then
                oLoginWindow.MasterAccountLoginToSlave(item.UserName, item.Password)
                Exit For
            End If
        Next
    End Sub

    Private Sub GetPositionUrl()

        ' Builds the position page address on the configured server from the selected account's
        ' currency and AccsID; SelectedAccount must be set.
        Dim strUrl = Globals.strURLServer & "MA_SlaveClnPos.asp?S=1&C=" & SelectedAccount.Currency & "&A=" & SelectedAccount.AccsID

        ' Appends the logged-in client's ID passed through myCript, plus the strEncryptPsw and
        ' strEncryptUsrName values held in the client parameters.
        strUrl &= "&CID=" & myCript(Globals.oClnPrms.clnID) & "&CP=" & Globals.oClnPrms.strEncryptPsw & "&CUN=" & Globals.oClnPrms.strEncryptUsrName

        Try
            ' Process.Start opens the address with the system's default handler; any exception is
            ' caught and nothing is shown to the user.
            System.Diagnostics.Process.Start(strUrl)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetAccountsUrl()
        ' Same query layout and parameters as GetPositionUrl, but it targets the accounts page.
        Dim strUrl = Globals.strURLServer & "MA_SlaveClnAccounts.asp?S=1&C=" & SelectedAccount.Currency & "&A=" & SelectedAccount.AccsID

        strUrl &= "&CID=" & myCript(Globals.oClnPrms.clnID) & "&CP=" & Globals.oClnPrms.strEncryptPsw & "&CUN=" & Globals.oClnPrms.strEncryptUsrName

        Try
            System.Diagnostics.Process.Start(strUrl)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Trigger the Binding update so labels reflects the Collections values
    ''' </summary>
    Private Sub SetLabels()
        OnPropertyChanged("MasterAccountTitleInfoLabel")
        OnPropertyChanged("MasterClientTitleInfo")

    End Sub

    Private Sub EditSelectedSchema()
        If SelectedScheme Is Nothing Then Exit Sub

        ' An already open EditMAScheme window is reused instead of opening a second one.
        Dim alreadyOpened As EditMAScheme = DeltaFormsManager.GetOpenWindow(GetType(EditMAScheme))
        If alreadyOpened Is Nothing Then
            alreadyOpened = New EditMAScheme
        End If
        ' Hands the window a new clsMAScheme built from the selection rather than the selected
        ' instance itself.
        alreadyOpened.SelectedScheme = New clsMAScheme(SelectedScheme)
        alreadyOpened.Show()
    End Sub

    Private Sub ActivateSelectedSchema()
        Try
            If SelectedScheme Is Nothing Then Exit Sub
            If SelectedScheme.IsActive Then Exit Sub

            ' Activation is refused while any pending or GAT orders exist, whichever scheme they
            ' belong to.
            If HasPendingOrGATOrders Then
                DeltaFormsManager.ShowDialogWindow("Pending or GAT orders must be canceled before activate another scheme.", My.Resources.Warning, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                Exit Sub
            End If

            ' The flag is set before calling NewEditScheme and set back to False if the call
            ' returns False.
            SelectedScheme.IsActive = True
            Dim result = Globals.oMasterAccount.NewEditScheme(SelectedScheme)
            If Not result Then SelectedScheme.IsActive = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub EditSelectedClient()
        If SelectedAccount Is Nothing Then Exit Sub
        ' Assumes SelectedScheme is set whenever SelectedAccount is. The priority order must be
        ' consistent before editing; the user may let FixClientsPriorityOrder repair it, and
        ' declining or a failed repair cancels the edit.
        If Not SelectedScheme.IsClientsPriorityOrderCorrect Then
            Dim result = DeltaFormsManager.ShowDialogWindow("There is mismatch in clients priority order for selected scheme that needs to be fixed before you can edint client. Do you want torberix to fix clients priority?", "Clients priority mismatch.", DeltaDialogTypeEnum.YesNo, False, "", MessageTypeEnum.Info)
            If result = DeltaDialogResult.Yes Then
                If Not SelectedScheme.FixClientsPriorityOrder() Then
                    DeltaFormsManager.ShowDialogWindow("Communication error, please try again", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        End If

        ' Editing is blocked only for an active scheme while pending or GAT orders exist; inactive
        ' schemes can be edited regardless.
        If HasPendingOrGATOrders And SelectedScheme.IsActive Then
            DeltaFormsManager.ShowDialogWindow("Cannot edit priority or units on client in active scheme", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            Exit Sub
        End If
        ' An open EditMAClient window is retargeted with ChangeClient rather than replaced.
        Dim editWin As EditMAClient = DeltaFormsManager.GetOpenWindow(GetType(EditMAClient))
        If editWin Is Nothing Then
            editWin = New EditMAClient(SelectedScheme, SelectedAccount)
        Else
            editWin.ChangeClient(SelectedScheme, SelectedAccount)
        End If
        editWin.Show()
    End Sub

#End Region 'Methods

#Region "Event Handlers"

    Private Sub MasterAccount_Loaded()
        Load()
        SetLabels()
        CalculateVirtualFields()
        ' Re-sorting is posted to the application dispatcher so the grid calls run on the UI
        ' thread, whatever thread raised Loaded.
        System.Windows.Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal,
                                                                  Sub()
                                                                      XamDataGridClients.Records.RefreshSort()
                                                                      XamDataGridMasterScheme.Records.RefreshSort()
                                                                  End Sub)

    End Sub

#End Region 'Event Handlers

#Region "Control ToolBar"

    Private Sub NewSchemeOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Globals.oMasterAccount Is Nothing Then Exit Sub
        Dim windowEditScheme As New EditMAScheme
        windowEditScheme.Show()
    End Sub

    Private Sub DeleteSchemeOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Globals.oMasterAccount Is Nothing Or SelectedScheme Is Nothing Then
            Exit Sub
        End If
        ' Confirmation comes first; the pending/GAT check for an active scheme runs only after the
        ' user answers Yes.
        If DeltaFormsManager.ShowDialogWindow(My.Resources.DeleteSchemeQuestion, My.Resources.Delete, DeltaDialogTypeEnum.YesNo, False, "", MessageTypeEnum.Info) = DeltaDialogResult.Yes Then
            If SelectedScheme.IsActive AndAlso HasPendingOrGATOrders Then
                DeltaFormsManager.ShowDialogWindow("Pending or GAT orders must be canceled before delete active another scheme.", My.Resources.Warning, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                Exit Sub
            End If
            Globals.oMasterAccount.DeleteScheme(SelectedScheme)
            ' Clearing the selection also refreshes the client grid, client title and delete flag
            ' through the SelectedScheme setter.
            SelectedScheme = Nothing
        End If
    End Sub

    Private Sub EditSchemeOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EditSelectedSchema()
    End Sub

    Private Sub ActivateSchemeOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ActivateSelectedSchema()
    End Sub

    Private Sub EditClientOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EditSelectedClient()
    End Sub

#End Region 'Control ToolBar

#Region "Xam DataGrids"

    Private Sub XamDataGridClients_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles XamDataGridClients.MouseDoubleClick
        EditSelectedClient()
    End Sub

#End Region 'Xam DataGrids

#Region "Master Account Tab Accounts"

    Private Sub DeleteClientOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The account, the scheme read through _selectedScheme and its ClientAccounts collection
        ' must all be present.
        If SelectedAccount Is Nothing OrElse _selectedScheme Is Nothing OrElse _selectedScheme.ClientAccounts Is Nothing Then Exit Sub
        ' Blocked only when the scheme and the client are both active and orders exist; otherwise
        ' removal proceeds once the user confirms.
        If SelectedScheme.IsActive AndAlso SelectedAccount.isActive AndAlso HasPendingOrGATOrders Then
            DeltaFormsManager.ShowDialogWindow("Pending or GAT orders must be canceled before activate/deactivate client.", My.Resources.Warning, DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            Exit Sub
        End If
        If DeltaFormsManager.ShowDialogWindow("Are you sure you want to delete client: " & "'" & SelectedAccount.Name & "'?", My.Resources.Delete, DeltaDialogTypeEnum.YesNo, False, "", MessageTypeEnum.Info) = DeltaDialogResult.Yes Then
            Globals.oMasterAccount.DeleteAccountFromScheme(SelectedAccount)
            ' Counts and totals are recomputed because the removed account no longer contributes
            ' to them.
            CalculateVirtualFields()
        End If

    End Sub

    Private Sub RefreshClientBalanceOnClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshClientBalance()
    End Sub

#End Region 'Master Account Tab Accounts

    Private Sub XamDataGridMasterScheme_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles XamDataGridMasterScheme.MouseDoubleClick
        EditSelectedSchema()
    End Sub

    Private Sub XamMenuItem_ClickLogin(ByVal sender As Object, ByVal e As System.EventArgs)
        SchemeLogin()
    End Sub

    Private Sub XamMenuItem_ClickAccounts(ByVal sender As Object, ByVal e As System.EventArgs)
        GetAccountsUrl()
    End Sub

    Private Sub XamMenuItem_ClickPosition(ByVal sender As Object, ByVal e As System.EventArgs)
        GetPositionUrl()
    End Sub

    Private Sub checkBoxIsActive_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim parent = TryCast(sender, System.Windows.Controls.CheckBox)
        ' The checkbox sits in a grid cell whose DataContext is the Infragistics DataRecord, and
        ' the bound clsMASchemeClient is its DataItem. Each failure path below inverts isActive
        ' again, undoing the toggle the click produced.
        Dim dataRecord = CType(parent.DataContext, Infragistics.Windows.DataPresenter.DataRecord)
        Dim dataObject = CType(dataRecord.DataItem, clsMASchemeClient)
        ' The block needs pending orders specifically: with only GAT orders the first test passes
        ' but the last fails, so the change is still sent.
        If HasPendingOrGATOrders And SelectedScheme.IsActive And Globals.oMasterAccount.hasPendingOrders Then
            DeltaFormsManager.ShowDialogWindow("Cannot activate/deactivate client in active scheme", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
            dataObject.isActive = Not dataObject.isActive
            Exit Sub
        End If
        ' Sends the change for the client's own SchemeID; a False result reverts the flag and
        ' reports a communication error.
        If Not Globals.oMasterAccount.EditClient(dataObject.SchemeID, dataObject) Then
            dataObject.isActive = Not dataObject.isActive
            DeltaFormsManager.ShowDialogWindow("Communication error, please try again", "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
        End If

    End Sub

#Region "INotifyPropertyChanged Members"

    ''' <summary>
    ''' OnPropertyChanged
    ''' </summary>
    ''' <param name="name">string name</param>

    Protected Sub OnPropertyChanged(ByVal name As String)
        ' Exceptions from any subscriber are caught here, so a failing handler does not propagate
        ' into the property setter that raised the notification.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region 'INotifyPropertyChanged Members


End Class
