Imports System.IO
Imports System.Threading
Imports VPWComm
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job, each through cInterface against its own stand-in.
''' </summary>
Public Class cInterfaceTests

    ''' <summary>
    ''' The signal in cInterface is Shared. With parallel tests disabled, no test can take another
    ''' test's response.
    ''' </summary>
    Private ReadOnly oInterface As New cInterface()

    <Fact>
    Public Sub Connect_LogsHeaderAndReplies()

        Using oStandIn As New StandIn()

            ' Same arguments in every test: device 5, master "2", slot time 300, connection "1".
            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            oInterface.Disconnect()

            ' PathFile was set by StartThread during this Connect. It is read only after
            ' Disconnect has closed the log.
            Dim sLog As String = File.ReadAllText(PathFile)
            Assert.Contains("Port: " & oStandIn.Link & "   - Device Address: 5", sLog)
            Assert.Contains("ACK - 68 06 06 68 82 85 08 32 22 57", sLog)

        End Using

    End Sub

    <Fact>
    Public Sub Connected_SendsAnIdleFrameEachSecond()

        Using oStandIn As New StandIn()

            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            ' At one idle frame a second, 3.5 s gives about three. The idle bytes are DA 85
            ' (device 5 with bit 7), SA 82 (master 2 with bit 7), 5D, control 22, 32, 48.
            Thread.Sleep(3500)
            oInterface.Disconnect()

            Assert.InRange(oStandIn.Received("85 82 5D 22 32 48"), 2, 4)

        End Using

    End Sub

    <Fact>
    Public Sub Write_ThenRead_GivesTheValueBack()

        Using oStandIn As New StandIn()

            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            Assert.True(oInterface.Write(3, 20, "ABCD01"))
            ' Write takes "ABCD01" without spaces, but Read gives the bytes back separated by
            ' spaces.
            Assert.Equal("AB CD 01", oInterface.Read(3, 20))
            oInterface.Disconnect()

        End Using

    End Sub

    <Fact>
    Public Sub ReadNeverWritten_AndWriteToSlot0_Fail()

        Using oStandIn As New StandIn()

            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            ' Index 21 was never written, so Read gives Nothing. A write to slot 0 is refused, so
            ' Write gives False.
            Assert.Null(oInterface.Read(3, 21))
            Assert.False(oInterface.Write(0, 1, "AB"))
            oInterface.Disconnect()

        End Using

    End Sub

    <Fact>
    Public Sub ChangeAddress_WrongIdentFails_RightIdentMovesTheDevice()

        Using oStandIn As New StandIn()

            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            ' Ident 80 5B is refused and 80 5A is accepted. After that the device answers at
            ' address 9, which the second Connect proves.
            Assert.False(oInterface.ChangeAddress("9", "80", "5B"))
            Assert.True(oInterface.ChangeAddress("9", "80", "5A"))
            oInterface.Disconnect()

            Assert.True(oInterface.Connect(oStandIn.Link, 9, "2", 300, "1"))
            oInterface.Disconnect()

        End Using

    End Sub

    <Fact>
    Public Sub GetLiveList_ThenConnectAgain()

        Using oStandIn As New StandIn()

            ' GetLiveList closes its own link, so Connect can follow without a Disconnect.
            Assert.Equal(" :13", oInterface.GetLiveList(oStandIn.Link, "2", 300))
            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            oInterface.Disconnect()

        End Using

    End Sub

    <Fact>
    Public Sub Disconnect_ThenConnectAgain_LogStartsClean()

        Using oStandIn As New StandIn()

            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            oInterface.Disconnect()
            ' DA CC is the VCI, SA 82 is master 2, and 04 is the disconnect request. Exactly one
            ' was sent.
            Assert.Equal(1, oStandIn.Received("CC 82 5D 3E 3E 04"))
            ' The "#" padding must be gone after the next Connect, which shows that each
            ' connection starts a new log rather than appending.
            File.AppendAllText(PathFile, New String("#"c, 5000))

            Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
            oInterface.Disconnect()

            Assert.DoesNotContain("#", File.ReadAllText(PathFile))

        End Using

    End Sub

    <Fact>
    Public Sub Connect_LogThatCannotOpen_StillConnects()

        Dim sLog As String = Path.Combine(App_Path(), "VPWComm.log")
        File.Delete(sLog)
        ' A directory at the log path keeps the log from opening. Finally removes it so later
        ' tests can log.
        Directory.CreateDirectory(sLog)

        Try
            Using oStandIn As New StandIn()

                Assert.True(oInterface.Connect(oStandIn.Link, 5, "2", 300, "1"))
                oInterface.Disconnect()

            End Using
        Finally
            Directory.Delete(sLog)
        End Try

    End Sub

    <Fact>
    Public Sub Connect_PortThatCannotOpen_ReturnsFalse()

        Assert.False(oInterface.Connect(Path.Combine(Path.GetTempPath(), "vpwcomm-none"), 5, "2", 300, "1"))

    End Sub

End Class
