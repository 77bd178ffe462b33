''' <summary>
''' Message styles and types that the operations put into Msg_Action for the pages to show. A Type
''' of 0 is success or plain information; any other Type is a warning or an error.
''' </summary>
Public Class cUtilities

    Public Enum eMSG_Style
        INFO_DIALOG_OKCANCEL
    End Enum

    Public Enum eMSG_Type
        INFO
        WARNING
    End Enum

End Class

Public Class M

    Public Enum Msg_Style
        NonModal
    End Enum

    Public Enum Msg_Type
        colInfo
        colNormal = 0
        colWarning
    End Enum

End Class

Public Enum guiMsgTypeStyle
    MsgBox
End Enum

Public Enum MsgStyle
    [Error]
End Enum

Public Enum MsgType
    None
End Enum

Public Enum eStyle
    Success
    Warning
    [Error]
End Enum

Public Enum eMsgStyle
    WarningMsg
End Enum

Public Enum eReturnType
    Valid
    FinishedWithWarning
End Enum

Public Enum DialogList
    Success
    [Error]
End Enum
