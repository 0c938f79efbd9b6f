' Holds the chart menu's toggle and setting state and raises PropertyChanged on every change so
' bound menu items follow it. When an ObjectDesignerForm is attached through odf, most setters
' also push the new value to the chart at once. CorectStates pushes the stored values in one pass,
' which suits a form attached after the state was set or loaded. odf, ScaleYLeft, GridX and GridY
' are excluded from XML serialization. Their Corect* subs change the field and notify without
' calling odf, so state can be reflected back from the chart without being reapplied to it.
Imports ValraNor.Finance
Imports ValraNor.Finance.DataProvider
Imports ValraNorObject
Imports System.ComponentModel

Public Class ChartMenuItemsStateClass
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' The setters and CorectStates check odf for Nothing, so the class keeps and notifies state
    ''' even with no form attached.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public odf As ObjectDesignerForm
    Private _drawingPanel As Boolean
    ''' <summary>
    ''' SpeedBar, AutoScale, GridX and GridY start out true. The chart style starts as Classical and
    ''' the indicator area count as 2.
    ''' </summary>
    Private _speedBar As Boolean = True
    Private _objectsTree As Boolean
    Private _propertyGrid As Boolean
    Private _scaleYLeft As Boolean
    Private _sizeToolBox As Boolean
    Private _infoPanel As Boolean
    Private _autoScale As Boolean = True
    Private _showLimitStop As Boolean
    Private _gridX As Boolean = True
    Private _gridY As Boolean = True
    Private _lastDateOnly As Boolean
    Private _crossCursor As Boolean
    Private _bidAskMiddle As BidAskState
    Private _chartViewStyle As StockRenderType = StockRenderType.Classical
    Private _numberOfIndicators As Integer = 2
    Private _indicators As String
    Private _indicatorsInAreas As String
    Private _scaleType As ScaleType = ScaleType.None
    Private _priceLineBid As Boolean
    Private _priceLineAsk As Boolean
    Private _tradingModeOn As Boolean


    ''' <summary>
    ''' Order matters: the visibility and cursor toggles go first, then rebind and refresh are
    ''' requested, then render type, bid/ask state, scale type, area count and formulas are set.
    ''' DrawingPanel, SpeedBar, ScaleYLeft, ShowLimitStop, GridX, GridY and TradingModeOn are not
    ''' pushed here.
    ''' </summary>
    Sub CorectStates()
        If Not odf Is Nothing Then
            odf.SetObjectTreeVisibility(ObjectsTree)
            odf.SetPropertyGridVisibility(PropertyGrid)
            odf.SetSizeToolboxVisibility(SizeToolBox)
            odf.SetInfoPanelVisibility(InfoPanel)
            odf.ShowPriceLineBid(PriceLineBid)
            odf.ShowPriceLineAsk(PriceLineAsk)
            odf.SetShowXAxisInLastArea(LastDateOnly)
            odf.SetCursorCross(CrossCursor)
            odf.SetAutoscale(AutoScale)
            odf.Designer.NeedRebind()
            odf.Designer.NeedRefresh()
            odf.Designer.StockRenderType = ChartViewStyle
            ' The BidAskMiddle setter does not touch odf, so this line is where the bid/ask state
            ' reaches the chart. The same holds for ScaleType and both formula strings below.
            odf.ddm.bidAskState = BidAskMiddle
            odf.Designer.ScaleType = ScaleType
            ' AreaCount is only assigned for a positive count.
            If NumberOfIndicators > 0 Then odf.Designer.AreaCount = NumberOfIndicators
            ' A Nothing formula string leaves the designer's current formulas in place instead of
            ' clearing them.
            If Not Indicators Is Nothing Then odf.Designer.OverlayFormulas = Indicators
            If Not IndicatorsInAreas Is Nothing Then odf.Designer.DefaultFormulas = IndicatorsInAreas
        End If
    End Sub

    Property DrawingPanel() As Boolean
        Get
            Return _drawingPanel
        End Get
        Set(ByVal value As Boolean)
            _drawingPanel = value
            OnPropertyChanged("DrawingPanel")
        End Set
    End Property

    Property SpeedBar() As Boolean
        Get
            Return _speedBar
        End Get
        Set(ByVal value As Boolean)
            _speedBar = value
            OnPropertyChanged("SpeedBar")
        End Set
    End Property

    Property ObjectsTree() As Boolean
        Get
            Return _objectsTree
        End Get
        Set(ByVal value As Boolean)
            _objectsTree = value
            If Not odf Is Nothing Then odf.SetObjectTreeVisibility(value)
            OnPropertyChanged("ObjectsTree")
        End Set
    End Property

    Property PropertyGrid() As Boolean
        Get
            Return _propertyGrid
        End Get
        Set(ByVal value As Boolean)
            ' Unlike most setters here, this one calls odf before storing the field.
            If Not odf Is Nothing Then odf.SetPropertyGridVisibility(value)
            _propertyGrid = value
            OnPropertyChanged("PropertyGrid")
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()> _
    Property ScaleYLeft() As Boolean
        Get
            Return _scaleYLeft
        End Get
        Set(ByVal value As Boolean)
            _scaleYLeft = value
            If Not odf Is Nothing Then odf.SetScaleYLeft(value)
            OnPropertyChanged("ScaleYLeft")
        End Set
    End Property
    ''' <summary>
    ''' Updates the stored value and notifies bindings without calling odf.SetScaleYLeft. This lets
    ''' the menu follow a change made on the chart side without sending it back.
    ''' </summary>
    Sub CorectScaleYLeft(ByVal scaleYLeft As Boolean)
        _scaleYLeft = scaleYLeft
        OnPropertyChanged("ScaleYLeft")
    End Sub
    Property SizeToolBox() As Boolean
        Get
            Return _sizeToolBox
        End Get
        Set(ByVal value As Boolean)
            _sizeToolBox = value
            If Not odf Is Nothing Then odf.SetSizeToolboxVisibility(value)
            OnPropertyChanged("SizeToolBox")
        End Set
    End Property


    Property InfoPanel() As Boolean
        Get
            Return _infoPanel
        End Get
        Set(ByVal value As Boolean)
            _infoPanel = value
            If Not odf Is Nothing Then odf.SetInfoPanelVisibility(value)
            OnPropertyChanged("InfoPanel")
        End Set
    End Property

    Property AutoScale() As Boolean
        Get
            Return _autoScale
        End Get
        Set(ByVal value As Boolean)
            _autoScale = value
            If Not odf Is Nothing Then
                odf.SetAutoscale(value)
                ' Besides the flag itself, an autoscale change asks the designer to rebind and
                ' refresh so the visible scale is recomputed.
                odf.Designer.NeedRebind()
                odf.Designer.NeedRefresh()
            End If
            OnPropertyChanged("AutoScale")
        End Set
    End Property

    Property ShowLimitStop() As Boolean
        Get
            Return _showLimitStop
        End Get
        Set(ByVal value As Boolean)
            _showLimitStop = value
            OnPropertyChanged("ShowLimitStop")
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()> _
    Property GridX() As Boolean
        Get
            Return _gridX
        End Get
        Set(ByVal value As Boolean)
            _gridX = value
            If Not odf Is Nothing Then odf.ShowGridX(value)
            OnPropertyChanged("GridX")
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as CorectScaleYLeft: field and notification only, with no call to
    ''' odf.ShowGridX.
    ''' </summary>
    Sub CorectGridX(ByVal aGridX As Boolean)
        _gridX = aGridX
        OnPropertyChanged("GridX")
    End Sub
    <Xml.Serialization.XmlIgnore()> _
    Property GridY() As Boolean
        Get
            Return _gridY
        End Get
        Set(ByVal value As Boolean)
            _gridY = value
            If Not odf Is Nothing Then odf.ShowGridY(value)
            OnPropertyChanged("GridY")
        End Set
    End Property
    ''' <summary>
    ''' Field and notification only, with no call to odf.ShowGridY.
    ''' </summary>
    Sub CorectGridY(ByVal aGridY As Boolean)
        _gridY = aGridY
        OnPropertyChanged("GridY")
    End Sub

    Property LastDateOnly() As Boolean
        Get
            Return _lastDateOnly
        End Get
        Set(ByVal value As Boolean)
            _lastDateOnly = value
            If Not odf Is Nothing Then odf.SetShowXAxisInLastArea(value)
            OnPropertyChanged("LastDateOnly")
        End Set
    End Property

    Property CrossCursor() As Boolean
        Get
            Return _crossCursor
        End Get
        Set(ByVal value As Boolean)
            _crossCursor = value
            If Not odf Is Nothing Then odf.SetCursorCross(value)
            OnPropertyChanged("CrossCursor")
        End Set
    End Property

    ''' <summary>
    ''' This setter only stores and notifies. The value reaches odf.ddm only when CorectStates runs.
    ''' </summary>
    Property BidAskMiddle() As BidAskState
        Get
            Return _bidAskMiddle
        End Get
        Set(ByVal value As BidAskState)
            _bidAskMiddle = value
            OnPropertyChanged("BidAskMiddle")
        End Set
    End Property

    Property ChartViewStyle() As StockRenderType
        Get
            Return _chartViewStyle
        End Get
        Set(ByVal value As StockRenderType)
            _chartViewStyle = value
            ' This also guards against a missing Designer, which CorectStates does not do before
            ' using odf.Designer.
            If Not odf Is Nothing AndAlso Not odf.Designer Is Nothing Then odf.Designer.StockRenderType = value
            OnPropertyChanged("ChartViewStyle")
        End Set
    End Property

    Property NumberOfIndicators() As Integer
        Get
            Return _numberOfIndicators
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative counts fall back to the default. For example, setting 0 or -3
            ' stores 2, and setting 4 stores 4.
            If value <= 0 Then
                _numberOfIndicators = 2
            Else
                _numberOfIndicators = value
            End If
            OnPropertyChanged("NumberOfIndicators")
        End Set
    End Property

    Property Indicators() As String
        Get
            Return _indicators
        End Get
        Set(ByVal value As String)
            ' The formula strings are only stored here. They reach the designer as overlay and
            ' default formulas through CorectStates.
            _indicators = value

            OnPropertyChanged("Indicators")
        End Set
    End Property

    Property IndicatorsInAreas() As String
        Get
            Return _indicatorsInAreas
        End Get
        Set(ByVal value As String)
            _indicatorsInAreas = value

            OnPropertyChanged("IndicatorsInAreas")
        End Set
    End Property

    Property ScaleType() As ScaleType
        Get
            Return _scaleType
        End Get
        Set(ByVal value As ScaleType)
            _scaleType = value
            OnPropertyChanged("ScaleType")
        End Set
    End Property

    Property PriceLineBid() As Boolean
        Get
            Return _priceLineBid
        End Get
        Set(ByVal value As Boolean)
            _priceLineBid = value
            If Not odf Is Nothing Then odf.ShowPriceLineBid(value)
            OnPropertyChanged("PriceLineBid")
        End Set
    End Property

    Property PriceLineAsk() As Boolean
        Get
            Return _priceLineAsk
        End Get
        Set(ByVal value As Boolean)
            _priceLineAsk = value
            If Not odf Is Nothing Then odf.ShowPriceLineAsk(value)
            OnPropertyChanged("PriceLineAsk")
        End Set
    End Property
    Property TradingModeOn() As Boolean
        Get
            Return _tradingModeOn
        End Get
        Set(ByVal value As Boolean)
            ' This flag only stores and notifies; nothing here pushes it to odf.
            _tradingModeOn = value
            OnPropertyChanged("TradingModeOn")
        End Set
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler _
  Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are caught and dropped. The setter therefore
    ''' finishes, and the field keeps its new value even if a subscriber fails.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, _
                                       New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

End Class
