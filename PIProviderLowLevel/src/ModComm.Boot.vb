Partial Friend Module ModComm
    ' State of the bootloader session
    Public Structure PicBootSettings
        Dim PortHandle As Integer
        Dim COMMPORT As String
        Dim BitRate As Integer
        Dim CommTimeOut As Integer
        Dim MaxRetry As Short
        Dim MaxPacketSize As Integer
        Dim DeviceMode As Byte
        Dim DeviceType As Integer
        Dim DeviceName As String
        Dim DeviceCode As String
        Dim DeviceWrtBlock As Byte
        Dim DeviceRdBlock As Byte
        Dim DeviceErsBlock As Integer
        Dim DevBytesPerAddr As Byte
        Dim DebugLevel As Integer
        Dim ProgMemFile As String
        Dim EEDataFile As String
        Dim UserIDFile As String
        Dim ConfigFile As String
        Dim EditorFile As String
        Dim ErrorLogFile As String
        Dim ProgMemAddrL As Integer
        Dim ProgMemAddrH As Integer
        Dim EEDataAddrL As Integer
        Dim EEDataAddrH As Integer
        Dim ConfigAddrL As Integer
        Dim ConfigAddrH As Integer
        Dim UserIDAddrL As Integer
        Dim UserIDAddrH As Integer
    End Structure
    Public PicBootS As PicBootSettings

    '-----------------------------------------------
    Public Function DisconnectPic() As Boolean
        ' Closes the bootloader port; the next ConnectPIC opens it again.
        If PicBootS.PortHandle > 0 Then
            ClosePIC(PicBootS.PortHandle)
            Ins2Log("DisconnectPic " & PicBootS.COMMPORT, True)
        End If
        PicBootS.PortHandle = 0
        DisconnectPic = True
    End Function
    '-----------------------------------------------
    Public Function Dec2Hex(ByVal Value As Integer, ByVal Width As Integer) As String
        ' Upper-case hex, zero-padded to Width digits: Dec2Hex(&H200, 6) = "000200".
        Dec2Hex = Right(New String("0"c, Width) & Hex(Value), Width)
    End Function
    '-----------------------------------------------
    Public Function CorrectFRW(ByRef DumpFile As String, ByRef ERROUT As String) As Boolean
        ' MakeSingleDump writes one line per HEX record, so a row filled by two records comes
        ' twice. The lines of one address are merged into one, a later byte other than FF
        ' replacing the earlier one, and the rows are written back in address order.
        Dim lRows As New SortedDictionary(Of Integer, String())
        Dim lLine As String
        Dim lBytes() As String
        Dim lAddr As Integer
        Dim j As Integer

        On Error GoTo errorHandler

        For Each lLine In IO.File.ReadAllLines(DumpFile)
            If Len(Trim(lLine)) > 0 Then
                lAddr = Val("&H1" & Mid(lLine, 1, 6)) And &HFFFFFF
                lBytes = Split(Trim(Mid(lLine, 8)), " ")
                If lRows.ContainsKey(lAddr) Then
                    For j = 0 To 15
                        If lBytes(j) <> "FF" Then lRows(lAddr)(j) = lBytes(j)
                    Next j
                Else
                    lRows.Add(lAddr, lBytes)
                End If
            End If
        Next

        Dim lOut As New List(Of String)
        For Each lAddr In lRows.Keys
            lOut.Add(Dec2Hex(lAddr, 6) & " " & Join(lRows(lAddr), " ") & " ")
        Next
        IO.File.WriteAllLines(DumpFile, lOut)

        CorrectFRW = True
ExitRoutine:
        Exit Function
errorHandler:
        CorrectFRW = False
        ERROUT = "CorrectFRW error: " & Err.Description
        Resume ExitRoutine
    End Function
End Module
