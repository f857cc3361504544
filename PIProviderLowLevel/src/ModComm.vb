' Programs a PIC device through a serial bootloader from an Intel HEX file, with ACTPrg running
' the steps in a fixed order. PresetPic clears the temporary dump files and fills the shared
' PicBootS settings from fixed values and INI keys. MakeSingleDump validates the HEX file and
' splits its data records into per-region text dumps. ConnectPIC opens the port, checks the
' bootloader version and loads the device's address ranges and block sizes, which ErasePIC and
' Write2PIC then use. Erase progress is reported through NotifyModComm, glAbort is checked to stop
' erase and write loops, and failures come back as False with a message in ERROUT.
Partial Friend Module ModComm
    ''' <summary>
    ''' Raised once when an erase starts and again after each erased block; Value and MaxValue count
    ''' addresses, not blocks.
    ''' </summary>
    Public Event NotifyModComm(ByVal MsgId As enuMsgId, ByVal Value As Integer, ByVal MaxValue As Integer)

    ''' <summary>
    ''' Lowest bootloader version ConnectPIC accepts, as a high part and a low part.
    ''' </summary>
    Const glcDevH As Short = 250
    Const glcDevL As Short = 4

    Public Structure REC
        Dim Add As Integer
        Dim DATA() As Byte
    End Structure
    Public RECS() As REC
    ''' <summary>
    ''' Each flag erases one range through EraseRangeDevMemPIC: FLASH uses the program memory range
    ''' and EEProm uses the user ID range from PicBootS. Both ranges come from ConnectPIC, so it
    ''' must run first. ERROUT is written only on failure.
    ''' </summary>
    Public Function ErasePIC(ByRef FLASH As Boolean, ByRef EEProm As Boolean, ByRef ERROUT As String) As Boolean
        On Error GoTo errorHandler

        ' Sets the process's current folder to the program folder, so any relative path used later
        ' resolves there.
        ChDir(My.Application.Info.DirectoryPath)

        If FLASH Then
            Ins2Log("Flash memory deletion", True)
            Dim RetEraseramPIC As Short
            RetEraseramPIC = EraseRangeDevMemPIC(PicBootS.ProgMemAddrL, PicBootS.ProgMemAddrH)
            ' -100 is the cancel code from EraseRangeDevMemPIC. Any other value except 1 counts as
            ' a failure, including a negative status passed up from SendGetPacket.
            If RetEraseramPIC = -100 Then
                Err.Raise(10001, , "Operation cancelled by user")
            ElseIf RetEraseramPIC <> 1 Then
                Err.Raise(10001, , "Write operation failure")
            End If
        End If

        If EEProm Then
            Ins2Log("eeprom memory deletion", True)
            Dim RetEraseEEPIC As Short
            RetEraseEEPIC = EraseRangeDevMemPIC(PicBootS.UserIDAddrL, PicBootS.UserIDAddrH)
            If RetEraseEEPIC = -100 Then
                Err.Raise(10001, , "Operation cancelled by user")
            ElseIf RetEraseEEPIC <> 1 Then
                Err.Raise(10001, , "Write operation failure")
            End If
        End If


        ErasePIC = True
ExitRoutine:
        Exit Function
