''' <summary>
''' Checks HEX validation, the rows MakeSingleDump writes, the MakeCRC sum and the frames of the
''' private message builders, which are called through reflection. ProtPIPortTests reads the reset
''' bytes from the device end of a SerialPairFixture pair. Every class is in the ModComm collection,
''' so they run one at a time on the shared module state.
''' </summary>
<Collection("ModComm")>
Public Class ModCommTests
    <Fact>
    Public Sub ValidateHEXFilePIC_NeedsGoodChecksumsAndAnEndRecord()
        Dim ERROUT As String = ""
        Assert.True(ModComm.ValidateHEXFilePIC(HexFiles.Write(HexFiles.Firmware), ERROUT))

        ' The valid record with its checksum raised by one. &H12 for count and address plus &H178
        ' for the data gives &H8A, so &H76 is the only checksum that passes.
        Assert.False(ModComm.ValidateHEXFilePIC(HexFiles.Write(":10020000101112131415161718191A1B1C1D1E1F77", ":00000001FF"), ERROUT))
        Assert.Equal("ValidateHEXFilePIC error: Invalid selected file", ERROUT)

        ' Cleared so the next assertion proves that the second call set the message itself.
        ERROUT = ""
        Assert.False(ModComm.ValidateHEXFilePIC(HexFiles.Write(":10020000101112131415161718191A1B1C1D1E1F76"), ERROUT))
        Assert.Equal("ValidateHEXFilePIC error: Invalid selected file", ERROUT)
    End Sub

    <Fact>
    Public Sub MakeSingleDump_KeepsRecordsThatCrossRowsAndMergesSharedRows()
        Dim ERROUT As String = ""
        Assert.True(ModComm.PresetPic(1, ERROUT))
        Assert.True(ModComm.MakeSingleDump(HexFiles.Write(HexFiles.Firmware), ERROUT), ERROUT)

        ' Row &H210 takes 11 22 33 44 at offsets 0-3 and A0-A7 from the record at &H218 at offsets
        ' 8-15, and A8-AF fill the start of row &H220.
        Assert.Equal(New String() {
            "000200 10 11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F ",
            "000210 11 22 33 44 FF FF FF FF A0 A1 A2 A3 A4 A5 A6 A7 ",
            "000220 A8 A9 AA AB AC AD AE AF FF FF FF FF FF FF FF FF "}, IO.File.ReadAllLines(ModComm.PicBootS.ProgMemFile))
        Assert.Equal(New String() {"200000 01 02 03 04 05 06 07 08 FF FF FF FF FF FF FF FF "}, IO.File.ReadAllLines(ModComm.PicBootS.UserIDFile))
        Assert.Equal(New String() {"000000 55 66 FF FF FF FF FF FF FF FF FF FF FF FF FF FF "}, IO.File.ReadAllLines(ModComm.PicBootS.EEDataFile))
        ' The file has no configuration record, so no config dump exists afterwards.
        Assert.False(IO.File.Exists(ModComm.PicBootS.ConfigFile))
    End Sub

    <Fact>
    Public Sub MakeCRC_GivesTheSumAsFourOffsetNibbles()
        Dim lCrc() As Byte = Nothing
        ' The bytes sum to &H17D; its four nibbles 0, 1, 7 and D, high first, each plus &H80, give
        ' 80 81 87 8D.
        Assert.True(ModProtPI.MakeCRC(New Byte() {&H1, &H65, &H2, &H81, &H82, &H12}, lCrc))
        Assert.Equal(New Byte() {&H80, &H81, &H87, &H8D}, lCrc)
    End Sub

    <Fact>
    Public Sub MakeMSG_6ARGAnd11ARG_SendOnlyTheArgumentMarkedRawAsItIs()
        ' arguments {1} .. {N}: the one marked raw goes out as it is, every other one plus &H80
        Assert.Equal(New Byte() {1, &H24, 2, &H81, 31, &H82, 31, &H83, 31, &H84, 31, &H85, 31, 6, 18}, Frame("MakeMSG_6ARG", 6, 6))
        ' Argument 5 is the raw one, so it goes out as 5 instead of &H85; 31 separates the
        ' arguments and DC2 follows the last.
        Assert.Equal(New Byte() {1, &H24, 2, &H81, 31, &H82, 31, &H83, 31, &H84, 31, 5, 31, &H86, 31, &H87, 31, &H88, 31, &H89, 31, &H8A, 31, &H8B, 18}, Frame("MakeMSG_11ARG", 11, 5))
        Assert.Equal(New Byte() {1, &H24, 2, &H81, 31, &H82, 31, &H83, 31, &H84, 31, &H85, 31, &H86, 31, &H87, 31, &H88, 31, &H89, 31, &H8A, 31, 11, 18}, Frame("MakeMSG_11ARG", 11, 11))
    End Sub

    ''' <summary>
    ''' The frame that the private builder Method makes of lcc_CMD_MEM_CONF and the arguments {1} ..
    ''' {Count}, argument Raw marked raw, from SOH through DC2 (the checksum and EOT left out).
    ''' </summary>
    Private Function Frame(ByVal Method As String, ByVal Count As Integer, ByVal Raw As Integer) As Byte()
        ' Arguments in the builder's order: command, the Count arrays, Count, the frame and ERROUT
        ' outputs, and the raw index.
        Dim lCall As New List(Of Object) From {CByte(ModProtPI.lcc_CMD_MEM_CONF)}
        For k As Integer = 1 To Count
            lCall.Add(New Byte() {CByte(k)})
        Next
        lCall.AddRange(New Object() {Count, Nothing, "", Raw})
        Dim lArgs() As Object = lCall.ToArray()
        ' Invoke writes the ByRef outputs back into lArgs, so index Count+3 holds ERROUT for the
        ' failure message.
        Assert.True(CBool(GetType(ModProtPI).GetMethod(Method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, lArgs)), CStr(lArgs(Count + 3)))
        Dim lFrame() As Byte = lArgs(Count + 2)
        ' Drops the last five bytes: the four-byte checksum and EOT.
        Return lFrame.Take(lFrame.Length - 5).ToArray()
    End Function
End Class

<Collection("ModComm")>
Public Class ProtPIPortTests
    Implements IClassFixture(Of SerialPairFixture)

    Private ReadOnly _pair As SerialPairFixture

    Public Sub New(ByVal Pair As SerialPairFixture)
        _pair = Pair
    End Sub

    <Fact>
    Public Sub ProtPI_ResetDevice_SendsTheResetAndSaysSo()
        Dim ERROUT As String = ""
        Assert.True(ModComm.PresetPic(1, ERROUT), ERROUT)
        ' COM1 is opened from the application folder
        ChDir(My.Application.Info.DirectoryPath)
        Using lDevice As New IO.Ports.SerialPort(_pair.DevicePort)
            ' A missing reset byte ends the read with a timeout instead of hanging the test.
            lDevice.ReadTimeout = 2000
            lDevice.Open()
            Assert.True(ModProtPI.ProtPI_ResetDevice(1, New IO.Ports.SerialPort(), ERROUT), ERROUT)
            Dim lReset(4) As Byte
            For k As Integer = 0 To 4
                lReset(k) = lDevice.ReadByte()
            Next
            Assert.Equal(New Byte() {&HF, &HF, 0, 0, 4}, lReset)
        End Using
    End Sub
End Class
