' Flashes the Intel HEX file named on the command line into the PIC on COM1, printing the
' progress and the result.
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim ERROUT As String = ""

        If args.Length <> 1 Then
            Console.WriteLine("usage: PIProviderLowLevel.Example FILE.hex")
            Return 2
        End If

        AddHandler ModComm.NotifyModComm, AddressOf ShowProgress
        If ModComm.ACTPrg(IO.Path.GetFullPath(args(0)), ERROUT) Then
            Console.WriteLine("Firmware written and verified")
            Return 0
        End If
        Console.WriteLine("Programming failed: " & ERROUT)
        Return 1
    End Function

    Private Sub ShowProgress(ByVal MsgId As enuMsgId, ByVal Value As Integer, ByVal MaxValue As Integer)
        Console.WriteLine(MsgId.ToString() & " " & Value & "/" & MaxValue)
    End Sub
End Module
