' Holds the logged-in client's profile, trading permissions, spreads, time-stamp strings and live
' account totals as a mix of public fields and properties. Only some properties raise
' PropertyChanged. The loading, connection, traffic, view-account and auto-rollover setters notify
' on every assignment. The quote response time and the four equity and margin totals notify only
' when the value changes. The plain wrappers and public fields never notify. OnPropertyChanged is
' public, so other code can raise a notification for any name, including a field it has just
' assigned.
Imports System
Imports System.Web
Imports System.ComponentModel
Imports System.Collections.ObjectModel


Imports Microsoft.VisualBasic
Imports TorbeRixFinObjects.NET

Public Class clsClient
    Implements INotifyPropertyChanged

    Public clnID As Long
    Public clnAccSID As Long
    ''' <summary>
    ''' This is a separate field from MaxCFDsAllowed below, and assigning one does not change the
    ''' other.
    ''' </summary>
    Public intMaxCFDsAllowed As Integer

    Public lngOneLot As Long
    ''' <summary>
    ''' strClnExtNum, strUsrName and strClnName are bare wrappers whose setters store the value
    ''' without raising PropertyChanged.
    ''' </summary>
    Public Property strClnExtNum() As String
        Get
            Return _strClnExtNum
        End Get
        Set(ByVal value As String)
            _strClnExtNum = value
        End Set
    End Property
    Private _strClnExtNum As String

    Public Property strUsrName As String
        Get
            Return _strUsrName
        End Get
        Set(ByVal value As String)
            _strUsrName = value
        End Set
    End Property
    Private _strUsrName As String
    Public strEncryptUsrName As String
    Public strEncryptPsw As String
    Public Property strClnName As String
        Get
            Return _strClnName
        End Get
        Set(ByVal value As String)
            _strClnName = value
        End Set
    End Property
    Private _strClnName As String
    Public clnAddress As String
    Public strCmpFullName As String
    Public cmpAddress As String
    Public strClnLangComm As String
    Public intClnRank As Integer
    Public dblClnTaxReducer As Double
    Public IsClnAdditionalMargin As Boolean
    Public dblClnSpread As Double
    Public dblClnSpreadMajors As Double
    Public dblClnSpreadIndeces As Double
    Public dblClnSpreadCrosses As Double
    Public dblClnSpreadMetals As Double
    Public dblClnSpreadOils As Double
    Public dblClnSpredShares As Double
    Public clnDelay As Integer
    Public clnL2Delay As Integer
    Public strClnCurrency As String
    Public strClnIP As String
    Public ClnTypeTrader As Integer
    Public ClnAllowCFDsTrade As Integer

    Public ClnAllowCurrencyTrade As Integer
    Public ClnAllowRDTrade As Integer
    Public ClnAllowL2Trade As Integer


    Public ClnAllowMetalTrade As Integer
    Public ClnAllowCommoditiesTrade As Integer


    Public clnAllowL2STPTrade As Integer
    Public clnAllowL2API As Integer
    Public clnAllowAPI As Integer
    Public flgUseTrStops As Integer
    Public MaxCFDsAllowed As Integer
    Public MaxCndOrdRestrict As Integer
    Public MaxL2frmRestrict As Integer
    Public clnLSEOD_sig As Integer
    Public intHasTightSpread As Integer


    Public collTaxRange As Object                       'Now - Collection, later - another list-object

    Public intShiftTime As Integer
    Public clnCertID As Long
    Public cert_Issuer As String
    Public cert_SerialNumber As String
    Public cert_Subject As String
    ''' <summary>
    ''' Time stamps are kept as strings, not Date values, so any ordering between them is a string
    ''' comparison.
    ''' </summary>
    Public strPosTS As String
    Public strHPosTS As String
    Public strAccTS As String
    Public strOrdTS As String
    Public strFirstOrdTS As String
    Public strGATOrdTS As String
    Public Property accType As AccountType
        Get
            Return _accType
        End Get
        Set(ByVal value As AccountType)
            _accType = value
        End Set
    End Property
    Private _accType As AccountType

    Public Property DemoChat As Boolean
        Get
            Return _DemoChat
        End Get
        Set(ByVal value As Boolean)
            _DemoChat = value
        End Set
    End Property
    Private _DemoChat As Boolean
    Public LastOrdTS As String
    Public LastTimeOrdTS As String
    Public LastLevel2OrdTS As String
    Public strL2OrdTS As String
    Public strFirstL2OrdTS As String
    ''' <summary>
    ''' Declared with no As clause, so the field is typed Object and holds whatever is assigned to
    ''' it.
    ''' </summary>
    Public intTimeShift
    ''' <summary>
    ''' This is a separate field from hedgeMode below, and assigning one does not change the other.
    ''' </summary>
    Public intIsHedgeMode As Integer
    ''' <summary>
    ''' Writing this backing field directly bypasses both the notification and the AFR event raised
    ''' by the property.
    ''' </summary>
    Private _clnAutoFuturesRollover As Boolean

    Public clnEmail As String
    ''' <summary>
    ''' A Date field defaults to its minimum value until set, so an unset end date compares earlier
    ''' than any real date.
    ''' </summary>
    Public DemoGameEnd As Date
    ''' <summary>
    ''' Only a reference is stored. This class neither creates nor loads it, so it is Nothing until
    ''' assigned.
    ''' </summary>
    Public UserSettings As DeltaUserSettings.clsUserSettings
    Public ChangePassword As Boolean
    Public IsInDS As Boolean
    Public CondOrdersFeeCoeff As Double
    Public hedgeMode As Integer
    Public isViewAccount As Boolean

    ''' <summary>
    ''' Each assignment, even of the same value, notifies and then calls DeltaEvents.RaiseAFRChange,
    ''' so repeated sets fire both every time.
    ''' </summary>
    Public Property clnAutoFuturesRollover As Boolean
        Get
            Return _clnAutoFuturesRollover
        End Get
        Set(ByVal value As Boolean)
            _clnAutoFuturesRollover = value
            OnPropertyChanged("clnAutoFuturesRollover")
            DeltaEvents.RaiseAFRChange()
        End Set
    End Property

    Public Property isMasterAccount As Boolean
        Get
            Return _isMasterAccount
        End Get
        Set(ByVal value As Boolean)
            _isMasterAccount = value
        End Set
    End Property
    Private _isMasterAccount As Boolean

    ''' <summary>
    ''' ServerDateTime and BaseServerDateTime only store values, and nothing in this class advances
    ''' or relates them.
    ''' </summary>
    Public Property ServerDateTime As Date
        Get
            Return _serverDT
        End Get
        Set(ByVal value As Date)
            _serverDT = value
        End Set
    End Property
    Private _serverDT As Date

    Public Property BaseServerDateTime As Date
        Get
            Return _BaseServerDT
        End Get
        Set(ByVal value As Date)
            _BaseServerDT = value
        End Set
    End Property
    Private _BaseServerDT As Date

    ''' <summary>
    ''' LoadingProgress and LoadingMessage notify on every set, so a progress display refreshes even
    ''' when a step repeats the same value.
    ''' </summary>
    Public Property LoadingProgress As Double
        Get
            Return _loadingProgress
        End Get
        Set(ByVal value As Double)
            _loadingProgress = value
            OnPropertyChanged("LoadingProgress")
        End Set
    End Property
    Private _loadingProgress As Double

    Public Property LoadingMessage As String
        Get
            Return _loadingMessage
        End Get
        Set(ByVal value As String)
            _loadingMessage = value
            OnPropertyChanged("LoadingMessage")
        End Set
    End Property
    Private _loadingMessage As String

    ''' <summary>
    ''' Notifies on every set, so assigning True again still raises PropertyChanged.
    ''' </summary>
    Public Property IsUserConnectionAlive As Boolean
        Get
            Return _IsUserConnectionAlive
        End Get
        Set(ByVal value As Boolean)
            _IsUserConnectionAlive = value
            OnPropertyChanged("IsUserConnectionAlive")
        End Set
    End Property
    Private _IsUserConnectionAlive As Boolean

    ''' <summary>
    ''' These counters notify on each set, so an unchanged total still raises the event.
    ''' </summary>
    Public Property BytesSent As Long
        Get
            Return _bytesSent
        End Get
        Set(ByVal value As Long)
            _bytesSent = value
            OnPropertyChanged("BytesSent")
        End Set
    End Property
    Private _bytesSent As Long

    Public Property BytesReceived As Long
        Get
            Return _bytesReceived
        End Get
        Set(ByVal value As Long)
            _bytesReceived = value
            OnPropertyChanged("BytesReceived")
        End Set
    End Property
    Private _bytesReceived As Long

    ''' <summary>
    ''' The guard compares Doubles exactly: any difference, however small, notifies, while assigning
    ''' the same value is silent.
    ''' </summary>
    Public Property LastQuotesResponseTime As Double
        Get
            Return _lastQuotesResponseTime
        End Get
        Set(value As Double)
            If _lastQuotesResponseTime <> value Then
                _lastQuotesResponseTime = value
                OnPropertyChanged("LastQuotesResponseTime")
            End If
        End Set
    End Property
    Private _lastQuotesResponseTime As Double
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged 'Event which some class can implement and it will be triggered when some property is changed:


    '  THIS is generic function which you can call to raise event
    ' in case of changing value of any property

    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub


    Public Property ViewAccountString() As String ' user input for name of the client/account to be viewed by the master/manager
        Get
            Return _ViewAccountString
        End Get
        Set(ByVal value As String)
            _ViewAccountString = value
            OnPropertyChanged("ViewAccountString")
        End Set
    End Property
    Private _ViewAccountString As String


    ''' <summary>
    ''' ClientEquity, TotalFreeMargin, TotalUsedMargin and TotalPL share one pattern: the backing
    ''' field is written and PropertyChanged raised only when the new value differs. Recalculations
    ''' that give the same result therefore produce no notifications.
    ''' </summary>
    Public Property ClientEquity As Double    ' summarized total equity for the logged in client/acount
        Get
            Return _ClientEquity
        End Get
        Set(ByVal value As Double)
            If _ClientEquity <> value Then
                _ClientEquity = value
                OnPropertyChanged("ClientEquity")
            End If
        End Set
    End Property
    Private _ClientEquity As Double

    Public Property TotalFreeMargin As Double    ' summarized total Free Margin for the logged in client/acount
        Get
            Return _TotalFreeMargin
        End Get
        Set(ByVal value As Double)
            If _TotalFreeMargin <> value Then
                _TotalFreeMargin = value
                OnPropertyChanged("TotalFreeMargin")
            End If
        End Set
    End Property
    Private _TotalFreeMargin As Double


    Public Property TotalUsedMargin As Double    ' summarized total Used Margin for the logged in client/acount
        Get
            Return _TotalUsedMargin
        End Get
        Set(ByVal value As Double)
            If _TotalUsedMargin <> value Then
                _TotalUsedMargin = value
                OnPropertyChanged("TotalUsedMargin")
            End If
        End Set
    End Property
    Private _TotalUsedMargin As Double

    Public Property TotalPL As Double    ' summarized total Unrealized Profit and Losses for the logged in client/acount
        Get
            Return _TotalPL
        End Get
        Set(ByVal value As Double)
            If _TotalPL <> value Then
                _TotalPL = value
                OnPropertyChanged("TotalPL")
            End If
        End Set
    End Property
    Private _TotalPL As Double

End Class
