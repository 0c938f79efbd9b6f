Imports System.Xml.Serialization

Namespace DeltaUserSettings

    ''' <summary>
    ''' The user's settings, Globals.UserSettings; frmSettings binds them as GeneralSettings and
    ''' the chart XAML through Globals.Current.
    ''' </summary>
    Public Class clsUserSettings
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' A get-only property is left out by XmlSerializer, so this limit is never written to
        ''' userSettings.xml and always reads 400. Bindings can still reach it through the settings
        ''' object.
        ''' </summary>
        Public ReadOnly Property MAX_TILE_WIDTH As Double
            Get
                Return 400
            End Get
        End Property

        ''' <summary>
        ''' Always 150. TileWidth's default of 200 lies between the two limits, but TileWidth's
        ''' setter does not clamp to them.
        ''' </summary>
        Public ReadOnly Property MIN_TILE_WIDTH As Double
            Get
                Return 150
            End Get
        End Property

        ''' <summary>
        ''' Each nested settings object is created as the field starts. When the file has no element
        ''' for it, deserialization keeps this default instance.
        ''' </summary>
        Private _MainWindowSettings As clsMainWindowSettings = New clsMainWindowSettings
        Public Property MainWindowSettings As clsMainWindowSettings
            Get
                Return _MainWindowSettings
            End Get
            Set(ByVal value As clsMainWindowSettings)
                _MainWindowSettings = value
                OnPropertyChanged("MainWindowSettings")
            End Set
        End Property

        Private _SignalsSettings As clsSignalsSettings = New clsSignalsSettings
        Public Property SignalsSettings As clsSignalsSettings
            Get
                Return _SignalsSettings
            End Get
            Set(ByVal value As clsSignalsSettings)
                _SignalsSettings = value
                OnPropertyChanged("SignalsSettings")
            End Set
        End Property

        ''' <summary>
        ''' Four tab settings exist by default. On load, XmlSerializer builds a new array from the
        ''' saved items and passes it to the setter, so the length then follows the file. Changing
        ''' an item in place does not raise QuotesControlSettingsArray.
        ''' </summary>
        Private _QuotesControlSettingsArray As clsQuotesControlSettings() = {New clsQuotesControlSettings, New clsQuotesControlSettings, New clsQuotesControlSettings, New clsQuotesControlSettings}
        Public Property QuotesControlSettingsArray As clsQuotesControlSettings()
            Get
                Return _QuotesControlSettingsArray
            End Get
            Set(ByVal value As clsQuotesControlSettings())
                _QuotesControlSettingsArray = value
                OnPropertyChanged("QuotesControlSettingsArray")
            End Set
        End Property

        ''' <summary>
        ''' NEW_MarketMoveNotification forwards to this object's Enabled. Assigning a new object
        ''' here raises only MarketMoveSettings.
        ''' </summary>
        Private _MarketMoveSettings As clsMarketMoveSettings = New clsMarketMoveSettings
        Public Property MarketMoveSettings As clsMarketMoveSettings
            Get
                Return _MarketMoveSettings
            End Get
            Set(ByVal value As clsMarketMoveSettings)
                _MarketMoveSettings = value
                OnPropertyChanged("MarketMoveSettings")
            End Set
        End Property

        ''' <summary>
        ''' Empty here, but the constructor replaces it with the company default whenever
        ''' Globals.Company is set.
        ''' </summary>
        Private _SkinName As String = ""
        Public Property SkinName As String
            Get
                Return _SkinName
            End Get
            Set(ByVal value As String)
                _SkinName = value
                OnPropertyChanged("SkinName")
            End Set
        End Property

        Private _ChartSkinName As String = ""
        Public Property ChartSkinName As String
            Get
                Return _ChartSkinName
            End Get
            Set(ByVal value As String)
                _ChartSkinName = value
                OnPropertyChanged("ChartSkinName")
            End Set
        End Property

        ''' <summary>
        ''' WatchWinHeight divides by this ratio. Because Double division does not throw, a ratio of
        ''' 0 gives an infinite height.
        ''' </summary>
        Private _widthHeighRatio As Double = 1.5
        Public Property widthHeighRatio As Double
            Get
                Return _widthHeighRatio
            End Get
            Set(ByVal value As Double)
                _widthHeighRatio = value
                OnPropertyChanged("widthHeighRatio")
            End Set
        End Property

        ''' <summary>
        ''' Both the visible candle count and MaxSavedQuotes default to 100.
        ''' </summary>
        Private _ChartVisibleCandlesCount As Integer = 100
        Public Property ChartVisibleCandlesCount As Integer
            Get
                Return _ChartVisibleCandlesCount
            End Get
            Set(ByVal value As Integer)
                _ChartVisibleCandlesCount = value
                OnPropertyChanged("ChartVisibleCandlesCount")
            End Set
        End Property

        Private _MaxSavedQuotes As Integer = 100
        Public Property MaxSavedQuotes As Integer
            Get
                Return _MaxSavedQuotes
            End Get
            Set(ByVal value As Integer)
                _MaxSavedQuotes = value
                OnPropertyChanged("MaxSavedQuotes")
            End Set
        End Property

        Private _QuotesView As QuotesViews = QuotesViews.Normal
        Public Property QuotesView As QuotesViews
            Get
                Return _QuotesView
            End Get
            Set(ByVal value As QuotesViews)
                _QuotesView = value
                OnPropertyChanged("QuotesView")
            End Set
        End Property

        ''' <summary>
        ''' This flag and the plain Boolean flags after it start False unless they are initialised.
        ''' ConfirmClosePosition, MessageOnExit, ChartGridIsVisible and IsResultInAccCurr start
        ''' True.
        ''' </summary>
        Private _QuotesLightOff As Boolean
        Public Property QuotesLightOff As Boolean
            Get
                Return _QuotesLightOff
            End Get
            Set(ByVal value As Boolean)
                _QuotesLightOff = value
                OnPropertyChanged("QuotesLightOff")
            End Set
        End Property

        Private _ClickAndDeal As Boolean
        Public Property ClickAndDeal As Boolean
            Get
                Return _ClickAndDeal
            End Get
            Set(ByVal value As Boolean)
                _ClickAndDeal = value
                OnPropertyChanged("ClickAndDeal")
            End Set
        End Property

        Private _IsShowedClickAndDealWarning As Boolean
        Public Property IsShowedClickAndDealWarning As Boolean
            Get
                Return _IsShowedClickAndDealWarning
            End Get
            Set(ByVal value As Boolean)
                _IsShowedClickAndDealWarning = value
                OnPropertyChanged("IsShowedClickAndDealWarning")
            End Set
        End Property

        ''' <summary>
        ''' DontShowClosePositionWindow below is the inverse of this flag.
        ''' </summary>
        Private _ConfirmClosePosition As Boolean = True
        Public Property ConfirmClosePosition As Boolean
            Get
                Return _ConfirmClosePosition
            End Get
            Set(ByVal value As Boolean)
                _ConfirmClosePosition = value
                OnPropertyChanged("ConfirmClosePosition")
            End Set
        End Property

        ''' <summary>
        ''' DontShowMessageOnExit below reads and writes this flag inverted.
        ''' </summary>
        Private _MessageOnExit As Boolean = True
        Public Property MessageOnExit As Boolean
            Get
                Return _MessageOnExit
            End Get
            Set(ByVal value As Boolean)
                _MessageOnExit = value
                OnPropertyChanged("MessageOnExit")
            End Set
        End Property

        Private _CheckMarginCall As Boolean
        Public Property CheckMarginCall As Boolean
            Get
                Return _CheckMarginCall
            End Get
            Set(ByVal value As Boolean)
                _CheckMarginCall = value
                OnPropertyChanged("CheckMarginCall")
            End Set
        End Property

        Private _EcoMode As Boolean
        Public Property EcoMode As Boolean
            Get
                Return _EcoMode
            End Get
            Set(ByVal value As Boolean)
                _EcoMode = value
                OnPropertyChanged("EcoMode")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0. EcoModeOn only reflects EcoMode and does not read this value.
        ''' </summary>
        Private _EcoModeStartTime As Integer
        Public Property EcoModeStartTime As Integer
            Get
                Return _EcoModeStartTime
            End Get
            Set(ByVal value As Integer)
                _EcoModeStartTime = value
                OnPropertyChanged("EcoModeStartTime")
            End Set
        End Property

        Private _ChartFloating As Boolean
        Public Property ChartFloating As Boolean
            Get
                Return _ChartFloating
            End Get
            Set(ByVal value As Boolean)
                _ChartFloating = value
                OnPropertyChanged("ChartFloating")
            End Set
        End Property

        Private _PriceLine As Boolean
        Public Property PriceLine As Boolean
            Get
                Return _PriceLine
            End Get
            Set(ByVal value As Boolean)
                _PriceLine = value
                OnPropertyChanged("PriceLine")
            End Set
        End Property

        Private _ChartGridIsVisible As Boolean = True
        Public Property ChartGridIsVisible As Boolean
            Get
                Return _ChartGridIsVisible
            End Get
            Set(ByVal value As Boolean)
                _ChartGridIsVisible = value
                OnPropertyChanged("ChartGridIsVisible")
            End Set
        End Property

        Private _DisplayStopLossOpenTradePriceSetting As Boolean
        Public Property DisplayStopLossOpenTradePriceSetting As Boolean
            Get
                Return _DisplayStopLossOpenTradePriceSetting
            End Get
            Set(ByVal value As Boolean)
                _DisplayStopLossOpenTradePriceSetting = value
                OnPropertyChanged("DisplayStopLossOpenTradePriceSetting")
            End Set
        End Property

        Private _DisplayLimitOpenTradePriceSetting As Boolean
        Public Property DisplayLimitOpenTradePriceSetting As Boolean
            Get
                Return _DisplayLimitOpenTradePriceSetting
            End Get
            Set(ByVal value As Boolean)
                _DisplayLimitOpenTradePriceSetting = value
                OnPropertyChanged("DisplayLimitOpenTradePriceSetting")
            End Set
        End Property

        Private _IsResultInAccCurr As Boolean = True
        Public Property IsResultInAccCurr As Boolean
            Get
                Return _IsResultInAccCurr
            End Get
            Set(ByVal value As Boolean)
                _IsResultInAccCurr = value
                OnPropertyChanged("IsResultInAccCurr")
            End Set
        End Property

        Private _IsValueInAccCurrency As Boolean
        Public Property IsValueInAccCurrency As Boolean
            Get
                Return _IsValueInAccCurrency
            End Get
            Set(ByVal value As Boolean)
                _IsValueInAccCurrency = value
                OnPropertyChanged("IsValueInAccCurrency")
            End Set
        End Property

        Private _IsTakeProfitStopLossInResult As Boolean
        Public Property IsTakeProfitStopLossInResult As Boolean
            Get
                Return _IsTakeProfitStopLossInResult
            End Get
            Set(ByVal value As Boolean)
                _IsTakeProfitStopLossInResult = value
                OnPropertyChanged("IsTakeProfitStopLossInResult")
            End Set
        End Property

        Private _WatchWinBindedSize As Boolean
        Public Property WatchWinBindedSize As Boolean
            Get
                Return _WatchWinBindedSize
            End Get
            Set(ByVal value As Boolean)
                _WatchWinBindedSize = value
                OnPropertyChanged("WatchWinBindedSize")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 250, which gives a height of 250 / 1.5 ≈ 166.67 with the default ratio.
        ''' </summary>
        Private _WatchWinWidth As Double = 250
        Public Property WatchWinWidth As Double
            Get
                Return _WatchWinWidth
            End Get
            Set(ByVal value As Double)
                _WatchWinWidth = value
                OnPropertyChanged("WatchWinWidth")
                ' WatchWinHeight is computed from the width, so it is raised here too, letting
                ' bound heights refresh when the width changes.
                OnPropertyChanged("WatchWinHeight")
            End Set
        End Property

        ''' <summary>
        ''' The watch-quotes tiles' height, kept at widthHeighRatio to WatchWinWidth (saved with it).
        ''' </summary>
        Public ReadOnly Property WatchWinHeight As Double
            Get
                ' The height has no field of its own. It is left out of the XML file and rebuilt
                ' from the saved width and ratio after a load.
                Return WatchWinWidth / widthHeighRatio
            End Get
        End Property

        Private _TileWidth As Double = 200
        Public Property TileWidth As Double
            Get
                Return _TileWidth
            End Get
            Set(ByVal value As Double)
                _TileWidth = value
                OnPropertyChanged("TileWidth")
            End Set
        End Property

        ''' <summary>
        ''' The ReadyTutorials.NewFeaturesVersion whose new features the user was shown (MainWindow).
        ''' </summary>
        Private _NewFeaturesVersion As Integer
        ''' <summary>
        ''' Stays 0 for new settings and for a file that lacks this element.
        ''' </summary>
        Public Property NewFeaturesVersion As Integer
            Get
                Return _NewFeaturesVersion
            End Get
            Set(ByVal value As Integer)
                _NewFeaturesVersion = value
                OnPropertyChanged("NewFeaturesVersion")
            End Set
        End Property
        ''' <summary>
        ''' The chart skin chosen by ChartSkinName (SkinManager.LoadDefaultChartsSkin); saved apart,
        ''' as allChartsSkin.chs.
        ''' </summary>
        <XmlIgnore()>
        Public Property ChartSkin As ValraNor.Finance.FormulaSkin

        ''' <summary>
        ''' The XmlIgnore properties below are views over saved fields or skins held elsewhere, so
        ''' userSettings.xml stores only the underlying values.
        ''' </summary>
        <XmlIgnore()>
        Public ReadOnly Property EcoModeOn As Boolean
            Get
                Return EcoMode
            End Get
        End Property

        <XmlIgnore()>
        Public Property DontShowMessageOnExit As Boolean
            Get
                Return Not MessageOnExit
            End Get
            Set(ByVal value As Boolean)
                ' The setter goes through MessageOnExit, so the notification raised is
                ' "MessageOnExit", not this property's name.
                MessageOnExit = Not value
            End Set
        End Property

        <XmlIgnore()>
        Public ReadOnly Property DontShowClosePositionWindow As Boolean
            Get
                ' Read-only inverse: it can only change through ConfirmClosePosition.
                Return Not ConfirmClosePosition
            End Get
        End Property

        <XmlIgnore()>
        Public Property NEW_MarketMoveNotification As Boolean
            Get
                Return MarketMoveSettings.Enabled
            End Get
            Set(ByVal value As Boolean)
                ' The value is stored in the nested MarketMoveSettings, so it is saved inside that
                ' element. Enabled's own notification fires before this one.
                MarketMoveSettings.Enabled = value
                OnPropertyChanged("NEW_MarketMoveNotification")
            End Set
        End Property

        ''' <summary>
        ''' Load and save both join this name with Globals.UserSettingsPath, so they always use the
        ''' same file.
        ''' </summary>
        Private Const FILE_NAME As String = "userSettings.xml"

        ''' <summary>
        ''' The skins start as the company's defaults; saved settings replace them.
        ''' </summary>
        Public Sub New()
            ' XmlSerializer calls this constructor before it applies saved values. Company skins
            ' therefore remain wherever the file lacks a skin element, and both names stay empty
            ' when no company is loaded yet.
            If Globals.Company IsNot Nothing Then
                _SkinName = Globals.Company.DefaultSkin
                _ChartSkinName = Globals.Company.DefaultChartSkin
            End If
        End Sub

        ''' <summary>
        ''' The saved settings of the user (UserSettingsPath\userSettings.xml), or new ones when none
        ''' are saved or the file can't be read. The main window applies their skins.
        ''' </summary>
        Public Shared Function LoadUserSettings() As clsUserSettings
            ' The variable starts as Nothing, so every failure path, and a missing file, falls
            ' through to the fresh defaults below.
            Dim settings As clsUserSettings = Nothing
            Dim filePath As String = IO.Path.Combine(Globals.UserSettingsPath, FILE_NAME)
            Try
                ' A missing file is not an error: nothing is logged and new settings are returned.
                If IO.File.Exists(filePath) Then
                    Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
                        ' Malformed XML makes Deserialize throw. The catch below handles that like
                        ' a read failure.
                        settings = DirectCast(New XmlSerializer(GetType(clsUserSettings)).Deserialize(stream), clsUserSettings)
                    End Using
                End If
            Catch ex As Exception
                ' Only the message is logged; the caller gets defaults. The next save then
                ' replaces the unreadable file with those values.
                WriteToErrorLog("LoadUserSettings: " & ex.Message)
            End Try
            ' This guarantees a non-Nothing result on every path.
            If settings Is Nothing Then settings = New clsUserSettings
            Return settings
        End Function

        ''' <summary>
        ''' Writes the settings to UserSettingsPath\userSettings.xml and the chart skin to
        ''' allChartsSkin.chs beside it.
        ''' </summary>
        Public Sub SaveUserSettings()
            Try
                ' CreateDirectory does nothing if the folder exists, and creates it on the first
                ' save.
                IO.Directory.CreateDirectory(Globals.UserSettingsPath)
                ' FileMode.Create truncates an existing file, so a shorter document leaves no old
                ' bytes at the end. An exception during Serialize leaves a partial file behind.
                Using stream As New IO.FileStream(IO.Path.Combine(Globals.UserSettingsPath, FILE_NAME), IO.FileMode.Create, IO.FileAccess.Write)
                    Dim serializer As New XmlSerializer(GetType(clsUserSettings))
                    ' Only public read/write properties without XmlIgnore are written. The
                    ' constants, WatchWinHeight and the inverted views are left out.
                    serializer.Serialize(stream, Me)
                End Using
                ' The chart skin is saved only after the XML has been written. If serialization
                ' throws, the skin file is not touched.
                SkinManager.SaveDefaultChartsSkin()
            Catch ex As Exception
                ' Failures are only logged, and the caller is not told the save failed.
                WriteToErrorLog("SaveUserSettings: " & ex.Message)
            End Try
        End Sub
    End Class

    Public Class clsMainWindowSettings
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' Defaults to True for new settings and for a file that lacks the element.
        ''' </summary>
        Private _Expanded As Boolean = True
        Public Property Expanded As Boolean
            Get
                Return _Expanded
            End Get
            Set(ByVal value As Boolean)
                _Expanded = value
                OnPropertyChanged("Expanded")
            End Set
        End Property
    End Class

    Public Class clsSignalsSettings
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' Defaults to False, so sounds play until the user mutes them.
        ''' </summary>
        Private _MuteAllSounds As Boolean
        Public Property MuteAllSounds As Boolean
            Get
                Return _MuteAllSounds
            End Get
            Set(ByVal value As Boolean)
                _MuteAllSounds = value
                OnPropertyChanged("MuteAllSounds")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The settings of one quotes tab (QuotesControl).
    ''' </summary>
    Public Class clsQuotesControlSettings
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' Defaults to False, so each of the four default tabs starts outside tile view.
        ''' </summary>
        Private _IsInTileView As Boolean
        Public Property IsInTileView As Boolean
            Get
                Return _IsInTileView
            End Get
            Set(ByVal value As Boolean)
                _IsInTileView = value
                OnPropertyChanged("IsInTileView")
            End Set
        End Property
    End Class

End Namespace
