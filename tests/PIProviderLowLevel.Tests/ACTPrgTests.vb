Imports PicBootloaderDevice

''' <summary>
''' Starts stubs/SerialPair in the folder where ModComm opens COM1, and stops it afterwards.
''' </summary>
Public Class SerialPairFixture
    Implements IDisposable

    ''' <summary>
    ''' The COM2 end, opened by the emulated device; the code under test uses COM1 in the same
    ''' folder.
    ''' </summary>
    Public ReadOnly DevicePort As String
    Private ReadOnly _pair As Process

    Public Sub New()
        Dim lRoot As String = IO.Path.GetDirectoryName(GetType(SerialPairFixture).Assembly.Location)
        ' Climbs from the test assembly folder, one parent at a time, to the one holding the
        ' script.
        Do Until IO.File.Exists(IO.Path.Combine(lRoot, "stubs/SerialPair/serialpair.sh"))
            lRoot = IO.Path.GetDirectoryName(lRoot)
        Loop
        ' ModComm opens COM1 from the application folder
        Dim lFolder As String = My.Application.Info.DirectoryPath
        DevicePort = IO.Path.Combine(lFolder, "COM2")
        _pair = Process.Start("bash", """" & IO.Path.Combine(lRoot, "stubs/SerialPair/serialpair.sh") & """ """ & lFolder & """")
        ' Polls every 50 ms until both ends exist, so no test opens a port before it is made.
        Do Until IO.File.Exists(DevicePort) And IO.File.Exists(IO.Path.Combine(lFolder, "COM1"))
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' TERM lets the script stop socat and remove the links
        Process.Start("kill", _pair.Id.ToString()).WaitForExit()
        ' Waiting lets the links be removed before another fixture makes them again in the same
        ' folder.
        _pair.WaitForExit()
    End Sub
End Class

''' <summary>
''' Tests in the ModComm collection never run in parallel, as they share ModComm's module state and
''' COM1.
''' </summary>
<Collection("ModComm")>
Public Class ACTPrgTests
    Implements IClassFixture(Of SerialPairFixture)

    Private ReadOnly _pair As SerialPairFixture

    Public Sub New(ByVal Pair As SerialPairFixture)
        _pair = Pair
    End Sub

    ''' <summary>
    ''' Device is passed back so the caller can read its memory; Finally stops it even when ACTPrg
    ''' throws.
    ''' </summary>
    Private Function Flash(ByVal Major As Byte, ByRef ERROUT As String, ByRef Device As PicBootloaderDevice.PicBootloaderDevice) As Boolean
        Device = New PicBootloaderDevice.PicBootloaderDevice(_pair.DevicePort, Major, 4)
        Device.Start()
        Try
            Return ModComm.ACTPrg(HexFiles.Write(HexFiles.Firmware), ERROUT)
        Finally
            Device.Stop()
        End Try
    End Function

    <Fact>
    Public Sub ACTPrg_WritesTheHexIntoTheDevice()
        Dim ERROUT As String = ""
        Dim lDevice As PicBootloaderDevice.PicBootloaderDevice = Nothing
        Assert.True(Flash(250, ERROUT, lDevice), ERROUT)

        ' &H210 holds &H11 from the later four-byte record, &H227 holds the last byte of the
        ' record crossing into row &H220, and &H228 stays FF.
        Assert.Equal(&H10, lDevice.ProgramMemory(&H200))
        Assert.Equal(&H11, lDevice.ProgramMemory(&H210))
        Assert.Equal(&HA0, lDevice.ProgramMemory(&H218))
        Assert.Equal(&HAF, lDevice.ProgramMemory(&H227))
        Assert.Equal(&HFF, lDevice.ProgramMemory(&H228))
        Assert.Equal(&H8, lDevice.ProgramMemory(&H200007))
        Assert.Equal(&H66, lDevice.EEPROM(1))
    End Sub

    <Fact>
    Public Sub ACTPrg_RefusesAnOldBootloader()
        Dim ERROUT As String = ""
        Assert.False(Flash(249, ERROUT, Nothing))
        Assert.Equal("ConnectPIC error: Device connected on port COM1 version unknown", ERROUT)
    End Sub

    <Fact>
    Public Sub ACTPrg_StopsWhenAborted()
        Dim ERROUT As String = ""
        ' Sets glAbort at the first progress event; the expected message shows that the erase
        ' notices it.
        Dim lAbort As ModComm.NotifyModCommEventHandler = Sub(MsgId, Value, MaxValue) ModGlobals.glAbort = True
        AddHandler ModComm.NotifyModComm, lAbort
        Try
            Assert.False(Flash(250, ERROUT, Nothing))
        Finally
            ' Removed so the handler does not abort later tests.
            RemoveHandler ModComm.NotifyModComm, lAbort
        End Try
        Assert.Equal("ErasePIC error: Operation cancelled by user", ERROUT)
    End Sub
End Class
