' A settings window that exposes the global user settings, company, platform and login data as
' bindable properties, applies a skin when the skin combo changes, and clears stored settings
' files and the chart cache. The constructor picks an owner and preselects the saved skin before
' the skin handler is attached here, so that preselection does not pass through
' combo_Skins_ValueChanged. The checkbox-style flags feed the bulk clear in
' btnDeleteCache_Click_1, which resets them afterwards. The per-category buttons go through Reset
' instead. Both paths pick files by substring of the full path and raise layout-reset events
' before deleting.
Imports System.IO
Imports System.Collections.ObjectModel
Imports TorbeRix.NET.DeltaUserSettings
Imports System.Security
Imports System.Runtime.CompilerServices

Partial Public Class frmSettings : Inherits TorbeRix.NET.Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        ' Any open window named "MainWindow" becomes the owner. If several match, the last one
        ' wins. If none match, Owner stays unset.
        For Each win As Window In Application.Current.Windows
            If win.Name = "MainWindow" Then Me.Owner = win
        Next

        ' With no saved skin name the combo keeps whatever item it starts with.
        If Not String.IsNullOrEmpty(Globals.UserSettings.SkinName) Then
            For Each skin As DeltaSkin In combo_Skins.ItemsProvider.Items
                If skin.Name = Globals.UserSettings.SkinName Then
                    combo_Skins.SelectedItem = skin
                End If
            Next
        End If
        AddHandler combo_Skins.ValueChanged, AddressOf combo_Skins_ValueChanged

        ' Read once at construction. Later changes to IsInDS are not reflected until a new window
        ' is created.
        ShowHiddenFields = Globals.oClnPrms.IsInDS
    End Sub

    Public ReadOnly Property SkinsCollection As ObservableCollection(Of DeltaSkin)
        Get
            Return SkinManager.SkinsCollection
        End Get
    End Property

    ''' <summary>
    ''' Each setter raises OnPropertyChanged with a literal name. The literal must match the
    ''' property name exactly, or bound controls will not refresh.
    ''' </summary>
    Public Property showMessageOnExit As Boolean
        Set(value As Boolean)
            _showMessageOnExit = value
            OnPropertyChanged("showMessageOnExit")
        End Set
        Get
            Return _showMessageOnExit
        End Get
    End Property
    Dim _showMessageOnExit As Boolean

    Public Property ShowHiddenFields As Boolean
        Set(value As Boolean)
            _showHiddenFields = value
            OnPropertyChanged("ShowHiddenFields")
        End Set
        Get
            Return _showHiddenFields
        End Get
    End Property
    Dim _showHiddenFields As Boolean


    Private Sub combo_QuotesView_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim settings = GeneralSettings
    End Sub

    Public ReadOnly Property GeneralSettings As DeltaUserSettings.clsUserSettings
        Get
            Return Globals.UserSettings
        End Get
    End Property

    Public ReadOnly Property CompanyInformation As CompanyInfo
        Get
            Return Globals.Company
        End Get
    End Property

    Public ReadOnly Property PlatformType As String
        Get
            Return Globals.oClnPrms.accType.ToString
        End Get
    End Property

    Public ReadOnly Property LoginData As clsLoginData
        Get
            Return Globals.oLoginData
        End Get
    End Property

    ''' <summary>
    ''' WindowsSizePosSettings, ClearGeneralSettings, DockingSettings and DatagridSettings each
    ''' select a file category for btnDeleteCache_Click_1. That method sets them all back to False
    ''' when it finishes.
    ''' </summary>
    Public Property WindowsSizePosSettings As Boolean
        Set(value As Boolean)
            _windowsSizePosSettings = value
            OnPropertyChanged("WindowsSizePosSettings")
        End Set
        Get
            Return _windowsSizePosSettings
        End Get
    End Property
    Dim _windowsSizePosSettings As Boolean

    Public Property ClearGeneralSettings As Boolean
        Set(value As Boolean)
            _clearGeneralSettings = value
            OnPropertyChanged("ClearGeneralSettings")
        End Set
        Get
            Return _clearGeneralSettings
        End Get
    End Property
    Dim _clearGeneralSettings As Boolean

    Public Property DockingSettings As Boolean
        Set(value As Boolean)
            _dockingSettings = value
            OnPropertyChanged("DockingSettings")
        End Set
        Get
            Return _dockingSettings
        End Get
    End Property
    Dim _dockingSettings As Boolean

    Public Property DatagridSettings As Boolean
        Set(value As Boolean)
            _datagridSettings = value
            OnPropertyChanged("DatagridSettings")
        End Set
        Get
            Return _datagridSettings
        End Get
    End Property
    Dim _datagridSettings As Boolean

    Public Property ChartCache As Boolean
        Set(value As Boolean)
            _chartCache = value
            OnPropertyChanged("ChartCache")
        End Set
        Get
            Return _chartCache
        End Get
    End Property
    Dim _chartCache As Boolean

    Private Sub btnDeleteCache_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim frmOnExit As New frmDeleteCache
        frmOnExit.Owner = Me
        frmOnExit.ShowDialog()
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Writes only when the selection differs. When nothing is selected, SelectedIndex is -1
        ' and that value is stored.
        If LoginData.intServer <> xamComboServerCommunication.SelectedIndex Then
            LoginData.intServer = xamComboServerCommunication.SelectedIndex
        End If
        Me.Close()
    End Sub

    Private Sub btnDeleteCache_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim hasEx As Boolean
        ' The default grid and docking layouts are requested through events before their saved
        ' files are deleted. The UI is reset even if a later deletion fails.
        If DatagridSettings Then Globals.DeltaEvents.RaiseLoadDefaultGridsLayout()
        If DockingSettings Then Globals.DeltaEvents.RaiseLoadDockingLayout("")
        If Directory.Exists(Globals.UserSettingsPath) Then
            ' Each file falls into the first branch whose substring it contains, checked against
            ' the whole path. For example, "GridWindow.xml" is treated as a grid file and is
            ' deleted only when DatagridSettings is set, whatever WindowsSizePosSettings says.
            For Each settingsFile As String In Directory.GetFiles(Globals.UserSettingsPath)
                Try
                    If settingsFile.Contains("Grid") Then
                        If DatagridSettings Then File.Delete(settingsFile)
                    ElseIf settingsFile.Contains("Window") Then
                        If WindowsSizePosSettings Then File.Delete(settingsFile)
                    ElseIf settingsFile.Contains("DockingLayout.xml") Then
                        If DockingSettings Then File.Delete(settingsFile)
                    ElseIf settingsFile.Contains("userSettings.xml") Then
                        If ClearGeneralSettings Then File.Delete(settingsFile)
                    End If
                Catch ex As Exception
                    Util1.WriteToErrorLog("Clear settings error : " & ex.Message)
                    hasEx = True
                End Try
            Next
            Try
                If Directory.Exists(Globals.UserSettingsPath & "\chart\cache") Then
                    ' Only files with a .chd extension are removed, compared case-insensitively.
                    ' For example, "a.CHD" is deleted but "a.chdx" is not. A failed delete here is
                    ' only logged. hasEx is set only if listing the folder itself throws.
                    For Each filepath As String In Directory.GetFiles(Globals.UserSettingsPath & "\chart\cache")
                        Dim fi As New FileInfo(filepath)
                        If String.Compare(fi.Extension, ".chd", True) = 0 Then
                            Try
                                File.Delete(filepath)
                            Catch ex As Exception
                                Util1.WriteToErrorLog("Erorr deleting file: " & ex.Message)
                            End Try
                        End If
                    Next
                End If
            Catch ex As Exception
                hasEx = True
            End Try
        End If
        ' The success dialog also appears when no category was ticked or the settings folder does
        ' not exist.
        If hasEx Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.UnexpectedError, "Error", DeltaDialogTypeEnum.Message_Error, False, "frmSettings", MessageTypeEnum.Info)
        Else
            DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.CacheDeletedSuccessfully, "", DeltaDialogTypeEnum.Message_Ok, False, "frmSettings", MessageTypeEnum.Info)
        End If
        ' All flags are cleared and the expander collapses, so the next clear starts with nothing
        ' selected.
        ClearGeneralSettings = False
        ChartCache = False
        WindowsSizePosSettings = False
        DockingSettings = False
        DatagridSettings = False
        cacheExpander.IsExpanded = False
    End Sub

    ''' <summary>
    ''' Returns True when every attempted step succeeded, including the case where the settings
    ''' folder is missing. On any flagged error it shows the error dialog and returns False. A
    ''' caller can combine categories in one call.
    ''' </summary>
    Private Function Reset(Optional windows As Boolean = False, Optional grids As Boolean = False, Optional docking As Boolean = False, Optional charts As Boolean = False) As Boolean

        Dim hasEx As Boolean
        If grids Then Globals.DeltaEvents.RaiseLoadDefaultGridsLayout()
        If docking Then Globals.DeltaEvents.RaiseLoadDockingLayout("")
        If Directory.Exists(Globals.UserSettingsPath) Then

            If grids Or windows Or docking Then
                ' A file is deleted if it matches any requested category. For example,
                ' Reset(windows:=True) removes only paths containing "Window", while
                ' Reset(grids:=True, docking:=True) removes paths containing "Grid" or
                ' "DockingLayout.xml".
                For Each settingsFile As String In Directory.GetFiles(Globals.UserSettingsPath).Where(Function(f) (grids AndAlso f.Contains("Grid")) Or (windows AndAlso f.Contains("Window")) Or (docking AndAlso f.Contains("DockingLayout.xml")))
                    Try
                        File.Delete(settingsFile)
                    Catch ex As Exception
                        Util1.WriteToErrorLog("Clear settings error (grids) : " & ex.Message)
                        hasEx = True
                    End Try
                Next
            End If

            ' Same rule as the bulk clear: only .chd files are removed, and per-file delete
            ' failures are logged without making the call fail.
            If charts Then
                Try
                    If Directory.Exists(Globals.UserSettingsPath & "\chart\cache") Then
                        For Each filepath As String In Directory.GetFiles(Globals.UserSettingsPath & "\chart\cache")
                            Dim fi As New FileInfo(filepath)
                            If String.Compare(fi.Extension, ".chd", True) = 0 Then
                                Try
                                    File.Delete(filepath)
                                Catch ex As Exception
                                    Util1.WriteToErrorLog("Erorr deleting file: " & ex.Message)
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    hasEx = True
                End Try
            End If
        End If
        If hasEx Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.Resources.UnexpectedError, "Error", DeltaDialogTypeEnum.Message_Error, False, "frmSettings", MessageTypeEnum.Info)
        Else
            Return True
        End If
        Return False
    End Function

    Private Sub ButtonSizeAndPos_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The button is disabled only after a successful reset, so it stays available for a retry
        ' after an error.
        If Reset(windows:=True) Then ButtonSizeAndPos.IsEnabled = False
    End Sub

    Private Sub ButtonDockLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Reset(docking:=True) Then ButtonDockLayout.IsEnabled = False
    End Sub

    Private Sub ButtonGridsLayout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Reset(grids:=True) Then ButtonGridsLayout.IsEnabled = False
    End Sub

    Private Sub ButtonChartCache_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Reset(charts:=True) Then ButtonChartCache.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Applies the chosen skin by name, passing True as ApplySkin's second argument. An empty name
    ''' leaves the current skin untouched.
    ''' </summary>
    Private Sub combo_Skins_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Dim skinName = DirectCast(combo_Skins.SelectedItem, DeltaSkin).Name
        If Not String.IsNullOrEmpty(skinName) Then
            SkinManager.ApplySkin(skinName, True)
        End If
    End Sub

    Private Sub checkWatchWinBindedSize_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The event carries no state. Listeners read the current value themselves.
        Globals.DeltaEvents.RaiseWatchWinBindedStateChanged()
    End Sub

    Private Sub btnMarketMoveSettings_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Keeps a single market-move settings window. If one is already open, nothing is done, and
        ' that window is neither shown again nor focused.
        Dim window = DeltaFormsManager.GetOpenWindow(GetType(frmMarketMoveSettings))
        If window Is Nothing Then
            Dim newForm As New frmMarketMoveSettings()
            newForm.Show()
        End If
    End Sub

End Class