' Both raised and runtime errors end here with a prefixed message. Resume ExitRoutine clears the
' error state before returning False.
errorHandler:
        ERROUT = "ErasePIC error: " & Err.Description
        ErasePIC = False
        Resume ExitRoutine
    End Function
    '-----------------------------------------------

    Public Function EraseRangeDevMemPIC(ByRef AddrL As Integer, ByRef AddrH As Integer) As Short
        ' Steps from AddrL to AddrH in strides of PicBootS.DeviceErsBlock and sends one packet per
        ' stride. It returns 1 when done, -100 on cancel, or the negative SendGetPacket status.
        ' Example: AddrL &H800, AddrH &H1FFF and a block of 64 give a maximum of &H1800 (6144) and
        ' 96 packets. DeviceErsBlock must be positive, as loaded by ConnectPIC, or lAddr never
        ' advances.
        Dim lAddr As Integer
        Dim BootDatBuf(0 To 10) As Byte
        lAddr = AddrL

        ' Clears any earlier cancel, so only a request made during this run stops the loop, which
        ' checks the flag before each packet.
        glAbort = False

        ChDir(My.Application.Info.DirectoryPath)

        glProgressValue = 0
        ' The range is inclusive, so this counts both end addresses.
        glProgressMaximum = AddrH + 1 - AddrL
        RaiseEvent NotifyModComm(enuMsgId.MsgEraseRangeDevMemPICStart, glProgressValue, glProgressMaximum)

        Do While lAddr < AddrH + 1
            If glAbort Then
                EraseRangeDevMemPIC = -100
                Exit Function
            End If

            ' Packet layout: command byte, byte count, then the address low byte first. Example:
            ' lAddr &H012345 gives bytes 03 01 45 23 01.
            BootDatBuf(0) = 3 '     bktcmd
            BootDatBuf(1) = 1 '     count: bytes to follow e.g. no command byte e no alim

            BootDatBuf(2) = lAddr And &HFF
            BootDatBuf(3) = (lAddr And &HFF00) \ &H100

            BootDatBuf(4) = (lAddr And &HFF0000) \ &H10000

            Dim S As Short
            ' Five buffer bytes are sent. A negative result is returned unchanged, which ends the
            ' erase.
            S = SendGetPacket(PicBootS.PortHandle, BootDatBuf(0), 5, &HFF, 5)

            If S < 0 Then
                EraseRangeDevMemPIC = S
                Exit Function
            End If

            lAddr = lAddr + PicBootS.DeviceErsBlock

            Dim lDone As Integer
            lDone = lAddr - AddrL
            ' The last stride can pass AddrH, so progress is capped. Example: 100 addresses with a
            ' block of 64 give 64, then 128, and 128 is shown as 100.
            If lDone > glProgressMaximum Then
                glProgressValue = glProgressMaximum
            Else
                glProgressValue = lDone
            End If
            RaiseEvent NotifyModComm(enuMsgId.MsgEraseRangeDevMemPICRun, glProgressValue, glProgressMaximum)
        Loop

        EraseRangeDevMemPIC = 1
    End Function
    '-----------------------------------------------
    Public Function PresetPic(ByRef COMMPORT As Integer, ByRef ERROUT As String) As Boolean
        ' Prepares PicBootS before ConnectPIC and MakeSingleDump. It removes leftover dump files,
        ' stores their paths, reads the bootloader settings from the PIC18FBOOT and GENERALE INI
        ' sections, and fills every address range with a one-address placeholder.
        Dim lCP As Integer

        On Error GoTo errorHandler

        ' Each dump path is emptied here and stored in PicBootS. MakeSingleDump writes to these
        ' paths, and Write2PIC programs a region only when its file exists, so a stale file must
        ' not survive.
        If IO.File.Exists(glPathCOMMON_APPDATA_progmem) Then IO.File.Delete(glPathCOMMON_APPDATA_progmem)
        If IO.File.Exists(glPathCOMMON_APPDATA_progmem) Then
            Err.Raise(10001, , "Impossibile eliminare file temporaneo " & glPathCOMMON_APPDATA_progmem)
        End If

        PicBootS.ProgMemFile = glPathCOMMON_APPDATA_progmem


        If IO.File.Exists(glPathCOMMON_APPDATA_eedata) Then IO.File.Delete(glPathCOMMON_APPDATA_eedata)
        If IO.File.Exists(glPathCOMMON_APPDATA_eedata) Then
            Err.Raise(10001, , "Impossibile eliminare file temporaneo " & glPathCOMMON_APPDATA_eedata)
        End If
        PicBootS.EEDataFile = glPathCOMMON_APPDATA_eedata


        If IO.File.Exists(glPathCOMMON_APPDATA_userid) Then IO.File.Delete(glPathCOMMON_APPDATA_userid)
        If IO.File.Exists(glPathCOMMON_APPDATA_userid) Then
            Err.Raise(10001, , "Impossibile eliminare file temporaneo " & glPathCOMMON_APPDATA_userid)
        End If
        PicBootS.UserIDFile = glPathCOMMON_APPDATA_userid

        If IO.File.Exists(glPathCOMMON_APPDATA_config) Then IO.File.Delete(glPathCOMMON_APPDATA_config)
        If IO.File.Exists(glPathCOMMON_APPDATA_config) Then
            Err.Raise(10001, , "Impossibile eliminare file temporaneo " & glPathCOMMON_APPDATA_config)
        End If
        PicBootS.ConfigFile = glPathCOMMON_APPDATA_config

        PicBootS.ErrorLogFile = GetIniSetting("PIC18FBOOT", "errorlog")
        ' Val gives 0 for a missing or non-numeric setting, so an absent key leaves that field at
        ' 0 and does not raise.
        PicBootS.CommTimeOut = Val(GetIniSetting("PIC18FBOOT", "CommTimeOut"))
        PicBootS.DebugLevel = Val(GetIniSetting("PIC18FBOOT", "debuglevel"))
        PicBootS.DeviceMode = Val(GetIniSetting("PIC18FBOOT", "devicemode"))

        ' Only 1 is the expected mode. ConnectPIC raises for mode 0, and any other value is just
        ' logged here.
        If PicBootS.DeviceMode = 1 Then
            Ins2Log("presetPIC DeviceMode (from PIC18FBOOT/devicemode)=" & PicBootS.DeviceMode, True)
        Else
            Ins2Log("presetPIC DeviceMode Unexpected value(from PIC18FBOOT/devicemode)=" & PicBootS.DeviceMode, True)
        End If
        PicBootS.MaxRetry = Val(GetIniSetting("PIC18FBOOT", "maxretry"))

        PicBootS.EditorFile = GetIniSetting("PIC18FBOOT", "editor")

        Ins2Log("presetPIC deviceName=" & glcDeviceName, True)
        PicBootS.DeviceName = glcDeviceName
        Ins2Log("presetPIC deviceCode=" & glcDeviceCode, False)
        PicBootS.DeviceCode = glcDeviceCode
        Ins2Log("presetPIC deviceCode=" & PicBootS.DeviceCode, True)

        ' Each low address equals its high address. ConnectPIC overwrites all eight values from
        ' the INI section named by DeviceName.
        PicBootS.ProgMemAddrH = &H200
        PicBootS.ProgMemAddrL = &H200
        PicBootS.EEDataAddrH = &H0
        PicBootS.EEDataAddrL = &H0

        PicBootS.ConfigAddrH = &H300000
        PicBootS.ConfigAddrL = &H300000

        PicBootS.UserIDAddrH = &H200000
        PicBootS.UserIDAddrL = &H200000

        ' Example: COMMPORT 3 gives "COM3". COMMPORT 0 with GENERALE/COMPORT set to 5 gives
        ' "COM5", and with that key missing gives "COM0".
        If COMMPORT = 0 Then
            lCP = Val(GetIniSetting("GENERALE", "COMPORT"))
            PicBootS.COMMPORT = "COM" & lCP
        Else
            PicBootS.COMMPORT = "COM" & COMMPORT
        End If

        Ins2Log("presetPIC COMMPORT=" & PicBootS.COMMPORT, True)


        PicBootS.BitRate = Val(GetIniSetting("GENERALE", "BAUD"))

        Ins2Log("presetPIC BitRate (from GENERALE/BAUD)=" & PicBootS.BitRate, True)

        PresetPic = True

