' Defines two WPF controls whose look comes from their default template. QuoteDisplay shows an
' instrument and a price through three template text blocks and a grid, and scales their font
' sizes by a ratio. StackBarChart turns two values into shares of their sum, which its template
' can bind to as percent and fraction properties. Both controls look up their template parts in
' OnApplyTemplate, so code that touches those parts needs the template to be applied first. Both
' raise PropertyChanged from their CLR setters as well as updating the dependency properties.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports ValraNor.Finance
Imports TorbeRix.NET.Globals
Imports TorbeRix.NET.DeltaUserSettings

' QuoteDisplay's default style (its template parts) is in Themes/Generic.xaml.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>

Namespace Controls

    ''' <summary>
    ''' These names must match elements in the default template, because OnApplyTemplate looks each
    ''' one up by the same string.
    ''' </summary>
    <TemplatePart(Name:="PART_Block3", Type:=GetType(TextBlock))>
    <TemplatePart(Name:="PART_Block1", Type:=GetType(TextBlock))>
    <TemplatePart(Name:="PART_MainGrid", Type:=GetType(Grid))>
    <TemplatePart(Name:="PART_Block2", Type:=GetType(TextBlock))>
    Public Class QuoteDisplay
        Inherits System.Windows.Controls.Control
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Instrument and Price have no metadata or callback. A binding that writes through
        ''' SetValue skips the CLR setter below, so in that case no PropertyChanged is raised.
        ''' </summary>
        Public Shared ReadOnly InstrumentProperty As DependencyProperty = DependencyProperty.Register("Instrument", GetType(clsInstr), GetType(QuoteDisplay))
        Public Shared ReadOnly PriceProperty As DependencyProperty = DependencyProperty.Register("Price", GetType(Double), GetType(QuoteDisplay))
        ''' <summary>
        ''' The default of 1.0 means the callback does not fire until a different ratio is set.
        ''' </summary>
        Public Shared ReadOnly FontSizeRatioProperty As DependencyProperty = DependencyProperty.Register("FontSizeRatio", GetType(Double), GetType(QuoteDisplay), New PropertyMetadata(1.0, New PropertyChangedCallback(AddressOf FontSizeRatio_PropertyChanged)))

        ''' <summary>
        ''' FindName returns Nothing when the template lacks a part, and that Nothing is stored in
        ''' the matching property. The font-ratio callback reads these properties, so it relies on
        ''' this having run.
        ''' </summary>
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            txtBlock1 = Template.FindName("PART_Block1", Me)
            txtBlock2 = Template.FindName("PART_Block2", Me)
            txtBlock3 = Template.FindName("PART_Block3", Me)
            MainGrid = Template.FindName("PART_MainGrid", Me)
        End Sub
