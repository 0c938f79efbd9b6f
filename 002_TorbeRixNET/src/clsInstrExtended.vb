''' <summary>
''' Instrument with settable FakeBid and FakeAsk prices; each setter raises property-changed through
''' the inherited OnPropertyChanged, so bindings that read them, such as the limit and stop
''' validators, re-evaluate.
''' </summary>
Public Class clsInstrExtended
    Inherits clsInstr

    Private _fakeBid As Double
    Private _fakeAsk As Double
    Public Sub New()

    End Sub

    Public Property FakeBid As Double
        Get
            Return _fakeBid
        End Get
        Set(value As Double)
            _fakeBid = value
            Me.OnPropertyChanged("FakeBid")
        End Set
    End Property

    Public Property FakeAsk As Double
        Get
            Return _fakeAsk
        End Get
        Set(value As Double)
            _fakeAsk = value
            Me.OnPropertyChanged("FakeAsk")
        End Set
    End Property

End Class
