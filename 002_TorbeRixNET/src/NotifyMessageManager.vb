''' <summary>
''' Shows each enqueued message in a NotifyMessageWindow at the right edge of the screen, stacked
''' from the top or bottom. Messages that don't fit on the screen wait until a window closes.
''' </summary>
Public Class NotifyMessageManager
    Private ReadOnly screenWidth As Double
    Private ReadOnly screenHeight As Double
    Private ReadOnly width As Integer
    Private ReadOnly height As Integer
    Private ReadOnly alignment As AlignmentY
    Private ReadOnly type As NotifyMessageType
    Private ReadOnly lifetimeMs As Integer

    Private ReadOnly waiting As New Queue(Of Object)
    ''' <summary>
    ''' One entry per window place; index 0 is the place at the aligned edge, and Nothing marks a
    ''' free place.
    ''' </summary>
    Private ReadOnly slots() As NotifyMessageWindow

    Public Sub New(ByVal screenWidth As Double, ByVal screenHeight As Double, ByVal width As Integer, ByVal height As Integer,
                   ByVal alignment As AlignmentY, ByVal type As NotifyMessageType, ByVal lifetimeMs As Integer)
        Me.screenWidth = screenWidth
        Me.screenHeight = screenHeight
        Me.width = width
        Me.height = height
        Me.alignment = alignment
        Me.type = type
        Me.lifetimeMs = lifetimeMs
        ' The slot count is how many whole windows fit in the screen height, at least 1: a 1080
        ' screen with 100-high windows gives 10 slots, 0 to 9.
        slots = New NotifyMessageWindow(Math.Max(1, CInt(Math.Floor(screenHeight / height))) - 1) {}
    End Sub

    Public Sub EnqueueMessage(ByVal message As Object)
        If Application.Current Is Nothing Then Exit Sub
        ' The queue and slots are used only on the UI dispatcher's thread, so messages can be
        ' enqueued from any thread; with no running Application the message is dropped.
        Application.Current.Dispatcher.BeginInvoke(New Action(
            Sub()
                waiting.Enqueue(message)
                ShowWaiting()
            End Sub))
    End Sub

    Private Sub ShowWaiting()
        While waiting.Count > 0
            ' The lowest free slot is filled first; when none is free, the rest stay queued until
            ' a window's Closed handler frees one.
            Dim slot As Integer = Array.IndexOf(slots, Nothing)
            If slot < 0 Then Exit Sub

            Dim win As New NotifyMessageWindow(type)
            win.Width = width
            win.Height = height
            win.Left = screenWidth - width
            If alignment = AlignmentY.Bottom Then
                ' With bottom alignment, slot k sits k+1 heights above the screen bottom: a 1080
                ' screen, 100-high windows and slot 2 give Top 780.
                win.Top = screenHeight - (slot + 1) * height
            Else
                win.Top = slot * height
            End If
            win.Topmost = True
            ' The window shows without taking focus from the window in use.
            win.ShowActivated = False
            win.DataContext = New NotifyMessageViewModel(waiting.Dequeue(), lifetimeMs)
            slots(slot) = win
            ' The handler keeps this iteration's slot, frees it on close and pulls the next
            ' waiting message into it.
            AddHandler win.Closed, Sub()
                                       slots(slot) = Nothing
                                       ShowWaiting()
                                   End Sub
            win.Show()
        End While
    End Sub
End Class
