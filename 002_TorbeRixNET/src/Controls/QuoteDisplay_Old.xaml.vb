' Hosts a quote user control that exposes Instrument, Price and FontSizeRatio as WPF dependency
' properties for XAML bindings, plus a plain NonDependencyInstrument property and the shared user
' settings. Changes to FontSizeRatio run a shared callback that rescales three text blocks and
' resizes the main grid, keeping the last applied ratio in a per-instance field. A help command
' handler opens a help page chosen by the control's Name. Setters raise INotifyPropertyChanged
' through a helper that swallows subscriber exceptions.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TorbeRix.NET.DeltaUserSettings
Imports System.Windows.Input

Namespace Controls
    Partial Public Class QuoteDisplayOLD
        Inherits UserControl
        Implements INotifyPropertyChanged

        Public Shared ReadOnly InstrumentProperty As DependencyProperty = _
            DependencyProperty.Register("Instrument", GetType(clsInstr), GetType(QuoteDisplayOLD), New FrameworkPropertyMetadata())

        Public Shared ReadOnly PriceProperty As DependencyProperty = _
            DependencyProperty.Register("Price", GetType(Double), GetType(QuoteDisplayOLD))

        Public Shared ReadOnly FontSizeRatioProperty As DependencyProperty = _
            DependencyProperty.Register("FontSizeRatio", GetType(Double), GetType(QuoteDisplayOLD), New FrameworkPropertyMetadata(1.0, AddressOf FontSizeRatio_PropertyChanged))

        Public Sub New()
            Me.InitializeComponent()

        End Sub

        Public Property Instrument() As clsInstr
            Get
                Return GetValue(InstrumentProperty)

            End Get

            Set(ByVal value As clsInstr)
                SetValue(InstrumentProperty, value)
                ' Raised only when the value is assigned through this CLR setter; bindings and
                ' styles write the dependency property directly and skip the event.
                Me.OnPropertyChanged("Instrument")

            End Set

        End Property

        Public Property Price() As Double
            Get
                Return CDbl(GetValue(PriceProperty))

            End Get

            Set(ByVal value As Double)
                SetValue(PriceProperty, value)
                Me.OnPropertyChanged("Price")

            End Set

        End Property


        Public Property FontSizeRatio() As Double
            Get
                Return CDbl(GetValue(FontSizeRatioProperty))

            End Get

            Set(ByVal value As Double)
                SetValue(FontSizeRatioProperty, value)

            End Set

        End Property

        ''' <summary>
        ''' Ratio currently applied to the text blocks; it starts at 1.0 to match the metadata
        ''' default, so the first change divides by 1.
        ''' </summary>
        Private _appliedFontSizeRatio As Double = 1.0

        ''' <summary>
        ''' Each change rescales the font sizes from the last applied ratio, so the sizes stay the
        ''' XAML size times the current ratio. Zero is skipped.
        ''' </summary>
        Public Shared Sub FontSizeRatio_PropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim obj = TryCast(sender, QuoteDisplayOLD)
            If obj Is Nothing Then Return

            If e.NewValue <> 0 Then
                ' Example: going from 1.5 to 2.0 gives factor 2.0 / 1.5 ≈ 1.333, so a block sized
                ' 20 in XAML moves from 30 to 40. Skipping zero keeps this field nonzero, so later
                ' divisions stay finite.
                Dim factor As Double = CDbl(e.NewValue) / obj._appliedFontSizeRatio
                obj._appliedFontSizeRatio = CDbl(e.NewValue)
                obj.txtBlock1.FontSize *= factor
                obj.txtBlock2.FontSize *= factor
                obj.txtBlock3.FontSize *= factor

                ' Height is 2 × txtBlock2 − txtBlock1; with sizes 20 and 40 the grid becomes 60
                ' high, and it is recomputed after every rescale.
                obj.MainGrid.Height = obj.txtBlock2.FontSize - obj.txtBlock1.FontSize + obj.txtBlock2.FontSize
            End If
        End Sub


        Private _nonDependencyInstrument As clsInstr
        Public Property NonDependencyInstrument() As clsInstr
            Get
                Return _nonDependencyInstrument

            End Get

            Set(ByVal value As clsInstr)
                _nonDependencyInstrument = value
                OnPropertyChanged("NonDependencyInstrument")

            End Set

        End Property

        Public ReadOnly Property GeneralSettings() As clsUserSettings
            Get
                Return UserSettings

            End Get

        End Property

        Private Sub HelpExecuted(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim helpItem As Help

            ' The control's Name is parsed as a Help member to pick the form id; a name that
            ' doesn't parse falls back to the main window's entry.
            If [Enum].TryParse(Me.Name, helpItem) Then
                Process.Start(redirectASP & "ID=" & CInt(Help.HelpKeys) & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & helpItem)

            Else
                Process.Start(redirectASP & "ID=" & CInt(Help.HelpKeys) & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & Help.MainWindow)
            End If

        End Sub

#Region "INotifyPropertyChanged Members"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Exceptions thrown by subscribers are caught and discarded, so a failing handler never
        ''' breaks a property setter.
        ''' </summary>
        Sub OnPropertyChanged(ByVal name As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))

            Catch ex As Exception

            End Try

        End Sub

#End Region

    End Class
End Namespace
