' A WPF window hosting a web browser that runs a Google or Facebook login and reports the
' resulting email through Globals.DeltaEvents. The constructor picks a set of authorization,
' success and logout addresses by company name, then navigates to the chosen provider. For
' Facebook, WBrowser_OnNavigated reads the access token at the success address and fetches the
' profile with the Facebook client. Reaching the blank page then raises the success event with the
' email, or with an empty string. For Google, reaching the success address sets a flag. That flag
' makes WBrowser_LoadCompleted pass the page body to Parser, which extracts the email, raises the
' event and navigates to the logout address.
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Navigation
Imports System.Web.Script.Serialization
Imports Facebook
Imports mshtml


#Region "Constraint"
Public Class frmFBAuthentication
    Inherits Controls.MyWindowClass

    ''' <summary>
    ''' These two flags carry state between handlers: the Google flag is consumed in
    ''' WBrowser_LoadCompleted, and the Facebook flag is consumed when the blank page is reached.
    ''' </summary>
    Private flgGoogleResponseOK As Boolean
    Private flgFBResponseOK As Boolean
    Dim FB_Result As IDictionary(Of String, Object)
    Private GoogleAuthLink As String = ""
    Private GoogleSuccessLink As String = ""
    Private GoogleLogoutLink As String = ""
    Private GoogleLogoutResLink = ""
    Private FBAuthLink As String = ""
    Private FBSuccessLink As String = ""
    Private FBBlankLink As String = ""
    Private fberror As String
    ''' <summary>
    ''' Shared, so the last token obtained stays readable by other code after this window closes.
    ''' </summary>
    Public Shared Property AccessToken As String
    Private FBClient As FacebookClient

    ''' <summary>
    ''' Counts navigation events; once the count exceeds 20, the browser is disposed and the window
    ''' closed.
    ''' </summary>
    Private countNavigate As Integer
    Public Sub New(ByVal Facebook As Boolean, ByVal Google As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' The lowercased company name selects one of two dedicated address sets; any other name
        ' falls to the final branch.
        If Globals.Company.Name.ToLower() = "evtatra" Then

            GoogleAuthLink = "https://accounts.google.com/o/oauth2/auth?response_type=code&client_id=YOUR_GOOGLE_CLIENT_ID_1&scope=email&redirect_uri=https://www.evtatra.example/functions/socialLogins/googleLoginSuccsess.asp&state=" & HttpUtility.UrlEncode("cfrom=dt")
            GoogleSuccessLink = "https://www.evtatra.example/functions/socialLogins/googleLoginSuccsess.asp"
            GoogleLogoutResLink = "https://accounts.google.com/Logout"
            GoogleLogoutLink = "https://mail.google.com/mail/u/0/?logout&hl=en"

            FBAuthLink = "https://graph.facebook.com/v2.2/oauth/authorize?client_id=YOUR_FACEBOOK_APP_ID_1&redirect_uri=https://www.facebook.com/connect/login_success.html&type=user_agent&display=popup&scope=email"
            FBSuccessLink = "https://www.facebook.com/connect/login_success.html"
            FBBlankLink = "https://www.facebook.com/connect/blank.html"
        ElseIf Globals.Company.Name.ToLower() = "evtatra_sb" Then
            GoogleAuthLink = "https://accounts.google.com/o/oauth2/auth?response_type=code&client_id=YOUR_GOOGLE_CLIENT_ID_2&scope=email&redirect_uri=https://www.evtatra.example/functions/socialLogins/googleLoginSuccsessSB.asp&state=" & HttpUtility.UrlEncode("cfrom=dt")
            GoogleSuccessLink = "https://www.evtatra.example/functions/socialLogins/googleLoginSuccsessSB.asp"
            GoogleLogoutResLink = "https://accounts.google.com/Logout"
            GoogleLogoutLink = "https://mail.google.com/mail/u/0/?logout&hl=en"

            FBAuthLink = "https://graph.facebook.com/v2.2/oauth/authorize?client_id=YOUR_FACEBOOK_APP_ID_2&redirect_uri=https://www.facebook.com/connect/login_success.html&type=user_agent&display=popup&scope=email"
            FBSuccessLink = "https://www.facebook.com/connect/login_success.html"
            FBBlankLink = "https://www.facebook.com/connect/blank.html"
        Else
            GoogleAuthLink = "https://accounts.google.com/o/oauth2/auth?response_type=code&client_id=YOUR_GOOGLE_CLIENT_ID_3&scope=email&redirect_uri=https://www.quarara.example/functions/socialLogins/googleLoginSuccsess.asp&state=" + HttpUtility.UrlEncode("cfrom=dt")
            GoogleSuccessLink = "https://www.quarara.example/functions/socialLogins/googleLoginSuccsess.asp"
            GoogleLogoutResLink = "https://accounts.google.com/Logout"
            GoogleLogoutLink = "https://mail.google.com/mail/u/0/?logout&hl=en"

            FBBlankLink = "https://www.facebook.com/connect/blank.html"
            FBAuthLink = "https://graph.facebook.com/v2.2/oauth/authorize?client_id=YOUR_FACEBOOK_APP_ID_3&redirect_uri=https://www.facebook.com/connect/login_success.html&type=user_agent&display=popup&scope=email"
            FBSuccessLink = "https://www.facebook.com/connect/login_success.html"
        End If

        ' Google is checked first, so if both arguments are True only Google runs; if both are
        ' False, nothing is loaded.
        If Google Then
            Globals.LoginType = LoginTypesEnum.Google
            WBrowser.Navigate(New Uri(GoogleAuthLink))
            Me.Height = 725

        ElseIf Facebook Then
            Globals.LoginType = LoginTypesEnum.FB
            ' The c_user cookie is expired before navigating, so an earlier Facebook session is
            ' not silently reused.
            Me.DeleteFacebookCookie()

            WBrowser.Navigate(New Uri(FBAuthLink))

        End If

    End Sub
#Region "Navigate"
    Private Sub WBrowser_OnNavigated(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        Try
            countNavigate = countNavigate + 1
            If countNavigate > 20 Then
                WBrowser.Dispose()
                Me.Close()
            End If

            If e.Uri.ToString().StartsWith(FBSuccessLink) Then
                ' The error is the first query parameter with "?error=" stripped, so
                ' "?error=access_denied&x=1" gives "access_denied"; an empty query gives "".
                fberror = e.Uri.Query.Split("&")(0).Replace("?error=", "")
                If fberror <> "" Then
                    Me.Hide()
                End If
                ' The token is the first fragment part with its prefix removed, so
                ' "#access_token=abc&expires_in=3600" gives "abc".
                AccessToken = e.Uri.Fragment.Split("&")(0).Replace("#access_token=", "")
                FBClient = New FacebookClient(AccessToken)
                FB_Result = FBClient.Get("/me")

                flgFBResponseOK = True

                ' The window is only hidden, not closed, so the later redirect to the blank page
                ' still reaches this handler.
                Globals.DeltaEvents.RaiseWaitEvent()
                Me.Hide()


            ElseIf e.Uri.ToString().StartsWith(FBBlankLink) Then

                ' The event is raised only if the profile was fetched at the success page, passing
                ' the "email" value or an empty string. Either way the browser is disposed and the
                ' window closed.
                If flgFBResponseOK Then
                    If FB_Result.ContainsKey("email") Then
                        Globals.LoginType = LoginTypesEnum.FB
                        Globals.DeltaEvents.RaiseSocialNetLoginSucceedEvent(CType(FB_Result("email"), String))
                        flgFBResponseOK = False
                    Else
                        Globals.DeltaEvents.RaiseSocialNetLoginSucceedEvent("")
                        flgFBResponseOK = False
                    End If
                End If
                WBrowser.Dispose()
                Me.Close()
            ElseIf e.Uri.ToString().StartsWith(GoogleSuccessLink) Then
                ' Only a flag is set here; the page content is read in WBrowser_LoadCompleted once
                ' the document has finished loading.
                Globals.DeltaEvents.RaiseWaitEvent()

                flgGoogleResponseOK = True
            ElseIf e.Uri.ToString().StartsWith(GoogleLogoutResLink) Then

                WBrowser.Dispose()
                Me.Close()
            End If
        Catch ex As Exception
            WriteToErrorLog("WBrowser_OnNavigated error: " & ex.Message)
        End Try
    End Sub
    Private Sub WBrowser_Unload(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub WBrowser_LoadCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles WBrowser.LoadCompleted
        Try
            ' Parser runs only after the Google success page has set the flag, so other pages'
            ' loads are ignored.
            If flgGoogleResponseOK Then
                Dim doc As IHTMLDocument = CType(WBrowser.Document, IHTMLDocument)
                Dim res As String = CObj(doc).documentElement.InnerHtml
                Parser(res)
            End If
        Catch ex As Exception
            WriteToErrorLog("WBrowser_LoadCompleted error: " & ex.Message)
        End Try
    End Sub
    Private Sub Parser(ByVal webResult As String)
        Try
            ' Only the uppercase HEAD and BODY tags are stripped, leaving the JSON text for the
            ' serializer.
            webResult = webResult.Replace("</HEAD>", "")
            webResult = webResult.Replace("<HEAD>", "")
            webResult = webResult.Replace("</BODY>", "")
            webResult = webResult.Replace("<BODY>", "")

            Dim ser As New JavaScriptSerializer()
            Dim email As String = ""
            Dim FB As Dictionary(Of String, Object) = DirectCast(ser.Deserialize(Of System.Object)(webResult), Dictionary(Of String, Object))
            If FB.ContainsKey("emails") Then
                ' The email is the "value" of the first entry in the "emails" array, so
                ' {"emails":[{"value":"x"}]} gives "x".
                email = CStr(CType(FB("emails"), System.Object)(0)("value"))
                Globals.LoginType = LoginTypesEnum.Google
                Globals.DeltaEvents.RaiseSocialNetLoginSucceedEvent(email)
            Else
                Globals.DeltaEvents.RaiseSocialNetLoginSucceedEvent("")
            End If

            ' The browser navigates to the logout address so the Google session is not kept.
            ' Clearing the flag stops that page's load from running Parser again.
            WBrowser.Navigate(New Uri(GoogleLogoutLink))

            flgGoogleResponseOK = False
            Me.Close()
        Catch ex As Exception
            ' On any parse failure the flag is cleared, the error logged and the window closed
            ' without raising the success event.
            flgGoogleResponseOK = False
            WriteToErrorLog("WBrowser_Parser google: " & ex.Message)
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The window closes when message &amp;H10 arrives. The function returns Nothing and leaves
    ''' handled unchanged.
    ''' </summary>
    Private Function WBrowser_MessageHook(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr

        Select Case msg

            Case &H10
                Me.Close()
        End Select

        Return Nothing
    End Function
#End Region
    Private Sub DeleteFacebookCookie()

        Try

            Dim cookie As String

            ' The Set-Cookie string gives c_user an empty value and an expiry one day in the past
            ' in RFC 1123 form, for every path on the facebook.com domain.
            cookie = String.Format("c_user=; expires={0:R}; path=/; domain=.facebook.com", DateTime.UtcNow.AddDays(-1).ToString("R"))

            Application.SetCookie(New Uri("https://www.facebook.com"), cookie)
        Catch ex As Exception
            WriteToErrorLog("DeleteFacebookCookie: " & ex.Message)

        End Try
    End Sub

    Private Sub WBrowser_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles WBrowser.Navigating

    End Sub
End Class
#End Region
