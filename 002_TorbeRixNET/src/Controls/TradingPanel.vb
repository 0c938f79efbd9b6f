Namespace Controls

    ''' <summary>
    ''' The order panel over a chart, with the settings the chart's style gives it. minWidth is a
    ''' property of its own, apart from FrameworkElement.MinWidth, as the chart's style sets both names.
    ''' </summary>
    Public Class TradingPanel
        Inherits Control

        ''' <summary>
        ''' There is no metadata, so the default is Nothing. SetValue rejects anything that is
        ''' neither a clsInstr nor Nothing, so the getter only ever unboxes one of those.
        ''' </summary>
        Public Shared ReadOnly InstrumentProperty As DependencyProperty =
            DependencyProperty.Register("Instrument", GetType(clsInstr), GetType(TradingPanel))

        ''' <summary>
        ''' Bindings and style setters call SetValue on InstrumentProperty directly and skip this
        ''' wrapper. Logic added to the Get or Set would not run for them, so a change callback
        ''' belongs in the registration metadata.
        ''' </summary>
        Public Property Instrument As clsInstr
            Get
                ' GetValue returns Object, and this Return relies on an implicit narrowing
                ' conversion. Under Option Strict On, each getter in this class would need a
                ' DirectCast.
                Return GetValue(InstrumentProperty)
            End Get
            Set(ByVal value As clsInstr)
                SetValue(InstrumentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This also has no metadata, so it stays Nothing until a binding or code sets a position.
        ''' </summary>
        Public Shared ReadOnly PositionOnChartProperty As DependencyProperty =
            DependencyProperty.Register("PositionOnChart", GetType(clsPosition), GetType(TradingPanel))

        Public Property PositionOnChart As clsPosition
            Get
                Return GetValue(PositionOnChartProperty)
            End Get
            Set(ByVal value As clsPosition)
                SetValue(PositionOnChartProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The metadata default must be a boxed Boolean to match the registered type. Every Show
        ''' flag here starts True except ShowForHistoryPosition.
        ''' </summary>
        Public Shared ReadOnly ShowCloseButtonProperty As DependencyProperty =
            DependencyProperty.Register("ShowCloseButton", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(True))

        Public Property ShowCloseButton As Boolean
            Get
                Return GetValue(ShowCloseButtonProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowCloseButtonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to True, like ShowCloseButton, so the panel shows it unless a style or
        ''' binding turns it off.
        ''' </summary>
        Public Shared ReadOnly ShowBidAskButtonProperty As DependencyProperty =
            DependencyProperty.Register("ShowBidAskButton", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(True))

        Public Property ShowBidAskButton As Boolean
            Get
                Return GetValue(ShowBidAskButtonProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowBidAskButtonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to True, so a style must set it False explicitly to drop the slider.
        ''' </summary>
        Public Shared ReadOnly ShowVerticalSliderProperty As DependencyProperty =
            DependencyProperty.Register("ShowVerticalSlider", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(True))

        Public Property ShowVerticalSlider As Boolean
            Get
                Return GetValue(ShowVerticalSliderProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowVerticalSliderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to True, the same as the other Show flags above.
        ''' </summary>
        Public Shared ReadOnly ShowSwitchButtonProperty As DependencyProperty =
            DependencyProperty.Register("ShowSwitchButton", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(True))

        Public Property ShowSwitchButton As Boolean
            Get
                Return GetValue(ShowSwitchButtonProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowSwitchButtonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to True. The default is shared by every TradingPanel instance until one
        ''' sets its own value.
        ''' </summary>
        Public Shared ReadOnly ShowFrequencyButtonProperty As DependencyProperty =
            DependencyProperty.Register("ShowFrequencyButton", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(True))

        Public Property ShowFrequencyButton As Boolean
            Get
                Return GetValue(ShowFrequencyButtonProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowFrequencyButtonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other Show flags, this one starts False.
        ''' </summary>
        Public Shared ReadOnly ShowForHistoryPositionProperty As DependencyProperty =
            DependencyProperty.Register("ShowForHistoryPosition", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(False))

        Public Property ShowForHistoryPosition As Boolean
            Get
                Return GetValue(ShowForHistoryPositionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowForHistoryPositionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to True, the same as the other button flags.
        ''' </summary>
        Public Shared ReadOnly ShowHighLowButtonProperty As DependencyProperty =
            DependencyProperty.Register("ShowHighLowButton", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(True))

        Public Property ShowHighLowButton As Boolean
            Get
                Return GetValue(ShowHighLowButtonProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowHighLowButtonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' All three Display flags start False, so none of them is on until a style or binding sets
        ''' it.
        ''' </summary>
        Public Shared ReadOnly DisplayStopLimitOrderBarProperty As DependencyProperty =
            DependencyProperty.Register("DisplayStopLimitOrderBar", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(False))

        Public Property DisplayStopLimitOrderBar As Boolean
            Get
                Return GetValue(DisplayStopLimitOrderBarProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(DisplayStopLimitOrderBarProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to False, like DisplayStopLimitOrderBar.
        ''' </summary>
        Public Shared ReadOnly DisplayStopLossOpenTradePriceProperty As DependencyProperty =
            DependencyProperty.Register("DisplayStopLossOpenTradePrice", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(False))

        Public Property DisplayStopLossOpenTradePrice As Boolean
            Get
                Return GetValue(DisplayStopLossOpenTradePriceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(DisplayStopLossOpenTradePriceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This defaults to False, like the other two Display flags.
        ''' </summary>
        Public Shared ReadOnly DisplayLimitOpenTradePriceProperty As DependencyProperty =
            DependencyProperty.Register("DisplayLimitOpenTradePrice", GetType(Boolean), GetType(TradingPanel), New PropertyMetadata(False))

        Public Property DisplayLimitOpenTradePrice As Boolean
            Get
                Return GetValue(DisplayLimitOpenTradePriceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(DisplayLimitOpenTradePriceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' With no metadata, the default is Nothing, not an empty string, so code reading
        ''' AmountSetting must allow for Nothing.
        ''' </summary>
        Public Shared ReadOnly AmountSettingProperty As DependencyProperty =
            DependencyProperty.Register("AmountSetting", GetType(String), GetType(TradingPanel))

        Public Property AmountSetting As String
            Get
                Return GetValue(AmountSettingProperty)
            End Get
            Set(ByVal value As String)
                SetValue(AmountSettingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The default is written as 1.0 so it boxes as a Double. PropertyMetadata(1) would box an
        ''' Integer, and Register would throw because the default's type does not match Double.
        ''' </summary>
        Public Shared ReadOnly FrequencyUnitProperty As DependencyProperty =
            DependencyProperty.Register("FrequencyUnit", GetType(Double), GetType(TradingPanel), New PropertyMetadata(1.0))

        Public Property FrequencyUnit As Double
            Get
                Return GetValue(FrequencyUnitProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(FrequencyUnitProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The default is 0.0 for the same type reason as FrequencyUnit.
        ''' </summary>
        Public Shared ReadOnly SLLossAmountProperty As DependencyProperty =
            DependencyProperty.Register("SLLossAmount", GetType(Double), GetType(TradingPanel), New PropertyMetadata(0.0))

        Public Property SLLossAmount As Double
            Get
                Return GetValue(SLLossAmountProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(SLLossAmountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' MinimumWidth, minWidth and the inherited MinWidth are three separate values, and setting
        ''' one leaves the others unchanged. Plain PropertyMetadata carries no AffectsMeasure flag,
        ''' so changing this one triggers no re-layout.
        ''' </summary>
        Public Shared ReadOnly MinimumWidthProperty As DependencyProperty =
            DependencyProperty.Register("MinimumWidth", GetType(Double), GetType(TradingPanel), New PropertyMetadata(0.0))

        Public Property MinimumWidth As Double
            Get
                Return GetValue(MinimumWidthProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(MinimumWidthProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Shadows is required because VB names are case-insensitive, so minWidthProperty clashes
        ''' with the inherited MinWidthProperty field. The registered string "minWidth" still
        ''' differs from "MinWidth" for XAML, which is case-sensitive.
        ''' </summary>
        Public Shared Shadows ReadOnly minWidthProperty As DependencyProperty =
            DependencyProperty.Register("minWidth", GetType(Double), GetType(TradingPanel), New PropertyMetadata(0.0))

        ''' <summary>
        ''' In VB code, Me.MinWidth and Me.minWidth both resolve to this property. Reaching the
        ''' layout minimum needs MyBase.MinWidth or FrameworkElement.MinWidthProperty.
        ''' </summary>
        Public Shadows Property minWidth As Double
            Get
                Return GetValue(minWidthProperty)
            End Get
            Set(ByVal value As Double)
                ' Writing through this wrapper never changes the inherited layout minimum, so the
                ' panel's measured size is unaffected.
                SetValue(minWidthProperty, value)
            End Set
        End Property
    End Class

End Namespace
