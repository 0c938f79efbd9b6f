' Drives an in-app tutorial overlay: a templated WPF control holds the current TutorialStep and a
' TutorialModeOn flag. It wires the template's next, skip, video and end-screen buttons to that
' step's NextStep, SkipTutorial and video calls. It also keeps the separate popup window placed
' correctly as its host windows move or resize, hooking parent-window and parent-size events once
' it is loaded or reparented. A Popup subclass resizes its native window through user32 when it
' opens. A second namespace saves and restores native window placement as XML, either in a
' per-window file under the user settings path or in a string.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq
Imports TorbeRix.NET.Tutorial

Imports System.Windows.Markup
Imports TorbeRix.NET.ColorConverter
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports Infragistics.Windows.DockManager

Namespace Controls

    ''' <summary>
    ''' Interaction logic for TutorialView.xaml
    ''' </summary>
    <TemplatePart(Name:="PART_popupMessageOK", Type:=GetType(Button))> _
    <TemplatePart(Name:="PART_highlightBorder", Type:=GetType(Border))> _
    <TemplatePart(Name:="PART_popupMessageX", Type:=GetType(Button))> _
    <TemplatePart(Name:="PART_tutorialPopup", Type:=GetType(Popup))> _
    <TemplatePart(Name:="PART_skipTutorialButton2", Type:=GetType(Button))> _
    <TemplatePart(Name:="PART_nextStepButton2", Type:=GetType(Button))> _
    <TemplatePart(Name:="PART_skipTutorialButton", Type:=GetType(Button))> _
    <TemplatePart(Name:="PART_nextStepButton", Type:=GetType(Button))> _
    Public Class TutorialView
        Inherits Control
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Looked up from the template by name on the first RefreshTutorialPopup call made while
        ''' tutorial mode is on, then cached, so later refreshes reuse it and do not subscribe to
        ''' its visibility again.
        ''' </summary>
        Private tutorialPopupControl As TutorialPopup

        ''' <summary>
        ''' Points the default style key at this type, so the template, and with it the PART_
        ''' elements looked up in OnApplyTemplate, comes from the style keyed by TutorialView.
        ''' </summary>
        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(TutorialView), New FrameworkPropertyMetadata(GetType(TutorialView)))
        End Sub

