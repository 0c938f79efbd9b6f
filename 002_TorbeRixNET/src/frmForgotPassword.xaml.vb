' A dialog where a user asks for a password reset for a demo or live account. The constructor
' stores the account type and shows the company's reset hint text. Username and Email raise change
' notifications when set. On send, the form posts the account type, username, email, a language
' code and an sb flag to an endpoint chosen by company name and account type. It then reads
' success and errMessage from the JSON reply and shows the message as an info or warning dialog.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Public Class frmForgotPassword
    Inherits Controls.MyWindowClass

    Private _accType As AccountType
    ''' <summary>
    ''' The setter also raises a change for Demo, because Demo is computed from this value and has
    ''' no setter to announce it.
    ''' </summary>
    Public Property accType() As AccountType
        Get
            Return Me._accType
        End Get
        Set(ByVal value As AccountType)
            Me._accType = value
            Me.OnPropertyChanged("accType")
            Me.OnPropertyChanged("Demo")
        End Set
    End Property

    Private _Username As String
    Public Property Username() As String
        Get
            Return Me._Username
        End Get
        Set(ByVal value As String)
            Me._Username = value
            Me.OnPropertyChanged("Username")
        End Set
    End Property

    Private _Email As String
    Public Property Email() As String
        Get
            Return Me._Email
        End Get
        Set(ByVal value As String)
            Me._Email = value
            Me.OnPropertyChanged("Email")
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent must run before txtLostPassInfo is used. The owner becomes the open
    ''' window named "LoginWindow"; if several match, the last one found wins, and if none match no
    ''' owner is set.
    ''' </summary>
    Public Sub New(ByVal AType As AccountType)
        Me.InitializeComponent()
        Me.accType = AType
        For Each wnd As Window In Application.Current.Windows
            If wnd.Name = "LoginWindow" Then Me.Owner = wnd
        Next

        AddHandler KeyDown, Sub(s, e)
                                If e.Key = Key.Escape Then Close()
                            End Sub

        txtLostPassInfo.Text = Company.ForgotPasswordLive
    End Sub

    ''' <summary>
    ''' Only AccountType.Demo counts as demo; every other type takes the live server and is posted
    ''' as "original".
    ''' </summary>
    Public ReadOnly Property Demo() As Boolean
        Get
            Dim veFalse As Boolean = False
            If Me.accType = AccountType.Demo Then
                Return True
            End If
            Return veFalse
        End Get
    End Property

    ''' <summary>
    ''' Collects the form fields, posts them synchronously, and reports the server's message. The
    ''' window waits until the reply or an exception arrives.
    ''' </summary>
    Private Sub btnSendPassClick() Handles btnSendPass.Click
        Try
            Dim receivedLangCode As String = ""
            Dim sbResponse As Boolean

            Dim accTypeText As String = "original"
            If Me.Demo Then
                accTypeText = "demo"
            End If
            Dim errMessage As String = ""
            Dim passSendPostUrl As String = ""
            Dim companyName As String = company.Name.ToLower
            Dim strJson As String
            Dim sb As String = ""


            ' Company names are compared in lower case. Only evtatra_sb posts sb as "1"; the
            ' others post it empty. Any other company posts to its own server's URL_ForgotPsw.
            If companyName = "quarara" Then
                passSendPostUrl = "https://www.broker-main.example/functions/reset-password-request.asp"
            ElseIf companyName = "evtatra" Then
                passSendPostUrl = "https://www.broker-uk.example/functions/reset-password-request.asp"
            ElseIf companyName = "evtatra_sb" Then
                passSendPostUrl = "https://www.broker-uk.example/functions/reset-password-request.asp"
                sb = "1"
            Else
                ' The URL is the server base plus URL_ForgotPsw. For example, a demo account joins
                ' defServerDemo with URL_ForgotPsw.
                passSendPostUrl = If(Me.Demo, Company.defServerDemo, Company.defServerLive) & URL_ForgotPsw
            End If

            ' Windows locale IDs become the two-letter code posted as userSite. For example, 1049
            ' gives "ru", and any ID not listed falls back to "en".
            Select Case Globals.CurrentLangLocaleID
                Case 1033
                    receivedLangCode = "en"
                Case 1026
                    receivedLangCode = "bg"
                Case 1048
                    receivedLangCode = "ro"
                Case 1049
                    receivedLangCode = "ru"
                Case 1036
                    receivedLangCode = "fr"
                Case 3082
                    receivedLangCode = "es"
                Case 1031
                    receivedLangCode = "de"
                Case 1040
                    receivedLangCode = "it"
                Case Else
                    receivedLangCode = "en"
            End Select

            ' The Using block disposes the WebClient even when the post or the parsing throws.
            Using wc As New System.Net.WebClient
                Dim data As New System.Collections.Specialized.NameValueCollection()
                data.Add("accType", accTypeText)
                data.Add("userName", Me.Username)
                data.Add("email", Me.Email)
                data.Add("userSite", receivedLangCode)
                data.Add("sb", sb)

                ' UploadValues sends the collection as a form-encoded POST. A network or HTTP
                ' error throws, and the Catch below handles it.
                Dim responseArray As Byte() = wc.UploadValues(passSendPostUrl, "POST", data)
                strJson = New System.Text.UTF8Encoding().GetString(responseArray)

                Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
                ' A JSON object comes back as a dictionary. If the reply is not a JSON object, the
                ' conversion or the lookups below throw, and the Catch handles it.
                Dim dict As Dictionary(Of String, Object) = js.Deserialize(Of Object)(strJson)

                ' Missing keys keep the defaults, sbResponse False and errMessage "". So a reply
                ' without "success" is shown as a warning, possibly with empty text.
                If dict.ContainsKey("success") Then sbResponse = CType(dict("success"), Boolean)
                If dict.ContainsKey("errMessage") Then errMessage = CType(dict("errMessage"), String)
                ' The server's text may contain HTML entities, which are decoded to plain
                ' characters before display.
                errMessage = Web.HttpUtility.HtmlDecode(errMessage)

                ' The same text is shown in both cases; only the message type, info or warning,
                ' differs.
                If sbResponse Then
                    DeltaFormsManager.ShowDialogWindow(errMessage, My.Resources.ForgottenPassword, DeltaDialogTypeEnum.Ok, False, "frmForgotPassword", MessageTypeEnum.Info)
                Else
                    DeltaFormsManager.ShowDialogWindow(errMessage, My.Resources.ForgottenPassword, DeltaDialogTypeEnum.Ok, False, "frmForgotPassword", MessageTypeEnum.Warning)
                End If
            End Using
        Catch ex As Exception
            ' Any failure is written to the error log and shown to the user as a warning.
            Util1.WriteToErrorLog("btnSendPassClick " + ex.Message)
            DeltaFormsManager.ShowDialogWindow(ex.Message, My.Resources.ForgottenPassword, DeltaDialogTypeEnum.Ok, False, "frmForgotPassword", MessageTypeEnum.Warning)
        End Try
    End Sub
End Class