ExitRoutine:
        Exit Function
errorHandler:
        PresetPic = False
        ERROUT = "PresetPIC error: " & Err.Description
        Resume ExitRoutine
    End Function

    '-----------------------------------------------

    Public Function ACTPrg(ByRef FileIn As String, ByRef ERROUT As String) As Boolean
        ' Runs preset, dump, connect, erase, write and disconnect in that order, and stops at the
        ' first step that returns False by raising that step's message. ERROUT therefore ends with
        ' the failing step's prefixed text, for example "ConnectPIC error: ...". ret is an
        ' Integer, so True is stored as -1 and False as 0, and the comparison with False still
        ' works.
        Dim ret As Integer


        On Error GoTo errorHandler

        ' Port 1 is passed here and again to ConnectPIC, so the port comes from this argument and
        ' not from GENERALE/COMPORT.
        ret = PresetPic(1, ERROUT)
        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ret = MakeSingleDump(FileIn, ERROUT)

        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ret = ConnectPIC(1, ERROUT)

        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ' Both erase flags are set, so the program memory range and the user ID range are cleared
        ' before writing.
        ret = ErasePIC(True, True, ERROUT)
        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ret = Write2PIC(ERROUT)
        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ret = DisconnectPic()
        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ACTPrg = True

ExitRoutine:
        Exit Function
