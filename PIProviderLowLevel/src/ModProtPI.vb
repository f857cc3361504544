''' <summary>
''' Builds, checks and logs the byte frames of an asynchronous serial protocol and handles the
''' SerialPort they use. The MakeMSG builders write SOH, the raw command byte, STX, the arguments
''' split by US with 80h added to each byte, then DC2, four checksum bytes from MakeCRC and EOT. The
''' ValidateFrame parsers undo that layout and recompute the checksum over SOH through DC2. Since
''' encoded argument and checksum bytes are all 80h or more, control bytes are found by plain value.
''' StripArg removes the offset, MakeLogProt and Byte2HEX render frames as hex for Ins2Log, and the
''' port helpers open, close, acknowledge and reset.
''' </summary>
Module ModProtPI

    'Formato frame asincrono:[SOH 00000001b][STX 00000010b][data] [small Unit Separator 00011111b=(31)]
    '[data2] ........... [STX][data][CRC][EOT 00000100b],
    'dove [SOH][STX][data] [small Unit Separator][in Italic - optional data2] ........... 
    '[crc dei dati][EOT] è responsabilità del master
    'che in questo modo evita di interpretare dati che iniziano con ETX come una ACK. [ETX 00000011b].

    'N.B protocollo ASINCRONO in modo da permettere macchina a stati in ricezione ed evitare lock


    Private Const lccSOHb As Short = 1 'Hex= 01 Dec = 1
    ''' <summary>
    ''' STX opens the first argument, and for the parsers it is also the flag that argument fields
    ''' have begun. A frame built with no arguments carries no STX at all, and goes straight from
    ''' the command byte to DC2.
    ''' </summary>
    Private Const lccSTXb As Short = 2 'Hex= 02 Dec = 2
    ''' <summary>
    ''' EOT is the last byte of every built frame. The parsers take the checksum as the four bytes
    ''' just before it, whatever lies between DC2 and EOT.
    ''' </summary>
    Private Const lccEOTb As Short = 4 'Hex= 04 Dec = 4
    ''' <summary>
    ''' ACK and NACK are written as lone bytes by ProtPI_SendACK and ProtPI_SendNACK, outside any
    ''' SOH...EOT frame, so they carry no checksum or offset.
    ''' </summary>
    Private Const lccACKb As Short = 6 'Hex= 06 Dec = 6
    Private Const lccDC1 As Short = 17 'Hex= 11 Dec = 17
    Private Const lccNACKb As Short = 21 'Hex= 15 Dec = 21
    Private Const lccRSb As Short = 30 'Hex= 1E Dec = 30
    ''' <summary>
    ''' US separates the second and later arguments. ValidateFrame also writes it back between the
    ''' fields it joins into a merged Arg3. Because it is below 80h, StripArg leaves it unchanged.
    ''' </summary>
    Public Const lccUSb As Short = 31 'Hex= 1F Dec = 31
    ''' <summary>
    ''' DC2 closes the last argument and ends the span that the checksum covers. The sender sums SOH
    ''' through DC2, and the parsers copy exactly that span back out to recompute the sum.
    ''' </summary>
    Private Const lccDC2b As Short = 18 'Hex= 12 Dec = 18
    Public Const glcIsNACK As Short = 2

    ''' <summary>
    ''' Each response code below is its request code plus 40h, for example 65h gives A5h, and each
    ''' store code is the request code minus 40h, for example 65h gives 25h. No code here equals a
    ''' framing byte (01h, 02h, 04h, 12h, 1Fh). This matters because the command byte is sent raw
    ''' right after SOH and the parsers switch on every byte value, so a command equal to a framing
    ''' byte would be read as a delimiter.
    ''' </summary>
    Public Const lcc_CMD_ASK_INFO As Short = 101 '65h
    Public Const lcc_CMD_ASK_VOCE_MENU As Short = 97 ' 61h
    Public Const lcc_CMD_ASK_CONF As Short = 100 ' 64h
    Public Const lcc_CMD_ASK_TESTO As Short = 96 ' 060H
    Public Const lcc_CMD_ASK_ANTIFURTO As Short = 102 '66h
    Public Const lcc_CMD_ASK_AMB_DS As Short = 103 '067h
    Public Const lcc_CMD_ASK_SORG_DS As Short = 104 '68h
    Public Const lcc_CMD_ASK_TERMO As Short = 105 '69h
    Public Const lcc_CMD_ASK_GRAFICA As Short = 109 '6Dh

    Public Const lcc_CMD_MEM_VOCE_MENU As Short = 33 '21h
    Public Const lcc_CMD_MEM_TESTO As Short = 32 '20h
    Public Const lcc_CMD_MEM_ANTIFURTO As Short = 38 '26h
    Public Const lcc_CMD_MEM_AMB_DS As Short = 39 '27h
    Public Const lcc_CMD_MEM_SORG_DS As Short = 40 '28h
    Public Const lcc_CMD_MEM_TERMO As Short = 41 '29h
    Public Const lcc_CMD_MEM_CONF As Short = 36 '24h
    Public Const lcc_CMD_MEM_FPGA As Short = 44 '2Ch
    Public Const lcc_CMD_MEM_INFO As Short = 37 '25h
    Public Const lcc_CMD_MEM_GRAFICA As Short = 45 '2Dh
    ''' <summary>
    ''' E7h sits in the same E0h block as the start and end codes below, outside the plus or minus
    ''' 40h pairing of the groups above.
    ''' </summary>
    Public Const lcc_CMD_DEL_GRAFICA As Short = 231  'E7h

    Public Const lcc_CMD_RISP_CONF As Short = 164 'A4h
    Public Const lcc_CMD_RISP_VOCE_MENU As Short = 161 'A1h
    Public Const lcc_CMD_RISP_INFO As Short = 165 'A5h
    Public Const lcc_CMD_RISP_TESTO As Short = 160  'A0h
    Public Const lcc_CMD_RISP_AMB_DS As Short = 167 'A7h
    Public Const lcc_CMD_RISP_ANTIFURTO As Short = 166 'A6h
    Public Const lcc_CMD_RISP_SORG_DS As Short = 168 'A8h
    Public Const lcc_CMD_RISP_TERMO As Short = 169 'A9h
    Public Const lcc_CMD_RISP_GRAFICA As Short = 173 '0ADh

    Public Const lcc_CMD_START_END_CONFIG As Short = 225  'E1h 
    Public Const lcc_CMD_START_END_PROG As Short = 224  'E0H 
    Public Const lcc_CMD_START_END_UPLOAD As Short = 230  'E6H 

    Public Const glcNoTesto As String = "???" 'Numero di caratteri testo non valido. 2010-11-10

    Public glcRetry4Cmd As Integer
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    Private Function MakeMSG(ByRef CMD As Byte, ByRef Arg1 As Byte(), ByRef Arg2 As Byte(), ByRef Arg3 As Byte(), ByRef Arg4 As Byte(), ByRef Arg5 As Byte(), ByRef NumArg As Integer, ByRef Bout As Byte(), ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Boolean
        ' Builds a complete outgoing frame into Bout: SOH, CMD, then the first NumArg of the five
        ' arguments, then DC2, four checksum bytes and EOT. NumArg above 5 acts as 5, and 0 or
        ' less writes no STX and no arguments. Every argument byte gets 80h added, except the
        ' bytes of the argument whose 1-based position equals ArgNocEncode, which are copied as
        ' they are. The default of -1 matches no argument. Errors return False with ERROUT set.
        Dim i, y, z As Integer
        Dim Brec As Byte() = Nothing
        ' From here any runtime error, including the one raised when MakeCRC fails, jumps to
        ' MakeMSG_ERR. Bout may then be left holding a partly built frame, so callers must check
        ' the Boolean result before sending.
        On Error GoTo MakeMSG_ERR
        'creiamo la stringa con al base la struttura
        ReDim Bout(1)
        Bout(0) = lccSOHb 'SOH
        Bout(1) = CMD
        ' i always holds the index of the last byte written. Each section bumps it before writing
        ' its own delimiter, and the copy loop bumps it once per byte.
        i = 1
        If NumArg >= 1 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccSTXb 'STX
            ' Bout grows once for the whole argument: y = i + argument length. For example, with i
            ' = 2 and a three-byte Arg1, UBound becomes 5, leaving slots 3 to 5 for the loop. A
            ' zero-length argument gives UBound -1, so no slot is added and STX is followed
            ' directly by the next delimiter. A Nothing argument makes UBound raise, which reaches
            ' the error exit.
            y = UBound(Bout) + UBound(Arg1) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg1) To UBound(Arg1)
                i += 1
                If ArgNocEncode = 1 Then
                    ' An argument left raw can contain bytes equal to SOH, STX, EOT, DC2 or US.
                    ' ValidateFrame and MakeLogProt would read such bytes as delimiters.
                    Bout(i) = Arg1(z)
                Else
                    ' The 80h offset keeps every argument byte above the control values the
                    ' parsers look for. It requires each source byte to be below 80h. A larger
                    ' byte pushes the sum past 255, which does not fit a Byte, so under VB's
                    ' default overflow checking the assignment raises and the call returns False.
                    Bout(i) = Arg1(z) + &H80
                End If
            Next z
        End If
        ' Each later argument repeats the same steps with US in place of STX, so an n-argument
        ' frame holds one STX and n-1 US bytes.
        If NumArg >= 2 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg2) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg2) To UBound(Arg2)
                i += 1
                If ArgNocEncode = 2 Then
                    Bout(i) = Arg2(z)
                Else
                    Bout(i) = Arg2(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 3 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg3) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg3) To UBound(Arg3)
                i += 1
                If ArgNocEncode = 3 Then
                    Bout(i) = Arg3(z)
                Else
                    Bout(i) = Arg3(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 4 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg4) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg4) To UBound(Arg4)
                i += 1
                If ArgNocEncode = 4 Then
                    Bout(i) = Arg4(z)
                Else
                    Bout(i) = Arg4(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 5 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg5) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg5) To UBound(Arg5)
                i += 1
                If ArgNocEncode = 5 Then
                    Bout(i) = Arg5(z)
                Else
                    Bout(i) = Arg5(z) + &H80
                End If
            Next z
        End If
        ' DC2 is appended before the checksum is taken, so it is counted in the sum. This matches
        ' ValidateFrame, which copies SOH through DC2 to recompute it.
        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccDC2b 'DC2('12h è inutile perchè quasi quello del DLE)
        ' Worked example: CMD 65h with one argument 05h gives 01 65 02 85 12 so far. Their sum is
        ' 1+101+2+133+18 = 255 = 00FFh, so MakeCRC returns 80 80 8F 8F. The finished frame is 01
        ' 65 02 85 12 80 80 8F 8F 04.
        If Not MakeCRC(Bout, Brec) Then Err.Raise(10001, , "CRC error ")
        ' The four checksum bytes follow DC2 with the most significant nibble first. The parsers
        ' read them back as the four bytes before EOT, so nothing may be inserted between them and
        ' EOT.
        ReDim Preserve Bout(UBound(Bout) + 4)
        Bout(UBound(Bout) - 3) = Brec(0)
        Bout(UBound(Bout) - 2) = Brec(1)
        Bout(UBound(Bout) - 1) = Brec(2)
        Bout(UBound(Bout)) = Brec(3)
        ReDim Preserve Bout(UBound(Bout) + 1)
        ' Frame length works out to 8 + NumArg + the total argument bytes. For example, the
        ' one-byte, one-argument frame above is 10 bytes long.
        Bout(UBound(Bout)) = lccEOTb 'EOT ->solo qualli>80h(128dec)
        Return True
MakeMSG_ERR:
        ' Err.Description holds the text of whatever raised, such as the CRC error above or an
        ' overflow while encoding.
        ERROUT = "MakeMSG error: " & Err.Description
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------
    Private Function MakeMSG_6ARG(ByRef CMD As Byte, ByRef Arg1 As Byte(), ByRef Arg2 As Byte(), ByRef Arg3 As Byte(), ByRef Arg4 As Byte(), ByRef Arg5 As Byte(), ByRef Arg6 As Byte(), ByRef NumArg As Integer, ByRef Bout As Byte(), ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Boolean
        ' Same layout and rules as MakeMSG, but with a sixth argument slot; NumArg above 6 acts as
        ' 6. For the same command and arguments it writes the same bytes as MakeMSG, so the
        ' receiver cannot tell which builder was used.
        Dim i, y, z As Integer
        Dim Brec As Byte() = Nothing
        ' Errors go to MakeMSG_6ARG_ERR, whose message names this builder, so the logs show which
        ' one failed.
        On Error GoTo MakeMSG_6ARG_ERR
        'creiamo la stringa con al base la struttura
        ReDim Bout(1)
        Bout(0) = lccSOHb 'SOH
        Bout(1) = CMD
        ' As in MakeMSG, i tracks the last written index, starting after SOH and the command byte
        ' at indexes 0 and 1.
        i = 1
        If NumArg >= 1 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccSTXb 'STX
            y = UBound(Bout) + UBound(Arg1) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg1) To UBound(Arg1)
                i += 1
                If ArgNocEncode = 1 Then
                    Bout(i) = Arg1(z)
                Else
                    Bout(i) = Arg1(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 2 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg2) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg2) To UBound(Arg2)
                i += 1
                If ArgNocEncode = 2 Then
                    Bout(i) = Arg2(z)
                Else
                    Bout(i) = Arg2(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 3 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg3) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg3) To UBound(Arg3)
                i += 1
                If ArgNocEncode = 3 Then
                    Bout(i) = Arg3(z)
                Else
                    Bout(i) = Arg3(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 4 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg4) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg4) To UBound(Arg4)
                i += 1
                If ArgNocEncode = 4 Then
                    Bout(i) = Arg4(z)
                Else
                    Bout(i) = Arg4(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 5 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg5) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg5) To UBound(Arg5)
                i += 1
                If ArgNocEncode = 5 Then
                    Bout(i) = Arg5(z)
                Else
                    Bout(i) = Arg5(z) + &H80
                End If
            Next z
        End If
        ' The sixth argument follows the same US-then-bytes pattern. ArgNocEncode = 6 leaves it
        ' unencoded, with the same caution about delimiter values.
        If NumArg >= 6 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg6) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg6) To UBound(Arg6)
                i += 1
                If ArgNocEncode = 6 Then
                    Bout(i) = Arg6(z)
                Else
                    Bout(i) = Arg6(z) + &H80
                End If
            Next z
        End If
        ' DC2, then the checksum, then EOT, exactly as in MakeMSG, so ValidateFrame_6ARG
        ' recomputes the same sum over SOH through DC2.
        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccDC2b 'DC2('12h è inutile perchè quasi quello del DLE)
        ' If MakeCRC fails, Brec stays Nothing. Raising here sends control to the error exit
        ' before Brec is indexed.
        If Not MakeCRC(Bout, Brec) Then Err.Raise(10001, , "CRC error ")
        ReDim Preserve Bout(UBound(Bout) + 4)
        Bout(UBound(Bout) - 3) = Brec(0)
        Bout(UBound(Bout) - 2) = Brec(1)
        Bout(UBound(Bout) - 1) = Brec(2)
        Bout(UBound(Bout)) = Brec(3)
        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccEOTb 'EOT ->solo qualli>80h(128dec)
        Return True
MakeMSG_6ARG_ERR:
        ' ERROUT carries the builder name plus the original error text. Bout is not cleared, so it
        ' may hold a partial frame.
        ERROUT = "MakeMSG_6ARG error: " & Err.Description
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------
    Private Function MakeMSG_11ARG(ByRef CMD As Byte, ByRef Arg1 As Byte(), ByRef Arg2 As Byte(), ByRef Arg3 As Byte(), ByRef Arg4 As Byte(), ByRef Arg5 As Byte(), ByRef Arg6 As Byte(), ByRef Arg7 As Byte(), ByRef Arg8 As Byte(), ByRef Arg9 As Byte(), ByRef Arg10 As Byte(), ByRef Arg11 As Byte(), ByRef NumArg As Integer, ByRef Bout As Byte(), ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Boolean
        ' Eleven-slot builder with the same frame layout. Arguments 1 to NumArg are written in
        ' order, and NumArg above 11 acts as 11. Each argument within NumArg must be a real array,
        ' even an empty one, because UBound on Nothing raises and the call returns False.
        Dim i, y, z As Integer
        Dim Brec As Byte() = Nothing
        ' As in the other builders, a raise anywhere below, including the CRC failure, ends in the
        ' labelled handler with ERROUT set.
        On Error GoTo MakeMSG_11ARG_ERR
        'creiamo la stringa con al base la struttura
        ReDim Bout(1)
        Bout(0) = lccSOHb 'SOH
        Bout(1) = CMD
        i = 1
        If NumArg >= 1 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccSTXb 'STX
            ' Same growth rule as MakeMSG: the array gains exactly as many slots as Arg1 has
            ' bytes, right after STX.
            y = UBound(Bout) + UBound(Arg1) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg1) To UBound(Arg1)
                i += 1
                If ArgNocEncode = 1 Then
                    Bout(i) = Arg1(z)
                Else
                    Bout(i) = Arg1(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 2 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg2) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg2) To UBound(Arg2)
                i += 1
                If ArgNocEncode = 2 Then
                    Bout(i) = Arg2(z)
                Else
                    Bout(i) = Arg2(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 3 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg3) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg3) To UBound(Arg3)
                i += 1
                If ArgNocEncode = 3 Then
                    Bout(i) = Arg3(z)
                Else
                    Bout(i) = Arg3(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 4 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg4) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg4) To UBound(Arg4)
                i += 1
                If ArgNocEncode = 4 Then
                    Bout(i) = Arg4(z)
                Else
                    Bout(i) = Arg4(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 5 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg5) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg5) To UBound(Arg5)
                i += 1
                If ArgNocEncode = 5 Then
                    Bout(i) = Arg5(z)
                Else
                    Bout(i) = Arg5(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 6 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg6) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg6) To UBound(Arg6)
                i += 1
                If ArgNocEncode = 6 Then
                    Bout(i) = Arg6(z)
                Else
                    Bout(i) = Arg6(z) + &H80
                End If
            Next z
        End If
        ' Arguments 7 to 11 extend the same sequence, each preceded by one US. ArgNocEncode can
        ' exempt only one of the eleven from the 80h offset.
        If NumArg >= 7 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg7) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg7) To UBound(Arg7)
                i += 1
                If ArgNocEncode = 7 Then
                    Bout(i) = Arg7(z)
                Else
                    Bout(i) = Arg7(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 8 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg8) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg8) To UBound(Arg8)
                i += 1
                If ArgNocEncode = 8 Then
                    Bout(i) = Arg8(z)
                Else
                    Bout(i) = Arg8(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 9 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg9) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg9) To UBound(Arg9)
                i += 1
                If ArgNocEncode = 9 Then
                    Bout(i) = Arg9(z)
                Else
                    Bout(i) = Arg9(z) + &H80
                End If
            Next z
        End If
        If NumArg >= 10 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg10) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg10) To UBound(Arg10)
                i += 1
                If ArgNocEncode = 10 Then
                    Bout(i) = Arg10(z)
                Else
                    Bout(i) = Arg10(z) + &H80
                End If
            Next z
        End If
        ' The eleventh argument is the last one this builder can place. Any NumArg above 11 stops
        ' here.
        If NumArg >= 11 Then
            i += 1
            ReDim Preserve Bout(i)
            Bout(i) = lccUSb 'US
            y = UBound(Bout) + UBound(Arg11) + 1
            ReDim Preserve Bout(y)
            For z = LBound(Arg11) To UBound(Arg11)
                i += 1
                If ArgNocEncode = 11 Then
                    Bout(i) = Arg11(z)
                Else
                    Bout(i) = Arg11(z) + &H80
                End If
            Next z
        End If
        ' DC2 marks the end of the summed span, and the checksum is computed over everything from
        ' SOH through it.
        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccDC2b 'DC2('12h è inutile perchè quasi quello del DLE)
        ' The checksum covers raw command and delimiter bytes as well as the encoded argument
        ' bytes, since MakeCRC sums all of Bout.
        If Not MakeCRC(Bout, Brec) Then Err.Raise(10001, , "CRC error ")
        ReDim Preserve Bout(UBound(Bout) + 4)
        Bout(UBound(Bout) - 3) = Brec(0)
        Bout(UBound(Bout) - 2) = Brec(1)
        Bout(UBound(Bout) - 1) = Brec(2)
        Bout(UBound(Bout)) = Brec(3)
        ReDim Preserve Bout(UBound(Bout) + 1)
        ' The closing EOT makes the frame complete. The length is again 8 + NumArg + the total
        ' argument bytes.
        Bout(UBound(Bout)) = lccEOTb 'EOT ->solo qualli>80h(128dec)
        Return True
MakeMSG_11ARG_ERR:
        ERROUT = "MakeMSG_11ARG error: " & Err.Description
        Return False
    End Function

    '-----------------------------------------------------------------------------------------------------
    Public Function ProtPI_OpenPort(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        ' Reopens COMMObj on COM<ComPort> with fixed 8 data bits, no parity, one stop bit, no
        ' handshake and the shared glComSettings bit rate. Any exception becomes a False result
        ' with its message in ERROUT.
        Try
            Ins2Log("ProtPI_OpenPort ... COM" & ComPort, True)
            Dim sSinkText As String
            ' An open port is drained and closed first. SerialPort does not allow PortName or the
            ' buffer sizes to change while it is open. The text returned by ReadExisting is
            ' discarded.
            If COMMObj.IsOpen Then
                sSinkText = COMMObj.ReadExisting
                sSinkText = ""

                COMMObj.Close()
            End If
            COMMObj.DataBits = 8
            COMMObj.Parity = System.IO.Ports.Parity.None
            COMMObj.StopBits = System.IO.Ports.StopBits.One
            COMMObj.Handshake = System.IO.Ports.Handshake.None
            ' Properties set here apply when the port opens. ProtPI_ResetDevice changes BaudRate
            ' again after this function returns.
            COMMObj.BaudRate = glComSettings ' comNumBaudRate
            ' DiscardNull = False keeps 0x00 bytes in the received data instead of dropping them.
            ' Mono's SerialPort does not implement these two settings; its defaults are the same.
            Try
                COMMObj.DiscardNull = False
                COMMObj.ParityReplace = 0 ' defaults
            Catch exNotImpl As NotImplementedException
            End Try
            ' Both driver buffers are 2048 bytes. SerialPort only accepts these sizes while the
            ' port is closed, so they are set before Open.
            COMMObj.WriteBufferSize = 2048
            COMMObj.ReadBufferSize = 2048

            ' The name is always built as COM plus the number, for example 3 gives COM3.
            COMMObj.PortName = "COM" & CStr(ComPort)
            ' Open throws if the port does not exist or is already in use; the Catch below turns
            ' that into False.
            COMMObj.Open()
            Ins2Log("ProtPI_OpenPort OK on COM" & ComPort, True)
            Return True
        Catch ex As Exception
            ERROUT = ex.Message
            Ins2Log("ProtPI_OpenPort KO on COM" & ComPort & " " & ex.Message, True)
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------
    Public Function ProtPI_ResetDevice(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        ' Opens the port, switches it to the bit rate in PicBootS.BitRate, and writes a fixed
        ' five-byte sequence. This sequence is not built by MakeMSG, so it has no SOH framing,
        ' offset or checksum. The port is then closed.
        Dim OKOP As Boolean
        Dim BuffOUT() As Byte
        OKOP = ProtPI_OpenPort(ComPort, COMMObj, ERROUT)
        If OKOP Then
            ' BaudRate may be changed on an open SerialPort, and the new rate applies to the Write
            ' that follows.
            COMMObj.BaudRate = PicBootS.BitRate
            ReDim BuffOUT(4)
            BuffOUT(0) = &HF
            BuffOUT(1) = &HF
            BuffOUT(2) = 0
            BuffOUT(3) = 0
            BuffOUT(4) = 4
            ' Only the fixed sequence is sent; no reply is read before the port is closed.
            Ins2Log("TX<-RESET", False)
            COMMObj.Write(BuffOUT, 0, BuffOUT.Length)
        End If
        ' And, unlike AndAlso, evaluates both sides, so ProtPI_ClosePort runs even when opening
        ' failed. The result is True only if both steps succeeded. ERROUT keeps the open error
        ' unless closing also fails and overwrites it.
        ProtPI_ResetDevice = OKOP And ProtPI_ClosePort(ComPort, COMMObj, ERROUT)
    End Function
    '-----------------------------------------------------------------------------------------------------
    Public Function ProtPI_ClosePort(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        ' Closing a port that is already closed does nothing and still returns True. ComPort is
        ' used only for the log text.
        Try
            Ins2Log("ProtPI_ClosePort ... COM" & ComPort, True)
            If COMMObj.IsOpen Then
                COMMObj.Close()
            End If
            Return True
        Catch
            ' In a VB.NET Catch block the Err object is filled from the caught exception, so
            ' Err.Description carries its message here.
            ERROUT = "ProtPI_ClosePort error: " & Err.Description
            Ins2Log(ERROUT & " on COM" & ComPort, True)
            Return False
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------
    Public Function ProtPI_SendACK(ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        ' Writes the single ACK byte 06h, outside any frame. A closed port is turned into a raised
        ' error so that the one handler reports it, returning False with ERROUT set. A failing
        ' Write ends the same way.
        On Error GoTo ProtPI_SendACK_ERR
        'creiamo il buffer d'uscita
        Dim ACKSnd(0) As Byte
        ' verifica della seriale
        If Not COMMObj.IsOpen Then
            Err.Raise(10001, , "Serial Port not opened")
        End If
        ACKSnd(0) = lccACKb
        Ins2Log("TX<-ACK", False)
        COMMObj.Write(ACKSnd, 0, ACKSnd.Length)
        Return True
ProtPI_SendACK_ERR:
        ERROUT = "ProtPI_SendACK error: " & Err.Description
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------
    Public Function ProtPI_SendNACK(ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        ' Counterpart of ProtPI_SendACK for the NACK byte 15h. It follows the same open-port
        ' check, the same single-byte write and the same error path.
        On Error GoTo ProtPI_SendNACK_ERR
        'creiamo il buffer d'uscita
        Dim NACKSnd(0) As Byte
        ' verifica della seriale
        If Not COMMObj.IsOpen Then
            Err.Raise(10001, , "Serial Port not opened")
        End If
        NACKSnd(0) = lccNACKb
        Ins2Log("TX<-NACK", False)
        COMMObj.Write(NACKSnd, 0, NACKSnd.Length)
        Return True
ProtPI_SendNACK_ERR:
        ERROUT = "ProtPI_SendNACK error: " & Err.Description
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------
    Public Function MakeCRC(ByRef Bout As Byte(), ByRef Bcrc As Byte()) As Boolean
        ' Computes the four checksum bytes for a frame. It takes the plain sum of every byte in
        ' Bout, keeps the low 16 bits, and splits them into four 4-bit nibbles from most to least
        ' significant. Each nibble gets 80h added, so every result lies in 80h to 8Fh and never
        ' equals a control byte. Bcrc is replaced by a new four-element array. It returns False
        ' only on a runtime error, such as Bout being Nothing, and then leaves Bcrc untouched.
        On Error GoTo MakeCRC_ERR
        Dim Tvar, x, sum As Integer
        'semplice calcolo a somma e restituzione in quatro byte di bitmask
        For x = LBound(Bout) To UBound(Bout)
            ' The Integer sum cannot overflow for any realistic frame: even bytes of all FFh would
            ' need more than eight million of them.
            sum += Bout(x)
        Next x
        ' Only the low 16 bits count, so sums that differ by a multiple of 10000h give the same
        ' checksum; for example, 10123h checks as 0123h.
        sum = sum And &HFFFF
        'rimando in quatro byte
        ReDim Bcrc(3)
        ' Worked example for sum 1A2Bh: 1A2Bh And F000h = 1000h, divided by 1000h = 1, plus 80h =
        ' 81h. The next three steps give 8Ah, 82h and 8Bh.
        Tvar = sum And &HF000
        ' VB's / operator returns a Double. The masked value is always an exact multiple of the
        ' divisor, so assigning it back to the Integer gives the exact nibble with no rounding.
        Tvar = Tvar / &H1000
        Tvar += &H80
        Bcrc(0) = Tvar
        'secondo byte (-1000)
        Tvar = sum And &HF00
        Tvar = Tvar / &H100
        Tvar += &H80
        Bcrc(1) = Tvar
        'terzo byte (-100)
        Tvar = sum And &HF0
        Tvar = Tvar / &H10
        Tvar += &H80
        Bcrc(2) = Tvar
        'quarto byte (-10)
        Tvar = sum And &HF
        Tvar = Tvar / &H1
        Tvar += &H80
        Bcrc(3) = Tvar
        Return True
' On failure Bcrc keeps its previous value. MakeMSG raises on the False result. In the
' ValidateFrame functions the array stays Nothing, so their comparison loop raises and the frame
' is rejected.
MakeCRC_ERR:
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------

    Public Function MakeLogProt(ByRef CMD As Byte, ByRef Bin As Byte(), Optional ByRef ArgNocEncode As Integer = 0) As String
        ' Describes an outgoing frame Bin for the log. It first logs the whole frame as hex, then
        ' returns text of the form CMD:xx ARG1:... CRC:..., tab-separated. Argument bytes are
        ' shown with 80h removed, except the argument whose number equals ArgNocEncode. The
        ' default of 0 matches no argument. CMD is used only to select the menu-store special case
        ' below.
        Dim x As Integer
        Dim CRCPos As Integer
        Dim StartArg, StopArg, OKCRC As Integer
        Dim Transfer, Tvar As String
        Dim ARGNum As Integer
        Tvar = ""
        Transfer = ("TX FRAMEOUT:")
        Ins2Log(Transfer & Byte2HEX(Bin, LBound(Bin), UBound(Bin), 0) & vbTab, False)
        ' CRCPos = -1 means no STX has been seen yet. Until one is seen, DC2 closes no argument,
        ' so a frame with no arguments goes straight from CMD to CRC.
        CRCPos = -1
        For x = LBound(Bin) To UBound(Bin)
            Select Case Bin(x)
                Case lccSOHb
                    ' The byte after SOH is the command and is printed unchanged.
                    Transfer = "CMD:" & Byte2HEX(Bin, x + 1, x + 1, 0) & vbTab
                    Tvar = Tvar & Transfer
                Case lccSTXb
                    StartArg = x + 1
                    CRCPos = x
                Case lccUSb
                    Dim OKPrint As Boolean = False
                    ' For the menu-store command, a US at absolute frame index 24, 29 or 34, seen
                    ' while three arguments are already printed, does not end the fourth argument.
                    ' The US stays inside that argument's span. Being below 80h, it then prints as
                    ' 00 through Byte2HEX.
                    If CMD = lcc_CMD_MEM_VOCE_MENU Then  'E'? uno che viene raddoppiato pr errore
                        Select Case x
                            Case 24, 29, 34 'Operatore, Password, messaggio
                                If ARGNum = 3 Then
                                    OKPrint = False
                                Else
                                    OKPrint = True
                                End If
                            Case Else
                                OKPrint = True
                        End Select
                    Else
                        OKPrint = True
                    End If
                    If OKPrint Then
                        ' An argument spans from the byte after the previous delimiter to the byte
                        ' before this US. The next argument starts right after the US.
                        StopArg = x - 1
                        ARGNum += 1
                        If ArgNocEncode = ARGNum Then
                            Transfer = "ARG" & CStr(ARGNum) & ":" & Byte2HEX(Bin, StartArg, StopArg, 0) & vbTab
                        Else
                            Transfer = "ARG" & CStr(ARGNum) & ":" & Byte2HEX(Bin, StartArg, StopArg, 128) & vbTab
                        End If
                        Tvar = Tvar & Transfer
                        StartArg = x + 1
                    End If
                Case lccDC2b
                    ' At DC2 the last argument is closed, then StartArg moves past DC2 so the EOT
                    ' case prints the four checksum bytes. For 01 65 02 85 12 80 80 8F 8F 04 the
                    ' result is CMD:65, ARG1:05, CRC:80 80 8F 8F.
                    If CRCPos <> -1 Then
                        StopArg = x - 1
                        ARGNum += 1
                        If ArgNocEncode = ARGNum Then
                            Transfer = "ARG" & CStr(ARGNum) & ":" & Byte2HEX(Bin, StartArg, StopArg, 0) & vbTab
                        Else
                            Transfer = "ARG" & CStr(ARGNum) & ":" & Byte2HEX(Bin, StartArg, StopArg, 128) & vbTab
                        End If
                        Tvar = Tvar & Transfer
                    End If
                    StartArg = x + 1
                Case lccEOTb
                    StopArg = x - 1
                    ' The checksum bytes are printed as sent, without removing their 80h offset.
                    Transfer = "CRC:" & Byte2HEX(Bin, StartArg, StopArg, 0) & vbTab
                    Tvar = Tvar & Transfer
                    StartArg = x + 1
            End Select
        Next
        ' Only the raw hex dump was written to the log here; the returned description is left for
        ' the caller to use.
        Return Tvar
    End Function
    '-----------------------------------------------------------------------------------------------------
    Public Function Byte2HEX(ByRef Bin As Byte(), ByRef StartB As Integer, ByRef StopB As Integer, ByRef Minus As Byte) As String
        ' Renders Bin(StartB) through Bin(StopB), both ends inclusive, as two-digit uppercase hex
        ' each followed by a space, after subtracting Minus. A byte below Minus prints as 00
        ' instead of wrapping; with Minus 128, 85h prints 05 and 1Fh prints 00. StartB greater
        ' than StopB returns an empty string. An index outside Bin raises, and there is no handler
        ' here.
        Dim Tvar As String
        Dim row As Integer
        Dim Tout As String = ""
        For row = StartB To StopB
            If Bin(row) < Minus Then
                Tvar = "0"
            Else
                Tvar = Hex(Bin(row) - Minus)
            End If
            'conversione in HEX con zeri al posto di spazi
            If Len(Tvar) = 1 Then
                Tvar = "0" & Tvar
            End If
            Tout = Tout & Tvar & " "
        Next
        Return (Tout)
    End Function

    '-----------------------------------------------------------------------------------------------------
    Public Sub StripArg(ByRef arg As Byte())
        ' Removes the 80h offset in place from a parsed argument. Bytes at 80h or above lose 80h,
        ' and lower bytes are left unchanged. The lower bytes include the US separators
        ' ValidateFrame inserts into a merged Arg3. For example, 85h 1Fh 90h becomes 05h 1Fh 10h.
        ' The array must not be Nothing, since LBound would raise.
        Dim i As Integer
        For i = LBound(arg) To UBound(arg)
            If arg(i) >= &H80 Then
                arg(i) -= &H80
            End If
        Next
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Private Function ValidateFrame(ByRef CMD2Wait As Byte, ByRef DataBuffer As Byte(), ByRef PosSOH As Integer, ByRef PosEOT As Integer, ByRef CMDFound As Byte, ByRef Arg1 As Byte(), ByRef Arg2 As Byte(), ByRef Arg3 As Byte(), ByRef Arg4 As Byte(), ByRef Arg5 As Byte(), ByRef NumArg As Integer, ByRef ERROUT As String) As Boolean
        ' PosEOT contiene il puntatore allo ultimo EOT
        Dim Tvar As String
        ' Parses and checks one received frame lying in DataBuffer between PosSOH and PosEOT. The
        ' byte after SOH goes to CMDFound, and each field between STX, US and DC2 is copied still
        ' encoded into Arg1..Arg5, with NumArg set. The four bytes before EOT must equal MakeCRC
        ' of SOH through DC2. Any mismatch or runtime error returns False with ERROUT set.
        ' CMD2Wait only changes how fields are grouped and logged.
        Dim Transfer As String = ""
        Dim ArgCount As Integer
        Dim CRCREC() As Byte = Nothing
        Dim CRCPos, i, x, PosARGStart, PosARGEnd As Integer
        Dim seq As Integer

        Dim BReadBuff As Byte() = Nothing
        Dim OKCRC As Integer
        Dim BCMD As Byte() = Nothing
        ' Argument slots are cleared first, so a slot absent from this frame reads as Nothing
        ' rather than keeping a value from an earlier call. CMDFound and NumArg are not reset.
        CRCPos = -1
        Arg1 = Nothing
        Arg2 = Nothing
        Arg3 = Nothing
        Arg4 = Nothing
        Arg5 = Nothing

        On Error GoTo ValidateFrame_ERR
        Tvar = "RX FRAMEIN:"
        ' The log dump covers the whole DataBuffer, not only the PosSOH to PosEOT range being
        ' parsed.
        Ins2Log(Tvar & Byte2HEX(DataBuffer, LBound(DataBuffer), UBound(DataBuffer), 0) & vbTab, False)

        ' Matching by value works because encoded argument bytes and checksum bytes are all 80h or
        ' more, and the command codes avoid the framing values. An argument sent without the
        ' offset could still hit these cases.
        For i = PosSOH To PosEOT
            Select Case DataBuffer(i) 'caso del valore
                Case lccSOHb
                    Tvar = "CMD:" & Byte2HEX(DataBuffer, i + 1, i + 1, 0) & vbTab
                    ' This reads one byte past SOH, so an SOH as the very last byte of DataBuffer
                    ' raises and fails validation.
                    CMDFound = DataBuffer(i + 1)
                    Transfer += Tvar
                Case lccSTXb
                    ' CRCPos only flags that STX was seen. A US or DC2 before STX opens no
                    ' argument, which is how frames without arguments pass straight to the
                    ' checksum.
                    CRCPos = i
                    PosARGStart = i + 1
                Case lccUSb
                    PosARGEnd = i - 1
                    If CRCPos <> -1 Then
                        ArgCount += 1
                        Select Case ArgCount
                            Case 1 ' copio Arg1 (argomento numero 1)
                                ' An empty field, with its delimiter right after the previous one,
                                ' gives PosARGEnd - PosARGStart = -1. The ReDim then makes a
                                ' zero-length array and BlockCopy copies nothing.
                                ReDim Arg1(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg1, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 1
                            Case 2 ' copio Arg2 (argomento numero 2)
                                ReDim Arg2(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg2, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 2
                            Case 3 'copio Arg3 
                                ' For the menu response, fields 3 onward are joined into Arg3 with
                                ' a US between them, except field 7, which goes to Arg4. Here
                                ' ArgCount is 3, so the Else branch starts Arg3 afresh.
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = 0
                                        ReDim Arg3(seq + PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        ' Appending to Arg3: seq is the index just after a new US
                                        ' slot. For example, with Arg3 = 41 42 43 (UBound 2) and a
                                        ' two-byte field, seq = 4 and Arg3 grows to six bytes.
                                        ' Index 3 gets 1Fh and the field lands at 4 and 5. If Arg3
                                        ' is empty, seq is 1 and the US goes at index 0.
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 4
                                End If
                            Case Is >= 5
                                ' For the menu response, field 7 goes to Arg4 and sets NumArg to
                                ' 4, while later fields go back to Arg3 and set NumArg to 3. Nine
                                ' fields F1..F9 end as Arg1 = F1, Arg2 = F2, Arg3 = F3 US F4 US F5
                                ' US F6 US F8 US F9 and Arg4 = F7, with NumArg = 3. For other
                                ' commands, each field from the fifth on overwrites Arg5.
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg5, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 5
                                End If
                        End Select
                        ' The second argument of the text response is logged as received, and all
                        ' others with 80h removed. This affects only the log text, not the copied
                        ' bytes.
                        If ArgCount = 2 And CMD2Wait = lcc_CMD_RISP_TESTO Then
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                        Else
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 128) & vbTab
                        End If
                        Transfer += Tvar
                    End If
                    ' Whether or not a field was copied, the next one starts after this US.
                    PosARGStart = i + 1
                Case lccDC2b
                    ' BCMD takes SOH through DC2 inclusive, the same span the sender summed. For
                    ' example, SOH at 0 and DC2 at 4 give five bytes.
                    ReDim BCMD(i - PosSOH)
                    Buffer.BlockCopy(DataBuffer, PosSOH, BCMD, 0, UBound(BCMD) + 1)
                    PosARGEnd = i - 1
                    ' DC2 closes the final field using the same routing as US, so the last
                    ' argument is stored and counted the same way.
                    If CRCPos <> -1 Then
                        ArgCount += 1
                        Select Case ArgCount
                            Case 1 ' copio Arg1 (argomento numero 1)
                                ReDim Arg1(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg1, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 1
                            Case 2 ' copio Arg2 (argomento numero 2)
                                ReDim Arg2(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg2, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 2
                            Case 3 'copio Arg3 
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = 0
                                        ReDim Arg3(seq + PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 4
                                End If
                            Case Is >= 5
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg5, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 5
                                End If
                        End Select
                        If ArgCount = 2 And CMD2Wait = lcc_CMD_RISP_TESTO Then
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                        Else
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 128) & vbTab
                        End If
                        Transfer += Tvar
                    End If
                    ' After DC2 come the checksum bytes, which the EOT case prints starting from
                    ' here.
                    PosARGStart = i + 1
                Case lccEOTb
                    PosARGEnd = i - 1
                    ' If no DC2 came before this EOT, BCMD is still Nothing and MakeCRC fails,
                    ' leaving BReadBuff Nothing. The comparison loop below then raises, and the
                    ' frame is rejected.
                    OKCRC = MakeCRC(BCMD, BReadBuff)
                    ReDim CRCREC(3)
                    ' The received checksum is the four bytes before EOT. For an EOT at index 9,
                    ' these are indexes 5 to 8.
                    CRCREC(0) = DataBuffer(i - 4)
                    CRCREC(1) = DataBuffer(i - 3)
                    CRCREC(2) = DataBuffer(i - 2)
                    CRCREC(3) = DataBuffer(i - 1)
                    Tvar = "CRC:" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                    Transfer += Tvar
                    ' Compares the checksum nibble by nibble. The first mismatch logs the locally
                    ' computed bytes and raises, so control reaches ValidateFrame_ERR and the
                    ' function returns False.
                    For x = LBound(BReadBuff) To UBound(BReadBuff)
                        If BReadBuff(x) <> CRCREC(x) Then
                            Tvar = "CRC ERROR calcotata:" & Byte2HEX(BReadBuff, 0, 3, 0) & vbTab
                            Ins2Log(Tvar, False)
                            Err.Raise(10001, , "CRC Error")
                        End If
                    Next x
            End Select
        Next i
        ' Reaching here means every EOT in the range passed its checksum comparison.
        Ins2Log("RX->" & vbTab & Transfer, False)
        Return True
ValidateFrame_ERR:
        ' ERROUT gets the error text. The partial Transfer text is still logged, showing how far
        ' parsing got.
        ERROUT = "ValidateFrame error: " & Err.Description
        Ins2Log("RX->" & vbTab & Transfer, False)
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------
    Private Function ValidateFrame_6ARG(ByRef CMD2Wait As Byte, ByRef DataBuffer As Byte(), ByRef PosSOH As Integer, ByRef PosEOT As Integer, ByRef CMDFound As Byte, ByRef Arg1 As Byte(), ByRef Arg2 As Byte(), ByRef Arg3 As Byte(), ByRef Arg4 As Byte(), ByRef Arg5 As Byte(), ByRef Arg6 As Byte(), ByRef NumArg As Integer, ByRef ERROUT As String) As Boolean
        ' PosEOT contiene il puntatore allo ultimo EOT
        Dim Tvar As String
        ' Same parser as ValidateFrame with a sixth slot. Field 5 fills Arg5, and for ordinary
        ' commands each field from the sixth on overwrites Arg6. The menu response still merges
        ' fields into Arg3 and sends field 7 to Arg4, so Arg5 and Arg6 stay Nothing for it.
        Dim Transfer As String = ""
        Dim ArgCount As Integer
        Dim CRCPos, i, x, PosARGStart, PosARGEnd As Integer
        Dim seq As Integer

        Dim CRCREC() As Byte = Nothing
        Dim BReadBuff As Byte() = Nothing
        Dim OKCRC As Integer
        Dim BCMD As Byte() = Nothing
        ' All six slots are cleared up front, so the caller can test each slot for Nothing to see
        ' which fields were present.
        CRCPos = -1
        Arg1 = Nothing
        Arg2 = Nothing
        Arg3 = Nothing
        Arg4 = Nothing
        Arg5 = Nothing
        Arg6 = Nothing

        On Error GoTo ValidateFrame_ERR
        Tvar = "RX FRAMEIN:"
        Ins2Log(Tvar & Byte2HEX(DataBuffer, LBound(DataBuffer), UBound(DataBuffer), 0) & vbTab, False)

        ' The scan, delimiter handling and checksum check are the same as in ValidateFrame. Only
        ' the number of slots differs.
        For i = PosSOH To PosEOT
            Select Case DataBuffer(i) 'caso del valore
                Case lccSOHb
                    Tvar = "CMD:" & Byte2HEX(DataBuffer, i + 1, i + 1, 0) & vbTab
                    CMDFound = DataBuffer(i + 1)
                    Transfer += Tvar
                Case lccSTXb
                    CRCPos = i
                    PosARGStart = i + 1
                Case lccUSb
                    PosARGEnd = i - 1
                    If CRCPos <> -1 Then
                        ArgCount += 1
                        Select Case ArgCount
                            Case 1 ' copio Arg1 (argomento numero 1)
                                ReDim Arg1(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg1, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 1
                            Case 2 ' copio Arg2 (argomento numero 2)
                                ReDim Arg2(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg2, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 2
                            Case 3 'copio Arg3 
                                ' Menu-response grouping starts here as in ValidateFrame: the
                                ' third field begins a new Arg3.
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = 0
                                        ReDim Arg3(seq + PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 4
                                End If
                            ' The fifth field fills Arg5 for ordinary commands, while for the menu
                            ' response it is appended to Arg3 after a US.
                            Case 5
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg5, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 5
                                End If
                            ' From the sixth field on, ordinary commands overwrite Arg6 each time,
                            ' so only the last such field survives. For the menu response, field 7
                            ' still goes to Arg4 here.
                            Case Is >= 6
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg6, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 6
                                End If
                        End Select
                        If ArgCount = 2 And CMD2Wait = lcc_CMD_RISP_TESTO Then
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                        Else
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 128) & vbTab
                        End If
                        Transfer += Tvar
                    End If
                    PosARGStart = i + 1
                Case lccDC2b
                    ' The DC2 branch copies SOH through DC2 for the checksum and closes the last
                    ' field, exactly as in ValidateFrame.
                    ReDim BCMD(i - PosSOH)
                    Buffer.BlockCopy(DataBuffer, PosSOH, BCMD, 0, UBound(BCMD) + 1)
                    PosARGEnd = i - 1
                    If CRCPos <> -1 Then
                        ArgCount += 1
                        Select Case ArgCount
                            Case 1 ' copio Arg1 (argomento numero 1)
                                ReDim Arg1(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg1, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 1
                            Case 2 ' copio Arg2 (argomento numero 2)
                                ReDim Arg2(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg2, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 2
                            Case 3 'copio Arg3 
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = 0
                                        ReDim Arg3(seq + PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 4
                                End If
                            Case 5
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg5, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 5
                                End If
                            ' Fields closed by DC2 follow the same sixth-and-later rule as those
                            ' closed by US.
                            Case Is >= 6
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg6, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 6
                                End If
                        End Select
                        If ArgCount = 2 And CMD2Wait = lcc_CMD_RISP_TESTO Then
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                        Else
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 128) & vbTab
                        End If
                        Transfer += Tvar
                    End If
                    PosARGStart = i + 1
                Case lccEOTb
                    PosARGEnd = i - 1
                    ' The checksum is recomputed over SOH through DC2 and compared with the four
                    ' bytes before EOT. A missing DC2 again leads to a raise in the loop below.
                    OKCRC = MakeCRC(BCMD, BReadBuff)
                    'CRC
                    ReDim CRCREC(3)
                    CRCREC(0) = DataBuffer(i - 4)
                    CRCREC(1) = DataBuffer(i - 3)
                    CRCREC(2) = DataBuffer(i - 2)
                    CRCREC(3) = DataBuffer(i - 1)
                    Tvar = "CRC:" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                    Transfer += Tvar
                    For x = LBound(BReadBuff) To UBound(BReadBuff)
                        If BReadBuff(x) <> CRCREC(x) Then
                            Tvar = "CRC ERROR calcotata:" & Byte2HEX(BReadBuff, 0, 3, 0) & vbTab
                            Ins2Log(Tvar, False)
                            Err.Raise(10001, , "CRC Error")
                        End If
                    Next x
            End Select
        Next i
        Ins2Log("RX->" & vbTab & Transfer, False)
        Return True
ValidateFrame_ERR:
        ' The error text names the 6-argument parser, so its failures can be told apart in the
        ' logs.
        ERROUT = "ValidateFrame_6ARG error: " & Err.Description
        Ins2Log("RX->" & vbTab & Transfer, False)
        Return False
    End Function


    '-----------------------------------------------------------------------------------------------------
    Private Function ValidateFrame_11ARG(ByRef CMD2Wait As Byte, ByRef DataBuffer As Byte(), ByRef PosSOH As Integer, ByRef PosEOT As Integer, ByRef CMDFound As Byte, ByRef Arg1 As Byte(), ByRef Arg2 As Byte(), ByRef Arg3 As Byte(), ByRef Arg4 As Byte(), ByRef Arg5 As Byte(), ByRef Arg6 As Byte(), ByRef Arg7 As Byte(), ByRef Arg8 As Byte(), ByRef Arg9 As Byte(), ByRef Arg10 As Byte(), ByRef Arg11 As Byte(), ByRef NumArg As Integer, ByRef ERROUT As String) As Boolean
        ' PosEOT contiene il puntatore allo ultimo EOT
        Dim Tvar As String
        ' Eleven-slot variant of the parser. Fields 1 to 10 each fill their own ArgN, and every
        ' field from the eleventh on overwrites Arg11. The menu response is still handled by
        ' merging into Arg3 and sending field 7 to Arg4, so Arg5 to Arg11 stay Nothing for that
        ' command.
        Dim Transfer As String = ""
        Dim ArgCount As Integer
        Dim CRCPos, i, x, PosARGStart, PosARGEnd As Integer
        Dim seq As Integer

        Dim CRCREC() As Byte
        Dim BReadBuff As Byte() = Nothing
        Dim OKCRC As Integer
        Dim BCMD As Byte() = Nothing
        CRCPos = -1
        Arg1 = Nothing
        Arg2 = Nothing
        Arg3 = Nothing
        Arg4 = Nothing
        Arg5 = Nothing
        Arg6 = Nothing
        Arg7 = Nothing
        Arg8 = Nothing
        Arg9 = Nothing
        Arg10 = Nothing
        Arg11 = Nothing

        On Error GoTo ValidateFrame_ERR
        Tvar = "RX FRAMEIN:"
        Ins2Log(Tvar & Byte2HEX(DataBuffer, LBound(DataBuffer), UBound(DataBuffer), 0) & vbTab, False)

        ' The scan is identical to ValidateFrame: delimiters are recognised by value between
        ' PosSOH and PosEOT, and argument bytes are copied still encoded.
        For i = PosSOH To PosEOT
            Select Case DataBuffer(i) 'caso del valore
                Case lccSOHb
                    Tvar = "CMD:" & Byte2HEX(DataBuffer, i + 1, i + 1, 0) & vbTab
                    CMDFound = DataBuffer(i + 1)
                    Transfer += Tvar
                Case lccSTXb
                    CRCPos = i
                    PosARGStart = i + 1
                Case lccUSb
                    PosARGEnd = i - 1
                    If CRCPos <> -1 Then
                        ArgCount += 1
                        Select Case ArgCount
                            Case 1 ' copio Arg1 (argomento numero 1)
                                ReDim Arg1(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg1, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 1
                            Case 2 ' copio Arg2 (argomento numero 2)
                                ReDim Arg2(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg2, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 2
                            Case 3 'copio Arg3 
                                ' The third field opens Arg3 as in the other parsers. For the menu
                                ' response, later fields are appended to it with US separators.
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = 0
                                        ReDim Arg3(seq + PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 4
                                End If
                            Case 5
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg5, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 5
                                End If
                            ' Fields 6 to 10 each land in their own slot for ordinary commands,
                            ' and are appended to Arg3 for the menu response.
                            Case 6
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg6, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 6
                                End If
                            Case 7
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    ' In this Case the inner ArgCount = 7 test is true, so for the
                                    ' menu response the seventh field goes to Arg4 rather than
                                    ' Arg3.
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg7(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg7, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 7
                                End If
                            Case 8
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg8(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg8, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 8
                                End If
                            Case 9
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg9(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg9, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 9
                                End If
                            Case 10
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg10(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg10, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 10
                                End If
                            ' From the eleventh field on, ordinary commands overwrite Arg11 each
                            ' time, keeping only the last field.
                            Case Is >= 11
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg11(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg11, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 11
                                End If
                        End Select
                        If ArgCount = 2 And CMD2Wait = lcc_CMD_RISP_TESTO Then
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                        Else
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 128) & vbTab
                        End If
                        Transfer += Tvar
                    End If
                    PosARGStart = i + 1
                Case lccDC2b
                    ' SOH through DC2 is copied for the checksum before the final field is routed,
                    ' using the same rules as the US branch.
                    ReDim BCMD(i - PosSOH)
                    Buffer.BlockCopy(DataBuffer, PosSOH, BCMD, 0, UBound(BCMD) + 1)
                    PosARGEnd = i - 1
                    If CRCPos <> -1 Then
                        ArgCount += 1
                        Select Case ArgCount
                            Case 1 ' copio Arg1 (argomento numero 1)
                                ReDim Arg1(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg1, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 1
                            Case 2 ' copio Arg2 (argomento numero 2)
                                ReDim Arg2(PosARGEnd - PosARGStart)
                                Buffer.BlockCopy(DataBuffer, PosARGStart, Arg2, 0, PosARGEnd - PosARGStart + 1)
                                NumArg = 2
                            Case 3 'copio Arg3 
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = 0
                                        ReDim Arg3(seq + PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 4
                                End If
                            Case 5
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg5, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 5
                                End If
                            Case 6
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg6, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 6
                                End If
                            ' A seventh field closed by DC2 is routed the same way: to Arg4 for
                            ' the menu response, and to Arg7 otherwise.
                            Case 7
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg7(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg7, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 7
                                End If
                            Case 8
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg8(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg8, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 8
                                End If
                            Case 9
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg9(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg9, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 9
                                End If
                            Case 10
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg10(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg10, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 10
                                End If
                            ' An eleventh or later field closed by DC2 overwrites Arg11 for
                            ' ordinary commands, and joins Arg3 for the menu response.
                            Case Is >= 11
                                If CMD2Wait = lcc_CMD_RISP_VOCE_MENU Then
                                    If ArgCount = 7 Then
                                        ReDim Arg4(PosARGEnd - PosARGStart)
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg4, 0, PosARGEnd - PosARGStart + 1)
                                        NumArg = 4
                                    Else
                                        seq = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(seq + PosARGEnd - PosARGStart)
                                        Arg3(seq - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, PosARGStart, Arg3, seq, PosARGEnd - PosARGStart + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg11(PosARGEnd - PosARGStart)
                                    Buffer.BlockCopy(DataBuffer, PosARGStart, Arg11, 0, PosARGEnd - PosARGStart + 1)
                                    NumArg = 11
                                End If
                        End Select
                        If ArgCount = 2 And CMD2Wait = lcc_CMD_RISP_TESTO Then
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                        Else
                            Tvar = "ARG" & CStr(ArgCount) & ":" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 128) & vbTab
                        End If
                        Transfer += Tvar
                    End If
                    PosARGStart = i + 1
                Case lccEOTb
                    PosARGEnd = i - 1
                    ' The local checksum covers SOH through DC2. It is then compared against the
                    ' four received bytes that sit just before EOT.
                    OKCRC = MakeCRC(BCMD, BReadBuff)
                    'CRC
                    ReDim CRCREC(3)
                    CRCREC(0) = DataBuffer(i - 4)
                    CRCREC(1) = DataBuffer(i - 3)
                    CRCREC(2) = DataBuffer(i - 2)
                    CRCREC(3) = DataBuffer(i - 1)
                    Tvar = "CRC:" & Byte2HEX(DataBuffer, PosARGStart, PosARGEnd, 0) & vbTab
                    Transfer += Tvar
                    ' A single differing nibble raises, so the handler below returns False with
                    ' the CRC error text.
                    For x = LBound(BReadBuff) To UBound(BReadBuff)
                        If BReadBuff(x) <> CRCREC(x) Then
                            Tvar = "CRC ERROR calcotata:" & Byte2HEX(BReadBuff, 0, 3, 0) & vbTab
                            Ins2Log(Tvar, False)
                            Err.Raise(10001, , "CRC Error")
                        End If
                    Next x
            End Select
        Next i
        Ins2Log("RX->" & vbTab & Transfer, False)
        Return True
ValidateFrame_ERR:
        ' The error text names the 11-argument parser. Transfer is logged as far as parsing got.
        ERROUT = "ValidateFrame_11ARG error: " & Err.Description
        Ins2Log("RX->" & vbTab & Transfer, False)
        Return False
    End Function
    Public Function ProtPI_OpenPortWithRTSEnable(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        ' Same port setup as ProtPI_OpenPort, plus RtsEnable set to True before Open. With
        ' Handshake None, the RTS line is held asserted while the port is open rather than being
        ' driven by flow control. Failures return False with the exception message in ERROUT.
        Try
            Ins2Log("rtsenable opening COM" & ComPort, False)
            Dim sSinkText As String
            ' An already open port is drained and closed first, since PortName and the buffer
            ' sizes cannot change while it is open.
            If COMMObj.IsOpen Then
                sSinkText = COMMObj.ReadExisting
                sSinkText = ""
                COMMObj.Close()
            End If
            COMMObj.DataBits = 8
            COMMObj.Parity = System.IO.Ports.Parity.None
            COMMObj.StopBits = System.IO.Ports.StopBits.One
            COMMObj.Handshake = System.IO.Ports.Handshake.None
            COMMObj.BaudRate = glComSettings ' comNumBaudRate
            ' Same guard as in ProtPI_OpenPort: a runtime without these two properties throws
            ' NotImplementedException, which is swallowed, and the port opens with its defaults.
            Try
                COMMObj.DiscardNull = False
                COMMObj.ParityReplace = 0 ' defaults
            Catch exNotImpl As NotImplementedException
            End Try
            COMMObj.WriteBufferSize = 2048
            COMMObj.ReadBufferSize = 2048
            COMMObj.PortName = "COM" & CStr(ComPort)
            ' RtsEnable is set before Open, so RTS is raised as soon as the port opens.
            COMMObj.RtsEnable = True ' per avere bitaggio simile
            COMMObj.Open()
            Ins2Log("rtsenabled on COM" & ComPort, False)
            Return True
        Catch ex As Exception
            ' Any exception from the setup or from Open is reported through ERROUT and the log,
            ' and the port is left closed.
            ERROUT = ex.Message
            Ins2Log("rtsenabled FAILURE on COM" & ComPort & " " & ex.Message, False)
            Return False
        End Try
    End Function


End Module
