' Holds the application-wide shared state: order-side constants, file paths, server URLs, user and
' login settings, the data-holder objects and collections, notification managers and formatting
' tables, all reachable from any code as module members. It also has a few helpers: a
' precision-to-format lookup, a collection reset that clears matching timestamps on oClnPrms, a
' keyed collection lookup that never throws, and a mapping from negative numeric error codes to
' user messages. Module fields are set up when the module is first used, so Company is read from
' its XML then. clearCollection and GetErrorDescr read other globals (oClnPrms, oPosData,
' Company), so those objects should be assigned before the helpers run.
Imports System.Globalization
Imports System.Net
Imports System.Windows.Media
Imports TorbeRix.NET.DeltaUserSettings

Module Globals
    ''' <summary>
    ''' A mutable field rather than a constant, so its default of 1000 can be replaced at run time.
    ''' </summary>
    Public BASE_LOT& = 1000
    Public Const MAX_LOGICAL_POSITIONS% = 100
    Public Const ORD_SIDE_BUY$ = "B"
    Public Const ORD_SIDE_SELL$ = "S"
    Public Const ORD_SIDE_BUY_SELL$ = "BS"
    ''' <summary>
    ''' Numeric side signs: buy is +1 and sell is -1, so multiplying a quantity by the sign gives a
    ''' signed amount.
    ''' </summary>
    Public Const ORD_SIDE_BUY_NUM% = 1
    Public Const ORD_SIDE_SELL_NUM% = -1
    
    Public StartUpPath$
    Public UserApplicationDataFolderPath$
    Public UserSettingsPath$
    Public AlertsSoundsPath$
    

    Public UserSettings As clsUserSettings
    ''' <summary>
    ''' The user settings, for XAML that binds to them through x:Static.
    ''' </summary>
    Public ReadOnly Property Current As clsUserSettings
        Get
            Return UserSettings
        End Get
    End Property
    Public strURLServer$ = "", strURLServerQuotes$ = "", strURLServerDeveloper$ = ""
    Public ProgramVersion$ = ""
    Public FirstRun As Boolean
    ''' <summary>
    ''' Bounds on how many login attempts are made against one server before another is tried;
    ''' loginCurrentServerCount below holds the running attempt count.
    ''' </summary>
    Public Const MAX_TRY_BEFORE_CHANGE_SERVER% = 8, MIN_TRY_BEFORE_CHANGE_SERVER% = 2
    Public loginCurrentServerCount As Integer = 0

    Public oLoginData As clsLoginData
    Public oClnPrms As clsClient
    Public oInstData As clsInstrData
    Public oPosData As clsPositionsData
    Public oOrdrData As clsOrdersData
    Public oAccData As clsAccData
    Public oL2Data As clsL2Data
    Public oNewsData As clsNewsData
    Public oAccOperData As clsAccOperData
    Public oGATOrdersData As clsTimeOrdersData
    Public oWithdrawalData As Withdrawal.clsWithdrawalData
    Public oSignalsData As Signals.clsSignalsData
    Public oLevel2Data As clsLevel2Data
    Public oLevel2OrdersData As clsLevel2OrdersData
    Public loginSettings As clsLoginSettings
    Public oAddMargin As clsAdditionalMargin
    Public oECalData As clsECalData
    
    ''' <summary>
    ''' The initializer runs when the module is initialized, so the company data is loaded from XML
    ''' once and shared by every caller.
    ''' </summary>
    Public Property Company() As CompanyInfo = CompanyInfo.LoadCompanyInfoXML
    
    ''' <summary>
    ''' Plain backing field; the property adds no checks or notifications.
    ''' </summary>
    Private _LayoutsHolder As clsLayoutsHolder
        Public Property LayoutsHolder As clsLayoutsHolder
            Get
                Return _LayoutsHolder
            End Get
            Set(ByVal value As clsLayoutsHolder)
                _LayoutsHolder = value
            End Set
        End Property


    Public oLastOrdersData As clsLastOrdersData
    Public hiddenWindow As HiddenToolWindow
    Public oAllInstruments As New System.Collections.ObjectModel.ObservableCollection(Of SearchedInstrument)
    Public oMasterAccount As clsMasterAccountData
    Public collFullMatchCollection As New Collection


    Public collFees As New Collection

    Public collPendingResp As New Collection
    Public oNewOrdsData As clsNewOrdsData
    Public collNewL2Orders As New Collection
    Public collCharts As New System.Collections.ObjectModel.ObservableCollection(Of ChartWindow)

    Public CookieContainer As CookieContainer

    ''' <summary>
    ''' Indexed by number of decimal places: index n gives a pattern with n zeros after the point,
    ''' covering 0 to 9 decimals, e.g. index 3 gives "0.000".
    ''' </summary>
    Public FormatDoubleArray() As String = {"0", "0.0", "0.00", "0.000", "0.0000", "0.00000", "0.000000", "0.0000000", "0.00000000", "0.000000000"}
    ''' <summary>
    ''' Lines up with FormatDoubleArray by decimal count: index n holds 10^-n, so 3 decimals gives
    ''' 0.001. Index 0 holds 0, not 1, and the array has one more entry (index 10) than the format
    ''' table.
    ''' </summary>
    Public SpinIncrements() As Double = {0, 0.1, 0.01, 0.001, 0.0001, 0.00001, 0.000001, 0.0000001, 0.00000001, 0.000000001, 0.0000000001}
    Public NewOrderNotificationManager As New NotifyMessageManager(Screen.Width, Screen.Height, 370, 30, System.Windows.Media.AlignmentY.Bottom, NotifyMessageType.NewOrder, 3000)
    ''' <summary>
    ''' Built the same way as the new-order manager, but anchored to the top of the screen with
    ''' different size and timing arguments.
    ''' </summary>
    Public MarketMoveNotificationManager As New NotifyMessageManager(Screen.Width, Screen.Height, 230, 28, System.Windows.Media.AlignmentY.Top, NotifyMessageType.MarketMove, 30000)
    ''' <summary>
    ''' Entry 0 is transparent and the other eight are opaque fixed colors, so callers pick a brush
    ''' by position.
    ''' </summary>
    Public Level2backgroundBrushes As New System.Collections.ObjectModel.ObservableCollection(Of SolidColorBrush) From {
        New SolidColorBrush(Colors.Transparent),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 255, .G = 231, .B = 201}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 229, .G = 243, .B = 212}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 255, .G = 240, .B = 220}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 243, .G = 214, .B = 255}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 241, .G = 252, .B = 228}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 205, .G = 238, .B = 255}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 248, .G = 229, .B = 255}),
        New SolidColorBrush(New System.Windows.Media.Color With {.A = 255, .R = 224, .G = 244, .B = 255})
    }
    ''' <summary>
    ''' Starts as True until changed at run time.
    ''' </summary>
    Public Demo As Boolean = True
    ''' <summary>
    ''' Default locale identifier, kept as a string; the property below only stores and returns it.
    ''' </summary>
    Private _CurrentLangLocaleID As String = "2057"
    Public Property CurrentLangLocaleID() As String
        Get
            Return _CurrentLangLocaleID
        End Get
        Set(ByVal value As String)
            _CurrentLangLocaleID = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until some caller assigns a culture, so readers must handle Nothing.
    ''' </summary>
    Private _CurrentUICultureInfo As CultureInfo = Nothing
        Public Property CurrentUICultureInfo As CultureInfo
            Get
                Return _CurrentUICultureInfo
            End Get
            Set(ByVal value As CultureInfo)
                _CurrentUICultureInfo = value
            End Set
        End Property
        
        Public redirectASP$
        Public OneLot As Long
        Public URL_clnLogin As String
        Public URL_GInstr As String
        Public URL_QCurr As String
        Public URL_clnOrd As String
        Public URL_clnPos As String
        Public URL_clnAcc As String
        Public URL_DChart As String
        Public URL_DChartHR As String
        Public URL_News As String
        Public URL_L2ARInst As String
        Public URL_L2ExecOrd As String
        Public URL_L2GetOrd As String
        Public URL_L2InstSpred As String
        Public URL_L2NewOrd As String
        Public URL_L2UpdateOrd As String
        Public URL_Level2LP As String
        Public URL_Level2Orders As String
        Public URL_Level2ExecOrders As String
        Public URL_Level2NewOrder As String

        Public URL_NewOrder As String
        Public URL_CancelOrder As String

        Public URL_CancelL2Order As String
        Public URL_ClnHpos As String

        Public URL_ClnAccOper As String

        Public URL_GetRegSec As String

        Public URL_SaveInstTab As String
        Public URL_ARInstr As String
        Public URL_CancelGATOrder As String
        Public URL_GATNewOrder As String
        Public URL_GATOrders As String
        Public URL_CondOrdrs As String
        Public URL_ReqLSP As String
        Public URL_PosHistory As String


        Public URL_Withdrawal As String

        Public URL_MergeHPos As String

        Public URL_Signals As String


        Public URL_AFR As String

        Public URL_ChangePsw As String
        Public URL_ForgotPsw As String
        Public URL_NewOrderRequote As String
        Public URL_Chat As String
        Public URL_PosStat As String
        Public URL_getECal As String
        Public URL_MasterAccClients As String

        ''' <summary>
        ''' Created with the module, so one shared instance exists for the whole application.
        ''' </summary>
        Public DeltaEvents As New EventsClass
        Public InstrArranegementManager As InstrumentsArrangementManager
    Public LoginType As LoginTypesEnum = LoginTypesEnum.DT
    Public UpdateOnQuotes As Integer = 1
    ''' <summary>
    ''' Shared flag with no logic here; any code that checks it decides what it means.
    ''' </summary>
    Public stopTimers As Boolean

    ''' <summary>
    ''' Turns a decimal-place count into a format string from FormatDoubleArray.
    ''' </summary>
    Public Function FormatDouble(ByVal round As Integer) As String
        ' Counts above 9 fall back to 5 decimals, not to the largest pattern, e.g. 12 returns
        ' "0.00000". A negative count is not clamped and would index outside the array.
        If round > 9 Then round = 5
        Return FormatDoubleArray(round)
    End Function

    ''' <summary>
    ''' Empties the given collection and returns 0 on success or 1 on failure, reporting the failure
    ''' through Error_loc.
    ''' </summary>
    Public Function clearCollection(ByRef collAny As Collection, _
                                    ByVal strCollName As String, _
                          ByRef Error_loc As DTError) As Integer
        Try
            ' A VB Collection is 1-based, so removing item 1 until Count is 0 empties it whatever
            ' its size.
            While collAny.Count > 0
                collAny.Remove(1)
            End While
            ' The name passed selects which stored timestamp on oClnPrms is blanked with the
            ' emptied data, so the cleared list and its timestamp stay in step. Other names only
            ' empty the collection.
            If strCollName = "collAccount" Then
                oClnPrms.strAccTS = ""
            ElseIf strCollName = "collOrders" Then
                oClnPrms.strOrdTS = ""
            ElseIf strCollName = "collPos" Then
                oClnPrms.strPosTS = ""
            End If
            Return 0
        Catch ex As Exception
             Error_loc = DTError.UnexpectedError
            Return 1
        End Try
    End Function


    ''' <summary>
    ''' Has no return type, so it returns Object. The caller gets the item stored under strKey, or
    ''' Nothing when the key is absent or the lookup throws.
    ''' </summary>
    Public Function GetThisItem(ByRef collAny As Collection, _
                                ByVal strKey As String)
        Try
            ' Checking Contains first avoids the exception Item raises for a missing key; the
            ' Catch still covers other failures, such as a Nothing collection.
            If collAny.Contains(strKey) Then
                Return collAny.Item(strKey)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the negative result codes returned by order and position operations to display text.
    ''' Some entries are localized resources and others are fixed English strings.
    ''' </summary>
    Public Function GetErrorDescr(ByVal intErrorNum%) As String
        ' Several codes share one message: -2, -3, -4, -5 and -50 all give the no-permission text
        ' filled in with the company display name. Any code not listed, including 0 or positive
        ' values, gives the generic unexpected-error text.
        Select Case intErrorNum
            Case -15 : Return My.Resources.Resources.L2NotInitialized
            Case -1 : Return My.Resources.Resources.InstrumentNotFound
            Case -16 : Return "Instrument is not tradeable in L2 FOREX + METALS."
            Case -17 : Return "L2 is not allowed."
            Case -12 : Return My.Resources.Resources.MarketIsClosed
            Case -6 : Return "Zero count."
            Case -18 : Return "No available LP offers, no quotes. The current market order can not be placed."
            Case -19 : Return "No available offers to be placed the current market order."
            Case -20 : Return "No any base price according which we can place a limit order."
            Case -11 : Return "Zero price."
            Case -22 : Return "The requested limit price can not be less/greater than market price shifted with one spread."
            Case -23 : Return "The requested quantity can not be less than the min allowed quantity of the current LP."
            Case -24 : Return "The requested quantity can not be indivisible by allowed value of the current LP."
            Case -14 : Return My.Resources.Resources.NoSufficientFunds
            Case -13 : Return "Current Worker is busy. Try again!"
            Case -27 : Return My.Resources.Resources.UnexpectedError
            Case -44 : Return My.Resources.Resources.HPosCantClosePos
            Case -2 : Return String.Format(My.Resources.Resources.WrongNoPermitionToTrade, Company.DisplayName)
            Case -3 : Return String.Format(My.Resources.Resources.WrongNoPermitionToTrade, Company.DisplayName)
            Case -4 : Return String.Format(My.Resources.Resources.WrongNoPermitionToTrade, Company.DisplayName)
            Case -5 : Return String.Format(My.Resources.Resources.WrongNoPermitionToTrade, Company.DisplayName)
            Case -10 : Return "Wrong Stop Price"
            Case -9 : Return "Wrong Limit Price"
            Case -34 : Return "Wrong Trailing Stop"
            ' The only case that reads oPosData, so that object must already be assigned when code
            ' -45 is looked up.
            Case -45 : Return "Maximum allowed active trailing stops is " & oPosData.MAX_TRAILING_STOPS_COUNT
            Case -43 : Return "Wrong Trailing Stop 1"
            Case -31 : Return "Position Not Found"
            Case -32 : Return "NoBidAskForInstrument"
            Case -50 : Return String.Format(My.Resources.Resources.WrongNoPermitionToTrade, Company.DisplayName)
            Case -51 : Return "Quantity must be equal or greater than the active scheme total units."
            Case Else : Return My.Resources.Resources.UnexpectedError
        End Select

    End Function

End Module
