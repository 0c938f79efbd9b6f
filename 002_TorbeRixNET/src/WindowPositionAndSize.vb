' Holds a window's name, position, size and state as bindable properties and stores them as XML in
' a file named after the window under the user settings path. Save and Load have the signatures of
' a window's Closing and Loaded handlers. The position and size setters take effect only while
' State is Normal, so a maximized or minimized window does not overwrite the last normal bounds.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows

Public Class WindowPositionAndSize
    Implements INotifyPropertyChanged

#Region "Name"

    Private _name As String = ""

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property

#End Region

#Region "Width"

    ''' <summary>
    ''' These defaults stay in force when no saved file exists: 600 by 500 at left 100, top 50.
    ''' </summary>
    Private _width As Double = 600

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            ' Ignored unless State is Normal, so bounds reported while the window is maximized or
            ' minimized are dropped and the last normal bounds are kept. Height, Top and Left
            ' follow the same rule.
            If State = WindowState.Normal Then
                _width = value
                OnPropertyChanged("Width")
            End If
        End Set
    End Property

#End Region

#Region "Height"

    Private _height As Double = 500

    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            If State = WindowState.Normal Then
                _height = value
                OnPropertyChanged("Height")
            End If
        End Set
    End Property

#End Region

#Region "Top"

    Private _top As Double = 50

    Public Property Top() As Double
        Get
            Return _top
        End Get
        Set(ByVal value As Double)
            If State = WindowState.Normal Then
                _top = value
                OnPropertyChanged("Top")
            End If
        End Set
    End Property

#End Region

#Region "Left"

    Private _left As Double = 100

    Public Property Left() As Double
        Get
            Return _left
        End Get
        Set(ByVal value As Double)
            If State = WindowState.Normal Then
                _left = value
                OnPropertyChanged("Left")
            End If
        End Set
    End Property

#End Region

#Region "State"

    ''' <summary>
    ''' Starts as WindowState.Normal, the enum's zero value, so a new instance accepts bounds.
    ''' </summary>
    Private _state As WindowState

    Public Property State() As WindowState
        Get
            Return _state
        End Get
        Set(ByVal value As WindowState)
            _state = value
            OnPropertyChanged("State")
        End Set
    End Property

#End Region

    Public Sub Save(sender As Object, e As CancelEventArgs)

        ' Serializes this whole object to Name plus .xml under UserSettingsPath, overwriting the
        ' file. Nothing is written when Name is empty or the path is Nothing. Errors are logged
        ' rather than thrown, and the CancelEventArgs is never touched, so a failed save does not
        ' block closing.
        Dim x As New System.Xml.Serialization.XmlSerializer(Me.GetType())

        If (Name = "") Then
            Return
        End If

        Dim wpPath As String = String.Format("{0}\{1}.xml", TorbeRix.NET.Globals.UserSettingsPath, Name)
        Dim writer As IO.StreamWriter = Nothing

        Try
            If Globals.UserSettingsPath IsNot Nothing Then
                writer = New IO.StreamWriter(wpPath, False)
                If writer IsNot Nothing Then
                    x.Serialize(writer, Me)
                    writer.Close()
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Error saving Window position and size, window name : " & Name & "  exception : " & ex.Message)
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Sub

    Public Sub Load(sender As Object, e As RoutedEventArgs)
        ' Reads the file into a temporary instance and copies its values onto this one. Save
        ' writes the properties in declaration order, with State after the bounds, so the
        ' temporary's State is still Normal while its bounds are filled in and those bounds are
        ' kept.
        Dim x As New System.Xml.Serialization.XmlSerializer(Me.GetType())

        If (Name = "") Then
            Return
        End If

        Dim wpPath As String = String.Format("{0}\{1}.xml", TorbeRix.NET.Globals.UserSettingsPath, Name)
        Dim reader As IO.StreamReader = Nothing
        Dim _WindowPositionAndSize As WindowPositionAndSize

        Try
            If Globals.UserSettingsPath IsNot Nothing AndAlso File.Exists(wpPath) Then
                reader = New IO.StreamReader(wpPath, False)
                If reader IsNot Nothing Then
                    _WindowPositionAndSize = x.Deserialize(reader)
                    If _WindowPositionAndSize IsNot Nothing Then
                        Height = _WindowPositionAndSize.Height
                        Width = _WindowPositionAndSize.Width
                        Left = _WindowPositionAndSize.Left
                        Top = _WindowPositionAndSize.Top
                        ' State is copied last, so the bounds above are accepted or dropped
                        ' according to this instance's State before the load. If it is already
                        ' Maximized, the saved bounds are ignored and only the state is restored.
                        State = _WindowPositionAndSize.State
                    End If
                    reader.Close()
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Error loading window size and position, window name : " & Name & "  exception : " & ex.Message)
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Sub

#Region "INotify Property Implementation"

    Public Sub OnPropertyChanged(propertyName As String)
        ' Subscriber exceptions are caught and discarded, so a failing listener does not interrupt
        ' the setters.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Catch ex As Exception

        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