errorHandler:
        ACTPrg = False
        ERROUT = Err.Description

        ' The port is closed on any failure, including failures before ConnectPIC ran. Its result
        ' is ignored, so the failing step's message stays in ERROUT.
        ret = DisconnectPic()
        Resume ExitRoutine

    End Function

    '-----------------------------------------------

    Public Function ConnectPIC(ByRef COMMPORT As Integer, ByRef ERROUT As String) As Boolean
        ' Opens the port only when PortHandle is not positive, so a repeated call reuses an open
        ' handle. It then checks the bootloader version and loads the device parameters from the
        ' INI section named by PicBootS.DeviceName. Nothing is read from the device except the
        ' version in modes other than 0.
        Dim lDevH, lDevL As Byte

        On Error GoTo errorHandler

        ChDir(My.Application.Info.DirectoryPath)

        ' A zero or negative argument keeps the port name chosen by PresetPic.
        If COMMPORT > 0 Then
            PicBootS.COMMPORT = "COM" & COMMPORT
        End If

        If PicBootS.PortHandle <= 0 Then
            PicBootS.PortHandle = OpenPIC(PicBootS.COMMPORT, PicBootS.BitRate, PicBootS.CommTimeOut)
        End If

        ' Only a negative handle is reported as device not found.
        If PicBootS.PortHandle < 0 Then
            Err.Raise(10001, , Replace("Device not found on port %1", "%1", PicBootS.COMMPORT))
        End If

        Ins2Log("reading VersionPIC", True)
        ' ReadVersionPIC returns a Boolean, and comparing it with 0 catches False.
        If ReadVersionPIC(lDevH, lDevL) = 0 Then
            Err.Raise(10001, , Replace("Device connected on port %1 unknown", "%1", PicBootS.COMMPORT))
        Else
            Ins2Log("read VersionPIC devH=" & lDevH & " devL=" & lDevL, True)
            ' The version must be glcDevH.glcDevL or later: the low byte counts only when the high
            ' byte equals glcDevH, so a device whose high byte is above glcDevH passes.
            If lDevH < glcDevH Then
                Err.Raise(10001, , Replace("Device connected on port %1 version unknown", "%1", PicBootS.COMMPORT))
            Else
                If lDevH = glcDevH And lDevL < glcDevL Then
                    Err.Raise(10001, , Replace("Device connected on port %1 version unknown", "%1", PicBootS.COMMPORT))
                End If
            End If
        End If

        ' Mode 0 reads the device code and looks it up in DEVICELIST. Even when the name matches,
        ' the raise below ends the call, so only other modes reach the range loading.
        If PicBootS.DeviceMode = 0 Then
            Ins2Log("reading DeviceIDPIC", True)
            PicBootS.DeviceCode = ReadDeviceIDPIC()
            Ins2Log("read DeviceIDPIC code=" & PicBootS.DeviceCode, True)
            PicBootS.DeviceName = GetIniSetting("DEVICELIST", PicBootS.DeviceCode)
            Ins2Log("read from DEVICELIST DeviceName=" & PicBootS.DeviceName, True)

            If UCase(PicBootS.DeviceName) <> UCase(glcDeviceName) Then
                Err.Raise(10001, , Replace("Device connected on port %1 not supported or unexpected", "%1", PicBootS.COMMPORT))
            End If

            Err.Raise(10001, , "Unsupported flow for DeviceMode=0; reconfigure .INI/.XML for DeviceMode,Code,Name")

        End If

        ' The INI holds bare hex digits. Prefixing "&H" lets the string convert as hex when stored
        ' in the numeric field, so "7FFF" becomes 32767.
        PicBootS.ProgMemAddrL = "&H" & GetIniSetting(PicBootS.DeviceName, "pmrangelow")
        PicBootS.ProgMemAddrH = "&H" & GetIniSetting(PicBootS.DeviceName, "pmrangehigh")

        PicBootS.EEDataAddrL = "&H" & GetIniSetting(PicBootS.DeviceName, "eerangelow")
        PicBootS.EEDataAddrH = "&H" & GetIniSetting(PicBootS.DeviceName, "eerangehigh")

        PicBootS.UserIDAddrL = "&H" & GetIniSetting(PicBootS.DeviceName, "usrrangelow")
        PicBootS.UserIDAddrH = "&H" & GetIniSetting(PicBootS.DeviceName, "usrrangehigh")

        PicBootS.ConfigAddrL = "&H" & GetIniSetting(PicBootS.DeviceName, "cfgrangelow")
        PicBootS.ConfigAddrH = "&H" & GetIniSetting(PicBootS.DeviceName, "cfgrangehigh")

        ' CInt raises on an empty or non-numeric setting, so these keys must exist in the device's
        ' section; otherwise ConnectPIC returns False.
        PicBootS.DevBytesPerAddr = CInt(GetIniSetting(PicBootS.DeviceName, "bytesperaddr"))
        PicBootS.MaxPacketSize = CInt(GetIniSetting(PicBootS.DeviceName, "maxpacketsize"))
        ' DeviceErsBlock is the stride of EraseRangeDevMemPIC, and DeviceWrtBlock is the block
        ' size Write2PIC passes for flash and user ID writes.
        PicBootS.DeviceErsBlock = CInt(GetIniSetting(PicBootS.DeviceName, "eraseblock"))
        PicBootS.DeviceRdBlock = CInt(GetIniSetting(PicBootS.DeviceName, "readblock"))
        PicBootS.DeviceWrtBlock = CInt(GetIniSetting(PicBootS.DeviceName, "writeblock"))

        PicBootS.DeviceType = CInt(GetIniSetting(PicBootS.DeviceName, "devicetype"))



        ConnectPIC = True

ExitRoutine:
        Exit Function
