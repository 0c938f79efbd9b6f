' A WPF window that edits one existing signal. ChangeSignal copies the signal's repeat, time gap,
' price, note and condition into bindable properties, and each setter raises change notifications
' so the form and the ValidParams check refresh together. Clicking the edit button builds a query
' string from those values, disables the form and hands the string to the shared signals data
' object. When that object raises SignalsLoaded, the form is re-enabled and closes if the message
' is empty. The handler added in the constructor is removed in Window_Closing, so the two must
' stay paired.
Option Explicit On

Imports TorbeRix.NET.Signals
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

#Region "SymbolConstraint"
Public Class frmEditSignal
    Inherits Controls.MyWindowClass
    ''' <summary>
    ''' Signal to Edit
    ''' </summary>
    ''' <remarks></remarks>
    Private _Signal As clsSignals
    ''' <summary>
    ''' Signal's instrument
    ''' </summary>
    ''' <remarks></remarks>
    Private _instrument As clsInstr
    ''' <summary>
    ''' Changeable property
    ''' </summary>
    ''' <remarks></remarks>
    Private _repeat As Double
    ''' <summary>
    ''' Changeable property
    ''' </summary>
    ''' <remarks></remarks>
    Private _TimeGap As Double
    ''' <summary>
    ''' Changeable property
    ''' </summary>
    ''' <remarks></remarks>
    Private _Price As Double
    ''' <summary>
    ''' Changeable property
    ''' </summary>
    ''' <remarks></remarks>
    Private _Description As String
    ''' <summary>
    ''' Changeable property
    ''' </summary>
    ''' <remarks></remarks>
    Private _SelectedSymbol As Integer
    ''' <summary>
    ''' Starts True; btn_EditSignal_Click sets it False while an update is pending, and
    ''' SignalsLoaded sets it back to True.
    ''' </summary>
    Private _IsEnabledProp As Boolean = True


    Public Sub New(ByVal signalToEdit As clsSignals)
        MyBase.New()
        InitializeComponent()

        ' The window named "MainWindow" among the open windows becomes the owner; if none matches,
        ' Owner stays unset.
        For Each wnd As Window In Application.Current.Windows

            If wnd.Name = "MainWindow" Then
                Me.Owner = wnd
            End If
        Next
        AddHandler Me.KeyDown, AddressOf EditSignalWindow_KeyDown
        ' Window_Closing removes this handler; without that, the shared data object would keep
        ' calling into a closed window.
        AddHandler oSignalsData.SignalsLoaded, AddressOf SignalsLoaded


        ' Runs after InitializeComponent, so the property notifications raised by ChangeSignal
        ' reach controls that already exist.
        ChangeSignal(signalToEdit)
    End Sub

    Public ReadOnly Property GridVisible As Boolean
        Get
            ' A sigMailOrSound of 1 hides the grid; a null signal or any other value shows it.
            If Not Signal Is Nothing AndAlso Signal.sigMailOrSound = 1 Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property InstrumentDCode As String
        Get
            If Not Signal Is Nothing Then
                Return Signal.instrDcode + " (" + Signal.SMSEmailSound + ")"
            Else
                Return My.Resources.undefined
            End If
        End Get
    End Property

    Public Property Signal() As clsSignals
        Get
            Return _Signal
        End Get
        Set(ByVal Value As clsSignals)
            _Signal = Value
            OnPropertyChanged("Signal")
            OnPropertyChanged("InstrumentDCode")
        End Set
    End Property
    Public Property Instrument() As clsInstr
        Get
            Return _instrument
        End Get
        Set(ByVal Value As clsInstr)
            _instrument = Value
            OnPropertyChanged("Instrument")
        End Set
    End Property
    Public Property Repeat() As Double
        Get
            Return _repeat
        End Get
        Set(ByVal Value As Double)
            _repeat = Value

            ' For sigMailOrSound = 1 the stored repeat is capped at 1, so 3 becomes 1 while 0.5
            ' stays 0.5. This setter reads Signal, so Signal must be assigned first, as
            ' ChangeSignal does.
            If Signal.sigMailOrSound = 1 AndAlso Value > 1 Then
                _repeat = 1
            End If

            OnPropertyChanged("Repeat")
            OnPropertyChanged("ValidParams")
        End Set
    End Property
    Public Property TimeGap() As Double
        Get
            Return _TimeGap
        End Get
        Set(ByVal Value As Double)
            _TimeGap = Value

            ' Same cap as Repeat: with sigMailOrSound = 1, a gap of 5 is stored as 1.
            If Signal.sigMailOrSound = 1 AndAlso Value > 1 Then
                _TimeGap = 1
            End If

            OnPropertyChanged("TimeGap")
            OnPropertyChanged("ValidParams")
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return _Price
        End Get
        Set(ByVal Value As Double)
            _Price = Value
            OnPropertyChanged("Price")
            OnPropertyChanged("ValidParams")
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
            OnPropertyChanged("Description")
        End Set
    End Property
    Public Property SelectedSymbol() As Integer
        Get
            Return _SelectedSymbol
        End Get
        Set(ByVal Value As Integer)
            _SelectedSymbol = Value
            OnPropertyChanged("SelectedSymbol")
        End Set
    End Property

    Public Property IsEnabledProp() As Boolean
        Get
            Return _IsEnabledProp
        End Get
        Set(ByVal Value As Boolean)
            _IsEnabledProp = Value
            OnPropertyChanged("IsEnabledProp")
        End Set
    End Property

    ''' <summary>
    ''' Needs an instrument, and TimeGap and Repeat above zero. For the instrument with ID -2
    ''' (chosen for "RESULT" signals) Price may be negative but not zero; for any other instrument
    ''' it must be positive. Price -5 gives True with ID -2 and False with ID 7.
    ''' </summary>
    Public ReadOnly Property ValidParams() As Boolean
        Get
            Dim flgGTG As Boolean = False
            If Not Instrument Is Nothing Then


                If Instrument.lngInstrID = -2 And Not Price = 0 And TimeGap > 0 And Repeat > 0 Then
                    flgGTG = True
                ElseIf Instrument.lngInstrID <> -2 And Price > 0 And TimeGap > 0 And Repeat > 0 Then
                    flgGTG = True
                End If
            End If

            Return flgGTG
        End Get
    End Property

    ''' <summary>
    ''' An empty message counts as a successful reload and closes the window. A non-empty one leaves
    ''' the window open and re-enabled. Exceptions are swallowed.
    ''' </summary>
    Private Sub SignalsLoaded(ByVal message As String)
        Try

            IsEnabledProp = True
            If message = "" Then
                Me.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub


    Private Sub btn_EditSignal_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim command As String = ""

        ' The query carries flg=A, the signal ID, the combo's symbol value, repeat (C), time gap
        ' (M), the price converted by calc.Loc2SrvDbl (V), the feed code (IC), the note (N) and
        ' the mail/sound flag (S). The note is treated as empty when null and escaped, so "a&b" is
        ' sent as "a%26b" and cannot split a parameter.
        command = "?flg=A&sID=" & Signal.sigID & "&T=" & xamCombo_Symbols.Value & "&C=" & Repeat.ToString() & "&M=" & TimeGap.ToString
        command &= "&V=" & calc.Loc2SrvDbl(Price) & "&IC=" & Instrument.FeedCode
        command &= "&N=" & Uri.EscapeDataString(If(Description, "")) & "&S=" & Signal.sigMailOrSound


        ' Stays disabled until SignalsLoaded re-enables it.
        IsEnabledProp = False

        Globals.oSignalsData.UpdateSignals(command, False) 'Refresh the signal
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        RemoveHandler oSignalsData.SignalsLoaded, AddressOf SignalsLoaded
    End Sub

    Public Sub ChangeSignal(ByVal change_signal As clsSignals)
        ' Ignored while the window is disabled, so a pending update's signal is not replaced
        ' mid-save.
        If Me.IsEnabled = False Then Exit Sub

        Signal = change_signal

        If Signal Is Nothing Then Exit Sub

        ' The display code "RESULT", in any letter case, maps to the instrument with ID -2 from
        ' the extended collection; other codes are looked up by display code.
        If UCase(Signal.sigInstrDispCode) = "RESULT" Then
            Instrument = oInstData.getInstrFromExtendedCollByInstrID(-2)
        Else
            Instrument = oInstData.getInstrByDCode(Signal.sigInstrDispCode)
        End If

        Repeat = change_signal.sigRepeat
        TimeGap = change_signal.sigTimeGap
        Price = change_signal.sigPrice
        Description = change_signal.sigNote
        ' sigCond is 1-based while SelectedSymbol is a 0-based index, so condition 1 selects the
        ' first entry.
        SelectedSymbol = change_signal.sigCond - 1
        ' GridVisible has no setter, so its binding must be told explicitly that the new signal
        ' may change it.
        OnPropertyChanged("GridVisible")
    End Sub


    Private Sub EditSignalWindow_KeyDown(ByVal s As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Close()
        End If
    End Sub
End Class
#End Region
