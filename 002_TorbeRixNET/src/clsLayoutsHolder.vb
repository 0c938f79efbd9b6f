Imports System.Xml.Linq
Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Instances are persisted whole with BinaryFormatter to UserLayouts.dat, so every serializable
''' field below becomes part of the saved file format.
''' </summary>
<Serializable()>
Public Class clsLayoutsHolder
    ''' <summary>
    ''' Written into the formatVersion attribute of each saved grid layout when layouts are loaded.
    ''' </summary>
    Const GRID_LAYOUT_FORMAT_VERSION As Double = 1.6

    <NonSerialized()>
    Public Shared defaultLayoutPath As String = String.Empty

    Public Property UserLayouts() As New ObservableCollection(Of Layout)
    ''' <summary>
    ''' Checked by the logout handler; when True, logging out does not write the layouts to disk.
    ''' </summary>
    Public Property DontSaveOnLogout As Boolean

    Public Sub New()
        ' A holder built with New saves itself on logout. Deserialization does not run this
        ' constructor, which is why LoadLayouts attaches the same handler to the object it reads.
        AddHandler Globals.DeltaEvents.LogOutEvent,
            Sub() If Not DontSaveOnLogout Then SaveLayouts()
    End Sub

    Public Shared Function LoadLayouts() As clsLayoutsHolder
        Try
            Dim isDefault As Boolean
            Try
                defaultLayoutPath = System.IO.Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName)
                defaultLayoutPath &= "\Resources\DefaultPlatformLayouts.dat"
            Catch ex As Exception
                WriteToErrorLog("Error finding DefaultPlatformLayouts.dat file: " & ex.Message)
            End Try

            ' The user's own file wins. The bundled default file is used only when the user file
            ' is absent, and an empty holder is returned when both are absent.
            Dim filePath As String = String.Format("{0}\UserLayouts.dat", Globals.UserSettingsPath)
            If IO.File.Exists(filePath) = False Then
                If IO.File.Exists(defaultLayoutPath) Then
                    filePath = defaultLayoutPath
                    isDefault = True
                Else
                    Return New clsLayoutsHolder
                End If
            End If

            ' Passing True for loadDefaultLayoutOnError lets a corrupt user file be replaced by
            ' the defaults. isDefault stops a failing default file from being deleted.
            Return LoadLayouts(filePath, True, isDefault)
        Catch ex As Exception
            WriteToErrorLog("Error while loading user layouts (1) : " & ex.Message)
        End Try
    End Function

    Public Shared Function LoadLayouts(filePath As String, Optional loadDefaultLayoutOnError As Boolean = False, Optional defaultLayoutsLoaded As Boolean = False) As clsLayoutsHolder
        Try
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim result As clsLayoutsHolder = Nothing

            ' At most two attempts. For example, if attempt 0 fails on the user file (and
            ' loadDefaultLayoutOnError is True), that file is deleted and attempt 1 reads the
            ' default file. If attempt 1 also fails, defaultLayoutsLoaded is now True, so the loop
            ' exits with result still Nothing.
            For returnAttempt As Integer = 0 To 1
                Try
                    Using fs As New System.IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
                        result = CType(bf.Deserialize(fs), clsLayoutsHolder)
                        fs.Close()
                        Exit For
                    End Using
                Catch ex As Exception
                    WriteToErrorLog("Error while loading clsLayoutsHolder filePath : " & filePath & "  Execpition: " & ex.Message)
                    If (defaultLayoutsLoaded = False) And loadDefaultLayoutOnError Then
                        Try
                            ' Failure to delete is ignored so the fallback to the default file
                            ' still happens.
                            System.IO.File.Delete(filePath)
                            WriteToErrorLog("User settings file deleted: " & filePath)
                        Catch ex2 As Exception
                        End Try

                        filePath = defaultLayoutPath
                        defaultLayoutsLoaded = True
                    Else
                        ' Reached when fallback is disabled or the default file has already been
                        ' tried; result stays Nothing and an empty holder is returned.
                        Exit For
                    End If
                End Try
            Next

            If result IsNot Nothing Then
                ' BinaryFormatter creates the object without calling New, so the save-on-logout
                ' subscription from the constructor has to be added here by hand.
                AddHandler Globals.DeltaEvents.LogOutEvent,
                    Sub() If Not result.DontSaveOnLogout Then result.SaveLayouts()

                'Updating data grid layouts to current version.
                Try
                    ' Every stored grid layout is rewritten so its formatVersion matches
                    ' GRID_LAYOUT_FORMAT_VERSION. Any exception here is logged, and the holder is
                    ' still returned with whichever layouts were already updated.
                    For Each layout In result.UserLayouts
                        If layout.QuotesGridLayout IsNot Nothing Then
                            For i As Integer = 0 To layout.QuotesGridLayout.Length - 1
                                layout.QuotesGridLayout(i) = SetGridLayoutVersionFormat(layout.QuotesGridLayout(i))
                            Next
                        End If

                        layout.PositionsGridLayout = SetGridLayoutVersionFormat(layout.PositionsGridLayout)
                        layout.OrdersGridLayout = SetGridLayoutVersionFormat(layout.OrdersGridLayout)
                        layout.L2OrdersGridLayout = SetGridLayoutVersionFormat(layout.L2OrdersGridLayout)
                        layout.GATOrdersGridLayout = SetGridLayoutVersionFormat(layout.GATOrdersGridLayout)
                    Next
                Catch ex As Exception
                    WriteToErrorLog("Error loading default grids user layouts: " & ex.Message)
                End Try

                Return result
            End If
        Catch ex As Exception
            WriteToErrorLog("Error while loading user layouts (1) : " & ex.Message)
        End Try

        ' Any failure path ends here, so callers of this overload get an empty holder rather than
        ' Nothing.
        Return New clsLayoutsHolder
    End Function

    Public Sub SaveLayouts()
        Try
            Me.SaveLayouts(String.Format("{0}\UserLayouts.dat", Globals.UserSettingsPath))
        Catch ex As Exception
            WriteToErrorLog("Error while saving user layouts: " & ex.Message)
        End Try
    End Sub

    Public Sub SaveLayouts(path As String)
        Try

            Dim bf2 As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' FileMode.Create truncates an existing file, so the previous contents are replaced by
            ' the current state.
            Using fs As New System.IO.FileStream(path, IO.FileMode.Create)
                bf2.Serialize(fs, Me)
                fs.Close()
            End Using
        Catch ex As Exception
            WriteToErrorLog("Error while saving user layouts (1): " & ex.Message)
        End Try
    End Sub

    Public Shared Function SetGridLayoutVersionFormat(SavedLayout As String) As String
        Try
            ' The layout must be a well-formed XML string with a root element named
            ' xamDataPresenter that already has a formatVersion attribute. Otherwise the exception
            ' is caught and the input string is returned unchanged, which includes Nothing.
            Dim _xml As XDocument = XDocument.Load(New IO.StringReader(SavedLayout))
            _xml.Element("xamDataPresenter").Attribute("formatVersion").Value = GRID_LAYOUT_FORMAT_VERSION.ToString

            ' The XML is saved through a UTF-8 string writer and returned as the new layout
            ' string.
            Using sw As New TorbeRix.NET.Classes.Utf8StringWriter
                _xml.Save(sw)
                SetGridLayoutVersionFormat = sw.ToString
            End Using
        Catch ex As Exception
            WriteToErrorLog("LayoutHolder Shared Function SetGridLayoutVersionFormat: " & ex.Message)
            SetGridLayoutVersionFormat = SavedLayout
        End Try
    End Function
