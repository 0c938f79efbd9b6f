''' <summary>
''' Holds one LSP request's state as public fields; dtSentON defaults to a hundred years ahead, so
''' an unsent request carries a far-future send time.
''' </summary>
Public Class clsLSPRequests
    Public lngLSP_PosID As Long = 0
    Public lngLSPReqID As Long = 0
    Public isLSPForHPos As Boolean
    Public flgStatus As Integer = 0
    Public strURL_ReqLSP As String = ""
    Public isTrStopMovement As Boolean = False
    Public dtSentON As Date = DateAdd(DateInterval.Year, 100, Date.Now) 'Create in future
    Public dtTurboCheckerStartON As Date
    Public strReqID_Clnt As String
    Public intWP As ReqWhoLSP = 0
End Class
