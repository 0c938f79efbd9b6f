''' <summary>
''' Declares dialog results and dialog kinds. OK is 0, so an unassigned DeltaDialogResult reads as
''' OK.
''' </summary>
Public Enum DeltaDialogResult
    Cancel = -2
    No = -1
    OK = 0
    Yes = 1
End Enum

Public Enum DeltaDialogTypeEnum
    ErrorWindow = -1
    MessageWindow = 0
    YesNoWindow = 1
    YesNoDontShowAgain = 2
    OrderConfirmationWindow = 3
    MessageDontShowAgainWindow = 4
    ''' <summary>
    ''' Names from here on are aliases of the six kinds above, so Message_Error shows the same
    ''' window as Info.
    ''' </summary>
    OK = MessageWindow
    OkOnly = MessageWindow
    OK_only = MessageWindow
    DialogOK = MessageWindow
    Message = MessageWindow
    Message_Ok = MessageWindow
    Message_Error = MessageWindow
    SimpleMessage = MessageWindow
    Info = MessageWindow
    Information = MessageWindow
    View = MessageWindow
    None = MessageWindow
    YesNo = YesNoWindow
    OrderConfirmation = OrderConfirmationWindow
End Enum
