Imports System.Windows
Imports System.IO
Imports System.Net
Imports Infragistics.Windows.Controls

Partial Public Class frmChangePassword
#Region "Str"
    Private flgAutoFuturesRollover As Boolean
    Private _oldPassword As String
    Private _newPassword As String
    Private _newPassword1 As String
    ''' <summary>
    ''' Result handed back by ShowDialog_Extended. It stays NotChanged unless a click on
    ''' btnChangePsw sets it, and each later click overwrites it, so only the last attempt counts.
    ''' </summary>
    Private retVal As ChangePasswordDialogResult = ChangePasswordDialogResult.NotChanged
#End Region

#Region "prop"

    Public Property oldPassword As String
        Get
            Return _oldPassword
        End Get
        Set(ByVal value As String)
            _oldPassword = value
            ' Each password setter also raises a change for isValid, so anything bound to isValid
            ' re-reads it whenever any of the three fields changes.
            OnPropertyChanged("oldPassword")
            OnPropertyChanged("isValid")
        End Set
    End Property

    Public Property newPassword As String
        Get
            Return _newPassword
        End Get
        Set(ByVal value As String)
            _newPassword = value
            OnPropertyChanged("newPassword")
            OnPropertyChanged("isValid")
        End Set
    End Property

    Public Property newPassword1 As String
        Get
            Return _newPassword1
        End Get
        Set(ByVal value As String)
            _newPassword1 = value
            OnPropertyChanged("newPassword1")
            OnPropertyChanged("isValid")
        End Set
    End Property

    Public ReadOnly Property isValid As Boolean
        Get
            isValid = False
            Dim OldPass As String = myDeCript(oClnPrms.strEncryptPsw)

            If newPassword1 <> "" And newPassword <> "" Then
                If newPassword1 = newPassword And oldPassword = OldPass Then
                    isValid = True
                End If
            End If

        End Get
    End Property

    Public ReadOnly Property isOldPassValid As Boolean
        Get
            isOldPassValid = False
            Dim OldPass As String = myDeCript(oClnPrms.strEncryptPsw)

            If oldPassword = OldPass Then
                isOldPassValid = True
            End If

        End Get
    End Property

    Public ReadOnly Property isNewPassValid As Boolean
        Get
            isNewPassValid = False
            Dim OldPass As String = myDeCript(oClnPrms.strEncryptPsw)
            If newPassword1 <> "" And newPassword <> "" Then
                If newPassword1 = newPassword Then
                    isNewPassValid = True
                End If
            End If
        End Get
    End Property

#End Region

