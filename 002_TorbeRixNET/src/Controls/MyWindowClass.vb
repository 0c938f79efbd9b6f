' A WPF base window that adds F1 help, dragging, template-supplied caption buttons, a per-screen
' height cap, and saving and restoring of its placement, keyed by the window's Name, through
' WindowPlacementClass. The constructor wires every handler. SourceInitialized restores the
' placement once a native handle exists. Loaded hooks the buttons found in the template, and
' Closing may ask MainWindow for exit confirmation before it saves the placement.
' WindowPositionAndSize is a separate change-notifying record of bounds and state. It writes
' itself to an XML file named after its Name. On load it moves to 20,20 when the saved top-left
' corner lies on no screen.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Interop
Imports TorbeRix.NET.WindowPlacementNamespace
Imports System.Windows.Input

Namespace Controls
    Public Class MyWindowClass
        Inherits Window
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Registered without metadata, so the value is Nothing until it is set. It is read and
        ''' written only through the HelpID wrapper below.
        ''' </summary>
        Public Shared ReadOnly HelpIDProperty As DependencyProperty = _
            DependencyProperty.Register("HelpID", GetType(String), GetType(MyWindowClass))
        ''' <summary>
        ''' Updated on every StateChanged except a change to Minimized, so it only ever holds Normal
        ''' or Maximized.
        ''' </summary>
        Private lastNonMinimizedState As WindowState
        ''' <summary>
        ''' Each window gets its own instance, which starts with the class defaults until that
        ''' instance's Load succeeds.
        ''' </summary>
        Public Property mySizePosTool As WindowPositionAndSize = New WindowPositionAndSize()
        ''' <summary>
        ''' When True, Closing skips both the exit prompt and the placement save, and
        ''' SourceInitialized centers the window on its owner instead of restoring a saved
        ''' placement.
        ''' </summary>
        Public Property DontSaveSettings As Boolean
        ''' <summary>
        ''' Together with ExpandedHeight, this is copied back into Width and Height when a collapsed
        ''' MainWindow closes, so the saved placement records the expanded size.
        ''' </summary>
        Public Property ExpandedWidth As Double
        Public Property ExpandedHeight As Double

        Public Sub New()
            ' No native handle exists yet at this point. The cap is computed again before each
            ' maximize and before a custom placement is applied.
            Me.SetWindowMaxHeight()
            Me.MinWidth = 100
            Me.MinHeight = 50
            Me.MyEventHandlersInitialization()

            ' Register our event handler  for specific key presse
            Me.InputBindings.Add(New KeyBinding(ApplicationCommands.Help, System.Windows.Input.Key.F1, ModifierKeys.None))

            ' Register our event handler handle Help command  being raised  '
            Me.CommandBindings.Add(New CommandBinding(ApplicationCommands.Help, AddressOf OnHelp))

            AddHandler StateChanged, AddressOf MyWindowClass_StateChanged
        End Sub
        Private Sub MyEventHandlersInitialization()
            ' These handlers are attached once per instance. Loaded hooks the template parts, and
            ' SourceInitialized restores the placement.
            AddHandler MouseLeftButtonDown, AddressOf MyWindowClass_MouseLeftButtonDown
            AddHandler Closing, AddressOf MyWindowClass_Closing
            AddHandler Closed, AddressOf MyWindowClass_Closed
            AddHandler SourceInitialized, AddressOf MyWindowClass_SourceInitialized
            AddHandler Loaded, AddressOf MyWindowClass_Loaded
        End Sub
        ' Executes when user presses F1 key or ApplicationCommands.Help is called via other input binding '
        Private Sub OnHelp(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            ' The window's Name is parsed as a member of the Help enum, and that member's integer
            ' value becomes FORMID in the help address.
            Dim frmHelp As Help
            ' There are three cases. Names containing "priceWindow_" share one fixed form id. A
            ' Name that parses as a Help member sends that member's value, so a member valued 25
            ' gives FORMID=25. Any other Name falls back to a fixed default id. Each address is
            ' built onto Globals.redirectASP and handed to Process.Start.
            If Me.Name.Contains("priceWindow_") Then
                System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID + "&FORMID=" & CInt(140))
            ElseIf [Enum].TryParse(Me.Name, frmHelp) Then
                System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID + "&FORMID=" & CInt(frmHelp))
            Else
                System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & 6 & "&LCID=" & Globals.CurrentLangLocaleID & "&FORMID=" & CInt(10))
            End If
        End Sub
        Private Sub MyWindowClass_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' A minimized window keeps the last visible state recorded, so the window's state
            ' before minimizing can still be looked up.
            If Not Me.WindowState = WindowState.Minimized Then
                lastNonMinimizedState = Me.WindowState
            End If
        End Sub
        Private Sub MyWindowClass_MouseLeftButtonDown(ByVal s As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
            ' DragMove throws InvalidOperationException unless the left button is down, so the
            ' button state is checked first.
            If e.LeftButton = MouseButtonState.Pressed Then
                Me.DragMove()
            End If
        End Sub
        'dragging custom window with header
        Private Sub MyWindowClass_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.windowLoaded()
        End Sub
        ''' <summary>
        ''' Each template part is looked up by name and is optional, so a skin that lacks one just
        ''' loses that behaviour. Any exception, including an InvalidCastException when a part has a
        ''' different type, is logged and stops the remaining hookups.
        ''' </summary>
        Private Sub windowLoaded()
            Try
                ' Non-resizable windows get no header double-click and no maximize handling.
                If Not Me.ResizeMode = System.Windows.ResizeMode.NoResize Then
                    Dim wBorder As Border = CType(Me.Template.FindName("borderHeader", Me), Border)
                    If wBorder IsNot Nothing Then
                        AddHandler wBorder.MouseLeftButtonDown, AddressOf wBorder_MouseLeftButtonDown
                    End If

                    Dim maxBtn As Button = CType(Me.Template.FindName("btnMaximize", Me), Button)
                    If maxBtn IsNot Nothing Then
                        AddHandler maxBtn.Click, AddressOf maxBtn_Click
                    End If
                    ' This alternate maximize button toggles the state the same way but never
                    ' calls MainWindow.Expand.
                    maxBtn = CType(Me.Template.FindName("btnMaximize_Maximized", Me), Button)
                    If maxBtn IsNot Nothing Then
                        AddHandler maxBtn.Click, AddressOf maxBtn_Maximized_Click
                    End If
                End If

                ' Close and minimize are hooked whatever the ResizeMode is.
                Dim clBtn As Button = CType(Me.Template.FindName("btnClose", Me), Button)
                If clBtn IsNot Nothing Then
                    AddHandler clBtn.Click, AddressOf clBtn_Click
                End If

                Dim minBtn As Button = CType(Me.Template.FindName("btnMinimize", Me), Button)
                If minBtn IsNot Nothing Then
                    AddHandler minBtn.Click, AddressOf minBtn_Click
                End If
            Catch ex As Exception
                WriteToErrorLog("Custom window loaded : " & ex.Message)
            End Try
        End Sub
        ' Prevents the window goes to the secondary touchscreen monitor
        Public Sub SetWindowMaxHeight()
            Try
                ' Find the screen that "owns" the window based on   
                ' the location of the top-left corner of the window.  
                Dim helper As New WindowInteropHelper(Me)
                ' The screen is taken from the window handle, so the result depends on which
                ' monitor currently holds most of the window.
                Dim scr As System.Windows.Forms.Screen = System.Windows.Forms.Screen.FromHandle(helper.Handle)
                scr = System.Windows.Forms.Screen.FromHandle(helper.Handle)

                If scr IsNot Nothing Then
                    ' The primary screen uses the WPF maximized-height system value. Any other
                    ' screen uses the height of its WinForms working area.
                    If scr.Primary Then
                        Me.MaxHeight = SystemParameters.MaximizedPrimaryScreenHeight
                    Else
                        Me.MaxHeight = scr.WorkingArea.Height
                    End If
                End If
            Catch ex As Exception
                WriteToErrorLog("Error while seting form MaxHeight: " & ex.Message)
            End Try
        End Sub
        Public Sub SetMyPosSizeBindings()
        End Sub
        ''' <summary>
        ''' Walks up one level at a time, preferring the visual parent and falling back to the
        ''' logical parent, and returns the first ancestor that is a Window. The child itself is
        ''' never tested. Example: for a Button in a Grid in a Window, the walk goes Button to Grid
        ''' to Window and returns that Window. A chain that ends first returns Nothing.
        ''' </summary>
        Public Shared Function GetParentWindow(ByVal child As DependencyObject) As Window
            Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
            'if null try logical tree 
            If parent Is Nothing Then
                parent = System.Windows.LogicalTreeHelper.GetParent(child)
                If parent Is Nothing Then
                    Return Nothing
                End If
            End If
            If TypeOf parent Is Window Then
                Return TryCast(parent, Window)
            Else
                Return GetParentWindow(parent)
            End If
        End Function
        Public Property HelpID As String
            Get
                Return Me.GetValue(HelpIDProperty)
            End Get
            Set(ByVal value As String)
                Me.SetValue(HelpIDProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set in the windows' XAML; the code and the skins' templates read none of them.
        ''' </summary>
        Public Property CaptionHeight As Double
        Public Property WidthC As Double
        Public Property HeightC As Double
        Public Property MinBottom As Double
        Public Property MinRight As Double

        ''' <summary>
        ''' Null or empty input does nothing. Otherwise the height cap is refreshed and the given
        ''' placement string is applied under this window's Name. That needs a real handle, so this
        ''' is meant for use after SourceInitialized.
        ''' </summary>
        Public Sub SetCustomPlacement(ByVal CustomWindowPlacement As String)
            If Not String.IsNullOrEmpty(CustomWindowPlacement) Then
                Me.SetWindowMaxHeight()
                Dim helper As New WindowInteropHelper(Me)
                WindowPlacementClass.SetPlacement(helper.Handle, Me.Name, CustomWindowPlacement)
            End If
        End Sub
        ''' <summary>
        ''' Reads the current placement of this window's handle, keyed by Name, as a string from
        ''' WindowPlacementClass.
        ''' </summary>
        Public Function GetPlacementString() As String
            Dim helper As New WindowInteropHelper(Me)
            Return WindowPlacementClass.GetPlacementString(helper.Handle, Me.Name)
        End Function

        ' INotifyPropertyChanged
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Exceptions from subscribers are discarded. Because the event is a multicast delegate,
        ''' subscribers after the one that threw are not called.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal propertyName As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Placement is saved on every close unless DontSaveSettings is set. MainWindow may first
        ''' ask for confirmation and then restore its expanded size so that the expanded geometry is
        ''' what gets saved.
        ''' </summary>
        Private Sub MyWindowClass_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
            If Not Me.DontSaveSettings Then
                Try
                    Dim dr As DeltaDialogResult
                    If TypeOf Me Is MainWindow Then
                        ' The prompt appears only when the close is not forced, user settings
                        ' exist, the MainWindow flag does not suppress it, and the user has not
                        ' opted out.
                        If Not (MainWindow.isForceClosing) AndAlso Globals.UserSettings IsNot Nothing AndAlso Not MainWindow.flgDontShowCloseMessage AndAlso Not Globals.UserSettings.DontShowMessageOnExit Then

                            Try
                                dr = DeltaFormsManager.ShowDialogWindow(My.Resources.ExitWarning, _
                                                           My.Resources.Warning, _
                                                           DeltaDialogTypeEnum.YesNo, _
                                                   Globals.UserSettings.DontShowMessageOnExit, Me.Name, MessageTypeEnum.Question)
                                ' Any answer but Yes cancels the close and returns before the
                                ' placement is saved. An exception from the dialog is only logged,
                                ' and the close goes ahead.
                                If dr <> DeltaDialogResult.Yes Then
                                    e.Cancel = True
                                    Return
                                End If
                            Catch ex As Exception
                                WriteToErrorLog("MainWindow_Closing eventhandler: " & ex.Message)
                            End Try
                        End If

                        ' Resets MaxWidth and MaxHeight to their framework defaults and applies
                        ' MainWindow's larger minimums before restoring the expanded size, so the
                        ' stored bounds are not clipped.
                        If Not Globals.UserSettings.MainWindowSettings.Expanded Then
                            Me.MinWidth = 840
                            Me.MaxWidth = FrameworkElement.MaxWidthProperty.DefaultMetadata.DefaultValue
                            Me.MinHeight = 400
                            Me.MaxHeight = FrameworkElement.MaxHeightProperty.DefaultMetadata.DefaultValue
                            Me.Height = Me.ExpandedHeight
                            Me.Width = Me.ExpandedWidth
                        End If
                    End If

                    ' The placement is stored under Name, so windows sharing a Name overwrite each
                    ' other's saved placement.
                    Dim helper As New WindowInteropHelper(Me)
                    WindowPlacementClass.SavePlacement(helper.Handle, Me.Name)
                Catch ex As Exception
                    WriteToErrorLog("WindowPlacementClass.SavePlacement error: " & ex.Message)
                End Try
            End If
        End Sub
        Private Sub MyWindowClass_Closed(ByVal sender As Object, ByVal e As EventArgs)
            If Me.Owner IsNot Nothing Then
                ' Re-activating the owner hands focus back to it after a child window closes.
                Me.Owner.Activate()
            End If
        End Sub

        ''' <summary>
        ''' SourceInitialized is the first event at which the window has an HWND, which the
        ''' placement calls need.
        ''' </summary>
        Private Sub MyWindowClass_SourceInitialized(ByVal sender As Object, ByVal e As EventArgs)
            Try
                If Not Me.DontSaveSettings Then
                    Dim helper As New WindowInteropHelper(Me)
                    ' Here an empty custom string is passed, unlike SetCustomPlacement, which
                    ' skips empty input.
                    WindowPlacementClass.SetPlacement(helper.Handle, Me.Name, "")
                Else
                    Me.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                End If
            Catch ex As Exception
                WriteToErrorLog("WindowPlacementClass.SetPlacement error: " & ex.Message)
            End Try
        End Sub

        Private Sub wBorder_MouseLeftButtonDown(ByVal s As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
            ' Only the second click of a double-click on the header toggles the state. Single
            ' clicks still bubble to the window's drag handler.
            If e.ClickCount = 2 Then
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    ' A collapsed MainWindow is expanded before it maximizes. Other windows only
                    ' refresh their height cap.
                    If TypeOf Me Is MainWindow AndAlso Not Globals.UserSettings.MainWindowSettings.Expanded Then
                        CType(Me, MainWindow).Expand()
                    End If
                    Me.SetWindowMaxHeight()
                    Me.WindowState = WindowState.Maximized
                End If
            End If
        End Sub
        ''' <summary>
        ''' Behaves the same as the header double-click, so the caption button and the header give
        ''' identical results.
        ''' </summary>
        Private Sub maxBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
            Else
                If TypeOf Me Is MainWindow AndAlso Not Globals.UserSettings.MainWindowSettings.Expanded Then
                    CType(Me, MainWindow).Expand()
                End If
                Me.SetWindowMaxHeight()
                Me.WindowState = WindowState.Maximized
            End If
        End Sub
        ''' <summary>
        ''' Unlike maxBtn_Click, this never expands MainWindow.
        ''' </summary>
        Private Sub maxBtn_Maximized_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
            Else
                Me.SetWindowMaxHeight()
                Me.WindowState = WindowState.Maximized
            End If
        End Sub
        Private Sub clBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.Close()
        End Sub
        Private Sub minBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.WindowState = WindowState.Minimized
        End Sub
    End Class

    ''' <summary>
    ''' Holds a window's name, bounds, state and monitor name. It raises PropertyChanged on each
    ''' accepted change and saves or loads itself as Name.xml under Globals.UserSettingsPath.
    ''' </summary>
    Public Class WindowPositionAndSize
        Implements INotifyPropertyChanged
        Private _name As String
        ''' <summary>
        ''' These defaults (400 by 500 at left 0, top 300) stay in place until Load succeeds.
        ''' </summary>
        Private _width As Double = 400
        Private _height As Double = 500
        Private _top As Double = 300
        Private _left As Double = 0
        Private _state As WindowState
        Private _isSettingsLoaded As Boolean
        Private _monitorName As String

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
                OnPropertyChanged("Name")
            End Set
        End Property
        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(ByVal value As Double)
                ' While State is Maximized, new Width, Height, Top and Left values are ignored, so
                ' the restore bounds keep their pre-maximize values. This also means a Load into
                ' an already maximized instance keeps the old bounds.
                If (Me.State <> WindowState.Maximized) Then
                    _width = value
                    OnPropertyChanged("Width")
                End If
            End Set
        End Property
        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(ByVal value As Double)
                If (Me.State <> WindowState.Maximized) Then
                    _height = value
                    OnPropertyChanged("Height")
                End If
            End Set
        End Property
        Public Property Top As Double
            Get
                Return _top
            End Get
            Set(ByVal value As Double)
                If (Me.State <> WindowState.Maximized) Then
                    _top = value
                    OnPropertyChanged("Top")
                End If
            End Set
        End Property
        Public Property Left As Double
            Get
                Return _left
            End Get
            Set(ByVal value As Double)
                If (Me.State <> WindowState.Maximized) Then
                    _left = value
                    OnPropertyChanged("Left")
                End If
            End Set
        End Property
        Public Property State As WindowState
            Get
                Return _state
            End Get
            Set(ByVal value As WindowState)
                _state = value
                OnPropertyChanged("State")
            End Set
        End Property
        ''' <summary>
        ''' True only after Load has read a non-Nothing object from the file.
        ''' </summary>
        Public ReadOnly Property IsSettingsLoaded As Boolean
            Get
                Return _isSettingsLoaded
            End Get
        End Property

        Public ReadOnly Property UserPreferencesPath() As String
            Get
                Return Globals.UserSettingsPath & "\"
            End Get
        End Property

        Public Property MonitorName As String
            Get
                Return _monitorName
            End Get
            Set(ByVal value As String)
                _monitorName = value
                Me.OnPropertyChanged("MonitorName")
            End Set
        End Property
        ''' <summary>
        ''' The signature matches a CancelEventHandler, so this can be attached to Window.Closing.
        ''' Both arguments are ignored. XmlSerializer writes the public read/write properties and
        ''' skips the read-only ones.
        ''' </summary>
        Public Sub Save(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
            Dim xmlSer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me.[GetType])
            Dim writer As System.IO.StreamWriter = Nothing

            Dim configFile As String = Nothing
            If UserPreferencesPath IsNot Nothing Then
                If Not System.IO.Directory.Exists(UserPreferencesPath) Then
                    System.IO.Directory.CreateDirectory(UserPreferencesPath)
                End If
                ' Example: a Name of "Main" gives "<UserSettingsPath>\Main.xml", and the file is
                ' overwritten rather than appended to.
                configFile = UserPreferencesPath & Name & ".xml"
                If configFile IsNot Nothing Then
                    writer = New System.IO.StreamWriter(configFile, False)
                End If
                If writer IsNot Nothing Then
                    xmlSer.Serialize(writer, Me)
                    writer.Close()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Deserializes Name.xml into a new instance and copies its values in. Height and Width are
        ''' copied before Left and Top, and State is copied last so that the bound setters are not
        ''' blocked by a stored Maximized state.
        ''' </summary>
        Public Sub Load()
            Dim xmlSer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me.[GetType])
            Dim configFile As String = UserPreferencesPath & Name & ".xml"
            Dim configFileReader As System.IO.StreamReader
            Dim getNew As WindowPositionAndSize
            Dim IsPointInSomeScreen As Boolean
            If System.IO.File.Exists(configFile) Then
                ' The second argument turns off byte-order-mark encoding detection.
                configFileReader = New System.IO.StreamReader(configFile, False)
                If configFileReader IsNot Nothing Then
                    Try
                        getNew = CType(xmlSer.Deserialize(configFileReader), WindowPositionAndSize)
                        If (getNew IsNot Nothing) Then
                            For Each scrn As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                                ' The test checks only the top-left corner. Example: saved Left
                                ' -1500, Top 200 with a single screen spanning 0 to 1920 matches
                                ' no working area, so the window is placed at 20,20.
                                If scrn.WorkingArea.Contains(CInt(getNew.Left), CInt(getNew.Top)) Then
                                    IsPointInSomeScreen = True
                                    Exit For
                                End If
                            Next
                            ' The properties are declared with the bounds before State, so the
                            ' serializer fills the bounds while the new instance is still not
                            ' Maximized.
                            Me.Height = getNew.Height
                            Me.Width = getNew.Width
                            If IsPointInSomeScreen Then
                                Me.Left = getNew.Left
                                Me.Top = getNew.Top
                            Else
                                Me.Left = 20
                                Me.Top = 20
                            End If
                            Me.State = getNew.State
                            _isSettingsLoaded = True
                        End If
                        ' A deserialization failure only closes the reader, leaving the defaults
                        ' in place and IsSettingsLoaded False.
                        configFileReader.Close()
                    Catch ex As Exception
                        configFileReader.Close()
                    End Try
                End If
            End If
        End Sub

        ' INotifyPropertyChanged
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' As in MyWindowClass, subscriber exceptions are swallowed here.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal propertyName As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
