Imports Infragistics.Controls.Editors
Imports TorbeRix.NET.Controls
Imports System.Windows.Threading
Partial Public Class EditMAClient
    Inherits MyWindowClass

#Region "VARIABLES"

    Private _originalClient As clsMASchemeClient
    Private _scheme As clsMAScheme
#End Region

#Region "CONSTRUCTORS"

    Public Sub New(ByVal aScheme As clsMAScheme, ByVal aClient As clsMASchemeClient)
        InitializeComponent()

        Me.Owner = DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
        ' Insert code required on object creation below this point.
        Globals.oMasterAccount.CheckForPendingOrders()
        ChangeClient(aScheme, aClient)
    End Sub
#End Region

#Region "PROPERTIES"
    Private _client As clsMASchemeClient
    Public Property Client() As clsMASchemeClient
        Get
            Return _client
        End Get
        Set(ByVal value As clsMASchemeClient)
            _client = value
            OnPropertyChanged("Client")
        End Set
    End Property

#End Region

#Region "METHODS"
    ''' <summary>
    ''' The window edits a copy, so the scheme's client changes only through a successful save. The
    ''' priority mask allows 1 to the scheme's client count. The title cuts the scheme name to 10
    ''' characters, then pads with dots to at most 13. For example, an 11-character name
    ''' "ABCDEFGHIJK" shows as "ABCDEFGHIJ.", and a 3-character "Abc" stays "Abc".
    ''' </summary>
    Public Sub ChangeClient(ByVal aScheme As clsMAScheme, ByVal aClient As clsMASchemeClient)
        _scheme = aScheme
        _originalClient = aClient
        Client = New clsMASchemeClient(aClient)
        xamNumericInputPriority.Mask = String.Format("{{number:1-{0}}}", aScheme.ClientAccounts.Count)
        xamNumericInputUnits.Mask = String.Format("{{number:1-{0}}}", 9999999)
        Title = "Edit client - " & Client.AccsID & " for scheme - " & aScheme.Name.Substring(0, Math.Min(10, aScheme.Name.Length)).PadRight(Math.Min(13, aScheme.Name.Length), "."c)
    End Sub

#End Region

#Region "EVENT HANDLERS"

    Private Sub SaveOnClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            'notice: client from the scheme in terms of UI binding(mach by priority)

            If (Globals.oMasterAccount.hasPendingOrders Or Globals.oMasterAccount.hasGATOrders) And _scheme.IsActive = True Then
                DeltaFormsManager.ShowDialogWindow("Cannot edit priority or units on client in active scheme", "", DeltaDialogTypeEnum.Info, False, "", MessageTypeEnum.Info)
                Me.Close()
                Return
            End If


            ''invariant: either client from allocation was changed or client has different priority
            If Client.Priority = _originalClient.Priority Then 'positive case - client stays with the same priority in his scheme
                If Globals.oMasterAccount.EditClient(_scheme.SchemeID, Client) Then
                    Me.Close()
                Else
                    DeltaFormsManager.ShowDialogWindow("Communication error, please try again.", My.Resources.Warning, DeltaDialogTypeEnum.Info, False, "", MessageTypeEnum.Info)
                End If
                Return
            End If
            'second case query for client with target priority
            Dim clientWithPriorityEntered As clsMASchemeClient = _scheme.ClientAccounts.FirstOrDefault(Function(c) c.Priority = Client.Priority)


            'And swap the old priority to this one
            Dim clientsList As List(Of clsMASchemeClient) = New List(Of clsMASchemeClient)
            clientsList.Add(Client)
            ' Swap: if the target priority is held by another client, that client takes the edited
            ' client's old priority. For example, moving the client at 3 to 1 moves the client at
            ' 1 to 3. If no client holds the target, only the edited client is sent.
            If (Not clientWithPriorityEntered Is Nothing) Then
                Dim oldClient As New clsMASchemeClient(clientWithPriorityEntered) 'must be bound avoid refs
                oldClient.Priority = _originalClient.Priority 'restore original priority from client that is being edited
                clientsList.Add(oldClient)
            End If

            If Globals.oMasterAccount.EditClients(_scheme.SchemeID, clientsList) Then
                Me.Close()
            Else
                DeltaFormsManager.ShowDialogWindow("Communication error, please try again.", My.Resources.Warning, DeltaDialogTypeEnum.Info, False, "", MessageTypeEnum.Info)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
