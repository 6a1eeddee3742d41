Module mMessageTx

    ' All frames are SD2 frames from the master (SA = iMasAdd with bit 7 set) with FC "5D". The VCI
    ' has address CC; the device is iDevAdd with bit 7 set. The data unit starts with DSAP, SSAP.

    Private Const VCI_ADDRESS As Integer = &HCC

    Public Sub SendFrame_MasterAddress()

        SendFrame(VCI_ADDRESS, &H3E, &H3E, &H1, iMasAdd)

    End Sub

    Public Sub SendFrame_EnableComm()

        SendFrame(VCI_ADDRESS, &H3E, &H3E, &H2)

    End Sub

    Public Sub SendFrame_LiveList()

        SendFrame(VCI_ADDRESS, &H3E, &H3E, &H3)

    End Sub

    Public Sub SendFrame_DisconnectVCI()

        SendFrame(VCI_ADDRESS, &H3E, &H3E, &H4)

    End Sub

    Public Sub SendFrame_InitComm()

        SendFrame(iDevAdd Or &H80, &H31, &H32, &H57)

    End Sub

    Public Sub SendFrame_Confirmation()

        SendFrame(iDevAdd Or &H80, CInt("&H" & sByteControl), &H32)

    End Sub

    Public Sub SendFrame_IdleComm()

        SendFrame(iDevAdd Or &H80, CInt("&H" & sByteControl), &H32, &H48)

    End Sub

    Public Sub SendFrame_Read()

        SendFrame(iDevAdd Or &H80, CInt("&H" & sByteControl), &H32, &H5E, CInt(sSlotRel), CInt(sIndex), &HF0)

    End Sub

    ''' <summary>
    ''' sDataWrite is hex without spaces, e.g. "0A98"; the length byte counts its bytes.
    ''' </summary>
    Public Sub SendFrame_Write()

        Dim iDataUnit As New List(Of Integer)
        Dim i As Integer

        iDataUnit.AddRange({CInt("&H" & sByteControl), &H32, &H5F, CInt(sSlotRel), CInt(sIndex), Len(sDataWrite) \ 2})

        For i = 1 To Len(sDataWrite) - 1 Step 2
            iDataUnit.Add(CInt("&H" & Mid(sDataWrite, i, 2)))
        Next

        SendFrame(iDevAdd Or &H80, iDataUnit.ToArray())

    End Sub

    Public Sub SendFrame_AbortComm()

        SendFrame(iDevAdd Or &H80, CInt("&H" & sByteControl), &H32, &H58)

    End Sub

    Public Sub SendFrame_ChangeAddress()

        SendFrame(iDevAdd Or &H80, &H37, &H3E, CInt(sNewAddress), CInt("&H" & sIdentNumberHi), CInt("&H" & sIdentNumberLo), &H0)

    End Sub

    ''' <summary>
    ''' Builds "68 LE LE 68 DA SA 5D DU.. FCS 16" in sBufferTx, marks it sent and counted before the
    ''' bytes go out, since the reply can arrive at once, and writes it to the port.
    ''' </summary>
    Private Sub SendFrame(ByVal iDA As Integer, ByVal ParamArray iDataUnit() As Integer)

        Dim iFrame As New List(Of Integer)
        Dim iFCS As Integer = 0
        Dim iByte As Integer

        iFrame.AddRange({iDA, iMasAdd Or &H80, &H5D})
        iFrame.AddRange(iDataUnit)

        sBufferTx = "68 " & HexByte(iFrame.Count) & " " & HexByte(iFrame.Count) & " 68"

        For Each iByte In iFrame
            iFCS = iFCS + iByte
            sBufferTx = sBufferTx & " " & HexByte(iByte)
        Next

        sBufferTx = sBufferTx & " " & HexByte(iFCS Mod 256) & " 16"

        bSendMessage = True
        bCntrlMess = True
        iCountMessage += 1

        o_SerialPort.SendMessage(sBufferTx)

    End Sub

    Public Function HexByte(ByVal iByte As Integer) As String

        HexByte = Right("0" & Hex(iByte), 2)

    End Function

End Module