#Region "Subs"
    Public Sub New()
        Try
            InitializeComponent()

            ' Makes the window named "MainWindow" the owner if one is open; otherwise Owner stays
            ' unset.
            For Each window As Windows.Window In System.Windows.Application.Current.Windows

                If (window.Name = "MainWindow") Then
                    Me.Owner = window
                End If
            Next

            ' For any login type other than DT, the old-password box is hidden and oldPassword is
            ' prefilled from the stored value, so the old-password part of isValid already holds.
            If Globals.LoginType <> LoginTypesEnum.DT Then
                Me.txtPassword.Visibility = Visibility.Collapsed
                Me.oldPassword = myDeCript(Globals.oClnPrms.strEncryptPsw)
            End If

            ' Pressing Escape anywhere in the window closes it through iw.
            AddHandler KeyDown, AddressOf iw

        Catch ex As Exception
            WriteToErrorLog("frmChangePassword error creating window: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The three PasswordChanged handlers copy each box into its property, because
    ''' PasswordBox.Password is not bound directly.
    ''' </summary>
    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)

        oldPassword = txtPassword.Password

    End Sub

    Private Sub txtNewPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)

        newPassword = txtNewPassword.Password


    End Sub

    Private Sub txtNewPassword1_PasswordChanged(sender As Object, e As RoutedEventArgs)

        newPassword1 = txtNewPassword1.Password

    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Close()
    End Sub

    Private Sub btnChangePsw_Click(sender As Object, e As RoutedEventArgs) Handles btnChangePsw.Click

        Dim strUrl As String = "", RTEmessage As String = "", message As String = ""
        strUrl = ""

        Try
            ' Both passwords are sent as myCript output in the query string, together with the
            ' current locale ID. The request reuses the shared CookieContainer.
            strUrl = strURLServer & URL_ChangePsw & "?oP=" & myCript(oldPassword) & "&nP=" & myCript(newPassword) & "&LCID=" & CurrentLangLocaleID

            Dim rq As HttpWebRequest = WebRequest.Create(strUrl)
            rq.CookieContainer = CookieContainer
            Dim textResp As String
            Using resp As HttpWebResponse = rq.GetResponse()
                Using reader As StreamReader = New StreamReader(resp.GetResponseStream)
                    textResp = reader.ReadToEnd()
                End Using
            End Using

            ' A reply counts as well-formed only if it starts with the 12-character "*CHPSW(end)*"
            ' and ends with the 6-character "*endp*". A reply shorter than 12 characters makes
            ' Substring throw, and the Catch block reports that as Err.
            RTEmessage = textResp.Substring(0, 12)
            message = Right(textResp, 6)

            ' The exact reply "*CHPSW(end)**ERR:L**endp*" is also treated as a failure, even
            ' though its framing is valid.
            If RTEmessage <> "*CHPSW(end)*" Or message <> "*endp*" Or textResp = "*CHPSW(end)**ERR:L**endp*" Then
                DeltaFormsManager.ShowDialogWindow(My.Resources.PasswordNotChanged, My.Resources.ChangePassword, 0, False, Me.Name, MessageTypeEnum.Warning)
                retVal = ChangePasswordDialogResult.Err
                Exit Sub
            End If

            ' Removes the 12-character prefix and the 6-character suffix. For example,
            ' "*CHPSW(end)**NOERROR**endp*" is 27 characters long, and Mid from position 13 for
            ' 27-18=9 characters leaves "*NOERROR*".
            textResp = Mid(textResp, 13, textResp.Length - 18)

            If textResp = "*NOERROR*" Then
                ' Stores the new password in its myCript form, so later checks in this window
                ' compare against the new password.
                oClnPrms.strEncryptPsw = myCript(newPassword)
                DeltaFormsManager.ShowDialogWindow(My.Resources.PasswordSuccessfullyChanged, My.Resources.ChangePassword, 0, False, Me.Name, MessageTypeEnum.Info)
                retVal = ChangePasswordDialogResult.Changed
                Me.Close()
            Else
                ' "*ERRORVA*" does not match this test, because its first 7 characters are
                ' "*ERRORV". A body shorter than 7 characters throws here and ends in the Catch
                ' block. A body that matches neither branch leaves retVal unchanged and the window
                ' open.
                If textResp.Substring(0, 7) = "*ERROR*" Then
                    retVal = ChangePasswordDialogResult.Err
                    DeltaFormsManager.ShowDialogWindow(My.Resources.PasswordNotChanged, My.Resources.ChangePassword, 0, False, Me.Name, MessageTypeEnum.Warning)
                    WriteToErrorLog("*** frmChangePassword: Unexpected error " & textResp & ".")
                End If

                If textResp.StartsWith("*ERRORVA*", StringComparison.Ordinal) Then
                    retVal = ChangePasswordDialogResult.Err
                    DeltaFormsManager.ShowDialogWindow(String.Format(My.Resources.WrongNoPermitionToTrade, Company.DisplayName), My.Resources.ChangePassword, 0, False, Me.Name, MessageTypeEnum.Warning)
                    WriteToErrorLog("*** frmChangePassword: Unexpected error " & textResp & ".")
                End If
            End If

        Catch ex As Exception
            retVal = ChangePasswordDialogResult.Err
            WriteToErrorLog("*** frmChangePassword: Unexpected error " & ex.Message & ".")
            DeltaFormsManager.ShowDialogWindow(My.Resources.PasswordNotChanged, My.Resources.ChangePassword, 0, False, Me.Name, MessageTypeEnum.Warning)
        End Try

    End Sub

    Public Function ShowDialog_Extended(Optional ByVal showSystemPassWarning As Boolean = False) As ChangePasswordDialogResult

        ' The warning must be made visible before the blocking ShowDialog call. The function
        ' returns retVal once the window closes.
        If showSystemPassWarning Then
            txtSystemPasswordWarning.Visibility = Windows.Visibility.Visible
        End If

        Me.ShowDialog()
        Return retVal

    End Function

    'Esc to close window
    Private Sub iw(ByVal s As Object, ByVal e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then Me.Close()
    End Sub
#End Region

End Class
