' Stretches a window over the desktop work area and later restores it, with one shared set of
' saved bounds for every window. Maximize records the bounds only when not already maximized, so
' repeated calls keep the first saved ones; Normalize writes them back and clears the flag.
Imports System.Windows
Imports TorbeRix.NET.Classes
Imports TorbeRix.NET.Interfaces

Public Class Screen
    Private Shared prevWidth As Double
    Private Shared prevHeight As Double
    Private Shared prevTop As Double
    Private Shared prevLeft As Double
    Private Shared _maximized As Boolean

    Public Shared ReadOnly Property Width As Double
        Get
            Return SystemParameters.WorkArea.Width
        End Get
    End Property
    Public Shared ReadOnly Property Height As Double
        Get
            Return SystemParameters.WorkArea.Height
        End Get
    End Property


    Public Shared Sub Maximize(ByRef win As Window)
        If Not Maximized Then
            prevHeight = win.Height
            prevWidth = win.Width
            prevTop = win.Top
            prevLeft = win.Left
            _maximized = True
        End If

        ' Each edge lands 3 units outside the work area: a 1920 by 1040 area at the origin gives a
        ' 1926 by 1046 window at (-3, -3).
        win.Left = SystemParameters.WorkArea.Left - 3
        win.Top = SystemParameters.WorkArea.Top - 3
        win.Width = Width + 6
        win.Height = Height + 6
        win.ResizeMode = ResizeMode.NoResize

    End Sub
    Public Shared Sub Normalize(ByRef win As Window)
        win.Top = prevTop
        win.Left = prevLeft
        win.Width = prevWidth
        win.Height = prevHeight
        win.ResizeMode = ResizeMode.CanResize
        _maximized = False
    End Sub
    Public Shared ReadOnly Property Maximized As Boolean
        Get
            Return _maximized
        End Get
    End Property

End Class
