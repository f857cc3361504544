<Collection("ModComm")>
Public Class ModCommTests
    <Fact>
    Public Sub ValidateHEXFilePIC_NeedsGoodChecksumsAndAnEndRecord()
        Dim ERROUT As String = ""
        Assert.True(ModComm.ValidateHEXFilePIC(HexFiles.Write(HexFiles.Firmware), ERROUT))

        Assert.False(ModComm.ValidateHEXFilePIC(HexFiles.Write(":10020000101112131415161718191A1B1C1D1E1F77", ":00000001FF"), ERROUT))
        Assert.Equal("ValidateHEXFilePIC error: Invalid selected file", ERROUT)

        ERROUT = ""
        Assert.False(ModComm.ValidateHEXFilePIC(HexFiles.Write(":10020000101112131415161718191A1B1C1D1E1F76"), ERROUT))
        Assert.Equal("ValidateHEXFilePIC error: Invalid selected file", ERROUT)
    End Sub

    <Fact>
    Public Sub MakeSingleDump_KeepsRecordsThatCrossRowsAndMergesSharedRows()
        Dim ERROUT As String = ""
        Assert.True(ModComm.PresetPic(1, ERROUT))
        Assert.True(ModComm.MakeSingleDump(HexFiles.Write(HexFiles.Firmware), ERROUT), ERROUT)

        Assert.Equal(New String() {
            "000200 10 11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F ",
            "000210 11 22 33 44 FF FF FF FF A0 A1 A2 A3 A4 A5 A6 A7 ",
            "000220 A8 A9 AA AB AC AD AE AF FF FF FF FF FF FF FF FF "}, IO.File.ReadAllLines(ModComm.PicBootS.ProgMemFile))
        Assert.Equal(New String() {"200000 01 02 03 04 05 06 07 08 FF FF FF FF FF FF FF FF "}, IO.File.ReadAllLines(ModComm.PicBootS.UserIDFile))
        Assert.Equal(New String() {"000000 55 66 FF FF FF FF FF FF FF FF FF FF FF FF FF FF "}, IO.File.ReadAllLines(ModComm.PicBootS.EEDataFile))
        Assert.False(IO.File.Exists(ModComm.PicBootS.ConfigFile))
    End Sub

    <Fact>
    Public Sub MakeCRC_GivesTheSumAsFourOffsetNibbles()
        Dim lCrc() As Byte = Nothing
        Assert.True(ModProtPI.MakeCRC(New Byte() {&H1, &H65, &H2, &H81, &H82, &H12}, lCrc))
        Assert.Equal(New Byte() {&H80, &H81, &H87, &H8D}, lCrc)
    End Sub
End Class
