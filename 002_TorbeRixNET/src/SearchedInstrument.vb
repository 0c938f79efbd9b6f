' Holds searchable instrument records and a container that persists them, with the latest
' timestamp, to a file per account mode. LoadDBInstruments and SaveDBInstruments both pick a
' "Live" or "Demo" folder under the user application data path, so the current account type must
' already be set before either is called. Loading falls back to a new empty container when the
' file is missing or cannot be read, and saving creates the folder and overwrites the file. Among
' the record's properties, only IsChecked and TypeInstrument raise PropertyChanged, so the UI sees
' changes to the other properties only if the whole record is rebound.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization

<Serializable()> _
Public Class SearchedInstrument
    Implements INotifyPropertyChanged

    Private _ID As Integer
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Private _FeedCode As String
    Public Property FeedCode() As String
        Get
            Return _FeedCode
        End Get
        Set(value As String)
            _FeedCode = value
        End Set
    End Property
    Private _dispCode As String
    Public Property DispCode() As String
        Get
            Return _dispCode
        End Get
        Set(value As String)
            _dispCode = value
        End Set
    End Property

    Private _name As String
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Private _sector As String
    Public Property Sector() As String
        Get
            Return _sector
        End Get
        Set(value As String)
            _sector = value
        End Set
    End Property
    Private _kind As Integer
    Public Property Kind() As Integer
        Get
            Return _kind
        End Get
        Set(value As Integer)
            _kind = value
        End Set
    End Property
    Private _subCategory As String
    Public Property SubCategory() As String
        Get
            Return _subCategory
        End Get
        Set(value As String)
            _subCategory = value
        End Set
    End Property
    ''' <summary>
    ''' Marked NonSerialized, so the selection state is never written to DBInstruments.dat, and
    ''' every loaded instrument starts unchecked.
    ''' </summary>
    <NonSerialized()>
    Private _isChecked As Boolean
    Public Property IsChecked() As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            _isChecked = value
            OnPropertyChanged("IsChecked")
        End Set
    End Property
    Private _typeInstrument As String
    Public Property TypeInstrument() As String
        Get
            Return _typeInstrument
        End Get
        Set(value As String)
            _typeInstrument = value
            OnPropertyChanged("TypeInstrument")
        End Set
    End Property
    Private _keyWords As String
    Public Property KeyWords() As String
        Get
            Return _keyWords
        End Get
        Set(value As String)
            _keyWords = value
        End Set
    End Property

    Private _Status As Integer
    Public Property Status() As Integer
        Get
            Return _Status
        End Get
        Set(value As Integer)
            _Status = value
        End Set
    End Property
    Private _HiddenField As Integer
    Public Property HiddenField() As Integer
        Get
            Return _HiddenField
        End Get
        Set(value As Integer)
            _HiddenField = value
        End Set
    End Property
    Private _TimeStamp As String
    Public Property TimeStamp() As String
        Get
            Return _TimeStamp
        End Get
        Set(value As String)
            _TimeStamp = value
        End Set
    End Property

    ''' <summary>
    ''' Case-insensitive substring match on DispCode, Name or KeyWords; e.g. "eur" matches DispCode
    ''' "EURUSD". Because Or evaluates both sides, DispCode and Name must both be non-null, while
    ''' KeyWords may be Nothing. An empty search string matches every record, since IndexOf("")
    ''' returns 0.
    ''' </summary>
    Public Function SearchedInstrContains(searchStr As String) As Boolean
        If (searchStr Is Nothing) Then Return False

        If ((Me.DispCode.IndexOf(searchStr, StringComparison.OrdinalIgnoreCase) >= 0 Or Me.Name.IndexOf(searchStr, StringComparison.OrdinalIgnoreCase) >= 0) _
                       Or (Not (Nothing Is Me.KeyWords) AndAlso Me.KeyWords.IndexOf(searchStr, StringComparison.OrdinalIgnoreCase) >= 0)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Exceptions thrown by subscribers are swallowed, so a failing handler never breaks the
    ''' property setter that raised the event.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' NonSerialized keeps the subscriber list, such as bound UI elements, out of the saved data.
    ''' </summary>
    <NonSerialized()>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class


<Serializable()>
Public Class clsDBInstruments

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Replacing the whole collection raises PropertyChanged; adding or removing items is reported
    ''' only through the collection's own change events.
    ''' </summary>
    Private _allInstruments As New ObservableCollection(Of SearchedInstrument)
    Public Property AllInstruments As ObservableCollection(Of SearchedInstrument)
        Get
            Return _allInstruments
        End Get
        Set(value As ObservableCollection(Of SearchedInstrument))
            _allInstruments = value
            OnPropertyChanged("AllInstruments")
        End Set
    End Property

    ''' <summary>
    ''' Set without change notification, so a binding to it does not refresh when it changes.
    ''' </summary>
    Private _LatestTimeStamp As String = String.Empty
    Public Property LatestTimeStamp As String
        Get
            Return _LatestTimeStamp
        End Get
        Set(value As String)
            _LatestTimeStamp = value
        End Set
    End Property

    ''' <summary>
    ''' The path is "&lt;UserApplicationDataFolderPath&gt;\Settings\Live\DBInstruments.dat" for Live
    ''' accounts and the Demo folder otherwise. A missing file, an I/O error or content the
    ''' serializer rejects is logged and yields a new empty container, so callers never get Nothing.
    ''' </summary>
    Public Shared Function LoadDBInstruments() As clsDBInstruments
        Dim formatter As New DataContractSerializer(GetType(clsDBInstruments))
        Dim fileName As String
        Dim modeOfSettings As String = "Demo"
        If Globals.oClnPrms.accType = AccountType.Live Then
            modeOfSettings = "Live"
        End If
        Try
            fileName = String.Format("{0}\Settings\{1}\DBInstruments.dat", Globals.UserApplicationDataFolderPath, modeOfSettings)
            If File.Exists(fileName) Then
                Using stream As New FileStream(fileName, FileMode.Open)
                    Return DirectCast(formatter.ReadObject(stream), clsDBInstruments)
                End Using
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Error while loading DBInstruments: " & ex.Message)
        End Try
        Return New clsDBInstruments()
    End Function

    ''' <summary>
    ''' Writes to the same mode-specific path that LoadDBInstruments reads. FileMode.Create
    ''' truncates any existing file, and errors are only logged, so the caller cannot tell whether
    ''' the save succeeded.
    ''' </summary>
    Public Sub SaveDBInstruments()
        Dim formatter As New DataContractSerializer(GetType(clsDBInstruments))
        Dim modeOfSettings As String = "Demo"
        If Globals.oClnPrms.accType = AccountType.Live Then
            modeOfSettings = "Live"
        End If
        Try
            If Not Directory.Exists(String.Format("{0}\Settings\{1}", Globals.UserApplicationDataFolderPath, modeOfSettings)) Then
                Directory.CreateDirectory(String.Format("{0}\Settings\{1}", Globals.UserApplicationDataFolderPath, modeOfSettings))
            End If

            Using stream As New FileStream(String.Format("{0}\Settings\{1}\DBInstruments.dat", Globals.UserApplicationDataFolderPath, modeOfSettings), FileMode.Create)
                formatter.WriteObject(stream, Me)
                stream.Close()
            End Using
        Catch ex As Exception
            TorbeRix.NET.Util1.WriteToErrorLog("Error while saving DBInstruments: " & ex.Message)
        End Try
    End Sub

    Public Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub
    <NonSerialized()>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
