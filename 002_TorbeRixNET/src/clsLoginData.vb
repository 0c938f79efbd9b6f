Imports System.IO
Imports System.Net

''' <summary>
''' Logs the client in to the trading server, Globals.oLoginData, and sets what the rest of the
''' program reads after login: the server URLs, the cookie container, oClnPrms, the user's folder
''' and settings and the data holders.
''' </summary>
''' <remarks>
''' Login request and reply (the sibling cls*Data conventions):
''' GET S &amp; URL_clnLogin &amp; "?U=user&amp;P=password&amp;AT=accType&amp;LT=loginType&amp;VA=viewAccount&amp;LCID=lcid&amp;V=version"
''' (U and P Uri-escaped, P in plain text; AT 0 Demo/1 Live; LT the LoginTypesEnum number; VA "Y" for
''' view-account mode). S is the companyInfo server field of the account type (defServerDemo,
''' defServerLive, or altServerDemo/altServerLive when intServer = 1), with "https://" for
''' "http://" when loginSettings.https is set.
''' Reply: "*LOGIN(end)*" + body + "*endp*". An error body starts with "!ERROR!" (!ERROR!ERRUSR,
''' !ERROR!ERRPSW, !ERROR!NOPERMITION, !ERROR!ERRMAXTR, !ERROR! for a refused address). Otherwise the
''' body is one record of 36 "#"-separated fields: 0 clnID, 1 clnAccSID, 2 user name, 3 client
''' name, 4 external number, 5 currency, 6 units in one lot, 7 account type, 8-14 spreads (all,
''' majors, indices, crosses, metals, oils, shares), 15 tight spread, 16 tax reducer,
''' 17 additional margin, 18-21 allow currency/CFDs/metal/commodities trade, 22 allow L2,
''' 23 allow L2 STP, 24 max CFDs, 25 max conditional orders, 26 max L2 windows, 27 master account,
''' 28 in DS, 29 demo chat, 30 must change password, 31 conditional orders fee, 32 auto futures
''' rollover, 33 server time, 34 base server time (dd.MM.yyyy HH:mm:ss), 35 view account. Flags are
''' 0/1, numbers have "." decimals. After the record, two "!" sections: the Level 2 fees and the Level 2
''' providers, as clsLevel2OrdersData.LoadL2Params reads them. The reply sets the session cookie that
''' every later request sends.
''' </remarks>
Public Class clsLoginData
    Private Const LOGIN_HEADER As String = "*LOGIN(end)*"
    Private Const LOGIN_FIELDS As Integer = 36

    ''' <summary>
    ''' Index of the server tried: 0 the default, 1 the alternative server of the account type.
    ''' </summary>
    Public Property intServer As Integer
    Public Property TryingToLogin As Boolean
    ''' <summary>
    ''' The server's error reply of the last failed login, e.g. "!ERROR!ERRUSR".
    ''' </summary>
    Public Property errLogin As String = ""
    Public Property MarketMoveInterval As Double = 0.05
    Public Property MarketMoveSpread As Double = 10

    ' The values of the last successful Login, which ReLogin sends again (the password as
    ' oClnPrms.strEncryptPsw keeps it, which a password change updates).
    Private lastUserName As String
    Private lastAccType As AccountType
    Private lastViewAccountParam As String
    Private lastLoginType As LoginTypesEnum
    ' The Level 2 sections of the last login reply, which the new data holders load.
    Private l2Fees, l2Providers As String

    Public Sub New()
        AddHandler Globals.DeltaEvents.StopDataClasses, AddressOf StopDataClasses
    End Sub

    ''' <summary>
    ''' The platform failed to open after the login: the data classes it started stop their workers
    ''' and timers.
    ''' </summary>
    Private Sub StopDataClasses(ByVal sender As Object, ByVal e As EventArgs)
        If Globals.oPosData IsNot Nothing Then Globals.oPosData.StopWork()
        If Globals.oAccData IsNot Nothing Then Globals.oAccData.StopWork()
        If Globals.oOrdrData IsNot Nothing Then Globals.oOrdrData.StopWork()
        If Globals.oLevel2OrdersData IsNot Nothing Then Globals.oLevel2OrdersData.StopWork()
        If Globals.oWithdrawalData IsNot Nothing Then Globals.oWithdrawalData.StopWork()
        If Globals.oMasterAccount IsNot Nothing Then Globals.oMasterAccount.StopWork()
    End Sub

    Public Function Login(ByVal userName As String, ByVal password As String, ByVal accType As AccountType,
                          ByVal viewAccountParam As String, ByVal loginType As LoginTypesEnum) As DTError
        TryingToLogin = True
        Try
            Globals.CookieContainer = New CookieContainer
            Dim result As DTError = SendLogin(userName, password, accType, viewAccountParam, loginType, False)
            If result <> DTError.NoError Then Return result

            lastUserName = userName
            lastAccType = accType
            lastViewAccountParam = viewAccountParam
            lastLoginType = loginType
            oClnPrms.strEncryptUsrName = Util1.myCript(userName)
            oClnPrms.strEncryptPsw = Util1.myCript(password)

            Globals.UserSettingsPath = String.Format("{0}\Settings\{1}\{2}", Globals.UserApplicationDataFolderPath, accType.ToString(), oClnPrms.strUsrName)
            ' The user's first start on this computer, which the main window greets with a tutorial.
            Globals.FirstRun = Not Directory.Exists(Globals.UserSettingsPath)
            Directory.CreateDirectory(Globals.UserSettingsPath)

            ' The holders start timers and workers, so they are made on the UI thread; the old ones
            ' stopped on the log out of the main window they served.
            System.Windows.Application.Current.Dispatcher.Invoke(Sub() CreateDataHolders())
            Return DTError.NoError
        Catch ex As Exception
            WriteToErrorLog("*** clsLoginData.Login: Unexpected error " & ex.Message & ".")
            Return DTError.UnexpectedError
        Finally
            TryingToLogin = False
        End Try
    End Function

    ''' <summary>
    ''' Logs in again with the last credentials, after the session was lost (isSessionLost) or the
    ''' server did not answer. After MIN_TRY_BEFORE_CHANGE_SERVER failed tries without an answer, or
    ''' MAX_TRY_BEFORE_CHANGE_SERVER with a lost session, the other server of the account is tried.
    ''' </summary>
    Public Function ReLogin(ByVal isSessionLost As Boolean) As DTError
        If lastUserName Is Nothing Then Return DTError.ObjectNotSet
        TryingToLogin = True
        Try
            Dim result As DTError = SendLogin(lastUserName, Util1.myDeCript(oClnPrms.strEncryptPsw), lastAccType, lastViewAccountParam, lastLoginType, True)
            If result = DTError.NoError Then
                Globals.loginCurrentServerCount = 0
            Else
                Globals.loginCurrentServerCount += 1
                If Globals.loginCurrentServerCount >= If(isSessionLost, Globals.MAX_TRY_BEFORE_CHANGE_SERVER, Globals.MIN_TRY_BEFORE_CHANGE_SERVER) Then
                    intServer = 1 - intServer
                    Globals.loginCurrentServerCount = 0
                End If
            End If
            Return result
        Catch ex As Exception
            WriteToErrorLog("*** clsLoginData.ReLogin: Unexpected error " & ex.Message & ".")
            Return DTError.UnexpectedError
        Finally
            TryingToLogin = False
        End Try
    End Function

    ''' <summary>
    ''' The server base of the account type and intServer, ending in "/".
    ''' </summary>
    Private Function ServerURL(ByVal accType As AccountType) As String
        Dim url As String
        If accType = AccountType.Live Then
            url = If(intServer = 1, Globals.Company.altServerLive, Globals.Company.defServerLive)
        Else
            url = If(intServer = 1, Globals.Company.altServerDemo, Globals.Company.defServerDemo)
        End If
        If Globals.loginSettings IsNot Nothing AndAlso Globals.loginSettings.https AndAlso url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
            url = "https://" & url.Substring(7)
        End If
        Return url
    End Function

    ''' <summary>
    ''' Sends the login request and, on success, sets the server URLs and oClnPrms: a new one, or
    ''' with keepClient, for a new session of the running client, only its server times.
    ''' </summary>
    Private Function SendLogin(ByVal userName As String, ByVal password As String, ByVal accType As AccountType,
                               ByVal viewAccountParam As String, ByVal loginType As LoginTypesEnum, ByVal keepClient As Boolean) As DTError
        Dim strResponse As String
        Dim strURL As String = ServerURL(accType)
        errLogin = ""
        Try
            If String.IsNullOrEmpty(Globals.ProgramVersion) Then
                Globals.ProgramVersion = New Microsoft.VisualBasic.ApplicationServices.ApplicationBase().Info.Version.ToString()
            End If
            Dim objRequest As HttpWebRequest = WebRequest.Create(strURL & Globals.URL_clnLogin &
                "?U=" & Uri.EscapeDataString(If(userName, "")) & "&P=" & Uri.EscapeDataString(If(password, "")) &
                "&AT=" & CInt(accType) & "&LT=" & CInt(loginType) & "&VA=" & viewAccountParam &
                "&LCID=" & Globals.CurrentLangLocaleID & "&V=" & Globals.ProgramVersion)
            objRequest.Timeout = 10000
            objRequest.CookieContainer = Globals.CookieContainer
            Using objResponse As HttpWebResponse = objRequest.GetResponse()
                Using objStrRead As New StreamReader(objResponse.GetResponseStream)
                    strResponse = objStrRead.ReadToEnd
                End Using
            End Using
        Catch ex As Exception
            WriteToErrorLog("*** clsLoginData.SendLogin: " & strURL & ": " & ex.Message)
            Return DTError.ServerError
        End Try

        If strResponse.Length < 18 OrElse Left(strResponse, 12) <> LOGIN_HEADER OrElse Right(strResponse, 6) <> "*endp*" Then
            Return DTError.ServerError
        End If
        Dim strBody As String = Mid(strResponse, 13, strResponse.Length - 18)
        If strBody.StartsWith("!ERROR!") Then
            errLogin = strBody
            Return DTError.SystemError
        End If

        Dim sections() As String = strBody.Split("!"c)
        Dim f() As String = sections(0).Split("#"c)
        If f.Length < LOGIN_FIELDS OrElse sections.Length < 3 Then
            errLogin = strBody
            Return DTError.BadData
        End If
        l2Fees = sections(1)
        l2Providers = sections(2)

        Dim cln As New clsClient
        cln.clnID = CLng(f(0))
        cln.clnAccSID = CLng(f(1))
        cln.strUsrName = f(2)
        cln.strClnName = f(3)
        cln.strClnExtNum = f(4)
        cln.strClnCurrency = f(5)
        cln.lngOneLot = CLng(f(6))
        cln.accType = CType(CInt(f(7)), AccountType)
        cln.dblClnSpread = calc.Srv2LocDbl(f(8))
        cln.dblClnSpreadMajors = calc.Srv2LocDbl(f(9))
        cln.dblClnSpreadIndeces = calc.Srv2LocDbl(f(10))
        cln.dblClnSpreadCrosses = calc.Srv2LocDbl(f(11))
        cln.dblClnSpreadMetals = calc.Srv2LocDbl(f(12))
        cln.dblClnSpreadOils = calc.Srv2LocDbl(f(13))
        cln.dblClnSpredShares = calc.Srv2LocDbl(f(14))
        cln.intHasTightSpread = CInt(f(15))
        cln.dblClnTaxReducer = calc.Srv2LocDbl(f(16))
        cln.IsClnAdditionalMargin = f(17) = "1"
        cln.ClnAllowCurrencyTrade = CInt(f(18))
        cln.ClnAllowCFDsTrade = CInt(f(19))
        cln.ClnAllowMetalTrade = CInt(f(20))
        cln.ClnAllowCommoditiesTrade = CInt(f(21))
        cln.ClnAllowL2Trade = CInt(f(22))
        cln.clnAllowL2STPTrade = CInt(f(23))
        cln.MaxCFDsAllowed = CInt(f(24))
        cln.MaxCndOrdRestrict = CInt(f(25))
        cln.MaxL2frmRestrict = CInt(f(26))
        cln.isMasterAccount = f(27) = "1"
        cln.IsInDS = f(28) = "1"
        cln.DemoChat = f(29) = "1"
        cln.ChangePassword = f(30) = "1"
        cln.CondOrdersFeeCoeff = calc.Srv2LocDbl(f(31))
        cln.ServerDateTime = calc.Srv2LocDT(f(33))
        cln.BaseServerDateTime = calc.Srv2LocDT(f(34))
        cln.isViewAccount = f(35) = "1"
        cln.strPosTS = "" : cln.strHPosTS = "" : cln.strAccTS = "" : cln.strOrdTS = "" : cln.strFirstOrdTS = ""
        cln.strGATOrdTS = "" : cln.LastLevel2OrdTS = "" : cln.strL2OrdTS = "" : cln.strFirstL2OrdTS = ""
        cln.IsUserConnectionAlive = True

        If keepClient AndAlso oClnPrms IsNot Nothing AndAlso oClnPrms.clnID = cln.clnID Then
            ' A new session of the running client: the data classes keep their cursors.
            oClnPrms.ServerDateTime = cln.ServerDateTime
            oClnPrms.BaseServerDateTime = cln.BaseServerDateTime
            oClnPrms.IsUserConnectionAlive = True
        Else
            oClnPrms = cln
            ' Set after oClnPrms, because it raises the rollover event whose handlers read it.
            cln.clnAutoFuturesRollover = f(32) = "1"
        End If
        Globals.strURLServer = strURL
        Globals.strURLServerQuotes = strURL
        Return DTError.NoError
    End Function

    ''' <summary>
    ''' Loads the user's settings and layouts and creates the data holders the windows use.
    ''' </summary>
    Private Sub CreateDataHolders()
        Globals.UserSettings = DeltaUserSettings.clsUserSettings.LoadUserSettings()
        Globals.LayoutsHolder = clsLayoutsHolder.LoadLayouts()
        Globals.InstrArranegementManager = New InstrumentsArrangementManager
        Globals.oNewOrdsData = New clsNewOrdsData
        Globals.oGATOrdersData = New clsTimeOrdersData
        Globals.oAccData = New clsAccData
        Globals.oPosData = New clsPositionsData
        Globals.oOrdrData = New clsOrdersData
        Globals.oLastOrdersData = New clsLastOrdersData
        Globals.oLevel2Data = New clsLevel2Data
        Globals.oLevel2OrdersData = New clsLevel2OrdersData
        Dim l2Error As String = Globals.oLevel2OrdersData.LoadL2Params(l2Fees, l2Providers)
        If l2Error <> "" Then WriteToErrorLog("clsLoginData: " & l2Error)
        Globals.oECalData = New clsECalData
        Globals.oNewsData = New clsNewsData
        Globals.oSignalsData = New Signals.clsSignalsData
        Globals.oWithdrawalData = New Withdrawal.clsWithdrawalData
        ' A master account's orders are checked against its active scheme (clsNewOrd.NewOrder).
        If Globals.oClnPrms.isMasterAccount Then
            Globals.oMasterAccount = New clsMasterAccountData
            Globals.oMasterAccount.Load("WTD=0")
        End If
    End Sub
End Class
