' The library's example: the host's part, one job a run.
' mono example/bin/Debug/net48/VPWCommExample.exe PORT DEVICE COMMAND [ARGS]
Module Program

    Sub Main(ByVal args() As String)

        Dim oInterface As New VPWComm.cInterface()
        Dim sPort As String = args(0)
        Dim iDevice As Integer = CInt(args(1))

        ' "livelist" is handled before Connect because GetLiveList starts and closes its own link.
        ' args(1) is still parsed into iDevice above, so a device argument must be given even for
        ' this job.
        If args(2) = "livelist" Then
            Console.WriteLine("Live list: " & oInterface.GetLiveList(sPort, "2", 300))
            Exit Sub
        End If

        ' "2" is the master address, 300 the slot time and "1" the connection type. If Connect
        ' fails it has already called Disconnect, so the program only reports and exits.
        If Not oInterface.Connect(sPort, iDevice, "2", 300, "1") Then
            Console.WriteLine("Not connected to device " & iDevice & " on " & sPort)
            Exit Sub
        End If

        Console.WriteLine("Connected to device " & iDevice & " on " & sPort)

        Select Case args(2)
            Case "read"
                Dim sData As String = oInterface.Read(CInt(args(3)), CInt(args(4)))
                Console.WriteLine(If(sData Is Nothing, "Read failed", "Read: " & sData))
            Case "write"
                Console.WriteLine(If(oInterface.Write(CInt(args(3)), CInt(args(4)), args(5)), "Written", "Write failed"))
            Case "address"
                Console.WriteLine(If(oInterface.ChangeAddress(args(3), args(4), args(5)), "Address changed", "Address not changed"))
        End Select

        ' Any command other than read, write or address falls through to here, so the link is
        ' still closed.
        oInterface.Disconnect()

    End Sub

End Module
