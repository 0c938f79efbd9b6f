' Holds a window's show state and its minimized, maximized and normal positions, in declared field
' order for Win32 window-placement calls.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Namespace WindowPlacementNamespace
    <StructLayout(LayoutKind.Sequential), Serializable()> Public Structure WINDOWPLACEMENT
        Public length As Integer
        Public flags As Integer
        Public showCmd As Integer
        Public minPosition As POINT
        Public maxPosition As POINT
        Public normalPosition As RECT
    End Structure
End Namespace
