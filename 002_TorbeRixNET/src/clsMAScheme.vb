' Models a scheme with its settings, totals and client accounts, and keeps the clients' priorities
' numbered 1 to n. IsClientsPriorityOrderCorrect checks the sorted priorities.
' FixClientsPriorityOrder renumbers them in sorted order and sends the result to the master
' account, but only when that check fails. ClientAccountsSortedByPriority_Collection instead reads
' the master account's global SchemeClients list, not the scheme's own collection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Public Class clsMAScheme
    Inherits NotifyPropertyChangedBase

#Region "VARIABLES"

    Private _SchemeID As Long
    Private _Name As String
    Private _IsActive As Boolean
    Private _Description As String
    ''' <summary>
    ''' Kept as Double but exposed as Long; the getter's CType rounds to the nearest whole number,
    ''' with ties going to the even value.
    ''' </summary>
    Private _accountsCount As Double
    Private _totalUnits As Double
    Private _clientAccounts As ObservableCollectionEx(Of clsMASchemeClient) = New ObservableCollectionEx(Of clsMASchemeClient)
    Public RemoveMe As Boolean
#End Region

#Region "CONSTRUCTORS"

    Public Sub New()
    End Sub

    Public Sub New(ByVal schemes As clsMAScheme)
        TotalUnits = schemes.TotalUnits
        AccountsCount = schemes.AccountsCount
        Description = schemes.Description
        IsActive = schemes.IsActive
        Name = schemes.Name
        SchemeID = schemes.SchemeID
        ' Assigns the same collection instance, so the copy and the source share one list of
        ' clients and a change through either is seen by both.
        ClientAccounts = schemes.ClientAccounts
    End Sub

#End Region

#Region "PROPERTIES"

    Public Property SchemeID() As Long
        Get
            Return _SchemeID
        End Get
        Set(ByVal value As Long)
            ' Also raises a notice for ClientAccounts_Collection, so bindings by that name reread
            ' when the scheme identity changes.
            _SchemeID = value
            OnPropertyChanged("SchemeID")
            OnPropertyChanged("ClientAccounts_Collection")
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            _IsActive = value
            OnPropertyChanged("IsActive")
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
            OnPropertyChanged("Description")
        End Set
    End Property
    Public Property AccountsCount() As Long
        Get
            Return CType(_accountsCount, Long)
        End Get
        Set(ByVal value As Long)
            If Not value = AccountsCount Then
                _accountsCount = value
                OnPropertyChanged("AccountsCount")
            End If
        End Set
    End Property
    Public Property TotalUnits() As Double
        Get
            Return _totalUnits
        End Get
        Set(ByVal value As Double)
            If Not value = _totalUnits Then
                _totalUnits = value
                OnPropertyChanged("TotalUnits")
            End If
        End Set
    End Property

    Public ReadOnly Property ClientAccountsSortedByPriority_Collection() As ObservableCollection(Of clsMASchemeClient)
        Get
            ' Builds a new collection on every read: master-account scheme clients whose SchemeID
            ' matches, that are active and hold more than zero units, ordered by Priority.
            Dim orderedClientAccounts As IEnumerable(Of clsMASchemeClient) = _
                (From ma In Globals.oMasterAccount.SchemeClients
                Where ma.SchemeID = SchemeID And ma.isActive = True And ma.Units > 0
                Order By ma.Priority)
            Dim tempOColl = New ObservableCollection(Of clsMASchemeClient)(orderedClientAccounts)
            Return tempOColl
        End Get
    End Property

    Public Property ClientAccounts() As ObservableCollection(Of clsMASchemeClient)
        Get
            Return _clientAccounts
        End Get
        Set(ByVal value As ObservableCollection(Of clsMASchemeClient))
            _clientAccounts = value
            OnPropertyChanged("ClientAccounts_Collection")
        End Set
    End Property
#End Region

#Region "METHODS"

    ''' <summary>
    ''' Returns true if the associated clients do not need priority fixing (that is, if the priorities run from 1 without gaps or duplicates)
    ''' </summary>
    Public ReadOnly Property IsClientsPriorityOrderCorrect() As Boolean
        Get
            Return CheckClientsPriorityConsistent()
        End Get
    End Property

    Public Function FixClientsPriorityOrder() As Boolean
        If IsClientsPriorityOrderCorrect Then
            Return True
        End If

        'Order the client accounts based on the Priority
        Dim orderedClientAccounts As List(Of clsMASchemeClient) = (From c In _clientAccounts Order By c.Priority).ToList()
        Dim listOfClientAccountsToAdd = (From c In orderedClientAccounts
                                         Select New clsMAClientToAdd With {.Units = c.Units, .AccsID = c.AccsID, .isActive = c.isActive, .Priority = CType(c.Priority, Integer)}).ToList()

        ' Renumbers by position: sorted priorities 2, 5, 5 become 1, 2, 3. Only Units, AccsID,
        ' isActive and the new Priority are carried into each row.
        For i As Integer = 0 To listOfClientAccountsToAdd.Count - 1
            listOfClientAccountsToAdd(i).Priority = i + 1
        Next i

        ' The result of AddClientsToScheme is returned; the priorities in the local collection are
        ' left as they were.
        Return Globals.oMasterAccount.AddClientsToScheme(_SchemeID, listOfClientAccountsToAdd)
    End Function

    Private Function CheckClientsPriorityConsistent() As Boolean
        ' An empty scheme counts as correctly ordered.
        If _clientAccounts.Count = 0 Then Return True

        Dim clientsPriorities As List(Of Double) = _
            (From client In _clientAccounts Order By client.Priority Select client.Priority).ToList()

        For i As Integer = 0 To clientsPriorities.Count - 1
            ' Compares each sorted priority with its position plus one: 1, 2, 2 fails at the third
            ' entry (2 against 3), and 1, 2.5 fails because priorities are Double.
            If clientsPriorities(i) <> (i + 1) Then Return False
        Next

        Return True
    End Function

#End Region

End Class
