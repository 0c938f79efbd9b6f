''' <summary>
''' Holds a start and end value for both the left and top coordinates, set once by the constructor
''' and read back through read-only properties. A caller can describe a move from one point to
''' another without these values changing afterwards.
''' </summary>
Public Class AnimatedLocation
    Private _fromLeft As Double
    Private _toLeft As Double
    Private _fromTop As Double
    Private _toTop As Double

    Public ReadOnly Property FromLeft() As Double
        Get
            Return _fromLeft
        End Get
    End Property

    Public ReadOnly Property ToLeft() As Double
        Get
            Return _toLeft
        End Get
    End Property
    Public ReadOnly Property FromTop()
        Get
            Return _fromTop
        End Get
    End Property
    Public ReadOnly Property ToTop() As Double
        Get
            Return _toTop
        End Get
    End Property


    Public Sub New(fromLeft_ As Double, toLeft_ As Double, fromTop_ As Double, toTop_ As Double)
        _fromLeft = fromLeft_
        _toLeft = toLeft_
        _fromTop = fromTop_
        _toTop = toTop_
    End Sub

End Class
