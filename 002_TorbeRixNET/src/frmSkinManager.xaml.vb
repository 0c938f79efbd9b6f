Imports Infragistics.Windows.Themes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports System.Xml
Imports System.Windows.Markup
Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports Infragistics.Windows
Imports System.Collections.ObjectModel
Imports System.Collections
Imports Infragistics.Controls.Editors
Imports Infragistics.Windows.Editors

''' <summary>
''' Lets the user inspect and edit the brushes of the active application skin, then load, save or
''' switch skins and image sets. The constructor mirrors every solid and linear-gradient brush of
''' SkinManager.currentSkin into ResourcesCollection for the grid. It also copies each brush into a
''' private dictionary that the ResourceWasher recolors. Activating a grid row sets SelectedResource
''' and builds one slider per gradient stop. The sliders and SelectedStopColor then replace the
''' selected holder's brush with rebuilt copies. Loading a skin or choosing one in the combo closes
''' this window and opens a new instance, because the wash dictionary is filled only in the
''' constructor.
''' </summary>
Public Class frmSkinManager
    Inherits Controls.MyWindowClass

    ''' <summary>
    ''' Found as the "ResWashKey" resource and fed ResWashDictionary, so washing recolors private
    ''' copies rather than the live skin brushes.
    ''' </summary>
    Private ResWash As Infragistics.Windows.Themes.ResourceWasher
    ''' <summary>
    ''' Filled once in the constructor from ResourcesCollection; buttonApply_Click reads the washed
    ''' brushes back from here by resource key.
    ''' </summary>
    Private ResWashDictionary As New ResourceDictionary
    ''' <summary>
    ''' Fallback brushes: ApplySkin copies any key missing from a loaded skin out of this
    ''' dictionary.
    ''' </summary>
    Private defaultSkin As ResourceDictionary
    ''' <summary>
    ''' Its entries supply both the keys and the source strings from which MenuItem_OpenImages_Click
    ''' builds image file paths.
    ''' </summary>
    Private defaultSkinImages As ResourceDictionary
    ''' <summary>
    ''' Lets ReloadResourceCollection tell the constructor's call apart from later reloads, which
    ''' cannot update the wash dictionary.
    ''' </summary>
    Private firstLoad As Boolean = True

    Public Sub New()
        ' Both default dictionaries are loaded from relative paths before InitializeComponent, so
        ' they exist before any handler runs.
        If defaultSkin Is Nothing Then defaultSkin = LoadResources("Styles\Skins\Default\Default.xaml")
        If defaultSkinImages Is Nothing Then defaultSkinImages = LoadResources("Styles\Skins\Default\DefaultImages.xaml")

        InitializeComponent()
        ResWash = Me.TryFindResource("ResWashKey")
        ' Must be set before buttonApply_Click calls WwashResources, which works on this
        ' dictionary.
        ResWash.SourceDictionary = ResWashDictionary

        ' First call, so the wash color picker stays enabled.
        ReloadResourceCollection()

        'add to resource washer
        For Each res As ResourceHolder In ResourcesCollection
            If res.Gradient Is Nothing Then
                ' New brush objects are added, so washing them leaves the brushes held by
                ' ResourcesCollection and the skin unchanged. Adding throws on a duplicate key,
                ' but the keys come from a single dictionary.
                ResWashDictionary.Add(res.ResourceKey, New SolidColorBrush(res.Color))
            Else
                ' Copies the gradient stop by stop, so the washed gradient shares no GradientStop
                ' with the source brush.
                Dim lgbFinal As New LinearGradientBrush
                lgbFinal.StartPoint = res.Gradient.StartPoint
                lgbFinal.EndPoint = res.Gradient.EndPoint

                For Each gs As GradientStop In res.Gradient.GradientStops

                    lgbFinal.GradientStops.Add(New GradientStop(gs.Color, gs.Offset))
                Next

                ResWashDictionary.Add(res.ResourceKey, lgbFinal)
            End If
        Next


        ' The saved grid layout is optional; a missing file keeps the XAML layout, and a failing
        ' load is only logged.
        If System.IO.File.Exists(Globals.UserSettingsPath & "\SkinManagerGrid.xml") Then
            Try
                Using r As StreamReader = New StreamReader(Globals.UserSettingsPath & "\SkinManagerGrid.xml")
                    ' The stored layout text is passed through
                    ' clsLayoutsHolder.SetGridLayoutVersionFormat before the grid parses it.
                    Me.xamDataGrid_Resources.LoadCustomizations(clsLayoutsHolder.SetGridLayoutVersionFormat(r.ReadToEnd))
                    r.Close()
                End Using
            Catch ex As Exception
                Util1.WriteToErrorLog("Error while loading skinManager grid layout" & ex.Message)
            End Try
        End If

        ' The delegate is kept in a local so the exact same instance can be removed when the
        ' window closes.
        Dim saveGridHandler As EventHandler = AddressOf SaveCustomizations
        AddHandler Globals.DeltaEvents.SaveGridCustomization, saveGridHandler
        AddHandler Closing, AddressOf SaveCustomizations
        ' Unhooks the global save event after close, so the event no longer calls
        ' SaveCustomizations on this window.
        AddHandler Closed, Sub() RemoveHandler Globals.DeltaEvents.SaveGridCustomization, saveGridHandler

        Me.Owner = DeltaFormsManager.GetOpenWindow(GetType(MainWindow))

        ' Preselects the combo item whose Name equals the stored skin name. With no stored name
        ' the combo keeps its default selection.
        If Not String.IsNullOrEmpty(Globals.UserSettings.SkinName) Then
            For Each sk As DeltaSkin In Me.combo_ChangeSkin.ItemsProvider.Items
                If sk.Name = Globals.UserSettings.SkinName Then
                    Me.combo_ChangeSkin.SelectedItem = sk
                End If
            Next
        End If

        ' Attached only after the preselection above, so that preselection does not apply the skin
        ' and reopen the window.
        AddHandler combo_ChangeSkin.ValueChanged, New RoutedPropertyChangedEventHandler(Of Object)(AddressOf combo_ChangeSkin_ValueChanged)
    End Sub

    ''' <summary>
    ''' Rebuilds ResourcesCollection from SkinManager.currentSkin. Brushes that are neither
    ''' SolidColorBrush nor LinearGradientBrush are skipped.
    ''' </summary>
    Private Sub ReloadResourceCollection()
        Try
            ' On reloads after the first, ResWashDictionary still holds the old brushes, so the
            ' hue controls are disabled until the window is reopened.
            If firstLoad = False Then
                ResWasherColorPicker.IsEnabled = False
                ResWasherColorPicker.ToolTip = ("Reopen skin manager to enable hue saturation")
            End If
            firstLoad = False

            ResourcesCollection.Clear()

            For i As Integer = 0 To SkinManager.currentSkin.Keys.Count - 1
                Dim brush As Object = SkinManager.currentSkin(SkinManager.currentSkin.Keys(i))

                If TypeOf brush Is SolidColorBrush Then
                    ' A solid brush is stored as its Color only; the holder keeps no brush
                    ' reference.
                    ResourcesCollection.Add(New ResourceHolder With {.ResourceKey = SkinManager.currentSkin.Keys(i), .Color = TryCast(brush, SolidColorBrush).Color})
                ElseIf TypeOf brush Is LinearGradientBrush Then
                    Dim linearBrush As LinearGradientBrush = CType(brush, LinearGradientBrush)
                    ' A gradient holder keeps the skin's own brush object. Edits elsewhere
                    ' therefore replace Gradient with new brushes rather than changing this one.
                    ResourcesCollection.Add(New ResourceHolder With {.ResourceKey = SkinManager.currentSkin.Keys(i), .Gradient = TryCast(brush, LinearGradientBrush)})
                End If

            Next i


            ' Re-sorts the grid records after the collection has been cleared and refilled.
            xamDataGrid_Resources.Records.RefreshSort()
        Catch ex As Exception
            WriteToErrorLog("SkinManager.ReloadResourceCollection: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the grid layout, closes this window and shows a fresh instance. The new constructor
    ''' rebuilds the wash dictionary from the current skin.
    ''' </summary>
    Private Sub ReOpenWindow()
        Try
            SaveCustomizations()
            Me.Close()
            Dim frm As New frmSkinManager
            frm.Show()
        Catch ex As Exception
            WriteToErrorLog("Error reopen skinManager: " & ex.Message)
        End Try
    End Sub

    Public Property ResourcesCollection As ObservableCollection(Of ResourceHolder) = New ObservableCollection(Of ResourceHolder)

    ''' <summary>
    ''' Each activated data row becomes the edit target, and the slider panel is rebuilt for it.
    ''' </summary>
    Private Sub xamDataGrid_Resources_RecordActivatedDirect(sender As System.Object, e As Infragistics.Windows.DataPresenter.Events.RecordActivatedEventArgs)
        If TypeOf e.Record Is Infragistics.Windows.DataPresenter.DataRecord Then
            Dim rec As Infragistics.Windows.DataPresenter.DataRecord = e.Record
            Dim resHolder As ResourceHolder = TryCast(rec.DataItem, ResourceHolder)

            If resHolder IsNot Nothing Then
                SelectedResource = resHolder
                InitializeGradientTool()
            End If

        End If
    End Sub

    ''' <summary>
    ''' The clicked border's Tag holds a ResourceHolder, and its Gradient is assigned to the
    ''' selected resource. Both holders then refer to the same brush object until one of them is
    ''' edited.
    ''' </summary>
    Private Sub GradientBorder_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim gradientBorder As Border = sender

            ' The handler acts only when the left button is not held, for example on a right
            ' click.
            If e.LeftButton = MouseButtonState.Pressed Then Exit Sub
            Dim clickedHolder As ResourceHolder = gradientBorder.Tag

            SelectedResource.Gradient = clickedHolder.Gradient
            InitializeGradientTool()
        Catch ex As Exception
            WriteToErrorLog("SkinManager.GradientRectangle_MouseDown: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors every stop offset around the middle. An offset of 0.25 becomes 0.75 and 1 becomes 0,
    ''' while colors and start and end points are kept.
    ''' </summary>
    Private Sub imgReverseGradient_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If SelectedResource Is Nothing Then Exit Sub
        If SelectedResource.Gradient Is Nothing Then Exit Sub

        Try
            Dim lgbFinal As New LinearGradientBrush
            lgbFinal.StartPoint = SelectedResource.Gradient.StartPoint
            lgbFinal.EndPoint = SelectedResource.Gradient.EndPoint
            For i As Integer = 0 To SelectedResource.Gradient.GradientStops.Count - 1
                Dim gs As New GradientStop
                gs.Color = SelectedResource.Gradient.GradientStops(i).Color
                With gs
                    .Offset = (1 - SelectedResource.Gradient.GradientStops(i).Offset)
                End With
                lgbFinal.GradientStops.Add(gs)
            Next i
            ' The whole brush is replaced, and InitializeGradientTool then rebuilds the sliders to
            ' match the mirrored offsets.
            SelectedResource.Gradient = lgbFinal

            InitializeGradientTool()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub MenuItem_Open_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog()
        dlg.DefaultExt = ".xaml"
        dlg.Filter = "Resource Files (*.xaml)|*.xaml"

        Dim result As Nullable(Of Boolean) = dlg.ShowDialog()

        ' A cancelled dialog leaves FileName empty, so nothing is loaded.
        If dlg.FileName = "" Then Exit Sub

        Try
            Dim newSkin As ResourceDictionary
            Using skinFile As XmlReader = XmlReader.Create(dlg.FileName)
                ' The file must have a ResourceDictionary root; any other root fails the
                ' conversion and is reported in the message box.
                newSkin = XamlReader.Load(skinFile)
            End Using

            ' ApplySkin adds default brushes for missing keys before the grid is rebuilt from the
            ' new skin.
            ApplySkin(newSkin)

            ReloadResourceCollection()
            ' Reopening is needed because the wash dictionary of this instance still mirrors the
            ' old skin.
            ReOpenWindow()
        Catch ex As Exception
            MessageBox.Show("Error: " + ex.Message)
        End Try
    End Sub

    Private Sub MenuItem_Save_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim sb As New StringBuilder
            Dim sw As New StringWriter(sb)
            Dim xtw As New XmlTextWriter(sw)
            xtw.Formatting = Formatting.Indented

            ' The skin is serialized before the dialog opens, so a serialization failure reaches
            ' only the outer catch and the log.
            XamlWriter.Save(SkinManager.currentSkin, xtw)
            xtw.Close()

            Dim Dlg As New SaveFileDialog()
            Dlg.DefaultExt = ".xaml"
            Dlg.Filter = "Resource Files (*.xaml)|*.xaml"

            Dim result As Boolean? = Dlg.ShowDialog()

            ' A cancelled dialog leaves FileName empty, so the serialized text is discarded.
            If Dlg.FileName = "" Then Exit Sub

            Try
                ' StreamWriter replaces any existing file at the chosen path.
                Using sw2 As New StreamWriter(Dlg.FileName)
                    sw2.Write(sb.ToString())
                End Using
            Catch ex As Exception
                WriteToErrorLog("SkinManager.MenuItem_Save_Click: " & ex.Message)
                MessageBox.Show("Error: " & ex.Message)
            End Try
        Catch ex As Exception
            WriteToErrorLog("SkinManager.MenuItem_Save_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub MenuItem_OpenImages_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim Dlg As New System.Windows.Forms.FolderBrowserDialog()
            Dim result As System.Windows.Forms.DialogResult = Dlg.ShowDialog()

            ' Test result.
            Dim Visible As Boolean = (result <> System.Windows.Forms.DialogResult.None)

            ' A cancelled folder dialog leaves SelectedPath empty, so the current images stay
            ' applied.
            If Not String.IsNullOrEmpty(Dlg.SelectedPath) Then
                Dim folder As String = Dlg.SelectedPath
                Dim rd As New ResourceDictionary
                ' One candidate file is built per default image key. The key is kept and the path
                ' is derived from the default entry's source string.
                For Each de As DictionaryEntry In defaultSkinImages
                    Dim imagePath As String = de.Value.ToString()
                    ' Drops a fixed prefix of 50 characters from the default source string. The
                    ' remainder is turned into a relative Windows path under the chosen folder;
                    ' for example, a remainder "/x/y.png" becomes "\x\y.png" and is appended to
                    ' the folder.
                    imagePath = imagePath.Remove(0, 50)
                    imagePath = imagePath.Replace("/", "\")
                    imagePath = folder & imagePath
                    ' Images missing from the folder are left out of the new dictionary.
                    If File.Exists(imagePath) Then
                        rd.Add(de.Key, New BitmapImage(New Uri(imagePath)))
                    End If
                Next
                ' Replaces the whole current image dictionary with only the images that were
                ' found.
                ApplySkinImages(rd)
            End If
        Catch ex As Exception
            MessageBox.Show("error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the main window's PART_Background between Visible and Collapsed.
    ''' </summary>
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        If TryCast(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow).PART_Background.Visibility = Windows.Visibility.Visible Then
            TryCast(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow).PART_Background.Visibility = Windows.Visibility.Collapsed
        Else
            TryCast(DeltaFormsManager.GetOpenWindow(GetType(MainWindow)), MainWindow).PART_Background.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub SaveCustomizations()
        Try
            ' FileMode.Create truncates any earlier layout file. This runs on the global save
            ' event, on Closing and from ReOpenWindow.
            Using fs As FileStream = New FileStream(Globals.UserSettingsPath & "\SkinManagerGrid.xml", FileMode.Create)
                xamDataGrid_Resources.SaveCustomizations(fs)
                fs.Close()
            End Using

        Catch ex As Exception
            WriteToErrorLog("Error occurred while saving skingManager grid customization: " & ex.Message)
        End Try
    End Sub

    Public Property SelectedResource As ResourceHolder
        Get
            Return _selectedResource
        End Get
        Set(value As ResourceHolder)
            _selectedResource = value
            ' Raises a change notification so anything bound to the selected resource refreshes.
            OnPropertyChanged("SelectedResource")
        End Set
    End Property

    Private _selectedStopColor As Color
    Private _selectedResource As ResourceHolder
    Public Property SelectedStopColor As Color
        Get
            Return _selectedStopColor
        End Get
        Set(value As Color)
            _selectedStopColor = value

            Try
                Dim lgbFinal As New LinearGradientBrush
                If SelectedResource IsNot Nothing AndAlso SelectedResource.Gradient IsNot Nothing Then
                    lgbFinal.StartPoint = SelectedResource.Gradient.StartPoint
                    lgbFinal.EndPoint = SelectedResource.Gradient.EndPoint
                    For i As Integer = 0 To SelectedResource.Gradient.GradientStops.Count - 1
                        Dim gs As New GradientStop
                        gs.Offset = SelectedResource.Gradient.GradientStops(i).Offset
                        With gs
                            If i = selectedStopIndex Then
                                .Color = value
                            Else
                                .Color = SelectedResource.Gradient.GradientStops(i).Color
                            End If
                        End With
                        lgbFinal.GradientStops.Add(gs)
                    Next i
                    SelectedResource.Gradient = lgbFinal

                    ' Relies on the slider panel holding one slider per stop in stop order, which
                    ' InitializeGradientTool builds.
                    Dim slider As Slider = TryCast(StackPanelGradientStops.Children(selectedStopIndex), Slider)
                    slider.Foreground = New SolidColorBrush(value)
                ElseIf SelectedResource IsNot Nothing Then
                    SelectedResource.Color = value
                End If
            Catch ex As Exception
                WriteToErrorLog("SkinManager.SelectedGradientStopColor property set: " & ex.Message)
            End Try

            ' Raised even when there is no selected resource, so the color stays in step with its
            ' bound controls.
            OnPropertyChanged("SelectedStopColor")
        End Set
    End Property

    ''' <summary>
    ''' Index of the stop that SelectedStopColor edits; set by InitializeGradientTool and by a mouse
    ''' press on a slider.
    ''' </summary>
    Private selectedStopIndex As Integer = 0
    ''' <summary>
    ''' Clears and rebuilds the stop sliders for SelectedResource, then loads the first stop's
    ''' color, or the solid color, into SelectedStopColor. With no selection the panel is left
    ''' empty.
    ''' </summary>
    Private Sub InitializeGradientTool()
        Try
            StackPanelGradientStops.Children.Clear()

            If SelectedResource IsNot Nothing AndAlso SelectedResource.Gradient IsNot Nothing Then
                For i As Integer = 0 To SelectedResource.Gradient.GradientStops.Count - 1
                    Dim stopSlider As New Slider
                    With stopSlider
                        .Maximum = 1
                        .Minimum = 0
                        .LargeChange = 0.1
                        .SmallChange = 0.01
                        .Orientation = Orientation.Vertical
                        ' The range is 0 to 1, matching GradientStop offsets. The slider is
                        ' vertical and reversed, so offset 0 sits at its top.
                        .IsDirectionReversed = True
                        ' Tag carries the stop index, which both slider handlers use to find their
                        ' stop.
                        .Tag = i
                        .Background = Nothing
                        ' The value is set before ValueChanged is hooked up below, so initializing
                        ' a slider does not rebuild the brush.
                        .Value = SelectedResource.Gradient.GradientStops(i).Offset
                        .Foreground = New SolidColorBrush(SelectedResource.Gradient.GradientStops(i).Color)
                    End With
                    With stopSlider
                        AddHandler .PreviewMouseDown, AddressOf stopSlider_MouseDown
                        AddHandler .ValueChanged, AddressOf stopSlider_ValueChanged
                    End With
                    StackPanelGradientStops.Children.Add(stopSlider)
                Next i

                ' A gradient with no stops gets no sliders and no color update.
                If SelectedResource.Gradient.GradientStops.Count > 0 Then
                    selectedStopIndex = 0
                    ' Assigning the first stop's own color still rebuilds the gradient through the
                    ' setter, which leaves the colors as they were.
                    SelectedStopColor = SelectedResource.Gradient.GradientStops(0).Color
                End If
            ElseIf SelectedResource IsNot Nothing Then
                SelectedStopColor = SelectedResource.Color
            End If
        Catch ex As Exception
            WriteToErrorLog("SkinManager.InitializeGradientTool: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hooked to PreviewMouseDown, so the stop is selected before the slider handles the press and
    ''' changes its value.
    ''' </summary>
    Private Sub stopSlider_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim slider As Slider = sender
            selectedStopIndex = slider.Tag
            SelectedStopColor = SelectedResource.Gradient.GradientStops(selectedStopIndex).Color
        Catch ex As Exception
            WriteToErrorLog("SkinManager.stopSlider_MouseDown: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the gradient with the dragged slider's value as its stop's offset. Every other stop
    ''' and the start and end points are copied unchanged.
    ''' </summary>
    Private Sub stopSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        Try
            Dim slider As Slider = sender
            If SelectedResource IsNot Nothing AndAlso SelectedResource.Gradient IsNot Nothing Then

                Dim lgbFinal As New LinearGradientBrush
                lgbFinal.StartPoint = SelectedResource.Gradient.StartPoint
                lgbFinal.EndPoint = SelectedResource.Gradient.EndPoint
                For i As Integer = 0 To SelectedResource.Gradient.GradientStops.Count - 1
                    Dim gs As New GradientStop
                    gs.Color = SelectedResource.Gradient.GradientStops(i).Color
                    With gs
                        ' The boxed index in Tag is compared to the loop index, so each slider
                        ' edits only its own stop.
                        If i = slider.Tag Then
                            .Offset = slider.Value
                        Else
                            .Offset = SelectedResource.Gradient.GradientStops(i).Offset
                        End If
                    End With
                    lgbFinal.GradientStops.Add(gs)
                Next i
                SelectedResource.Gradient = lgbFinal
            End If

        Catch ex As Exception
            WriteToErrorLog("SkinManager.stopSlider_ValueChanged: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exposes the shared skin list from SkinManager, which the combo's items are expected to come
    ''' from.
    ''' </summary>
    Public ReadOnly Property SkinsCollection As ObservableCollection(Of DeltaSkin)
        Get
            Return SkinManager.SkinsCollection
        End Get
    End Property


    ''' <summary>
    ''' The application's merged dictionaries, fetched on first use by ApplySkin or ApplySkinImages.
    ''' </summary>
    Private appResources As Collection(Of ResourceDictionary)

    ''' <summary>
    ''' Swaps the active skin in the application resources. The previous currentSkin is removed, and
    ''' then newSkin is changed to hold every default key it lacks.
    ''' </summary>
    Private Sub ApplySkin(newSkin As ResourceDictionary)

        If appResources Is Nothing Then appResources = Application.Current.Resources.MergedDictionaries

        If SkinManager.currentSkin IsNot Nothing Then
            appResources.Remove(SkinManager.currentSkin)
        End If

        For Each s As Object In defaultSkin.Keys
            ' The ResourceDictionary indexer returns Nothing for a missing key, so such keys get
            ' the default brush while keys already present keep their own value.
            If newSkin(s) Is Nothing Then
                newSkin.Add(s, defaultSkin(s))
            End If
        Next

        ' currentSkin is updated before the dictionary is merged, so a later call can remove this
        ' dictionary again.
        SkinManager.currentSkin = newSkin
        If newSkin IsNot Nothing Then
            appResources.Add(newSkin)
        End If

    End Sub

    ''' <summary>
    ''' Works like ApplySkin for the image dictionary, but adds no defaults for missing keys.
    ''' </summary>
    Private Sub ApplySkinImages(newSkin As ResourceDictionary)

        If appResources Is Nothing Then appResources = Application.Current.Resources.MergedDictionaries

        If SkinManager.currentSkinImages IsNot Nothing Then
            appResources.Remove(SkinManager.currentSkinImages)
        End If

        SkinManager.currentSkinImages = newSkin
        If newSkin IsNot Nothing Then
            appResources.Add(newSkin)
        End If

    End Sub

    ''' <summary>
    ''' Setting Source loads the XAML dictionary from the given path, relative to the application.
    ''' </summary>
    Public Function LoadResources(dictionaryName As String) As ResourceDictionary
        Dim resourceDictionary As New ResourceDictionary()
        resourceDictionary.Source = New Uri(dictionaryName, UriKind.Relative)

        Return resourceDictionary
    End Function


    ''' <summary>
    ''' Applies the skin named by the selected item through SkinManager, then reopens the window so
    ''' the grid and wash dictionary reflect it.
    ''' </summary>
    Private Sub combo_ChangeSkin_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Try
            Dim skin As DeltaSkin = combo_ChangeSkin.SelectedItem
            Dim className As String = skin.Name
            SkinManager.ApplySkin(className, True)
            ReOpenWindow()
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub combo_HueSoftBlend_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Try
            ' The selected item's Value becomes the washer's WashMode; a missing washer leaves the
            ' choice unused.
            Dim item As ComboBoxDataItem = combo_HueSoftBlend.SelectedItem
            If ResWash IsNot Nothing Then
                ResWash.WashMode = item.Value
            End If
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub buttonApply_Click(sender As Object, e As RoutedEventArgs)

        Try

            ' Washes the private copies in ResWashDictionary with the picked color. The washed
            ' brushes are then copied back into the grid's holders.
            ResWash.WashColor = ResWasherColorPicker.SelectedColor
            ResWash.WashResources()

            'update resource collection

            For Each res As ResourceHolder In ResourcesCollection
                If res.Gradient IsNot Nothing Then
                    'test if it is found on resource dictionary, if just found on application resources, do not washed
                    Dim lgbFinal As New LinearGradientBrush

                    ' A key missing from the wash dictionary yields Nothing, and the holder keeps
                    ' its current brush.
                    Dim generatedGradient As LinearGradientBrush = ResWash.SourceDictionary(res.ResourceKey)
                    If generatedGradient IsNot Nothing Then

                        lgbFinal.StartPoint = generatedGradient.StartPoint
                        lgbFinal.EndPoint = generatedGradient.EndPoint

                        For Each gs As GradientStop In generatedGradient.GradientStops

                            ' Copies the stops into new GradientStop objects, so the holder never
                            ' shares stops with the washed dictionary.
                            lgbFinal.GradientStops.Add(New GradientStop(gs.Color, gs.Offset))
                        Next

                        res.Gradient = lgbFinal
                    End If
                Else
                    ' The wash dictionary value is cast straight to SolidColorBrush; a value of
                    ' another type throws and is reported in the message box.
                    Dim generatedBrush As SolidColorBrush = ResWash.SourceDictionary(res.ResourceKey)
                    If generatedBrush IsNot Nothing Then
                        res.Color = generatedBrush.Color
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try

    End Sub

    Private Sub btnExportSelectedValues_Click(sender As Object, e As RoutedEventArgs)
        For Each rec In Me.xamDataGrid_Resources.SelectedItems.Records

        Next
    End Sub
End Class
