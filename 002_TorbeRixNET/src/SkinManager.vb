' Switches the application's WPF look at run time by swapping two merged resource dictionaries, a
' skin and its images, in the application's resources. It then pushes derived values outward: a
' default drawing color for chart objects, a chart skin change event and the Level2 background
' brushes. ApplySkin(String) is the entry point. It relies on the shared currentSkin and
' currentSkinImages fields to know which dictionaries to remove before adding new ones.
' Separately, LoadDefaultChartsSkin maps the saved chart skin name to a predefined FormulaSkin and
' applies any customizations from an XML file in the user settings folder; SaveDefaultChartsSkin
' writes that file.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports ValraNorObject

Public Class SkinManager

    ''' <summary>
    ''' Captured once, when the class is first used, so Application.Current must already exist.
    ''' Every add and remove below edits this live list, and WPF re-resolves dynamic resources when
    ''' it changes.
    ''' </summary>
    Private Shared appResources As Collection(Of ResourceDictionary) = Application.Current.Resources.MergedDictionaries
    ''' <summary>
    ''' Kept so the next switch can remove exactly this dictionary; LoadLevel2Colors also reads
    ''' brushes from it.
    ''' </summary>
    Public Shared currentSkin As ResourceDictionary
    Public Shared currentSkinImages As ResourceDictionary

    ''' <summary>
    ''' Name must match the folder and file names under Styles\Skins that ApplySkin builds.
    ''' ChartSkinName is the value raised for the chart skin change, and DisplayName is the text
    ''' shown for the entry.
    ''' </summary>
    Public Shared SkinsCollection As New ObservableCollection(Of DeltaSkin) From _
             {New DeltaSkin With {.Name = "Default", .DisplayName = "Blue", .ChartSkinName = "BlueRed"}, _
             New DeltaSkin With {.Name = "DarkBlue", .DisplayName = "Dark - B", .ChartSkinName = "DarkBlue"}, _
             New DeltaSkin With {.Name = "DarkGreen", .DisplayName = "Dark - G", .ChartSkinName = "DarkGreen"}}

    Public Shared Sub ApplySkin(ByVal skinName As String, Optional ByVal changeChartSkin As Boolean = True)
        ' For skinName "DarkBlue" these are Styles\Skins\DarkBlue\DarkBlue.xaml and
        ' Styles\Skins\DarkBlue\DarkBlueImages.xaml, used as relative URIs.
        Dim skinPath As String = String.Format("Styles\Skins\{0}\{0}.xaml", skinName)
        Dim skinImagesPath As String = String.Format("Styles\Skins\{0}\{0}Images.xaml", skinName)

        'load skin resources
        Dim skin As ResourceDictionary = Nothing
        Dim skinImages As ResourceDictionary = Nothing
        ' Loading happens here, so a missing or malformed file throws and is only logged. Both
        ' dictionaries must load before anything changes, so on failure the current skin stays
        ' merged.
        Try
            skin = LoadResources(skinPath)
            skinImages = LoadResources(skinImagesPath)
        Catch ex As Exception
            Util1.WriteToErrorLog("SkinManager ApplySkin(skinName), loadResource error: " & ex.Message)
        End Try

        If (skin IsNot Nothing) AndAlso (skinImages IsNot Nothing) Then
            ApplySkin(skin)
            ApplySkinImages(skinImages)

            Try
                ' The resource's ARGB bytes are copied into a System.Drawing.Color for chart
                ' drawing objects. Any exception from the lookup or conversion is swallowed, so
                ' the switch still completes.
                Dim colorWindows As Windows.Media.Color = skin.Item("DChartObjectsDefaultColor")
                Dim defaultColor As System.Drawing.Color = System.Drawing.Color.FromArgb(colorWindows.A, colorWindows.R, colorWindows.G, colorWindows.B)
                ValraNor.Finance.FormulaSkin.DefaultDrawingObjectsColor = defaultColor
            Catch ex As Exception

            End Try

            ' Raises the event for each entry whose Name equals skinName; a skin missing from
            ' SkinsCollection changes no chart skin.
            If changeChartSkin Then
                'on skin change apply chart skin also
                For Each sk As DeltaSkin In SkinsCollection
                    If sk.Name = skinName Then
                        Globals.DeltaEvents.RaiseSetChartSkin(sk.ChartSkinName)
                    End If
                Next
            End If

            Try
                ' Must run after ApplySkin(skin), because it reads from currentSkin.
                LoadLevel2Colors()
            Catch ex As Exception
                Util1.WriteToErrorLog("Error while loading level2 colors: " & ex.Message)
            End Try
            ' Saved only when both dictionaries loaded, so a failed switch keeps the previously
            ' saved name.
            Globals.UserSettings.SkinName = skinName
        End If
    End Sub

    ''' <summary>
    ''' Copies brushes keyed Level2OfferBackColor1 to Level2OfferBackColor9 into slots 1 to 9 of the
    ''' global array. A missing key yields Nothing, and that slot keeps its old brush. A resource of
    ''' another type throws, which the caller logs, and later slots stay unchanged.
    ''' </summary>
    Private Shared Sub LoadLevel2Colors()
        For i As Integer = 1 To 9
            Dim c As Windows.Media.SolidColorBrush = DirectCast(currentSkin("Level2OfferBackColor" & i.ToString()), Windows.Media.SolidColorBrush)
            If c IsNot Nothing Then Globals.Level2backgroundBrushes(i) = c
        Next
    End Sub

    ''' <summary>
    ''' Applies the skin.
    ''' </summary>
    ''' <param name="skin">The skin.</param>
    Private Shared Sub ApplySkin(ByVal skin As ResourceDictionary)
        ' Removing the previous dictionary first keeps skins from stacking; passing Nothing just
        ' removes the current one.
        If currentSkin IsNot Nothing Then
            appResources.Remove(currentSkin)
        End If

        currentSkin = skin
        If skin IsNot Nothing Then
            appResources.Add(skin)
        End If
    End Sub

    ''' <summary>
    ''' Same swap as ApplySkin(ResourceDictionary), tracked through currentSkinImages.
    ''' </summary>
    Private Shared Sub ApplySkinImages(ByVal skinImages As ResourceDictionary)
        If currentSkinImages IsNot Nothing Then
            appResources.Remove(currentSkinImages)
        End If

        currentSkinImages = skinImages
        If skinImages IsNot Nothing Then
            appResources.Add(skinImages)
        End If
    End Sub

    ''' <summary>
    ''' Loads the resources.
    ''' </summary>
    ''' <param name="dictionaryName">Name of the dictionary.</param>
    ''' <returns></returns>
    Private Shared Function LoadResources(ByVal dictionaryName As String) As ResourceDictionary
        Dim dic As New ResourceDictionary()
        ' Assigning Source makes WPF load and parse the file at once, so errors reach the caller
        ' here rather than later.
        dic.Source = New Uri(dictionaryName, UriKind.Relative)
        Return dic
    End Function

    Public Shared Sub LoadDefaultChartsSkin()
        ' Unknown or empty names fall back to BlueRed, the same chart skin the Default application
        ' skin raises.
        Select Case Globals.UserSettings.ChartSkinName
            Case "Classic"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.Classic
            Case "GreenWhite"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.GreenWhite
            Case "CyanGreen"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.CyanGreen
            Case "OceanBlue"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.OceanBlue
            Case "RedBlack"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.RedBlack
            Case "BlueRed"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.BlueRed
            Case "DarkGreen"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.DarkGreen
            Case "DarkBlue"
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.DarkBlue
            Case Else
                Globals.UserSettings.ChartSkin = ValraNor.Finance.FormulaSkin.BlueRed
        End Select


        ' Customizations in this file are passed, together with the predefined skin chosen above,
        ' to ObjectDesignerForm.ApplyLoadedSkin. Deserialization errors are not caught here and
        ' reach the caller.
        If System.IO.File.Exists(Globals.UserSettingsPath & "\allChartsSkin.chs") Then
            Dim XmlField As New System.Xml.Serialization.XmlSerializer(GetType(ObjectDesignerForm.Skin_HolderClass))
            Dim skinHolderField As ObjectDesignerForm.Skin_HolderClass = Nothing
            Using fstream As New System.IO.FileStream(Globals.UserSettingsPath & "\allChartsSkin.chs", IO.FileMode.Open)
                Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(fstream)
                    skinHolderField = DirectCast(XmlField.Deserialize(reader), ObjectDesignerForm.Skin_HolderClass)
                End Using
            End Using
            If skinHolderField IsNot Nothing AndAlso Globals.UserSettings.ChartSkin IsNot Nothing Then
                ObjectDesignerForm.ApplyLoadedSkin(skinHolderField, Globals.UserSettings.ChartSkin)
            End If
        End If
    End Sub

    Public Shared Sub SaveDefaultChartsSkin()
        ' Nothing is saved until a chart skin has been assigned, for example by
        ' LoadDefaultChartsSkin.
        If Globals.UserSettings.ChartSkin Is Nothing Then Exit Sub
        Dim currentSkinHolder As ObjectDesignerForm.Skin_HolderClass = New ObjectDesignerForm.Skin_HolderClass(Globals.UserSettings.ChartSkin)
        Dim XmlField As New System.Xml.Serialization.XmlSerializer(GetType(ObjectDesignerForm.Skin_HolderClass))
        ' Overwrites the same file that LoadDefaultChartsSkin reads.
        Dim TextWriter As New IO.StreamWriter(Globals.UserSettingsPath & "\allChartsSkin.chs")
        XmlField.Serialize(TextWriter, currentSkinHolder)
        TextWriter.Close()
    End Sub


End Class

Public Class DeltaSkin
    Public Property Name As String
    Public Property DisplayName As String
    Public Property ChartSkinName As String
End Class
