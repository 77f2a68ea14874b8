Option Strict Off
Option Explicit On

Module m_Const

    Public gstrStep As String = ""
    Public gblnShowMsgWhenBeforeFirstSend As Boolean = False
    Public gblnCloseCancelByNewAppcall As Boolean = False

    ''' <summary>
    ''' Members carry explicit values 0 to 4, so their integer values stay fixed even if the list is
    ''' reordered.
    ''' </summary>
    Public Enum e_SendingMode
        Sending = 0
        Pauseing = 1
        Null = 2
        CancelNow = 3
        ShutDownNow = 4
    End Enum
    Public genmSendingMode As e_SendingMode = e_SendingMode.Null

End Module
