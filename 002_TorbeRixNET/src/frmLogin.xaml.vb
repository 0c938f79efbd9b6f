Imports System
Imports System.Threading
Imports System.Xml
Imports System.Globalization
Imports System.Resources
Imports System.Threading.Thread
Imports System.IO
Imports System.Configuration
Imports System.Net
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Microsoft.VisualBasic.ApplicationServices
Imports TorbeRix.NET.Classes
Imports TorbeRix.NET.DeltaUserSettings
Imports System.Windows.Interop
Imports Infragistics.Windows.Editors
Imports System.Windows
Imports System.Windows.Input

Partial Public Class frmLogin
    Implements INotifyPropertyChanged

#Region " Loading thread Variables "
    ''' <summary>
    ''' Runs the login attempts off the UI thread; worker_DoWork does the retries and
    ''' worker_RunWorkerCompleted receives the message it leaves in e.Result, which is empty on
    ''' success.
    ''' </summary>
    Dim worker As New BackgroundWorker()
#End Region

#Region " Variables "
    Dim address As String
    ''' <summary>
    ''' Demo is the default until the constructor copies the stored account type from the login
    ''' settings.
    ''' </summary>
    Private _accType As AccountType = AccountType.Demo
    Dim strEncryptUsrName As String = ""
    Dim strEncryptPsw As String = ""

#End Region

#Region " Constructor "

    ''' <summary>
    ''' loginSettings must be loaded before AccType is assigned, because the AccType setter reads
    ''' loginSettings.UserNameDemo or UserNameLive to fill UserName.
    ''' </summary>
    Public Sub New()
        Try
            loginSettings = clsLoginSettings.LoadLoginSettings()
            RememberMe = loginSettings.RememberMe
            ' Here txtPassword is still Nothing because InitializeComponent has not run yet, which
            ' is why the AccType setter checks the password box for Nothing before clearing it.
            AccType = loginSettings.LiveDemo
        Catch ex As Exception
            Util1.WriteToErrorLog("Error loading login settings: " & ex.Message)
        End Try

        Try
            InitializeComponent()
        Catch ex As Exception
            Util1.WriteToErrorLog("*** frmLogin.New: " & ex.Message)
            Me.Close()
        End Try

        ' With spread betting the global base lot is forced to 1 before any other window reads it.
        If Company.SpreadBetting = True Then
            Globals.BASE_LOT = 1 'lot must be 1 for spreadBetting
        End If

        ' ** Getting the available languages... ** '
        Try
            ' Only specific cultures (such as "de-DE") are scanned; neutral ones like "de" never
            ' reach the language list.
            Dim cultures As CultureInfo() = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            For Each CultureInfo In cultures
                Try
                    ' With createIfNotExists True and tryParents False, a set is returned only for
                    ' cultures that have their own satellite resources, so cultures that would
                    ' fall back to the neutral resources are skipped.
                    Dim rs As ResourceSet = My.Resources.Resources.ResourceManager.GetResourceSet(CultureInfo, True, False)
                    If rs IsNot Nothing Then
                        Dim LangName = CultureInfo.NativeName

                        Try
                            ' Strips the region part of the native name, e.g. "español (España)"
                            ' splits on "(" to "español " (the trailing space stays), before
                            ' UppercaseFirstChar capitalizes it.
                            If LangName.Contains("(") Then
                                Dim strArr = LangName.Split("("c)
                                LangName = strArr(0)
                            End If
                        Catch ex As Exception
                            LangName = CultureInfo.DisplayName
                        End Try

                        ' A language is offered only when it has resources and the company lists
                        ' its culture name; its flag icon path comes from that name, e.g. "de-DE"
                        ' gives ".../Flags/de-DE.png".
                        If Company.Languages.Contains(CultureInfo.Name) Then
                            Languages.Add(New LanguageItem With {.Name = Util1.UppercaseFirstChar(LangName),
                                                          .IconPath = "/TorbeRix;component/Styles/images/Flags/" & CultureInfo.Name & ".png",
                                                          .Culture = CultureInfo})
                        End If
                    End If
                Catch ex As CultureNotFoundException
                End Try
            Next CultureInfo
        Catch ex As Exception
            Util1.WriteToErrorLog("Error while loading cultures: " & ex.Message)
        End Try

        Try

            'load last login fields
            If RememberMe Then
                ' AndAlso binds tighter than Or, so this reads (Demo and no demo user name) or
                ' (Live and no live user name); a remembered password without a matching user name
                ' is dropped.
                If loginSettings.LiveDemo = AccountType.Demo AndAlso String.IsNullOrEmpty(loginSettings.UserNameDemo) _
                Or loginSettings.LiveDemo = AccountType.Live AndAlso String.IsNullOrEmpty(loginSettings.UserNameLive) Then
                    ' Replaces the stored password value with a timestamp so no password is kept,
                    ' and turns Remember me off in both the form and the settings.
                    SaveSetting(System.Windows.Forms.Application.ProductName & Globals.Company.Name, "Data", "lsTime", DateTime.Now.ToString)
                    RememberMe = False
                    loginSettings.RememberMe = False
                Else
                    ' Decrypts the password saved by SaveLoginFields into the box, which through
                    ' PasswordChanged also fills ClientPassword.
                    txtPassword.Password = Util1.myDeCript(GetSetting(System.Windows.Forms.Application.ProductName & Globals.Company.Name, "Data", "lsTime", ""))
                End If
            End If

            'get URl_clnLogin from the app.config file
            Dim xmlFiles As XmlDocument = New XmlDocument()
            ' Each endpoint is read from appSettings into a shared global; a missing key yields
            ' Nothing rather than an exception, so only a failing configuration read reaches the
            ' Catch.
            Try
                URL_clnLogin = ConfigurationManager.AppSettings.Get("URL_clnLogin")
                URL_GInstr = ConfigurationManager.AppSettings.Get("URL_GInstr")
                URL_QCurr = ConfigurationManager.AppSettings.Get("URL_QCurr")
                URL_clnPos = ConfigurationManager.AppSettings.Get("URL_clnPos")
                URL_clnOrd = ConfigurationManager.AppSettings.Get("URL_clnOrd")
                URL_clnAcc = ConfigurationManager.AppSettings.Get("URL_clnAcc")
                URL_DChart = ConfigurationManager.AppSettings.Get("URL_DChart")
                URL_DChartHR = ConfigurationManager.AppSettings.Get("URL_DChartHR")
                URL_L2ARInst = ConfigurationManager.AppSettings.Get("URL_L2ARInst")
                URL_L2ExecOrd = ConfigurationManager.AppSettings.Get("URL_L2ExecOrd")
                URL_L2GetOrd = ConfigurationManager.AppSettings.Get("URL_L2GetOrd")
                URL_L2InstSpred = ConfigurationManager.AppSettings.Get("URL_L2InstSpred")
                URL_L2NewOrd = ConfigurationManager.AppSettings.Get("URL_L2NewOrd")
                URL_L2UpdateOrd = ConfigurationManager.AppSettings.Get("URL_L2UpdateOrd")
                URL_News = ConfigurationManager.AppSettings.Get("URL_News")
                URL_NewOrder = ConfigurationManager.AppSettings.Get("URL_NewOrder")

                URL_CancelOrder = ConfigurationManager.AppSettings.Get("URL_CancelOrder")
                URL_CancelL2Order = ConfigurationManager.AppSettings.Get("URL_CancelL2Order")
                URL_ClnHpos = ConfigurationManager.AppSettings.Get("URL_ClnHpos")
                URL_ClnAccOper = ConfigurationManager.AppSettings.Get("URL_ClnAccOper")
                URL_SaveInstTab = ConfigurationManager.AppSettings.Get("URL_SaveInstTab")
                URL_GetRegSec = ConfigurationManager.AppSettings.Get("URL_GetRegSec")
                URL_ARInstr = ConfigurationManager.AppSettings.Get("URL_ARInstr")

                URL_CancelGATOrder = ConfigurationManager.AppSettings.Get("URL_CancelGATOrder")
                URL_GATNewOrder = ConfigurationManager.AppSettings.Get("URL_GATNewOrder")
                URL_GATOrders = ConfigurationManager.AppSettings.Get("URL_GATOrders")

                URL_CondOrdrs = ConfigurationManager.AppSettings.Get("URL_CondOrdrs")
                URL_ReqLSP = ConfigurationManager.AppSettings.Get("URL_ReqLSP")

                URL_PosHistory = ConfigurationManager.AppSettings.Get("URL_PosHistory")
                URL_Withdrawal = ConfigurationManager.AppSettings.Get("URL_Withdrawal")
                URL_MergeHPos = ConfigurationManager.AppSettings.Get("URL_MergeHPos")
                URL_Signals = ConfigurationManager.AppSettings.Get("URL_Signals")
                URL_AFR = ConfigurationManager.AppSettings.Get("URL_AFR")
                URL_ChangePsw = ConfigurationManager.AppSettings.Get("URL_ChangePsw")
                URL_ForgotPsw = ConfigurationManager.AppSettings.Get("URL_ForgotPsw")
                URL_NewOrderRequote = ConfigurationManager.AppSettings.Get("URL_NewOrderRequote")

                URL_Level2LP = ConfigurationManager.AppSettings.Get("URL_Level2LP")
                URL_Level2Orders = ConfigurationManager.AppSettings.Get("URL_Level2Orders")
                URL_Level2ExecOrders = ConfigurationManager.AppSettings.Get("URL_Level2ExecOrders")
                URL_Level2NewOrder = ConfigurationManager.AppSettings.Get("URL_Level2NewOrder")

                URL_Chat = ConfigurationManager.AppSettings.Get("URL_Chat")
                URL_PosStat = ConfigurationManager.AppSettings.Get("URL_PosStat")

                URL_getECal = ConfigurationManager.AppSettings.Get("URL_getECal")
                URL_MasterAccClients = ConfigurationManager.AppSettings.Get("URL_MasterAccClients")
            Catch ex As Exception
                Util1.WriteToErrorLog("*** frmLogin.New: " & ex.Message)
                DeltaFormsManager.ShowDialogWindow("Error occurred while loading resources.", String.Empty, DeltaDialogTypeEnum.Ok, False, Name, MessageTypeEnum.Info)

                Me.Close()
            End Try

            ' Lets the borderless window be dragged from anywhere that does not handle the mouse
            ' itself.
            AddHandler Me.MouseLeftButtonDown, Sub(s As Object, e As MouseButtonEventArgs)
                                                   If e.LeftButton = MouseButtonState.Pressed Then DragMove()
                                               End Sub
            ' Pressing Enter anywhere in the window starts a login, the same as the login button.
            AddHandler Me.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                       If e.Key = Key.Return Then Login()
                                   End Sub

            ' The language saved with the last login wins; the loop stops at the first item whose
            ' culture name matches.
            If loginSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(loginSettings.Language) Then
                For Each item In Languages
                    If item.Culture.Name = loginSettings.Language Then
                        SelectedLanguage = item
                        Exit For
                    End If
                Next
            End If

            ' When no saved language matched, falls back to the first culture in the company's
            ' list, if that culture is also among the loaded languages.
            If SelectedLanguage Is Nothing And Company.Languages IsNot Nothing AndAlso Company.Languages.Count > 0 Then
                For Each item In Languages
                    If item.Culture.Name = Company.Languages(0) Then
                        SelectedLanguage = item
                    End If
                Next
            End If

            ' Wiring the worker and global events here means they are attached once per login
            ' window; WaitEvent and SocialNetLogin can then be raised by other windows.
            oLoginData = New clsLoginData
            AddHandler worker.DoWork, AddressOf worker_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted

            AddHandler Globals.DeltaEvents.WaitEvent, AddressOf WaitEvent
            AddHandler Globals.DeltaEvents.SocialNetLoginSucceed, AddressOf SocialNetLogin


        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin constructor error : " & ex.Message)
        End Try

        Try
            ' GetCommandLineArgs puts the executable path at index 0, so more than 3 elements
            ' means account type, user name and password were passed as arguments 1 to 3.
            Dim param() As String = Environment.GetCommandLineArgs
            If param.Count() > 3 AndAlso (Not String.IsNullOrEmpty(param(1)) And Not String.IsNullOrEmpty(param(2)) And Not String.IsNullOrEmpty(param(3))) Then

                Dim strAccType = param(1)
                Dim strUserName = param(2)
                Dim strPassword = param(3)

                Environment.GetCommandLineArgs.SetValue(String.Empty, 1)
                Environment.GetCommandLineArgs.SetValue(String.Empty, 2)
                Environment.GetCommandLineArgs.SetValue(String.Empty, 3)

                ' "demo" and "live" match in any case; "0" asks the user for the type; any other
                ' value leaves the Sub and the form stays open for a manual login.
                If strAccType.ToUpper = "DEMO" Then
                    Me.AccType = AccountType.Demo
                ElseIf strAccType.ToUpper = "LIVE" Then
                    Me.AccType = AccountType.Live
                ElseIf strAccType = "0" Then
                    Dim inputS As String
                    inputS = InputBox("Enter 0 - Demo, 1 - Live", "Account Type", "")
                    If String.IsNullOrEmpty(inputS) Then Exit Sub

                    Dim inputAccType As Integer = -1
                    ' Only 0 or 1 are accepted and cast to AccountType; anything else, including a
                    ' cancelled prompt, also ends the automatic login.
                    If Integer.TryParse(inputS, inputAccType) AndAlso (inputAccType = 0 Or inputAccType = 1) Then
                        Me.AccType = CType(inputAccType, AccountType)
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If

                ' Order matters: AccType above has already cleared the box and reset UserName, and
                ' setting the box here fires PasswordChanged, so UserName and ClientPassword are
                ' set after it to keep the command-line values.
                txtPassword.Password = "00000000"
                Me.RememberMe = False
                Me.UserName = strUserName
                Me.ClientPassword = strPassword
                Me.Login()
            End If

            'login for the view client account
            If param.Count() = 2 AndAlso Not String.IsNullOrEmpty(param(1)) Then
                Dim ViewAccountParam = param(1)

                Environment.GetCommandLineArgs.SetValue(String.Empty, 1)

                Me.ViewAccountParam = ViewAccountParam
            End If


        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin commandLineArgs login failed: " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Window position and size settings are stored under the name "Login".
    ''' </summary>
    Public Property mySizePosTool As New WindowPositionAndSize With {.Name = "Login"}
    Public Property ClientPassword As String
        Get
            Return _clientPassword
        End Get
        Set(ByVal value As String)
            _clientPassword = value
            OnPropertyChanged("ClientPassword")
        End Set
    End Property
    Public Property UserName As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
            OnPropertyChanged("UserName")
        End Set
    End Property
    Dim _userName As String
    Dim _clientPassword As String
    Public Property locLoginType As LoginTypesEnum
    ''' <summary>
    ''' Changing the account type swaps in the user name stored for that type and empties the
    ''' password box, so a password typed for one type is never sent for the other.
    ''' </summary>
    Public Property AccType() As AccountType
        Get
            Return _accType
        End Get
        Set(ByVal Value As AccountType)
            _accType = Value
            If AccType = AccountType.Demo Then
                UserName = loginSettings.UserNameDemo
            Else
                UserName = loginSettings.UserNameLive
            End If

            If txtPassword IsNot Nothing Then
                txtPassword.Password = String.Empty
            End If

            OnPropertyChanged("AccType")
        End Set
    End Property
    Public Property RememberMe As Boolean
        Get
            Return _rememberMe
        End Get
        Set(ByVal value As Boolean)
            _rememberMe = value
            OnPropertyChanged("RememberMe")
        End Set
    End Property
    Dim _rememberMe As Boolean

    Public Property TryToLogin As Boolean
        Get
            Return _tryToLogin
        End Get
        Set(ByVal value As Boolean)
            _tryToLogin = value
            OnPropertyChanged("TryToLogin")
        End Set
    End Property
    Dim _tryToLogin As Boolean

    ''' <summary>
    ''' NotLoginWait is derived from LoginWait, so both change notifications are raised to keep
    ''' bindings on either one current.
    ''' </summary>
    Public Property LoginWait As Boolean
        Get
            Return _LoginWait

        End Get
        Set(ByVal value As Boolean)
            _LoginWait = value
            OnPropertyChanged("LoginWait")
            OnPropertyChanged("NotLoginWait")
        End Set
    End Property
    Dim _LoginWait As Boolean
    Public ReadOnly Property NotLoginWait As Boolean
        Get
            Return Not LoginWait
        End Get
    End Property

    Public Property SelectedLanguage As LanguageItem
        Get
            Return _selectedLanguage
        End Get
        Set(ByVal value As LanguageItem)
            _selectedLanguage = value
            OnPropertyChanged("SelectedLanguage")
        End Set
    End Property
    Dim _selectedLanguage As LanguageItem

    Public Property Languages As ObservableCollection(Of LanguageItem)
        Get
            Return _languages
        End Get
        Set(ByVal value As ObservableCollection(Of LanguageItem))
            _languages = value
            OnPropertyChanged("Languages")
        End Set
    End Property
    Dim _languages As New ObservableCollection(Of LanguageItem)

    Public ReadOnly Property isViewAccount As Boolean
        Get
            Return ViewAccountParam = "Y"
        End Get
    End Property
    Dim ViewAccountParam As String = ""

    Public ReadOnly Property AppVersion As String
        Get
            Dim s As New ApplicationBase
            Return String.Format("v {0}", s.Info.Version.ToString)
        End Get
    End Property
