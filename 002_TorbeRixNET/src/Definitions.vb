' Declares negative pseudo-instrument IDs, power-of-two parser names, and a close-request event
' for view models.
Imports System.Web

Public Enum FakeInstrumentsIDEnum
    AllInstruments = -1
    SignalResult = -2
End Enum

Public Enum ParserName
    NO = 0
    INSTR = 1
    POS = 2
    HPOS = 4
End Enum

Public Interface IRequestCloseViewModel
    Event RequestClose As EventHandler
End Interface
