''' <summary>
''' Intel HEX files written for the tests.
''' </summary>
Module HexFiles
    ' Flash rows at &H200 (whole), &H218 (crosses into the row at &H220) and &H210 (shares its row
    ' with the head of the previous record), 8 user ID bytes and 2 EEPROM bytes.
    Public ReadOnly Firmware As String() = {
        ":020000040000FA",
        ":10020000101112131415161718191A1B1C1D1E1F76",
        ":10021800A0A1A2A3A4A5A6A7A8A9AAABACADAEAF5E",
        ":040210001122334440",
        ":020000040020DA",
        ":080000000102030405060708D4",
        ":0200000400F00A",
        ":02000000556643",
        ":00000001FF"}

    Public Function Write(ByVal ParamArray Lines() As String) As String
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".hex")
        IO.File.WriteAllLines(lFile, Lines)
        Return lFile
    End Function
End Module
