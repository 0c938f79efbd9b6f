' Dialog that lets the user choose which kinds of stored settings and cached chart data to reset,
' then deletes the matching files under UserSettingsPath. The five Boolean properties raise
' PropertyChanged so the window's controls can bind to them. Button_Click reads them, raises
' reload events for the grid and docking layouts, deletes files whose path contains a category
' keyword, and removes the chart folder. Failures are collected into one flag so that a single
' error dialog is shown, and the window closes only when every step succeeded.
Imports System.IO

Public Class frmDeleteCache
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Backing fields for the category flags. They all start False, so nothing is deleted unless
    ''' the user sets a flag.
    ''' </summary>
    Private _windowsSizePosSettings As Boolean
    Private _dockingSettings As Boolean
    Private _generalSettings As Boolean
    Private _datagridSettings As Boolean
    Private _chartCache As Boolean

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property WindowsSizePosSettings() As Boolean
        Get
            Return _windowsSizePosSettings
        End Get
        Set(value As Boolean)
            _windowsSizePosSettings = value
            OnPropertyChanged("WindowsSizePosSettings")
        End Set
    End Property

    Public Property DockingSettings() As Boolean
        Get
            Return _dockingSettings
        End Get
        Set(value As Boolean)
            _dockingSettings = value
            OnPropertyChanged("DockingSettings")
        End Set
    End Property

    Public Property GeneralSettings() As Boolean
        Get
            Return _generalSettings
        End Get
        Set(value As Boolean)
            _generalSettings = value
            OnPropertyChanged("GeneralSettings")
        End Set
    End Property

    Public Property DatagridSettings() As Boolean
        Get
            Return _datagridSettings
        End Get
        Set(value As Boolean)
            _datagridSettings = value
            OnPropertyChanged("DatagridSettings")
        End Set
    End Property

    Public Property ChartCache() As Boolean
        Get
            Return _chartCache
        End Get
        Set(value As Boolean)
            _chartCache = value
            OnPropertyChanged("ChartCache")
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Escape closes the window without deleting anything.
        AddHandler Me.KeyDown, Sub(sender As Object, e As System.Windows.Input.KeyEventArgs)
                                   If e.Key = System.Windows.Input.Key.Escape Then
                                       Close()
                                   End If
                               End Sub

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub OnPropertyChanged(ByVal name As String)

        ' Exceptions thrown by PropertyChanged handlers are swallowed, so a failing listener
        ' cannot break a property setter.
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim errorsOccured As Boolean
        ' The layout reload events are raised before the files are deleted. The docking reload is
        ' given an empty string.
        If DatagridSettings Then DeltaEvents.RaiseLoadDefaultGridsLayout()

        If DockingSettings Then DeltaEvents.RaiseLoadDockingLayout("")


        If Directory.Exists(UserSettingsPath) Then
            Dim Files() As String = Directory.GetFiles(UserSettingsPath)

            For Each File As String In Files
                Try
                    ' Files are matched by substring of the full path, and the first matching
                    ' branch wins. A file named "GridWindow.xml" counts as a grid file and is
                    ' deleted only when DatagridSettings is set. Files that match no keyword are
                    ' kept.
                    If File.Contains("Grid") Then
                        If DatagridSettings Then
                            System.IO.File.Delete(File)
                        End If
                    ElseIf File.Contains("Window") Then
                        If WindowsSizePosSettings Then
                            System.IO.File.Delete(File)
                        End If
                    ElseIf File.Contains("DockingLayout" & ".xml") Then
                        If DockingSettings Then
                            System.IO.File.Delete(File)
                        End If
                    ElseIf File.Contains("userSettings" & ".xml") Then
                        If GeneralSettings Then
                            System.IO.File.Delete(File)
                        End If
                    End If
                Catch ex As Exception
                    WriteToErrorLog("Clear settings error : " & ex.Message)
                    errorsOccured = True
                End Try
            Next


            Try
                If ChartCache Then
                    ' The chart cache is a subfolder that is deleted recursively with its
                    ' contents. It is only reached when the settings folder itself exists.
                    If Directory.Exists(UserSettingsPath & "\chart") Then
                        Directory.Delete(UserSettingsPath & "\chart", True)
                    End If
                End If
            Catch ex As Exception
                errorsOccured = True
            End Try
        End If

        ' On success a confirmation is shown and the window closes. On any error the window stays
        ' open so the user can retry.
        If errorsOccured Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.UnexpectedError, "Error", , , , MessageTypeEnum.Info)
        Else
            DeltaFormsManager.ShowDialogWindow(My.Resources.CacheDeletedSuccessfully, "", DeltaDialogTypeEnum.MessageWindow, , , MessageTypeEnum.Info)
            Close()
        End If
    End Sub
End Class