#Region "Properties"
        Private _MainGrid As Grid
        Public Property MainGrid() As Grid
            Get
                Return _MainGrid
            End Get
            Set(ByVal value As Grid)
                _MainGrid = value
            End Set
        End Property
        Private _txtBlock1 As TextBlock
        Public Property txtBlock1() As TextBlock
            Get
                Return _txtBlock1
            End Get
            Set(ByVal value As TextBlock)
                _txtBlock1 = value
            End Set
        End Property
        Private _txtBlock2 As TextBlock
        Public Property txtBlock2() As TextBlock
            Get
                Return _txtBlock2
            End Get
            Set(ByVal value As TextBlock)
                _txtBlock2 = value
            End Set
        End Property
        Private _txtBlock3 As TextBlock
        Public Property txtBlock3() As TextBlock
            Get
                Return _txtBlock3
            End Get
            Set(ByVal value As TextBlock)
                _txtBlock3 = value
            End Set
        End Property
        ''' <summary>
        ''' The setter stores the value in the dependency property and then notifies PropertyChanged
        ''' listeners by name.
        ''' </summary>
        Public Property Instrument As clsInstr
            Get
                Return GetValue(InstrumentProperty)
            End Get
            Set(ByVal value As clsInstr)
                SetValue(InstrumentProperty, value)
                OnPropertyChanged("Instrument")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the current Price
        ''' </summary>
        Public Property Price As Double
            Get
                Return GetValue(PriceProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(PriceProperty, value)
                OnPropertyChanged("Price")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the font size ratio in comparison with a default value
        ''' </summary>
        Public Property FontSizeRatio As Double
            Get
                Return GetValue(FontSizeRatioProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(FontSizeRatioProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This is a plain backing field with no dependency property, so change notification
        ''' happens only through the setter.
        ''' </summary>
        Private _nonDependencyInstrument As clsInstr
        Public Property NonDependencyInstrument As clsInstr
            Get
                Return _nonDependencyInstrument
            End Get
            Set(ByVal value As clsInstr)
                _nonDependencyInstrument = value
                OnPropertyChanged("NonDependencyInstrument")
            End Set
        End Property

        ''' <summary>
        ''' Each read returns the UserSettings value from the imported modules, and no change
        ''' notification is raised for it.
        ''' </summary>
        Public ReadOnly Property GeneralSettings As clsUserSettings
            Get
                Return UserSettings
            End Get
        End Property
#End Region
        ''' <summary>
        ''' Each change multiplies the current font sizes by the new ratio rather than by its ratio
        ''' to the old value, so the effects add up. For example, a 12pt block set to 2 and then to
        ''' 1.5 becomes 24 and then 36, not 18. Setting the ratio back to 1 leaves the sizes as they
        ''' are.
        ''' </summary>
        Public Shared Sub FontSizeRatio_PropertyChanged(ByVal sender As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim QuoteDisplay As QuoteDisplay = TryCast(sender, QuoteDisplay)
            If QuoteDisplay Is Nothing Then Exit Sub

            ' A ratio of 0 is skipped, so the sizes and the grid height stay unchanged.
            If e.NewValue <> 0 Then ''' Preventing a devision by zero outcome
                QuoteDisplay.txtBlock1.FontSize *= e.NewValue
                QuoteDisplay.txtBlock2.FontSize *= e.NewValue
                QuoteDisplay.txtBlock3.FontSize *= e.NewValue
                ' The height works out to twice the second block's size minus the first's. For
                ' example, sizes of 10 and 20 give 20 - 10 + 20 = 30.
                QuoteDisplay.MainGrid.Height = QuoteDisplay.txtBlock2.FontSize - QuoteDisplay.txtBlock1.FontSize + QuoteDisplay.txtBlock2.FontSize
            End If
        End Sub
        ''' <summary>
        ''' The control's Name is parsed into a Helpdll.Help value, which picks the FORMID in the
        ''' query built on redirectASP, along with a fixed ID of 6 and the current locale ID. If the
        ''' Name does not parse, UnknownPage is used instead.
        ''' </summary>
        Private Sub HelpExecuted(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim helpPage As Helpdll.Help
            If [Enum].TryParse(Of Helpdll.Help)(Me.Name, helpPage) = True Then
                System.Diagnostics.Process.Start(redirectASP & "ID=" & 6 & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & CInt(helpPage))
            Else
                System.Diagnostics.Process.Start(redirectASP & "ID=" & 6 & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & Helpdll.Help.UnknownPage)
            End If
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Any exception thrown by a handler is discarded here. Handlers later in the invocation
        ''' list then do not run for that change.
        ''' </summary>
        Sub OnPropertyChanged(ByVal name As String)
            Try
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
            Catch ex As Exception

            End Try

        End Sub
        Public Sub New()
        End Sub
        Shared Sub New()
            ' The default style key is pointed at this type, so WPF looks up the theme style keyed
            ' to QuoteDisplay instead of the base Control style.
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(QuoteDisplay), New FrameworkPropertyMetadata(GetType(QuoteDisplay)))

        End Sub
    End Class


    ''' <summary>
    ''' Only the chart track is declared as a template part.
    ''' </summary>
    <System.Windows.TemplatePart(Name:="PART_chartTrack",
                                         Type:=GetType(System.Windows.Controls.Grid))>
    Public Class StackBarChart
        Inherits Control
        Implements INotifyPropertyChanged

#Region " Template fields "
        Private leftBorder, rightBorder As Border
        Private chartTrack As Grid
#End Region

#Region " Public Properties "
        ''' <summary>
        ''' Both values default to 1.0. Any change to either one runs ValueProperty_Changed, which
        ''' recomputes all four derived properties.
        ''' </summary>
        Public Shared ReadOnly Value1Property As DependencyProperty = DependencyProperty.Register("Value1", GetType(Double), GetType(StackBarChart), New PropertyMetadata(1.0, New PropertyChangedCallback(AddressOf ValueProperty_Changed)))
        Public Shared ReadOnly Value2Property As DependencyProperty = DependencyProperty.Register("Value2", GetType(Double), GetType(StackBarChart), New PropertyMetadata(1.0, New PropertyChangedCallback(AddressOf ValueProperty_Changed)))

        Public Property Value1 As Double
            Get
                Return GetValue(Value1Property)
            End Get
            Set(ByVal value As Double)
                SetValue(Value1Property, value)
                OnPropertyChanged("Value1")
            End Set
        End Property
        Public Property Value2 As Double
            Get
                Return GetValue(Value2Property)
            End Get
            Set(ByVal value As Double)
                SetValue(Value2Property, value)
                OnPropertyChanged("Value2")
            End Set
        End Property

        ''' <summary>
        ''' These four outputs are written here only by RefreshChart, and their CLR wrappers have no
        ''' setter. They keep their 0.0 default until the first value change or resize.
        ''' </summary>
        Public Shared ReadOnly Percent1Property As DependencyProperty = DependencyProperty.Register("Percent1", GetType(Double), GetType(StackBarChart))
        Public Shared ReadOnly Percent2Property As DependencyProperty = DependencyProperty.Register("Percent2", GetType(Double), GetType(StackBarChart))
        Public Shared ReadOnly Offset1Property As DependencyProperty = DependencyProperty.Register("Offset1", GetType(Double), GetType(StackBarChart))
        Public Shared ReadOnly Offset2Property As DependencyProperty = DependencyProperty.Register("Offset2", GetType(Double), GetType(StackBarChart))

        Public ReadOnly Property Percent1 As Double
            Get
                Return GetValue(Percent1Property)
            End Get
        End Property
        Public ReadOnly Property Percent2 As Double
            Get
                Return GetValue(Percent2Property)
            End Get
        End Property
        Public ReadOnly Property Offset1 As Double
            Get
                Return GetValue(Offset1Property)
            End Get
        End Property
        Public ReadOnly Property Offset2 As Double
            Get
                Return GetValue(Offset2Property)
            End Get
        End Property

        ''' <summary>
        ''' The brushes are stored for the template to use and play no part in the share
        ''' calculation.
        ''' </summary>
        Public Shared ReadOnly LeftValueBrushProperty As DependencyProperty = DependencyProperty.Register("LeftValueBrush", GetType(Brush), GetType(StackBarChart))
        Public Shared ReadOnly RightValueBrushProperty As DependencyProperty = DependencyProperty.Register("RightValueBrush", GetType(Brush), GetType(StackBarChart))

        Public Property LeftValueBrush As Brush
            Get
                Return GetValue(LeftValueBrushProperty)
            End Get
            Set(ByVal value As Brush)
                SetValue(LeftValueBrushProperty, value)
                OnPropertyChanged("LeftValueBrush")
            End Set
        End Property
        Public Property RightValueBrush As Brush
            Get
                Return GetValue(RightValueBrushProperty)
            End Get
            Set(ByVal value As Brush)
                SetValue(RightValueBrushProperty, value)
                OnPropertyChanged("RightValueBrush")
            End Set
        End Property


        ''' <summary>
        ''' CornerRadius is registered without metadata, so an unset read gives a zero CornerRadius.
        ''' </summary>
        Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(StackBarChart))
        Public Property CornerRadius As CornerRadius
            Get
                Dim _value = GetValue(CornerRadiusProperty)
                ' CornerRadius is a structure, so returning Nothing here gives its zero value.
                If _value Is Nothing Then Return Nothing
                Return CType(_value, CornerRadius)
            End Get
            Set(ByVal value As CornerRadius)
                SetValue(CornerRadiusProperty, value)
                OnPropertyChanged("CornerRadius")
            End Set
        End Property
#End Region

#Region " Constructors "
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' The lookup stores Nothing when the template has no element with this name.
            chartTrack = Template.FindName("PART_chartTrack", Me)
        End Sub
        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(StackBarChart), New FrameworkPropertyMetadata(GetType(StackBarChart)))
        End Sub

        Public Sub New()
        End Sub
#End Region

#Region " Methods "

        ''' <summary>
        ''' This runs on each resize and from the value callback. The shares are computed against
        ''' the sum of the two values. For example, Value1 = 3 and Value2 = 1 give a sum of 4,
        ''' percents of 75 and 25, and offsets of 0.75 and 0.25.
        ''' </summary>
        Private Sub RefreshChart() Handles Me.SizeChanged
            Dim _max As Double = Me.Value1 + Me.Value2
            Dim _percent1 As Double = 0
            Dim _percent2 As Double = 0
            ' When the sum is 0, for example with 0 and 0 or with 2 and -2, both shares stay 0. A
            ' negative value can push a share outside 0 to 100: 3 and -1 give 150 and -50.
            If _max <> 0.0 Then
                _percent1 = (Value1 / _max) * 100.0
                _percent2 = (Value2 / _max) * 100.0
            End If

            Me.SetValue(Percent1Property, _percent1)
            Me.SetValue(Percent2Property, _percent2)
            OnPropertyChanged("Percent1")
            OnPropertyChanged("Percent2")

            ' The offsets are the same shares expressed as fractions from 0 to 1.
            Me.SetValue(Offset1Property, _percent1 / 100.0)
            Me.SetValue(Offset2Property, _percent2 / 100.0)
            OnPropertyChanged("Offset1")
            OnPropertyChanged("Offset2")
        End Sub
#End Region

#Region " Events Clauses "

        Private Shared Sub ValueProperty_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            ' This callback is registered only on StackBarChart's own properties, so the cast
            ' always receives a StackBarChart. WPF calls it only when the value actually changes.
            Dim _stackBarChart As StackBarChart = DirectCast(d, StackBarChart)
            _stackBarChart.RefreshChart()
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Sub OnPropertyChanged(ByVal name As String)
            ' As in QuoteDisplay, a handler exception is swallowed, and any handlers after it are
            ' skipped for that notification.
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Catch ex As Exception

            End Try
        End Sub
#End Region

    End Class
End Namespace
