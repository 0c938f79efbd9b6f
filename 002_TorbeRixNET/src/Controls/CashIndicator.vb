' A ProgressBar that holds three margin thresholds and a cash value as dependency properties. Each
' one also raises PropertyChanged when it is set through its CLR property. EndInit resets the
' thresholds to Minimum once markup initialisation is done. After that, every PositionsChanged
' event queues CalcMargPercThresholds on the application dispatcher. That method reads the
' instrument and position collections in Globals, classifies the open positions and writes new
' thresholds, so recalculation runs on the UI thread.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Namespace Controls
Public Class CashIndicator : Inherits ProgressBar : Implements INotifyPropertyChanged

    ''' <summary>
    ''' These are registered without metadata, so each threshold defaults to 0.0 until EndInit or
    ''' CalcMargPercThresholds assigns it.
    ''' </summary>
    Public Shared ReadOnly StopTradePercentProperty As DependencyProperty = DependencyProperty.Register("StopTradePercent", GetType(Double), GetType(CashIndicator))
    Public Shared ReadOnly MarginCallPercentProperty As DependencyProperty = DependencyProperty.Register("MarginCallPercent", GetType(Double), GetType(CashIndicator))
    Public Shared ReadOnly ClosePositionPercentProperty As DependencyProperty = DependencyProperty.Register("ClosePositionPercent", GetType(Double), GetType(CashIndicator))

    Public Shared ReadOnly CashValueProperty As DependencyProperty = DependencyProperty.Register("CashValue", GetType(Double), GetType(CashIndicator))

    Public Sub New()
        MyBase.New()
        ' BeginInvoke queues the recalculation on the UI dispatcher, because dependency properties
        ' can only be set from the thread that owns the control. The handler is never removed, so
        ' the subscription lasts as long as the event source holds it.
        AddHandler Globals.DeltaEvents.PositionsChanged, Sub() Call Application.Current.Dispatcher.BeginInvoke(Sub() Call CalcMargPercThresholds())
    End Sub


    Public Property StopTradePercent() As Double
        Get
            ' Only writes through this setter raise PropertyChanged; a binding or style that
            ' writes the dependency property directly skips the setter and raises nothing.
            Return Me.GetValue(CashIndicator.StopTradePercentProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(StopTradePercentProperty, value)
            OnPropertyChanged("StopTradePercent")
        End Set
    End Property

    Public Property MarginCallPercent() As Double
        Get
            Return Me.GetValue(CashIndicator.MarginCallPercentProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(MarginCallPercentProperty, value)
            OnPropertyChanged("MarginCallPercent")
        End Set
    End Property

    Public Property ClosePositionPercent() As Double
        Get
            Return Me.GetValue(CashIndicator.ClosePositionPercentProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ClosePositionPercentProperty, value)
            OnPropertyChanged("ClosePositionPercent")
        End Set
    End Property


    Public Property CashValue() As Double
        Get
            Return Me.GetValue(CashIndicator.CashValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(CashValueProperty, value)
            OnPropertyChanged("CashValue")
        End Set
    End Property


    ''' <summary>
    ''' The flags record which position kinds are present, not how many. The margin of the first
    ''' kind-2 or kind-4 instrument picks the CFD variant, and all three results are written
    ''' together at the end.
    ''' </summary>
    Public Sub CalcMargPercThresholds()

        Try
            Dim eq, intForex, intCFD, intSpread, intOther As Integer
            Dim ClosePositionPercentage As Double
            Dim StopTradePercentage As Double
            Dim MarginCallPercentage As Double

            Dim dblMargin As Double = 0.0
            eq = 0 : intForex = 0 : intCFD = 0 : intSpread = 0 : intOther = 0

            ClosePositionPercentage = 0.0
            MarginCallPercentage = 0.0


            StopTradePercentage = 0.0

            ' Margin is scaled by 100. For example, 0.005 becomes 0.5, which lies in the open
            ' range 0 to 1 tested below, while 0.05 becomes 5 and does not. With no kind-2 or
            ' kind-4 instrument, dblMargin stays 0.0 and the non-recalc branches apply.
            For Each sym In Globals.oInstData.Collection
                If sym.intKind = 2 Or sym.intKind = 4 Then
                    dblMargin = sym.dblMargin * 100
                    Exit For
                End If
            Next

            For Each pos In Globals.oPosData.Collection
                ' Positions with a zero count are ignored entirely.
                If pos.dblPosCount <> 0 Then
                    If pos.IntKind = 1 Or pos.IntKind = 3 Then

                        ' Kind 1 or 3 positions whose feed code ends in "100" set eq instead of
                        ' intForex. The branches below read only intForex, intOther, intCFD and
                        ' intSpread, so an account holding only such positions takes the final
                        ' Minimum branch.
                        If Microsoft.VisualBasic.Right(pos.strFeedCode, 3) = "100" Then
                            eq = 1
                        Else
                            intForex = 1
                        End If
                    ElseIf pos.IntKind = 2 Or pos.IntKind = 4 Then
                        intCFD = 1
                    ElseIf pos.IntKind = 5 Then
                        intSpread = 1
                    ElseIf pos.IntKind = 6 Then
                        intOther = 1
                    End If
                End If
            Next

            ' Kind 6 counts alongside forex. For example, one forex position with no CFD or spread
            ' position gives StopTrade 0, MarginCall 1 and ClosePosition -35.
            If (intForex = 1 Or intOther = 1) And intCFD = 0 And intSpread = 0 Then
                'pure forex
                StopTradePercentage = 0
                MarginCallPercentage = 1
                ClosePositionPercentage = -35
            ElseIf intForex = 0 And intOther = 0 And (intCFD = 1 Or intSpread = 1) Then
                'pure cfd
                If dblMargin > 0.0 And dblMargin < 1.0 And dblMargin <> 0.1 Then
                    'recalc margins
                    If Globals.Company.SpreadBetting = False Then
                        'trading CFD's
                        StopTradePercentage = 0
                        MarginCallPercentage = 30
                        ClosePositionPercentage = 0
                    Else
                        'spread betting
                        StopTradePercentage = 0
                        MarginCallPercentage = 1
                        ClosePositionPercentage = -35
                    End If
                Else
                    StopTradePercentage = 0
                    MarginCallPercentage = -50
                    ClosePositionPercentage = -80.0
                End If
            ElseIf (intForex = 1 Or intOther = 1) And (intCFD = 1 Or intSpread = 1) Then
                'mixed positions
                If dblMargin > 0.0 And dblMargin < 1.0 And dblMargin <> 0.1 Then
                    'recalc margins
                    If Globals.Company.SpreadBetting = False Then
                        'trading CFD's
                        StopTradePercentage = 0
                        MarginCallPercentage = 30
                        ClosePositionPercentage = 0
                    Else
                        'spread betting
                        StopTradePercentage = 0
                        MarginCallPercentage = 1
                        ClosePositionPercentage = -35
                    End If
                Else
                    'no change
                    StopTradePercentage = 0
                    MarginCallPercentage = 1
                    ClosePositionPercentage = -35
                End If
            Else
                'deal with no open positions
                MarginCallPercentage = Me.Minimum
                StopTradePercentage = Me.Minimum
                ClosePositionPercentage = Me.Minimum
            End If


            ' These are assigned last, so an exception earlier in the method leaves all three
            ' properties unchanged.
            MarginCallPercent = MarginCallPercentage
            StopTradePercent = StopTradePercentage
            ClosePositionPercent = ClosePositionPercentage

        Catch ex As Exception
            ' The failure is logged with the method name and otherwise swallowed, so the
            ' dispatcher callback does not throw.
            WriteToErrorLog("CashIndicator.CalcMargPercThresholds: " & ex.Message)
        End Try


    End Sub

    Public Overrides Sub EndInit()
        MyBase.EndInit()
        ' This runs after markup has set Minimum, so the thresholds start at the configured
        ' Minimum rather than the registered default of 0.0.
        StopTradePercent = Me.Minimum
        MarginCallPercent = Me.Minimum
        ClosePositionPercent = Me.Minimum
    End Sub



    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            ' Exceptions thrown by PropertyChanged handlers are discarded here, so a failing
            ' listener never reaches a property setter.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
