''' <summary>
''' Shows the price difference between two instruments; several can be open at once.
''' </summary>
Public Class frmPriceDifference
    Inherits Controls.MyWindowClass

    Public Sub New()
        InitializeComponent()
        ' Each open window adds its own handler to the shared event. It is removed on Closed so a
        ' closed window stops being notified.
        AddHandler DeltaEvents.QuotesReceived, AddressOf OnQuotesReceived
    End Sub

    Public ReadOnly Property Instruments As ObservableCollectionEx(Of clsInstr)
        Get
            ' Both instrument pickers share the global instrument list.
            Return Globals.oInstData.Collection
        End Get
    End Property

    Private _instrument1 As clsInstr
    Public Property Instrument1 As clsInstr
        Get
            Return _instrument1
        End Get
        Set(ByVal value As clsInstr)
            _instrument1 = value
            OnPropertyChanged("Instrument1")
            ' Choosing an instrument refreshes both differences at once instead of waiting for the
            ' next quote.
            OnQuotesReceived(Me, EventArgs.Empty)
        End Set
    End Property

    Private _instrument2 As clsInstr
    Public Property Instrument2 As clsInstr
        Get
            Return _instrument2
        End Get
        Set(ByVal value As clsInstr)
            _instrument2 = value
            OnPropertyChanged("Instrument2")
            OnQuotesReceived(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Bid of the first instrument less bid of the second, rounded to the finer of the two;
    ''' 0 until both are chosen.
    ''' </summary>
    Public ReadOnly Property BidDifference As Double
        Get
            If Instrument1 Is Nothing OrElse Instrument2 Is Nothing Then Return 0
            ' Rounds to the larger number of decimals. For example, with Bid 1.10025 (5 decimals)
            ' and Bid 1.0998 (4 decimals), Max(5, 4) = 5, giving 0.00045.
            Return Math.Round(Instrument1.Bid - Instrument2.Bid, Math.Max(Instrument1.intRound, Instrument2.intRound))
        End Get
    End Property

    Public ReadOnly Property AskDifference As Double
        Get
            If Instrument1 Is Nothing OrElse Instrument2 Is Nothing Then Return 0
            Return Math.Round(Instrument1.Ask - Instrument2.Ask, Math.Max(Instrument1.intRound, Instrument2.intRound))
        End Get
    End Property

    Private Sub OnQuotesReceived(sender As Object, e As EventArgs)
        ' Only raises change notifications; the getters recompute the differences when the
        ' bindings read them.
        OnPropertyChanged("BidDifference")
        OnPropertyChanged("AskDifference")
    End Sub

    Private Sub PriceDifferenceWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' RemoveHandler needs the same AddressOf target that the constructor added.
        RemoveHandler DeltaEvents.QuotesReceived, AddressOf OnQuotesReceived
    End Sub
End Class
