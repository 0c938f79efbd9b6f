''' <summary>
''' Holds one instrument's identifiers, opening bid and ask prices, and rounding value.
''' </summary>
Public Class OpenPrice
    Public InstrID As String
    Public InstrCode As String
    Public BidOpen As Double
    Public AskOpen As Double
    Public InstrRound As Integer
End Class
