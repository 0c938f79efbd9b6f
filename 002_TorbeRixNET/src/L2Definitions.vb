''' <summary>
''' Return codes, channels and sides of the old level-2 data classes (clsL2Data, clsL2NewOrd).
''' </summary>
Public Module L2Definitions
    Public Const ERR_INTERNAL As Integer = DTError.UnexpectedError
    Public Const ERR_L2_DS_FAILED As Integer = DTError.SystemError
    Public Const ERR_L2_DS_NO_MORE_ORDERS As Integer = DTError.NoMoreData

    Public Const DS_BUY_SIDE As Integer = ORD_SIDE_BUY_NUM
    Public Const DS_STP_VALUE_ANY As Long = -1

    Public Enum ENUM_L2FEE
        ENUM_L2FEE_TRADING = 0
        ENUM_L2FEE_COMMIS = 1
    End Enum

    ''' <summary>
    ''' Index into clsL2Data's workers, the same order as L2Channels.
    ''' </summary>
    Public Enum ENUM_CHANNEL
        ENUM_CHANNEL_AR_INSTR = L2Channels.CHNL_L2AR
        ENUM_CHANNEL_GETL2ORD = L2Channels.CHNL_L2GOR
    End Enum

    Public Enum ENUM_INSTR_VAL_TYPE
        ENUM_INSTR_VAL_TYPE_OPT = 7
    End Enum
End Module
