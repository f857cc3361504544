''' <summary>
''' Integer message codes numbered from zero in declaration order, so inserting a member shifts
''' every later value; MsgSendResRun is 16.
''' </summary>
Public Enum enuMsgId
    MsgGenericError = 0
    MsgNotFileDWN
    MsgStartDWN
    MsgStopDWN
    MsgDeviceNotReady
    MsgPortNotOpen
    MsgRowFormatErrorMakeImage
    MsgRowMakeImage
    MsgRowDWN
    MsgFileFormatNotCorrect
    MsgReadingFile
    MsgEraseRangeDevMemPICStart
    MsgEraseRangeDevMemPICRun
    MsgSendAltroStart
    MsgSendAltroRun
    MsgSendResStart
    MsgSendResRun
End Enum
