''' <summary>
''' Enums that the code reaches as Enums.X or, promoted from this module, as plain X.
''' </summary>
Public Module Enums
    Public Enum StatusECal
        Waiting = 0
        Finished = 1
    End Enum

    ''' <summary>
    ''' Instrument kinds as the positions grid and calc compare them with IntKind.
    ''' </summary>
    Public Enum InstrKindEnum
        FX = InstrumentKind.FX
        Futures = InstrumentKind.Futures
        CFD = InstrumentKind.CFD
    End Enum

    Public Enum Kind
        OTCindices = InstrumentKind.Indices
        Futures = InstrumentKind.Futures
    End Enum

    ''' <summary>
    ''' Page ids sent as ID= to redirectASP, the same numbers as ASP.
    ''' </summary>
    Public Enum PageTypeEnum
        Help = ASP.Help
        InstrumentInfo = ASP.InstrInfo
    End Enum

    ''' <summary>
    ''' intWP of clsPositionsData.SendLSP: 1 limit, 2 stop loss.
    ''' </summary>
    Public Enum LSP_TYPE
        StopLoss = 2
    End Enum

    Public Enum e_UpdLSPtype
        OpnPosOrd = 1
    End Enum

    Public Enum BS
        SELL = BuySell.Sell
    End Enum
End Module
