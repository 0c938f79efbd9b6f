Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The login form's remembered choices, kept as XML in the user's application data folder.
''' </summary>
Public Class clsLoginSettings
    ''' <summary>
    ''' The one file name both LoadLoginSettings and SaveLoginSettings use, through FilePath, so the
    ''' two always read and write the same file.
    ''' </summary>
    Private Const FILE_NAME As String = "loginSettings.xml"

    Public Property RememberMe As Boolean
    ''' <summary>
    ''' XmlSerializer builds the object with its parameterless constructor and sets only the
    ''' elements found in the file. A file missing an element therefore keeps these initial values,
    ''' such as Demo here and "" for the names.
    ''' </summary>
    Public Property LiveDemo As AccountType = AccountType.Demo
    Public Property UserNameDemo As String = ""
    Public Property UserNameLive As String = ""
    Public Property Language As String = ""
    Public Property https As Boolean

    Private Shared ReadOnly Property FilePath As String
        Get
            ' This is recomputed on each access, so it follows any change to
            ' Globals.UserApplicationDataFolderPath.
            Return Path.Combine(Globals.UserApplicationDataFolderPath, FILE_NAME)
        End Get
    End Property

    ''' <summary>
    ''' The saved settings, or new ones when none are saved or the file can't be read.
    ''' </summary>
    Public Shared Function LoadLoginSettings() As clsLoginSettings
        Try
            ' With no saved file, the code falls through to a fresh instance holding the default
            ' values.
            If File.Exists(FilePath) Then
                Using stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Return DirectCast(New XmlSerializer(GetType(clsLoginSettings)).Deserialize(stream), clsLoginSettings)
                End Using
            End If
        Catch ex As Exception
            ' A failure, such as unreadable or malformed XML, is only logged, and the caller still
            ' gets defaults.
            WriteToErrorLog("LoadLoginSettings: " & ex.Message)
        End Try
        Return New clsLoginSettings
    End Function

    Public Sub SaveLoginSettings()
        Try
            ' CreateDirectory does nothing when the folder exists. Without it, the FileStream
            ' below would fail on a first run.
            Directory.CreateDirectory(Globals.UserApplicationDataFolderPath)
            ' FileMode.Create empties an existing file first, so no tail of an older, longer save
            ' is left behind.
            Using stream As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Dim serializer As New XmlSerializer(GetType(clsLoginSettings))
                serializer.Serialize(stream, Me)
            End Using
        Catch ex As Exception
            ' A failed save is only logged; the caller is not told.
            WriteToErrorLog("SaveLoginSettings: " & ex.Message)
        End Try
    End Sub
End Class