#Region " Resourses "

    Public ReadOnly Property ResLanguage() As String
        Get
            Return My.Resources.language
        End Get
    End Property

    Public ReadOnly Property ResForgotPass() As String
        Get
            Return My.Resources.ForgotPass
        End Get
    End Property

    Public ReadOnly Property ResUserName() As String
        Get
            Return My.Resources.Username
        End Get
    End Property

    Public ReadOnly Property ResPassword() As String
        Get
            Return My.Resources.password
        End Get
    End Property

    Public ReadOnly Property ResLive() As String
        Get
            Return My.Resources.live
        End Get
    End Property

    Public ReadOnly Property ResDemo() As String
        Get
            Return My.Resources.demo
        End Get
    End Property
    Public ReadOnly Property ResLoginTorbeRix() As String
        Get
            ' The localized title has a placeholder that is filled with the company's product
            ' name.
            Return String.Format(My.Resources.LoginTorbeRix, Company.ProductName)
        End Get
    End Property
    Public ReadOnly Property ResLogin() As String
        Get
            Return My.Resources.login
        End Get
    End Property

    Public ReadOnly Property ResRememberMe() As String
        Get
            Return My.Resources.RememberMe
        End Get
    End Property

    Public ReadOnly Property ResOpenDemoAccount() As String
        Get
            Return My.Resources.OpenDemoAccount
        End Get
    End Property
    Public ReadOnly Property ResOpenLiveAccount() As String
        Get
            Return My.Resources.OpenLiveAccount
        End Get
    End Property

    ''' <summary>
    ''' The Res properties have no backing fields; raising their change events makes the bindings
    ''' read them again from My.Resources under the newly set UI culture.
    ''' </summary>
    Public Sub ReloadResources()

        OnPropertyChanged("ResLanguage")
        OnPropertyChanged("ResForgotPass")
        OnPropertyChanged("ResPassword")
        OnPropertyChanged("ResUserName")
        OnPropertyChanged("ResDemo")
        OnPropertyChanged("ResLive")
        OnPropertyChanged("ResLoginTorbeRix")
        OnPropertyChanged("ResLogin")
        OnPropertyChanged("ResRememberMe")
        OnPropertyChanged("ResOpenLiveAccount")
        OnPropertyChanged("ResOpenDemoAccount")

    End Sub

