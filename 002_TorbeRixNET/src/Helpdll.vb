Namespace Global.Helpdll
    ''' <summary>
    ''' Help form ids; a control's Name that parses to a member picks that form. UnknownPage is
    ''' the general page, 10, as in the Help enum's GetStarted.
    ''' </summary>
    Public Enum Help
        UnknownPage = Global.TorbeRix.NET.Help.GetStarted
    End Enum
End Namespace