End Class

<System.Serializable()>
Public Class Layout 'It is saved in UserLayouts.
    Implements INotifyPropertyChanged

    Public Property Name As String
    Public Property PlatformLayout As String

    ''' <summary>
    ''' Four flags, all False by default; a new Layout starts with none of them set.
    ''' </summary>
    Public Property TabIsInTileView As Boolean() = {False, False, False, False}

    Private _tileWidth As Double = 200.0
    Public Property TileWidth As Double
        Get
            Return _tileWidth
        End Get
        Set(value As Double)
            _tileWidth = value
            OnPropertyChanged("TileWidth")
        End Set
    End Property

    Private _watchWinWidth As Double = 200.0
    Public Property WatchWinWidth As Double
        Get
            Return _watchWinWidth
        End Get
        Set(value As Double)
            _watchWinWidth = value
            OnPropertyChanged("WatchWinWidth")
        End Set
    End Property

    Public Property MainWindowExpanded() As Boolean = True
    Public Property MainWindowPlacementString() As String = String.Empty

    ''' <summary>
    ''' New String(3) {} allocates four slots (indices 0 to 3), each Nothing until a grid layout is
    ''' stored. LoadLayouts upgrades each slot in turn.
    ''' </summary>
    Private _quotesGridLayout As String() = New String(3) {}
    Public Property QuotesGridLayout As String()
        Get
            Return _quotesGridLayout
        End Get
        Set(value As String())
            _quotesGridLayout = value
        End Set
    End Property

    Public Property PositionsGridLayout As String
    Public Property OrdersGridLayout As String
    Public Property L2OrdersGridLayout As String
    Public Property GATOrdersGridLayout As String


    ''' <summary>
    ''' No initializer, so this stays Nothing until a caller assigns a collection.
    ''' </summary>
    Public Property PriceWindows() As ObservableCollection(Of PriceWindowLayout)

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed, so a failing subscriber cannot
    ''' break the TileWidth or WatchWinWidth setters.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The handlers (bindings of the layout windows) are not saved with the layout.
    ''' </summary>
    <NonSerialized()>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                     Implements INotifyPropertyChanged.PropertyChanged
End Class

<System.Serializable()>
Public Class PriceWindowLayout
    ''' <summary>
    ''' One saved price window: the instrument it shows and its window placement text.
    ''' </summary>
    Public Property InstrumentID As Long
    Public Property Placement As String
End Class
