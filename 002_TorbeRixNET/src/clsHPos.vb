''' <summary>
''' Plain holder for one position's data: identifiers and codes, position count, average price,
''' unrealized and realized P/L, fees, margin, prices, and previous P/L values kept beside the
''' current ones. The flags intHasChnge and intHasChnged start at 1 and 0. destroy clears the
''' references to the full-match and market-price objects and always returns 0.
''' </summary>
Public Class clsHPos

    Public lngClnHPos_ID As Int64 = 0
    Public strDispCode As String = ""
    Public lngInstrID As Int64 = 0
    Public strFeedCode As String = ""
    Public intKind As Int32 = 0
    Public dblPosCount As Double = 0.0
    Public dblAverPrice As Double = 0.0
    Public dblTotalReval As Double = 0.0 '/// Unrealized P/L
    Public dblFeesInrsts As Double = 0.0
    Public strCurIDTax As String = CStr(0)
    Public dblWinTotal As Double = 0.0 '/// Realized P/L
    Public dblPosSPrx As Double = 0.0
    Public dblPosLPrx As Double = 0.0
    Public lngClnPosID As Int64 = 0
    Public intTrPips As Int32 = 0
    Public strPosTS As String = ""
    Public dblMargin As Double = 0.0
    Public strPosCurrID As String = ""
    Public oFM As Classes.clsFullMatch
    Public oMrkt As Classes.clsMrktPrx
    Public intHasChnge As Int32 = 1
    Public intHasChnged As Int32 = 0

    Public dblOldUM As Double = 0.0 '/// old Unrealized P/L
    Public dblOldPL As Double = 0.0 '/// old Profit/Loss
    Public dblOldTR As Double = 0.0 '/// old Total Realized

    Public Function destroy() As Integer
        Me.oMrkt = Nothing
        Me.oFM = Nothing
        Return 0
    End Function

End Class
