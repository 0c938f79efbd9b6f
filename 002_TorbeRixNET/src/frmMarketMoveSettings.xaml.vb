' Settings dialog owned by the window named "SettingsWindow". It exposes the shared
' UserSettings.MarketMoveSettings object directly, so edits go straight to that object.
Imports System.Windows
Public Class frmMarketMoveSettings
    Inherits Controls.MyWindowClass
    
    Public Sub New()
        InitializeComponent()
        For Each w As Window In Application.Current.Windows
            If w.Name = "SettingsWindow" Then
                Me.Owner = w
            End If
        Next
    End Sub

    Public ReadOnly Property MarketMoveSettings As TorbeRix.NET.DeltaUserSettings.clsMarketMoveSettings
        Get
            Return UserSettings.MarketMoveSettings
        End Get
    End Property

End Class