#Region "Methods and Commands"

        ''' <summary>
        ''' Runs once, because the handler detaches itself on entry. It subscribes to the hosting
        ''' window's moves and its close. When that window hosts a floating dock pane, it also
        ''' follows the open MainWindow's moves. Escape handling is attached here as well.
        ''' </summary>
        Private Sub viewLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            RemoveHandler Loaded, AddressOf viewLoaded

            Dim parentWindow As Window = Nothing
            If parentWindow Is Nothing Then
                parentWindow = MyWindowClass.GetParentWindow(Me)
                If Not parentWindow Is Nothing Then
                    AddHandler parentWindow.LocationChanged, AddressOf ParentWindowLocationChanged
                    AddHandler parentWindow.Closed, AddressOf ParentWindowClosed

                    ' A floating dock pane lives in its own window, separate from the main window,
                    ' so the main window's moves are followed separately to refresh the popup too.
                    If TypeOf parentWindow.Content Is PaneToolWindow Then
                        Dim t_parentWindow As MainWindow = DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
                        If Not t_parentWindow Is Nothing Then
                            AddHandler t_parentWindow.LocationChanged, AddressOf ParentWindowLocationChanged
                        End If
                    End If
                End If
            End If

            ' Key presses reaching this control go to Keyboard_KeyDown, where Escape skips the
            ' tutorial.
            AddHandler KeyDown, AddressOf Keyboard_KeyDown

        End Sub

        ''' <summary>
        ''' Attached by OnVisualParentChanged to the current visual parent. Any resize of that
        ''' parent asks the current step to refresh; with no step set, nothing happens.
        ''' </summary>
        Private Sub ParentSizeChanged(sender As Object, e As SizeChangedEventArgs)
            If (CurrentTutorialStep IsNot Nothing) Then
                CurrentTutorialStep.Refresh()
            End If
        End Sub

        ''' <summary>
        ''' Both the host window and, for floating panes, the main window route their moves here.
        ''' </summary>
        Private Sub ParentWindowLocationChanged(sender As Object, e As System.EventArgs)
            RefreshTutorialPopup()
        End Sub

        Private Sub ParentWindowClosed(sender As Object, e As System.EventArgs)
            'skip tutorial if no DontSkipOnParentClose
            If CurrentTutorialStep IsNot Nothing AndAlso Not CurrentTutorialStep.DontSkipOnParentClose Then
                CurrentTutorialStep.SkipTutorial()
            End If
        End Sub

        Private Sub btnNextStep_Clicked(ByVal sender As Object, ByVal e As EventArgs)
            If CurrentTutorialStep IsNot Nothing Then
                CurrentTutorialStep.NextStep()
            End If
        End Sub

        ''' <summary>
        ''' Opens the tutorials window first unless one is already open, then advances the step, so
        ''' the tutorial list is on screen when the end screen moves on.
        ''' </summary>
        Private Sub nextStepButtonEndScreen_Clicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If DeltaFormsManager.GetOpenWindow(GetType(frmTutorials)) Is Nothing Then
                DeltaFormsManager.OpenTutorials()
            End If

            If CurrentTutorialStep IsNot Nothing Then
                CurrentTutorialStep.NextStep()
            End If
        End Sub

        'end tutorial
        Private Sub btnSkipTutorial_Clicked(ByVal sender As Object, ByVal e As EventArgs)
            If CurrentTutorialStep IsNot Nothing Then
                CurrentTutorialStep.SkipTutorial()
            End If
        End Sub

        'end tutorial
        Private Sub skipAllTutorialsEndScreen(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Shared by the end screen's skip-all button and the popup message's OK button. An
            ' exception while closing the tutorials window or skipping is caught and discarded; if
            ' closing throws, the skip below does not run.
            Try
                Dim t_frmTutorials As frmTutorials = DeltaFormsManager.GetOpenWindow(GetType(frmTutorials))
                If t_frmTutorials IsNot Nothing Then
                    t_frmTutorials.Close()
                End If
                'skipping current step will cause to stop tutorial mode
                If (CurrentTutorialStep IsNot Nothing) Then
                    CurrentTutorialStep.SkipTutorial()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Starts the video tutorial whose id the current step carries. With no step, the click
        ''' does nothing.
        ''' </summary>
        Private Sub videosBtn_Clicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If CurrentTutorialStep IsNot Nothing Then
                Tutorial.StartVideoTutorial(CurrentTutorialStep.VideoID)
            End If
        End Sub
#End Region

#Region "CurrentTutorialStep"

        ''' <summary>
        ''' Step shown by the overlay. Every button handler in this class acts on it and does
        ''' nothing while it is Nothing.
        ''' </summary>
        Public Shared ReadOnly CurrentTutorialStepProperty As DependencyProperty = _
            DependencyProperty.Register("CurrentTutorialStep", GetType(TutorialStep), GetType(TutorialView))

        Public Property CurrentTutorialStep() As TutorialStep
            Get
                Return Me.GetValue(CurrentTutorialStepProperty)
            End Get
            Set(ByVal value As TutorialStep)
                Me.SetValue(CurrentTutorialStepProperty, value)
                ' PropertyChanged is raised only when this CLR setter runs; bindings and styles
                ' that set the dependency property directly do not go through it.
                OnPropertyChanged("CurrentTutorialStep")
            End Set
        End Property

#End Region

#Region "TutorialModeOn"

        ''' <summary>
        ''' Defaults to False. The change callback reacts only when the value turns True.
        ''' </summary>
        Public Shared ReadOnly TutorialModeOnProperty As DependencyProperty = _
           DependencyProperty.Register("TutorialModeOn", GetType(Boolean), GetType(TutorialView), New PropertyMetadata(False, AddressOf TutorialModeOnPropertyChanged))

        Private Shared Sub TutorialModeOnPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            ' Returns early when the mode is switched off or when the control is not part of a
            ' MainWindow's template, so the window changes below apply only to the main window's
            ' overlay.
            If Not CBool(e.NewValue) OrElse Not TypeOf CType(d, TutorialView).TemplatedParent Is MainWindow Then
                Return
            End If

            Dim mainWin As MainWindow = CType(d, TutorialView).TemplatedParent
            ' Expands the main window first if the saved settings say it is collapsed. A failure
            ' is logged, and the maximize step still runs.
            If Not Globals.UserSettings.MainWindowSettings.Expanded Then
                Try
                    mainWin.Expand()
                Catch ex As Exception
                    Util1.WriteToErrorLog("TutorialView.TutorialModeOnPropertyChanged, expand MainWindow Error: " & ex.Message)
                End Try
            End If

            Try
                ' Maximizes for every display type except PopupMessage. With no current step,
                ' reading DisplayType throws; the error is logged in the catch and the window
                ' state is left unchanged.
                If (CType(d, TutorialView).CurrentTutorialStep.DisplayType <> TutorialStep.DisplayTypeEnum.PopupMessage) Then
                    mainWin.WindowState = WindowState.Maximized
                End If
            Catch ex As Exception
                Util1.WriteToErrorLog("TutorialView.TutorialModeOnPropertyChanged, maximize MainWindow Error: " & ex.Message)
            End Try
        End Sub

        Public Property TutorialModeOn() As Boolean
            Get
                Return CType(Me.GetValue(TutorialModeOnProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(TutorialModeOnProperty, value)
                OnPropertyChanged("TutorialModeOn")
            End Set
        End Property
#End Region

#Region "HideTop"

        ''' <summary>
        ''' HideTop, HideBottom, HideLeft and HideRight are plain doubles that default to 0.0 and
        ''' have no change callback. Like the other properties, they raise PropertyChanged only
        ''' through their CLR setters.
        ''' </summary>
        Public Shared ReadOnly HideTopProperty As DependencyProperty = _
            DependencyProperty.Register("HideTop", GetType(Double), GetType(TutorialView))

        Public Property HideTop() As Double
            Get
                Return Me.GetValue(HideTopProperty)
            End Get
            Set(ByVal value As Double)
                Me.SetValue(HideTopProperty, value)
                OnPropertyChanged("HideTop")
            End Set
        End Property

#End Region

#Region "HideBottom"

        Public Shared ReadOnly HideBottomProperty As DependencyProperty = _
            DependencyProperty.Register("HideBottom", GetType(Double), GetType(TutorialView))

        Public Property HideBottom() As Double
            Get
                Return Me.GetValue(HideBottomProperty)
            End Get
            Set(ByVal value As Double)
                Me.SetValue(HideBottomProperty, value)
                OnPropertyChanged("HideBottom")
            End Set
        End Property

#End Region

#Region "HideLeft"

        Public Shared ReadOnly HideLeftProperty As DependencyProperty = _
            DependencyProperty.Register("HideLeft", GetType(Double), GetType(TutorialView))

        Public Property HideLeft() As Double
            Get
                Return Me.GetValue(HideLeftProperty)
            End Get
            Set(ByVal value As Double)
                Me.SetValue(HideLeftProperty, value)
                OnPropertyChanged("HideLeft")
            End Set
        End Property

#End Region

#Region "HideRight"

        Public Shared ReadOnly HideRightProperty As DependencyProperty = _
            DependencyProperty.Register("HideRight", GetType(Double), GetType(TutorialView))

        Public Property HideRight() As Double
            Get
                Return Me.GetValue(HideRightProperty)
            End Get
            Set(ByVal value As Double)
                Me.SetValue(HideRightProperty, value)
                OnPropertyChanged("HideRight")
            End Set
        End Property

#End Region

        'tutorial popup is outside the parent window; a workaround to force refresh its position
        Public Sub RefreshTutorialPopup()
            ' Does nothing unless tutorial mode is on. It is also wired as the highlight border's
            ' SizeChanged handler, which VB allows because the method takes no parameters.
            If TutorialModeOn Then
                If (tutorialPopupControl Is Nothing) Then
                    tutorialPopupControl = Template.FindName("PART_tutorialPopup", Me)

                    AddHandler tutorialPopupControl.IsVisibleChanged, AddressOf tutorialPopupVisibilityChanged
                End If

                If (tutorialPopupControl IsNot Nothing) Then
                    ' Moving the offset by one unit and straight back makes WPF recompute the
                    ' popup's placement against its target, while the final offset stays what it
                    ' was.
                    Dim horizontalOffset = tutorialPopupControl.HorizontalOffset
                    tutorialPopupControl.HorizontalOffset = horizontalOffset + 1
                    tutorialPopupControl.HorizontalOffset = horizontalOffset
                End If

                ' Picks a side for the popup content by working out where its top edge would land
                ' if placed directly above the target's top-left corner on screen. Example: a
                ' target top at screen Y 120 and a content height of 200 give desiredY -80, so Tag
                ' becomes "Bottom". At Y 300 the result is 100, so Tag is "Top".
                If (TypeOf tutorialPopupControl.Child Is ContentControl) Then
                    Dim popupTarget = tutorialPopupControl.PlacementTarget
                    Dim rect_screen = popupTarget.PointToScreen(New Point(0.0, 0.0))
                    Dim desiredY As Double = rect_screen.Y - CType(tutorialPopupControl.Child, ContentControl).ActualHeight

                    If (desiredY < 0) Then
                        CType(tutorialPopupControl.Child, ContentControl).Tag = "Bottom"
                    Else
                        CType(tutorialPopupControl.Child, ContentControl).Tag = "Top"
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Moves the SizeChanged subscription from the old visual parent to the new one. Only the
        ''' current parent's resizes refresh the step, and the old parent stops calling into this
        ''' control.
        ''' </summary>
        Protected Overrides Sub OnVisualParentChanged(oldParent As DependencyObject)
            MyBase.OnVisualParentChanged(oldParent)

            If (TypeOf oldParent Is FrameworkElement) Then
                RemoveHandler CType(oldParent, FrameworkElement).SizeChanged, AddressOf ParentSizeChanged
            End If
            If (TypeOf VisualParent Is FrameworkElement) Then
                AddHandler CType(VisualParent, FrameworkElement).SizeChanged, AddressOf ParentSizeChanged
            End If

        End Sub

        ''' <summary>
        ''' Wires every template part that is present. Each lookup is null-checked, so a template
        ''' without a part just leaves that action unwired. The two next buttons share one handler.
        ''' Five skip-style buttons end the current tutorial, while the end screen's skip-all and
        ''' the popup message's OK also close the tutorials window.
        ''' </summary>
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()

            Dim highlightBorder As Border = Template.FindName("PART_highlightBorder", Me)
            If highlightBorder IsNot Nothing Then
                ' A resize of the highlight border re-runs RefreshTutorialPopup, so the popup is
                ' placed again and its Top or Bottom tag is chosen again.
                AddHandler highlightBorder.SizeChanged, AddressOf RefreshTutorialPopup
            End If

            'next step from lightbox
            Dim btn_nextStepButton As Button = Template.FindName("PART_nextStepButton", Me)
            If btn_nextStepButton IsNot Nothing Then
                AddHandler btn_nextStepButton.Click, AddressOf btnNextStep_Clicked
            End If

            'next step from popup
            Dim btn_nextStepButton2 As Button = Template.FindName("PART_nextStepButton2", Me)
            If btn_nextStepButton2 IsNot Nothing Then
                AddHandler btn_nextStepButton2.Click, AddressOf btnNextStep_Clicked
            End If

            'next step from endscreen
            Dim btn_nextStepButtonEndScreen As Button = Template.FindName("PART_nextStepButtonEndScreen", Me)
            If btn_nextStepButtonEndScreen IsNot Nothing Then
                AddHandler btn_nextStepButtonEndScreen.Click, AddressOf nextStepButtonEndScreen_Clicked
            End If

            'skip tutorial from lightbox
            Dim btn_skipTutorialButton As Button = Template.FindName("PART_skipTutorialButton", Me)
            If btn_skipTutorialButton IsNot Nothing Then
                AddHandler btn_skipTutorialButton.Click, AddressOf btnSkipTutorial_Clicked
            End If

            'skip tutorial from popup
            Dim btn_skipTutorialButton2 As Button = Template.FindName("PART_skipTutorialButton2", Me)
            If btn_skipTutorialButton2 IsNot Nothing Then
                AddHandler btn_skipTutorialButton2.Click, AddressOf btnSkipTutorial_Clicked
            End If

            'skip tutorial from start screen
            Dim btn_skiptutorialButtonStartScreen As Button = Template.FindName("PART_skipTutorialButton_StartScreen", Me)
            If btn_skiptutorialButtonStartScreen IsNot Nothing Then
                AddHandler btn_skiptutorialButtonStartScreen.Click, AddressOf btnSkipTutorial_Clicked
            End If

            'skip tutorial from end screen (x button)
            Dim btn_skipTutorialButtonEndScreenX As Button = Template.FindName("PART_skipTutorialButton_EndScreenX", Me)
            If btn_skipTutorialButtonEndScreenX IsNot Nothing Then
                AddHandler btn_skipTutorialButtonEndScreenX.Click, AddressOf btnSkipTutorial_Clicked
            End If

            'skip all tutorials from end screen
            Dim btn_skipTutorialButtonEndScreen As Button = Template.FindName("PART_skipTutorialButtonEndScreen", Me)
            If btn_skipTutorialButtonEndScreen IsNot Nothing Then
                AddHandler btn_skipTutorialButtonEndScreen.Click, AddressOf skipAllTutorialsEndScreen
            End If

            'skip all tutorials from popup message ok
            Dim btn_ok As Button = Template.FindName("PART_popupMessageOK", Me)
            If btn_ok IsNot Nothing Then
                AddHandler btn_ok.Click, AddressOf skipAllTutorialsEndScreen
            End If

            'skip tutorial from popup message x
            Dim btn_x As Button = Template.FindName("PART_popupMessageX", Me)
            If btn_x IsNot Nothing Then
                AddHandler btn_x.Click, AddressOf btnSkipTutorial_Clicked
            End If

            'tutorial videos btn
            Dim btn_videos As Button = Template.FindName("PART_videosButton", Me)
            If btn_videos IsNot Nothing Then
                AddHandler btn_videos.Click, AddressOf videosBtn_Clicked
            End If

            'tutorial videos btn in endscreen
            Dim btn_videosEnd As Button = Template.FindName("PART_videosButtonTutorialEnd", Me)
            If btn_videosEnd IsNot Nothing Then
                AddHandler btn_videosEnd.Click, AddressOf videosBtn_Clicked
            End If
        End Sub

#Region "INotify Property Implementation"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Exceptions thrown by subscribers are caught and discarded, so a failing listener does
        ''' not interrupt the property setters that call this.
        ''' </summary>
        Public Sub OnPropertyChanged(propertyName As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            Catch ex As Exception

            End Try
        End Sub

#End Region

        Private Sub Keyboard_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
            If e.Key = System.Windows.Input.Key.Escape Then
                ' Escape behaves like the skip buttons. Nothing is passed for both arguments
                ' because that handler reads neither.
                btnSkipTutorial_Clicked(Nothing, Nothing)
            End If
        End Sub

        Private Sub tutorialPopupVisibilityChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        End Sub

    End Class

    ''' <summary>
    ''' Popup whose native window is resized through user32 as soon as it opens.
    ''' </summary>
    Public Class TutorialPopup
        Inherits Popup

        ''' <summary>
        ''' Sequential layout keeps the four fields in Win32 RECT order, so GetWindowRect can fill
        ''' it by reference.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        <DllImport("user32.dll")> _
        Private Shared Sub SetWindowPos(hwnd As IntPtr, hwndInsertAfter As Integer, x As Integer, y As Integer, cx As Integer, cy As Integer, wFlags As Integer)
        End Sub

        <DllImport("user32.dll")> _
        Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
        End Function

        Protected Overrides Sub OnOpened(ByVal e As System.EventArgs)
            MyBase.OnOpened(e)

            ' Finds the native window that hosts the popup content and reads its screen rectangle.
            ' It then calls SetWindowPos with the same left and top, the popup's ActualWidth and
            ' ActualHeight floored to whole numbers, -2 as the insert-after value and no flags. If
            ' GetWindowRect fails, nothing changes.
            Dim source As PresentationSource = PresentationSource.FromVisual(Me.Child)

            Dim hwndSrc As HwndSource = CType(source, HwndSource)
            Dim hwnd As IntPtr = hwndSrc.Handle
            Dim rc As New RECT

            If GetWindowRect(hwnd, rc) Then
                SetWindowPos(hwnd, -2, rc.Left, rc.Top, CInt(Int(Me.ActualWidth)), CInt(Int(Me.ActualHeight)), 0)
            End If
        End Sub

    End Class

End Namespace

Namespace WindowPlacementNamespace

    '''<summary>Struct representing the location of a window on the screen</summary>
    <Serializable()> Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Sub SetValues(leftValue As Integer, topValue As Integer, rightValue As Integer, bottomValue As Integer)
            Me.Left = leftValue
            Me.Top = topValue
            Me.Right = rightValue
            Me.Bottom = bottomValue
        End Sub
    End Structure

    '''<summary>Struct representing a point</summary>
    <Serializable()> Public Structure POINT
        Public X As Integer
        Public Y As Integer

        Public Sub SetValues(xValue As Integer, yValue As Integer)
            Me.X = xValue
            Me.Y = yValue
        End Sub
    End Structure

    ''' <summary>
    ''' Stores and restores native window placement as XML written by one shared serializer, either
    ''' in a file named after the window under the user settings path or in a string.
    ''' GetPlacementString produces the form that SetPlacement accepts as CustomWindowPlacement.
    ''' </summary>
    Public Class WindowPlacementClass
        ''' <summary>
        ''' Show-state codes used to turn a saved minimized state into a normal one on restore.
        ''' </summary>
        Private Const SW_SHOWNORMAL As Integer = 1
        Private Const SW_SHOWMINIMIZED As Integer = 2
        ''' <summary>
        ''' Sets the window placement (size, position, maximized...).
        ''' </summary>
        ''' <param name="hWnd">Window handle.</param>
        ''' <param name="lpwndpl">WINDOWPLACEMENT structure.</param>
        ''' <returns>True if it was successful.</returns>
        Public Declare Function SetWindowPlacement Lib "user32.dll" (hWnd As IntPtr, <[In]> ByRef lpwndpl As WINDOWPLACEMENT) As Boolean


        ''' <summary>
        ''' Gets the window placement (size, position, maximized...).
        ''' </summary>
        ''' <param name="hWnd">Window handle.</param>
        ''' <param name="lpwndpl">WINDOWPLACEMENT structure.</param>
        ''' <returns>True if it was successful.</returns>
        Public Declare Function GetWindowPlacement Lib "user32.dll" (hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean

        Private Shared utf8Encoding As System.Text.Encoding = New System.Text.UTF8Encoding()
        ''' <summary>
        ''' Created once and shared by SetPlacement, SavePlacement and GetPlacementString.
        ''' </summary>
        Private Shared serializer As New System.Xml.Serialization.XmlSerializer(GetType(WINDOWPLACEMENT))

        ''' <summary>
        ''' Deserialize and set the window placement (size, position, maximized...).
        ''' </summary>
        ''' <param name="windowHandle">Window Handle.</param>
        ''' <param name="windowName">Window name. Window name is a key for WINDOWPLACEMENT value.</param>
        Public Shared Sub SetPlacement(windowHandle As IntPtr, windowName As String, Optional CustomWindowPlacement As String = "")
            ' A null or empty name returns before any file or window access, even when a custom
            ' placement string is supplied.
            If [String].IsNullOrEmpty(windowName) Then
                Return
            End If

            ' With no custom string, the placement is read from the file named windowName plus
            ' .xml under UserSettingsPath. A Nothing settings path or a missing file leaves the
            ' window untouched.
            If [String].IsNullOrEmpty(CustomWindowPlacement) Then
                Dim wpPath As String = String.Format("{0}\{1}.xml", TorbeRix.NET.Globals.UserSettingsPath, windowName)
                If Globals.UserSettingsPath IsNot Nothing Then
                    If File.Exists(wpPath) Then
                        Dim placement As WINDOWPLACEMENT
                        Using reader = New StreamReader(wpPath, False)
                            placement = DirectCast(serializer.Deserialize(reader), WINDOWPLACEMENT)
                            reader.Close()
                        End Using

                        ' Sets the length field to the structure's marshalled size and clears the
                        ' flags. A minimized show state is replaced by a normal one, so a restored
                        ' window never reopens minimized; other show states pass through
                        ' unchanged.
                        placement.length = Marshal.SizeOf(GetType(WINDOWPLACEMENT))
                        placement.flags = 0
                        placement.showCmd = If(placement.showCmd = SW_SHOWMINIMIZED, SW_SHOWNORMAL, placement.showCmd)
                        SetWindowPlacement(windowHandle, placement)
                    End If
                End If
            Else
                ' Parses the xml-formatted WINDOWPLACEMENT into an instance of the corresponding structure
                Dim placement As WINDOWPLACEMENT
                ' The custom string is parsed by the same serializer, so it has to be XML in the
                ' shape that SavePlacement and GetPlacementString write.
                Using reader = New StringReader(CustomWindowPlacement)
                    placement = DirectCast(serializer.Deserialize(reader), WINDOWPLACEMENT)
                    reader.Dispose()
                End Using

                placement.length = Marshal.SizeOf(GetType(WINDOWPLACEMENT))
                placement.flags = 0
                placement.showCmd = If(placement.showCmd = SW_SHOWMINIMIZED, SW_SHOWNORMAL, placement.showCmd)
                SetWindowPlacement(windowHandle, placement)
            End If
        End Sub

        ''' <summary>
        ''' Serialize and save window placement (size, position, maximized...).
        ''' </summary>
        ''' <param name="windowHandle">Window Handle.</param>
        ''' <param name="windowName">Window name. Window name is a key for WINDOWPLACEMENT value.</param>
        Public Shared Sub SavePlacement(windowHandle As IntPtr, windowName As String)
            Dim wp As New WINDOWPLACEMENT()

            ' Fills wp from the window, then writes it as XML to the per-window file, replacing
            ' any earlier file with that name.
            GetWindowPlacement(windowHandle, wp)

            ' SAVE IN USER SETTINGS
            Dim wpPath As String = String.Format("{0}\{1}.xml", TorbeRix.NET.Globals.UserSettingsPath, windowName)

            Using writer As New StreamWriter(wpPath)
                serializer.Serialize(writer, wp)
                writer.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Retrieve current window placement as string
        ''' </summary>
        ''' <param name="windowHandle"></param>
        ''' <param name="windowName"></param>
        ''' <returns></returns>
        Public Shared Function GetPlacementString(windowHandle As IntPtr, windowName As String) As String
            Dim wp As New WINDOWPLACEMENT()

            Dim ret As String = String.Empty
            ' Same capture as SavePlacement, but the XML is returned as a string instead of being
            ' written to disk.
            GetWindowPlacement(windowHandle, wp)

            Using writer As New StringWriter()
                serializer.Serialize(writer, wp)
                ret = writer.ToString()
            End Using

            Return ret
        End Function

    End Class
End Namespace
