' Relays chart window events into menu state and chart freezing, and re-raises window closure as
' ChartClosed.
#Region "Imports"


Imports System.Windows
Imports System.Windows.Controls
Imports System.windows.shapes
Imports System.Windows.Interop

Imports TorbeRix.NET.Controls
Imports Infragistics.Windows.Editors
Imports System.Windows.Forms.Integration
Imports System.Windows.Media.Effects
#End Region

Partial Public Class ChartWindow
    Inherits System.Windows.Controls.UserControl

#Region "Events"

    Public Delegate Sub PositionChangedEventHandler(position As System.Windows.Point)

#End Region

    ''' <summary>
    ''' Requests a designer rebind, then syncs the menu checks: the X grid follows the skin's minor
    ''' tick visibility, while the Y grid and left scale come from odf.
    ''' </summary>
    Private Sub OnChartLoaded()
        odf.Designer.NeedRebind()
        MenuItemsState.CorectGridX(Globals.UserSettings.ChartSkin.AxisX.MinorTick.Visible)
        MenuItemsState.CorectGridY(odf.GridYVisible())
        MenuItemsState.CorectScaleYLeft(odf.ScaleYLeft())
    End Sub

    ''' <summary>
    ''' The chart stays frozen while a tutorial is enabled.
    ''' </summary>
    Private Sub OnTutorialStateChanged(sender As Tutorial, isEnabled As Boolean)
        If isEnabled Then
            FreezeChart()
        Else
            UnFreezeChart()
        End If
    End Sub

    Private Sub OnInfoPanelStateChanged(b As Boolean)
        ' Only hiding the panel clears the menu flag; the null check allows calls before
        ' MenuItemsState is set.
        If b = False Then

            If MenuItemsState IsNot Nothing Then
                MenuItemsState.InfoPanel = False
            End If

        End If
    End Sub

    Private Sub OnChartWindowClosed()
        RaiseEvent ChartClosed(Me, New EventArgs)
    End Sub

End Class