errorHandler:

        ConnectPIC = False
        ERROUT = "ConnectPIC error: " & Err.Description

        Resume ExitRoutine
    End Function
    '-----------------------------------------------

    Public Function MakeSingleDump(ByRef InHEXFile As String, ByRef ERROUT As String) As Boolean
        ' Needs the dump paths set by PresetPic. It validates the file first, then reads records
        ' up to the end record. Each data record is laid into 16-byte rows padded with &HFF and
        ' written as lines of a 6-digit hex address followed by 16 hex bytes. Segments 0-&H1F go
        ' to the flash file, &H20 to user ID, &H30 to configuration and &HF0 to EEPROM. Files that
        ' received no rows are deleted, and the others pass through CorrectFRW.
        Dim ret As Integer
        Dim FileNumberHEX As Integer
        Dim FileNumberFLASHFRW As Integer
        Dim FileNumberEEFRW As Integer
        Dim FileNumberCFGFRW As Integer
        Dim FileNumberUSRIDFRW As Integer
        Dim j As Integer
        Dim lHexLine As String
        Dim RECBytes(0 To 256) As Byte
        Dim fUpToc_FLASH As Boolean
        Dim fUpToc_EEDATA As Boolean
        Dim fUpToc_USERID As Boolean
        Dim fUpToc_CONFIG As Boolean

        On Error GoTo errorHandler

        ChDir(My.Application.Info.DirectoryPath)

        ret = ValidateHEXFilePIC(InHEXFile, ERROUT)
        If ret = False Then
            Err.Raise(10001, , ERROUT)
        End If

        If IO.File.Exists(PicBootS.ProgMemFile) Then
            IO.File.Delete(PicBootS.ProgMemFile)
        End If
        If IO.File.Exists(PicBootS.EEDataFile) Then
            IO.File.Delete(PicBootS.EEDataFile)
        End If
        If IO.File.Exists(PicBootS.UserIDFile) Then
            IO.File.Delete(PicBootS.UserIDFile)
        End If

        If IO.File.Exists(PicBootS.ConfigFile) Then
            IO.File.Delete(PicBootS.ConfigFile)
        End If

        Dim lRECRowOffset As Integer
        Dim lUpperAddr As Integer
        Dim lRECLenW As Byte
        Dim lRECType As Byte
        Dim lRECData As String
        Dim lRECAddrLow As Integer
        Dim lRECAddress As Integer
        Dim lRECByteIndex As Byte
        Dim lLine As String

        FileNumberHEX = FreeFile()
        FileOpen(FileNumberHEX, InHEXFile, OpenMode.Input)

        FileNumberFLASHFRW = FreeFile()
        FileOpen(FileNumberFLASHFRW, PicBootS.ProgMemFile, OpenMode.Output)

        FileNumberEEFRW = FreeFile()
        FileOpen(FileNumberEEFRW, PicBootS.EEDataFile, OpenMode.Output)

        FileNumberUSRIDFRW = FreeFile()
        FileOpen(FileNumberUSRIDFRW, PicBootS.UserIDFile, OpenMode.Output)

        FileNumberCFGFRW = FreeFile()
        FileOpen(FileNumberCFGFRW, PicBootS.ConfigFile, OpenMode.Output)

        Do While Not EOF(FileNumberHEX)
            lHexLine = LineInput(FileNumberHEX)
            ' Resetting the buffer before each line makes row positions not covered by the record
            ' come out as &HFF.
            For j = 0 To 255
                RECBytes(j) = &HFF
            Next j
            lRECType = 0
            If Mid(lHexLine, 1, 1) = ":" Then
                ' Intel HEX fields: characters 2-3 hold the byte count, 4-7 the address and 8-9
                ' the record type, and data starts at character 10.
                lRECLenW = Val("&H" & Mid(lHexLine, 2, 2))
                ' The leading 1 makes a five-digit literal that Val reads as positive, and the
                ' mask drops it again. This keeps addresses of &H8000 and above from turning
                ' negative.
                lRECAddrLow = Val("&H1" & Mid(lHexLine, 4, 4)) And 65535
                lRECType = Val("&H" & Mid(lHexLine, 8, 2))
                lRECData = Mid(lHexLine, 10, lRECLenW * 2)
                ' Type 0 stores data, type 1 ends the file, and type 4 sets lUpperAddr for the
                ' data records that follow. Types 2 and 3 do nothing.
                Select Case lRECType
                    Case 0
                        ' Example: low address &H1234 gives offset 4 and row &H1230. A 16-byte
                        ' record then fills positions 4-19, so the row loop writes two lines,
                        ' &H1230 and &H1240.
                        lRECRowOffset = lRECAddrLow Mod &H10
                        For j = 0 To lRECLenW - 1
                            RECBytes(j + lRECRowOffset) = Val("&H" & Mid(lRECData, j * 2 + 1, 2))
                        Next j
                        ' lUpperAddr holds the upper 16 address bits from the last type 4 record
                        ' and starts at 0, so data before any such record counts as flash.
                        ' Segments 0-&H1F go to flash, &H20 to user ID, &H30 to configuration and
                        ' &HF0 to EEPROM. Data in any other segment is dropped.
                        Select Case lUpperAddr
                            Case &H0 To &H1F '0-31 Flash
                                ' This is the full 24-bit row address: lUpperAddr 1 and low
                                ' address &H2345 give &H12340.
                                lRECAddress = lUpperAddr * &H10000 + (lRECAddrLow And &HFFF0)
                                lRECByteIndex = 0
                                ' Each pass emits one whole 16-byte row and continues while the
                                ' record's last byte lies beyond the rows already written.
                                Do While lRECByteIndex < lRECRowOffset + lRECLenW
                                    lLine = Dec2Hex(lRECAddress, 6) & " "
                                    For j = lRECByteIndex To lRECByteIndex + 15
                                        lLine = lLine & Dec2Hex(RECBytes(j), 2) & " "
                                        lRECAddress += 1
                                    Next j
                                    lRECByteIndex += 16
                                    PrintLine(FileNumberFLASHFRW, lLine)
                                    ' These flags mark regions that received at least one row;
                                    ' they decide later whether the file is kept.
                                    fUpToc_FLASH = True
                                Loop
                            Case &H20
                                lRECAddress = lUpperAddr * &H10000 + CShort(lRECAddrLow And &HFFF0)
                                lRECByteIndex = 0
                                Do While lRECByteIndex < lRECRowOffset + lRECLenW
                                    lLine = Dec2Hex(lRECAddress, 6) & " "
                                    For j = lRECByteIndex To lRECByteIndex + 15
                                        lLine = lLine & Dec2Hex(RECBytes(j), 2) & " "
                                        lRECAddress += 1
                                    Next j
                                    lRECByteIndex += 16
                                    PrintLine(FileNumberUSRIDFRW, lLine)
                                    fUpToc_USERID = True
                                Loop
                            Case &H30
                                lRECAddress = lUpperAddr * &H10000 + CShort(lRECAddrLow And &HFFF0)
                                lRECByteIndex = 0
                                Do While lRECByteIndex < lRECRowOffset + lRECLenW
                                    lLine = Dec2Hex(lRECAddress, 6) & " "
                                    For j = lRECByteIndex To lRECByteIndex + 15
                                        lLine = lLine & Dec2Hex(RECBytes(j), 2) & " "
                                        lRECAddress += 1
                                    Next j
                                    lRECByteIndex += 16
                                    PrintLine(FileNumberCFGFRW, lLine)
                                    fUpToc_CONFIG = True
                                Loop
                            Case &HF0
                                ' Only the low 16 bits are used, so EEPROM rows start at 0.
                                ' Example: low address &H0010 gives row 000010.
                                lRECAddress = lRECAddrLow And &HFFF0
                                lRECByteIndex = 0
                                Do While lRECByteIndex < lRECRowOffset + lRECLenW
                                    lLine = Dec2Hex(lRECAddress, 6) & " "
                                    For j = lRECByteIndex To lRECByteIndex + 15
                                        lLine = lLine & Dec2Hex(RECBytes(j), 2) & " "
                                        lRECAddress += 1
                                    Next j
                                    lRECByteIndex += 16
                                    PrintLine(FileNumberEEFRW, lLine)
                                    fUpToc_EEDATA = True
                                Loop
                        End Select
                    ' Lines after the end record are never read.
                    Case 1
                        Exit Do
                    Case 2
                        'Extended Segment Address Record ignorato
                    Case 3
                        'Start Segment Address Record ignorato
                    Case 4
                        'Extended Linear Address Record
                        lUpperAddr = Val("&H1" & Mid(lHexLine, 10, 4)) And 65535
                End Select
            End If
        Loop
        ' Closing flushes every output file before it is deleted or passed to CorrectFRW.
        FileClose(FileNumberHEX)
        FileClose(FileNumberFLASHFRW)
        FileClose(FileNumberEEFRW)
        FileClose(FileNumberUSRIDFRW)
        FileClose(FileNumberCFGFRW)

        ' A region with no data loses its file, and Write2PIC, which tests whether each file
        ' exists, skips that region.
        If fUpToc_FLASH = False Then
            IO.File.Delete(PicBootS.ProgMemFile)
        Else
            ret = CorrectFRW(PicBootS.ProgMemFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        If fUpToc_EEDATA = False Then
            IO.File.Delete(PicBootS.EEDataFile)
        Else
            ret = CorrectFRW(PicBootS.EEDataFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        If fUpToc_USERID = False Then
            IO.File.Delete(PicBootS.UserIDFile)
        Else
            ret = CorrectFRW(PicBootS.UserIDFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        If fUpToc_CONFIG = False Then
            IO.File.Delete(PicBootS.ConfigFile)
        Else
            ret = CorrectFRW(PicBootS.ConfigFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        MakeSingleDump = True

ExitRoutine:
        Exit Function
errorHandler:
        MakeSingleDump = False
        ERROUT = "MakeSingleDump error: " & Err.Description
        ' Closes every channel, whichever step failed, so no dump file stays open.
        FileClose(FileNumberHEX)
        FileClose(FileNumberFLASHFRW)
        FileClose(FileNumberEEFRW)
        FileClose(FileNumberUSRIDFRW)
        FileClose(FileNumberCFGFRW)
        Resume ExitRoutine
    End Function
    '-----------------------------------------------

    Public Function ValidateHEXFilePIC(ByRef InHEXFile As String, ByRef ERROUT As String) As Boolean
        ' Accepts a file only if every line is blank, starts with whitespace, or is a record whose
        ' bytes sum to 0 modulo 256. An end record (type 1) must be reached before the file ends.
        ' An empty file, or one that ends before the end record, is rejected.
        Dim recType As Short
        Dim recAddr As Integer
        Dim recLenW As Short
        Dim rectmp As String

        On Error GoTo errorHandler

        Dim openFileNumber As Integer
        openFileNumber = FreeFile()
        FileOpen(openFileNumber, InHEXFile, OpenMode.Input)

        ChDir(My.Application.Info.DirectoryPath)

        If EOF(openFileNumber) Then
            Err.Raise(10001, , "Invalid selected file")
        End If

        Dim ck As Short
        Dim recChar As Short
        Dim j As Integer

        Do While Not EOF(openFileNumber)
            rectmp = LineInput(openFileNumber)
            recType = 0
            ' An empty line is treated as a space, so it passes the check.
            If Mid(rectmp, 1, 1) = "" Then
                recChar = 32
            Else
                recChar = Asc(Mid(rectmp, 1, 1))
            End If
            Select Case recChar
                Case 58 ':
                    recType = Val("&H" & Mid(rectmp, 8, 2))
                    ' recLenW holds the byte count (characters 2-3) and recAddr the address; only
                    ' the byte count is used.
                    recLenW = Val("&H" & Mid(rectmp, 2, 2))
                    recAddr = Val("&H1" & Mid(rectmp, 4, 4)) And 65535
                    ck = 0
                    ' Sums the count, the two address bytes, the type, the data and the checksum,
                    ' which is recLenW + 5 bytes. Example: ":02000000123 4B8" sums
                    ' 02+00+00+00+12+34+B8 = &H100, whose low byte is 0.
                    For j = 0 To recLenW + 4
                        ck = ck + Val("&H" & Mid(rectmp, (j * 2) + 2, 2))
                    Next
                    If (ck And &HFF) <> 0 Then
                        Err.Raise(10001, , "Invalid selected file")
                    End If
                Case 32, 9, 13, 10  'space tab cr lf
                    'pass
                Case Else
                    Err.Raise(10001, , "Invalid selected file")
            End Select
            ' The end record ends the loop before the EOF test, so a file whose last line is that
            ' record passes.
            If recType = 1 Then
                Exit Do
            End If
            ' Reaching the file's end after any other line means the end record is missing.
            If EOF(openFileNumber) Then
                Err.Raise(10001, , "Invalid selected file")
            End If

        Loop
        ValidateHEXFilePIC = True
        FileClose(openFileNumber)

ExitRoutine:
        Exit Function
errorHandler:
        ValidateHEXFilePIC = False
        ERROUT = "ValidateHEXFilePIC error: " & Err.Description
        FileClose(openFileNumber)
        Resume ExitRoutine
    End Function
    '-----------------------------------------------

    Public Function ReadDeviceIDPIC() As String
        ' Reads two bytes at &H3FFFFE through ReadPIC and returns "0" when the read fails.
        ' Otherwise it joins the bytes with the low byte first and drops the low 5 bits. Example:
        ' bytes &H40 and &H12 give &H1240 \ &H20 = 146, returned as "146", which ConnectPIC uses
        ' as the DEVICELIST key.
        Dim BootDatBuf(0 To 10) As Byte

        ChDir(My.Application.Info.DirectoryPath)


        BootDatBuf(0) = &H0
        BootDatBuf(1) = &H0

        Dim picBlock As PIC
        picBlock.BootAddr = &H3FFFFE
        picBlock.BootCmd = &H1
        picBlock.BootDatLen = &H2
        picBlock.MaxRetrys = PicBootS.MaxRetry
        picBlock.BytesPerBlock = 1
        picBlock.BytesPerAddr = 1

        Dim S As Short
        S = ReadPIC(PicBootS.PortHandle, picBlock, BootDatBuf(0))

        If S <= 0 Then
            ReadDeviceIDPIC = "0"
        Else
            ReadDeviceIDPIC = (BootDatBuf(1) * &H100 + BootDatBuf(0)) \ &H20
        End If
    End Function
    '-----------------------------------------------

    Public Function ReadVersionPIC(ByRef DevH As Byte, ByRef DevL As Byte) As Boolean
        Dim BootDatBuf(0 To 10) As Byte

        ChDir(My.Application.Info.DirectoryPath)


        BootDatBuf(0) = 0
        BootDatBuf(1) = 2

        Dim S As Short
        ' The two request bytes are sent, and the same buffer is then read for the answer: byte 3
        ' becomes the high part and byte 2 the low part.
        S = SendGetPacket(PicBootS.PortHandle, BootDatBuf(0), 2, 10, 3)

        If S <= 0 Then
            ReadVersionPIC = False
        Else
            DevH = BootDatBuf(3)
            DevL = BootDatBuf(2)
            ReadVersionPIC = True
        End If
    End Function
    '-----------------------------------------------
    Public Function Write2PIC(ByRef ERROUT As String) As Boolean
        ' Writes each dump file that exists through WriteRangeDevMemPIC, each with its own block
        ' size, bytes per address and command. The first failing region stops the rest, and its
        ' message is carried in ERROUT.
        On Error GoTo errorHandler

        ChDir(My.Application.Info.DirectoryPath)


        If IO.File.Exists(PicBootS.ProgMemFile) Then
            Ins2Log("Download flash", True)
            Dim ret As Integer
            ' Flash rows use the device's write block and bytes per address from ConnectPIC, with
            ' command 2.
            ret = WriteRangeDevMemPIC(PicBootS.DeviceWrtBlock, PicBootS.DevBytesPerAddr, &H2, PicBootS.ProgMemFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        If IO.File.Exists(PicBootS.EEDataFile) Then
            Ins2Log("Download eeprom", True)
            Dim ret As Integer
            ' EEPROM rows are sent with a block size of 1, one byte per address and command 5, so
            ' they verify with command 4.
            ret = WriteRangeDevMemPIC(1, 1, 5, PicBootS.EEDataFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        If IO.File.Exists(PicBootS.UserIDFile) Then
            Ins2Log("Download Userid", True)
            Dim ret As Integer
            ' User ID rows use the device write block but one byte per address, so their file
            ' address is used undivided.
            ret = WriteRangeDevMemPIC(PicBootS.DeviceWrtBlock, 1, 2, PicBootS.UserIDFile, ERROUT)
            If ret = False Then
                Err.Raise(10001, , ERROUT)
            End If
        End If

        Write2PIC = True

ExitRoutine:
        Exit Function
errorHandler:

        ERROUT = "Write2PIC error: " & Err.Description
        Write2PIC = False
        Resume ExitRoutine
    End Function
    '-----------------------------------------------

    Public Function WriteRangeDevMemPIC(ByRef BlockSize As Byte, ByRef BytsPerAddr As Byte, ByRef BCom As Byte, ByRef InFile As String, ByRef ERROUT As String) As Boolean
        ' Sends each line of a dump file as one 16-byte write, then verifies it with command BCom
        ' - 1. The first failed write, failed verify or cancel stops the loop and returns False.
        ' glAbort is cleared at the start, so only a cancel made during this run counts.
        Dim filenumberW As Integer
        Dim FileLine As String
        Dim recBytes(0 To 50) As Byte
        Dim j As Integer
        Dim ERBlock As PIC
        Dim S As Short
        Dim lVerifyResult As Short

        On Error GoTo errorHandler

        Dim lRow As Integer

        filenumberW = FreeFile()
        FileOpen(filenumberW, InFile, OpenMode.Input)

        glAbort = False
        Dim retry As Short
        retry = 1
        ChDir(My.Application.Info.DirectoryPath)

        Do While Not EOF(filenumberW)
            lRow = lRow + 1

            Ins2Log(Replace("Writing memory row %1", "%1", lRow), True)

            FileLine = LineInput(filenumberW)

            If glAbort Then
                retry = -100
                Err.Raise(10001, , "Operation cancelled by user")
            End If

            ' The first six characters are the row address, read with the same leading-1 masking
            ' as the HEX parser, then divided by bytes per address. Example: "000400" with
            ' BytsPerAddr 2 gives &H200. A BytsPerAddr of 0 raises here and ends the call.
            ERBlock.BootAddr = (CInt(Val("&H1" & Mid(FileLine, 1, 6))) And &HFFFFFF) \ BytsPerAddr
            ERBlock.BootCmd = BCom
            ERBlock.BytesPerAddr = BytsPerAddr
            ERBlock.BytesPerBlock = BlockSize
            ERBlock.MaxRetrys = PicBootS.MaxRetry
            ' Each dump line carries exactly 16 data bytes, matching this length.
            ERBlock.BootDatLen = &H10

            For j = 0 To 15
                ' Data bytes start at character 8, after the address and a space, and each takes
                ' three characters. Example: j = 1 reads characters 11-12.
                recBytes(j) = Val("&H" & Mid(FileLine, j * 3 + 8, 2))
            Next j

            Ins2Log("<- TX " & FileLine, False)
            S = WritePIC(PicBootS.PortHandle, ERBlock, recBytes(0))
            If S < 0 Then
                Err.Raise(10001, , "Error during programming")
            End If
            ' Verification reuses the same address and block with the command one below the write
            ' command.
            ERBlock.BootCmd = BCom - 1
            lVerifyResult = VerifyPIC(PicBootS.PortHandle, ERBlock, recBytes(0))
            If lVerifyResult < 0 Then
                ' Both negative verify results end with the same message; only the log line
                ' differs.
                If lVerifyResult = ERROR_VERIFY_FAILED Then
                    Ins2Log("-> RX riga NON validata", True)
                    Err.Raise(10001, , "Error during programming verification")
                    retry = -101
                Else
                    Ins2Log("-> RX ERRORE", True)
                    Err.Raise(10001, , "Error during programming verification")
                    GoTo ExitRoutine

                End If
            Else
                Ins2Log("-> RX riga validata", False)
                retry = 1
            End If
        Loop
        WriteRangeDevMemPIC = True
        FileClose(filenumberW)

ExitRoutine:
        Exit Function
errorHandler:
        WriteRangeDevMemPIC = False
        ' The dump file is closed on every failure path before ERROUT gets its prefix.
        FileClose(filenumberW)
        ERROUT = "WriteRangeDevMemPIC error: " & Err.Description
        Resume ExitRoutine
    End Function
    '-----------------------------------------------

End Module
