Namespace Withdrawal

    ''' <summary>
    ''' The withdrawal screen over oWithdrawalData: the requests (send a new one, cancel a requested
    ''' one) and the bank accounts they are paid to (add, edit, delete). Each command goes through
    ''' StartWorker with the flag that reloads the list it changes.
    ''' Commands: W=5&amp;A=amount&amp;AID=account id, W=7&amp;RID=request id, W=2&amp;N&amp;C&amp;BC&amp;BN&amp;S new account,
    ''' W=3&amp;ID=... edit, W=4&amp;ID= delete.
    ''' </summary>
    Public Class frmWithdrawal
        Inherits Controls.MyWindowClass

        ''' <summary>
        ''' The handler is attached before the first load is asked for, so the reply to that load is
        ''' not missed.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            AddHandler Data.WLoaded, AddressOf WLoaded
            ' oWithdrawalData outlives the window. Removing the handler on Closed keeps later
            ' replies from reaching the closed window and from keeping it alive.
            AddHandler Closed, Sub() RemoveHandler Data.WLoaded, AddressOf WLoaded
            ' Together with UpdateWAccounts this asks for the requests list as well, so the window
            ' opens with both lists.
            Data.flgUpdateRequests = 1
            Data.UpdateWAccounts()
        End Sub

        Public ReadOnly Property Data As clsWithdrawalData
            Get
                Return oWithdrawalData
            End Get
        End Property

        ''' <summary>
        ''' The one status line for every command. "" clears it.
        ''' </summary>
        Private _message As String
        Public Property Message As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
                OnPropertyChanged("Message")
            End Set
        End Property

        ''' <summary>
        ''' Kept as text so that anything typed binds. It is parsed only when the request is sent.
        ''' </summary>
        Private _requestAmount As String
        Public Property RequestAmount As String
            Get
                Return _requestAmount
            End Get
            Set(ByVal value As String)
                _requestAmount = value
                OnPropertyChanged("RequestAmount")
            End Set
        End Property

        ''' <summary>
        ''' Its AccId goes into a new request as AID.
        ''' </summary>
        Private _requestAccount As clsWithdrawalAccounts
        Public Property RequestAccount As clsWithdrawalAccounts
            Get
                Return _requestAccount
            End Get
            Set(ByVal value As clsWithdrawalAccounts)
                _requestAccount = value
                OnPropertyChanged("RequestAccount")
            End Set
        End Property

        Private _selectedRequest As clsWithdrawalRequests
        Public Property SelectedRequest As clsWithdrawalRequests
            Get
                Return _selectedRequest
            End Get
            Set(ByVal value As clsWithdrawalRequests)
                _selectedRequest = value
                OnPropertyChanged("SelectedRequest")
            End Set
        End Property

        Private _selectedAccount As clsWithdrawalAccounts
        ''' <summary>
        ''' The selection is edited on a copy, so the list changes only through the server's reply.
        ''' </summary>
        Public Property SelectedAccount As clsWithdrawalAccounts
            Get
                Return _selectedAccount
            End Get
            Set(ByVal value As clsWithdrawalAccounts)
                _selectedAccount = value
                OnPropertyChanged("SelectedAccount")
                ' Nothing, as btnNewAccount sets, leaves EditAccount untouched. btnNewAccount then
                ' replaces it itself.
                If value IsNot Nothing Then
                    ' All six fields are copied, AccId included, so a save of the copy sends W=3
                    ' with the same ID. A field added to clsWithdrawalAccounts must be copied here
                    ' too, or editing would drop it.
                    EditAccount = New clsWithdrawalAccounts With {.AccId = value.AccId, .AccNum = value.AccNum, .AccCurr = value.AccCurr, .AccBankCode = value.AccBankCode, .AccBankName = value.AccBankName, .AccSwift = value.AccSwift}
                End If
            End Set
        End Property

        ''' <summary>
        ''' Starts blank with AccId "", so saving before anything is selected adds a new account.
        ''' </summary>
        Private _editAccount As New clsWithdrawalAccounts
        Public Property EditAccount As clsWithdrawalAccounts
            Get
                Return _editAccount
            End Get
            Set(ByVal value As clsWithdrawalAccounts)
                _editAccount = value
                OnPropertyChanged("EditAccount")
            End Set
        End Property

        ''' <summary>
        ''' "0" success, "1" failure, "2" rejected by the server; Nothing for the replies that carry no
        ''' result (a sent or cancelled request).
        ''' </summary>
        Private Sub WLoaded(ByVal strMsg As String)
            ' Case "2" shows the rejection text. Both "0" and Nothing fall to Case Else, because
            ' Nothing compares equal only to "", and the message is cleared.
            Select Case strMsg
                Case "1" : Message = My.Resources.UnexpectedError
                Case "2" : Message = "The server rejected the request."
                Case Else : Message = ""
            End Select
        End Sub

        Private Sub btnSendRequest_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim amount As Double
            ' OrElse stops at the first failure, so the amount is parsed only once an account is
            ' chosen. TryParse uses the current culture and rejects Nothing. A value of 0 or less,
            ' or text that is not a number, shows IncorrectData and sends nothing.
            If RequestAccount Is Nothing OrElse Not Double.TryParse(RequestAmount, amount) OrElse amount <= 0 Then
                Message = My.Resources.IncorrectData
                Exit Sub
            End If
            Data.flgUpdateRequests = 1
            ' The flag is set before the command starts, so the reply reloads the requests list
            ' and the new request appears.
            Data.StartWorker("?W=5&A=" & calc.Loc2SrvDbl(amount) & "&AID=" & RequestAccount.AccId)
        End Sub

        Private Sub btnCancelRequest_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Only a request still in the Requested state can be cancelled. A click with no
            ' selection or with a later state does nothing.
            If SelectedRequest Is Nothing OrElse SelectedRequest.Status <> WithdrawalStatus.Requested Then Exit Sub
            Data.flgUpdateRequests = 1
            Data.StartWorker("?W=7&RID=" & SelectedRequest.wRequestID)
        End Sub

        Private Sub btnNewAccount_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            SelectedAccount = Nothing
            ' A blank copy with AccId "" turns the next save into an add (W=2).
            EditAccount = New clsWithdrawalAccounts
        End Sub

        Private Sub btnSaveAccount_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' " de12 3456 " becomes "DE123456". This one normalised value is both validated and
            ' sent as N.
            Dim iban As String = UCase(Replace(EditAccount.AccNum, " ", ""))
            If Not Data.ValidIBAN(iban) Then
                Message = My.Resources.IncorrectData & " (IBAN)"
                Exit Sub
            End If
            ' AccId "" gives "?W=2", and AccId "15" gives "?W=3&ID=15".
            Dim strParam As String = If(EditAccount.AccId = "", "?W=2", "?W=3&ID=" & EditAccount.AccId)
            strParam &= "&N=" & iban & "&C=" & Uri.EscapeDataString(EditAccount.AccCurr) & "&BC=" & Uri.EscapeDataString(EditAccount.AccBankCode) _
                & "&BN=" & Uri.EscapeDataString(EditAccount.AccBankName) & "&S=" & Uri.EscapeDataString(EditAccount.AccSwift)
            ' The accounts list, and the selection drawn from it, change only after the server's
            ' reply reloads it.
            Data.flgUpdateAcc = 1
            Data.StartWorker(strParam)
        End Sub

        Private Sub btnDeleteAccount_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Deletion uses the selected account, not the edit copy, so unsaved edits in the copy
            ' have no effect on it.
            If SelectedAccount Is Nothing Then Exit Sub
            Data.flgUpdateAcc = 1
            Data.StartWorker("?W=4&ID=" & SelectedAccount.AccId)
        End Sub
    End Class

End Namespace