#End Region

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Any exception thrown by a PropertyChanged handler is swallowed, so a failing binding cannot
    ''' stop a setter or the login flow.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception


        End Try
    End Sub

#Region " Actions "

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLogin.Click

        If oInstData IsNot Nothing Then
            ' Resets the instrument data so the next load after login is treated as a first call
            ' rather than a refresh.
            oInstData.flgFirstCall = 0 'load in login, 0 - first call, 1 - refreshing
        End If
        Login()

    End Sub

#Region " Login / Logout "

    Private Sub txtPassword_PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' PasswordBox.Password cannot be bound in WPF, so each change is copied by hand into
        ' ClientPassword, which the worker sends to the server.
        ClientPassword = txtPassword.Password
    End Sub

    Private Sub CommandBinding_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Runs on every close, including the close after a successful login, so the user name,
    ''' language and Remember me choice are stored each time.
    ''' </summary>
    Private Sub LoginWindow_Closed(sender As Object, e As EventArgs)
        SaveLoginFields()
    End Sub

    Private Sub txtPassword_Loaded(sender As Object, e As RoutedEventArgs)
        ' Puts the cursor where input is still needed: the password box when only the user name is
        ' filled, the login button when both are filled.
        If String.IsNullOrEmpty(ClientPassword) And Not String.IsNullOrEmpty(UserName) Then
            txtPassword.Focus()
        ElseIf Not String.IsNullOrEmpty(ClientPassword) And Not String.IsNullOrEmpty(UserName) Then
            btnLogin.Focus()
        End If
    End Sub


    Private Sub XamComboEditor1_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Try
            ' The new culture drives My.Resources lookups on this thread; its LCID and CultureInfo
            ' are also stored globally so later windows and the sign-up link use the same
            ' language.
            Threading.Thread.CurrentThread.CurrentUICulture = _selectedLanguage.Culture

            CurrentLangLocaleID = Threading.Thread.CurrentThread.CurrentUICulture.LCID.ToString()
            CurrentUICultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
            ReloadResources()

        Catch ex As Exception
            Util1.WriteToErrorLog("Login, change language error: " & ex.Message)
            Exit Sub
        End Try
    End Sub


    Private Sub textBlockSignUp_MouseDown(ByVal sender As System.Object, _
          ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Builds the sign-up link from redirectASP with the current LCID and the account type
            ' as an integer, e.g. Live gives "U=1", and opens it in the default browser.
            Process.Start(redirectASP & "ID=" & 14 & "&LCID=" & CurrentLangLocaleID & "&U=" & CInt(AccType))
        Catch ex As Exception
            Util1.WriteToErrorLog("loginForm signUp : " & ex.Message)
        End Try
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        LoginWait = False
        TryToLogin = True

        Dim popMsg As String = String.Empty
        Try
            ' The worker thread has its own UI culture, so it is set here to make the error texts
            ' read from My.Resources come in the selected language.
            Threading.Thread.CurrentThread.CurrentUICulture = SelectedLanguage.Culture
        Catch ex As Exception
        End Try


        ' Six attempts: the protocol flag flips at tries 1 and 4 and flips back at 2 and 5, and
        ' intServer becomes 1 from try 3 on, so the tries run original, switched, original, then
        ' the same three on server 1; intServer keeps 1 after the loop.
        For tries = 0 To 5
            If tries = 1 Or tries = 4 Then
                loginSettings.https = Not loginSettings.https
            ElseIf tries = 2 Or tries = 5 Then
                loginSettings.https = Not loginSettings.https
            End If

            If tries = 3 Then
                oLoginData.intServer = 1
            End If

            ' Cleared each try so only the outcome of the last attempt is reported; after six
            ' failed retries it holds UnsuccessfulLogin.
            popMsg = String.Empty
            Dim Result As DTError = oLoginData.Login(UserName, ClientPassword, AccType, Me.ViewAccountParam, locLoginType)

            Select Case Result
                ' A successful login still fails as a whole if the instruments cannot be loaded;
                ' either way the loop ends, and an empty message means full success.
                Case DTError.NoError
                    If oInstData IsNot Nothing Then
                        If oInstData.LoadInstruments("") = DTError.NoError Then
                            Exit For
                        Else
                            popMsg = My.Resources.ErrorLoadingPlatform
                            Exit For
                        End If
                    Else
                        popMsg = My.Resources.ErrorLoadingPlatform
                        Exit For
                    End If

                ' A server error waits two seconds and then retries with the next protocol or
                ' server combination.
                Case DTError.ServerError
                    popMsg = My.Resources.UnsuccessfulLogin
                    Threading.Thread.Sleep(2000)

                Case Else
                    Util1.WriteToErrorLog("Login error: " & oLoginData.errLogin)

                    ' The known error codes end the retries at once with a specific message; only
                    ' an unknown code waits and tries again.
                    If oLoginData.errLogin = "!ERROR!ERRUSR" Then
                        popMsg = My.Resources.WrongUser
                    ElseIf oLoginData.errLogin = "!ERROR!ERRPSW" Then
                        popMsg = My.Resources.WrongPassword
                    ElseIf oLoginData.errLogin = "!ERROR!NOPERMITION" Then
                        popMsg = String.Format(My.Resources.WrongNoPermition, Company.ProductName)
                    ElseIf oLoginData.errLogin = "!ERROR!" Then
                        popMsg = My.Resources.WrongIP
                    ElseIf oLoginData.errLogin = "!ERROR!ERRMAXTR" Then 'maximum tries
                        popMsg = My.Resources.UnsuccessfulLogin
                    Else
                        popMsg = My.Resources.UnsuccessfulLogin
                        Threading.Thread.Sleep(2000)

                        Continue For
                    End If

                    Exit For
            End Select
        Next

        ' The message goes back to the UI thread through e.Result, which worker_RunWorkerCompleted
        ' reads.
        e.Result = popMsg
    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' An empty result is a success; a password change required by the server must be completed
        ' before the platform opens.
        If String.IsNullOrEmpty(CType(e.Result, String)) Then
            If oClnPrms.ChangePassword Then
                Dim changePasWindow = New frmChangePassword
                Dim notChanged As Boolean
                If changePasWindow IsNot Nothing Then
                    notChanged = Not (changePasWindow.ShowDialog_Extended(True) = ChangePasswordDialogResult.Changed)
                Else
                    notChanged = True
                    Util1.WriteToErrorLog("frmLogin error creating frmChangePassword")
                End If
                ' When the required change is not made, this instance closes, starts a new copy of
                ' the program and exits, so the user is back at a fresh login.
                If notChanged Then
                    Me.Close()
                    Try
                        Process.Start(Globals.StartUpPath & "\TorbeRix.exe")
                    Catch ex As Exception
                        Util1.WriteToErrorLog("frmLogin, Logout torberix.exe process start error: " & ex.Message)
                    End Try
                    System.Windows.Forms.Application.Exit()
                    Exit Sub
                End If
            End If

            LoginComplete()
            Exit Sub
        End If

        ' On failure the message is shown, the busy state is cleared and the cursor returns to the
        ' password box for a new try.
        DeltaFormsManager.ShowDialogWindow(CType(e.Result, String), String.Empty, DeltaDialogTypeEnum.Ok, False, Me.Name, MessageTypeEnum.Info)

        TryToLogin = False
        txtPassword.Focus()
    End Sub

    Private Sub Login()

        ' TryToLogin stays True until the worker reports a failure or the platform fails to load.
        LoginWait = False
        TryToLogin = True

        Try

            ' When the local host name matches one of two specific machine names,
            ' strURLServerDeveloper is set to a fixed server URL; otherwise it is left as it is.
            Dim selfHostIPs As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())

            If Not selfHostIPs Is Nothing Then

                If selfHostIPs.HostName = "devbox1.corp.example" Then
                    strURLServerDeveloper = "http://203.0.113.41/dnet/wpf_b/"
                End If
                If selfHostIPs.HostName = "devbox2.corp.example" Then
                    strURLServerDeveloper = "http://203.0.113.41/dnet/wpf_b/"
                End If

            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.Login() 1: " & ex.Message)
        End Try

        Try
            ' The instrument data object must exist before the worker starts, because
            ' worker_DoWork only loads instruments when oInstData is set.
            If oInstData Is Nothing Then oInstData = New clsInstrData

            ' A login already running is not restarted, so repeated Enter presses or clicks do not
            ' start a second attempt.
            If worker.IsBusy = False Then
                worker.RunWorkerAsync()
            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.Login() 2: " & ex.Message)
        End Try

    End Sub

    Private Sub LoginComplete()
        ' The login window is hidden, not closed, so it can be shown again if loading the platform
        ' fails.
        Me.Visibility = Windows.Visibility.Collapsed

        Dim tdLoad As System.Threading.Thread

        Try
            ' The loading window gets its own STA thread and Dispatcher.Run message loop, so it
            ' keeps drawing while this thread is busy building MainWindow; as a background thread
            ' it does not keep the process alive.
            tdLoad = New System.Threading.Thread(Sub()
                                                     Dim loadingWindow As New frmLoading
                                                     loadingWindow.Show()
                                                     loadingWindow.Activate()
                                                     System.Windows.Threading.Dispatcher.Run()
                                                 End Sub)
            tdLoad.SetApartmentState(System.Threading.ApartmentState.STA)
            tdLoad.IsBackground = True
            tdLoad.Start()
        Catch ex As Exception
            Util1.WriteToErrorLog("loadingForm Error: " & ex.Message)
            ' If the loading window cannot start, the data classes are stopped and the login
            ' window comes back with an error message.
            DeltaEvents.RaiseStopDataClasses()


            TryToLogin = False
            Me.Visibility = Windows.Visibility.Visible
            DeltaFormsManager.ShowDialogWindow(My.Resources.ErrorLoadingPlatform, String.Empty, DeltaDialogTypeEnum.Ok, False, Me.Name, MessageTypeEnum.Info)

            Exit Sub
        End Try
        Try
        Catch ex As Exception

        End Try

        Dim frmMain As MainWindow
        frmMain = Nothing
        'Closing existing main window
        frmMain = CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow)
        If frmMain IsNot Nothing Then
            frmMain.ForceClose()
        End If

        Try

            frmMain = New MainWindow
            frmMain.Show()
            frmMain.Activate()

        Catch ex As Exception

            'Closes loading
            If frmMain Is Nothing Then frmMain = CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow)
            If frmMain IsNot Nothing Then frmMain.ForceClose()
            If tdLoad IsNot Nothing Then tdLoad.Abort()

            TryToLogin = False
            DeltaEvents.RaiseStopDataClasses()
            DeltaFormsManager.ShowDialogWindow(My.Resources.ErrorLoadingPlatform, String.Empty, DeltaDialogTypeEnum.Ok, False, Me.Name, MessageTypeEnum.Info)
            Util1.WriteToErrorLog("Error while creating initialize platform  : " & ex.Message)

            'Try to fix the error, "Loading..."
            Try
                Process.Start(Globals.StartUpPath & "\TorbeRix.exe")
            Catch ex1 As Exception
                Util1.WriteToErrorLog("(Error while creating main window) torberix.exe process start error: " & ex1.Message)
            End Try

            System.Windows.Application.Current.Shutdown()
            Exit Sub
        End Try

        ' Closing the login window here also fires LoginWindow_Closed, which saves the login
        ' fields.
        Me.Close()
    End Sub

    ''' <summary>
    ''' The user name is kept separately for Demo and Live, so switching AccType in a later session
    ''' restores the name that belongs to that type.
    ''' </summary>
    Private Sub SaveLoginFields()
        Try
            If loginSettings IsNot Nothing Then
                If AccType = AccountType.Demo Then
                    loginSettings.UserNameDemo = UserName
                Else
                    loginSettings.UserNameLive = UserName
                End If

                If SelectedLanguage IsNot Nothing Then
                    loginSettings.Language = SelectedLanguage.Culture.Name
                End If

                loginSettings.LiveDemo = AccType
                loginSettings.RememberMe = RememberMe
                loginSettings.SaveLoginSettings()

                ' With Remember me the password is stored encrypted for the constructor to read
                ' back; without it the same value is replaced by a timestamp, so no password is
                ' left stored.
                If RememberMe Then
                    SaveSetting(System.Windows.Forms.Application.ProductName & Globals.Company.Name, "Data", "lsTime", Util1.myCript(txtPassword.Password))
                Else
                    SaveSetting(System.Windows.Forms.Application.ProductName & Globals.Company.Name, "Data", "lsTime", DateTime.Now.ToString)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.SaveLoginFields error: " & ex.Message)
        End Try
    End Sub

    Private Sub Resetpass(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' An open forgot-password window is reused; otherwise a new one is created for the
            ' current account type and shown modally.
            Dim forgotPassWindow = CType(DeltaFormsManager.GetOpenWindow(GetType(frmForgotPassword)), frmForgotPassword)
            If forgotPassWindow Is Nothing Then forgotPassWindow = New frmForgotPassword(AccType)
            If forgotPassWindow IsNot Nothing Then
                forgotPassWindow.ShowDialog()
                forgotPassWindow.Activate()
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.Resetpass error: " & ex.Message)
        End Try
    End Sub


#End Region

#End Region


#Region "Social Networking Login"


    Private Sub SocialNetLogin(locSocNetUser As String)
        Try
            ' An empty user name means the social login did not give a user, so the global login
            ' type goes back to DT and the form waits for normal input.
            If String.IsNullOrEmpty(locSocNetUser) Then
                LoginType = LoginTypesEnum.DT
                LoginWait = False
                Exit Sub
            End If

            If oInstData IsNot Nothing Then
                oInstData.flgFirstCall = 0 'load in login, 0 - first call, 1 - refreshing
            End If

            UserName = locSocNetUser
            ' The global LoginType set by the social login window is copied into the form's own
            ' property, which the worker passes to oLoginData.Login.
            locLoginType = LoginType
            LoginWait = False

            Login()
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.SocialNetLogin error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the master account's user in to one of its client accounts, of the master's account
    ''' type: the main window is closed (its log out stops the data classes) and this window logs in
    ''' as with a user and password given on the command line.
    ''' </summary>
    Public Sub MasterAccountLoginToSlave(ByVal slaveUserName As String, ByVal slavePassword As String)
        Try
            ' Read before the main window is closed, so the client account is logged in with the
            ' master's account type as it is now.
            Dim slaveAccType As AccountType = oClnPrms.accType
            Me.Show()
            Dim frmMain = CType(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow)
            If frmMain IsNot Nothing Then frmMain.ForceClose()

            Me.AccType = slaveAccType
            ' Same order as the command-line login: AccType clears the box and resets UserName
            ' first, then the placeholder fires PasswordChanged, and the real user name and
            ' password are set last.
            txtPassword.Password = "00000000"
            Me.RememberMe = False
            locLoginType = LoginTypesEnum.DT
            Me.UserName = slaveUserName
            Me.ClientPassword = slavePassword
            If oInstData IsNot Nothing Then
                oInstData.flgFirstCall = 0 'load in login, 0 - first call, 1 - refreshing
            End If
            Me.Login()
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.MasterAccountLoginToSlave error: " & ex.Message)
        End Try
    End Sub

    Private Sub SocialLogin_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim SocialLoginWindow = DirectCast(DeltaFormsManager.GetOpenWindow(GetType(frmFBAuthentication)), frmFBAuthentication)
            ' Late binding on sender.Name picks the provider: the flags are true when the clicked
            ' control is named after LoginTypesEnum.FB or LoginTypesEnum.Google.
            If SocialLoginWindow Is Nothing Then SocialLoginWindow = New frmFBAuthentication(sender.Name = LoginTypesEnum.FB.ToString, sender.Name = LoginTypesEnum.Google.ToString)

            If SocialLoginWindow IsNot Nothing Then
                SocialLoginWindow.ShowDialog()
                SocialLoginWindow.Activate()
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmLogin.SocialNetAuth error: " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Raised through DeltaEvents by other windows to show the waiting state; SocialNetLogin and
    ''' worker_DoWork set it back to False.
    ''' </summary>
    Private Sub WaitEvent()
        LoginWait = True
    End Sub

End Class
