Imports Xunit

Public Class mMessageRxTests

    <Fact>
    Public Sub BuildMessage_TokenFrameThenReply_ReadsTheReply()

        sStateCOMM = "CONFIG_MASTER_ADD"

        ' A token frame, DC 02 05, comes before the VCI's reply. BuildMessage must skip it and
        ' still parse the reply.
        For Each sByteRx As String In "DC 02 05 68 09 09 68 02 CC 08 3E 3E 01 02 00 00 55 16".Split(" "c)
            BuildMessage(sByteRx)
        Next

        Assert.Equal("ENABLE_COMM", sStateCOMM)

    End Sub

End Class
