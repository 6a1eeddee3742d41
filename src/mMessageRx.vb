''' <summary>
''' Reassembles received bytes, passed in one at a time as two-character hex strings, into frames
''' and decodes them. BuildMessage picks a frame type from the first byte. It then hands every
''' following byte to a type-specific builder, which appends it to the shared space-separated buffer
''' sBufferRx and counts it in iCounter until the frame is complete. DecodeMessage slices the
''' finished buffer into the shared field strings and the data-unit array, logs it, and calls
''' ControlDevResponse. GetData and GetLiveList read those fields afterwards, so their results come
''' from the most recently decoded frame.
''' </summary>
Module mMessageRx

    Sub BuildMessage(ByVal sByteRx As String)
        On Error GoTo Erro
        ' bFirstByte stays False until a start byte of 10, 68, DC or E5 arrives, so any other byte
        ' received between frames is dropped.
        If bFirstByte = False Then
            Select Case sByteRx
                Case "10"
                    sTypeMess = "SD1"
                    bFirstByte = True
                Case "68"

                    sTypeMess = "SD2"
                    bFirstByte = True
                Case "DC"
                    sTypeMess = "SD4"
                    bFirstByte = True
                Case "E5"
                    sTypeMess = "SC"
                    bFirstByte = True
            End Select
        End If

        ' The start byte itself also falls through to here, so it becomes the first entry of the
        ' buffer.
        If bFirstByte = True Then
            Select Case (sTypeMess)
                Case "SD1"
                    BuildMessage_SD1_SD4_SC(sByteRx)

                Case "SD2"
                    BuildMessage_SD2(sByteRx)

                Case "SD4"
                    BuildMessage_SD1_SD4_SC(sByteRx)

                Case "SC"
                    BuildMessage_SD1_SD4_SC(sByteRx)

            End Select
        End If
        Exit Sub
Erro:
    End Sub

    Private Sub BuildMessage_SD1_SD4_SC(ByVal sByteRx As String)
        ' The Erro label is empty, so any error simply leaves the routine with the buffer state as
        ' it was.
        On Error GoTo Erro
        Dim iMaxLimitToStop As Integer
        If sBufferRx = "" Then
            sBufferRx = sByteRx
        Else
            sBufferRx = sBufferRx & " " & sByteRx
        End If
        iCounter = iCounter + 1

        'Option to identify when the message has finished(the limit of bytes for each type of message)
        If sTypeMess = "SC" Then
            iMaxLimitToStop = 3
        ElseIf sTypeMess = "SD1" Then
            iMaxLimitToStop = 6
        ElseIf sTypeMess = "SD4" Then
            iMaxLimitToStop = 3
        End If

        'Stop to get message
        If iCounter >= iMaxLimitToStop Then
            DecodeMessage(sBufferRx)
            sBufferRx = ""
            iCounter = 0
            bFirstByte = False
        End If
        Exit Sub
Erro:
    End Sub

    Private Sub BuildMessage_SD2(ByVal sByteRx As String)
        On Error GoTo Erro
        ' iCounter is 1 when the second byte, the length field, arrives. The whole frame is that
        ' length plus 6 bytes, so 05 gives 11. The value FF leaves iLengthFrame as it was.
        If iCounter = 1 Then
            If sByteRx <> "FF" Then
                iLengthFrame = CInt("&H" & sByteRx)
                iLengthFrame = iLengthFrame + 6
            End If
        End If

        If sBufferRx = "" Then
            sBufferRx = sByteRx
        Else
            sBufferRx = sBufferRx & " " & sByteRx
        End If

        iCounter = iCounter + 1
        'There're cases that the Mid changes is old, the $10 is seeing and doesn't need to receive more bytes
        If iCounter > 4 Then
            ' Each byte takes three characters, so positions 1 and 10 hold the first and fourth
            ' bytes. Both must be 68, or the partial frame is discarded and the search for a start
            ' byte begins again.
            If Mid(sBufferRx, 1, 2) <> "68" Or _
            Mid(sBufferRx, 10, 2) <> "68" Then
                bFirstByte = False
                sBufferRx = ""
                iCounter = 0
                Exit Sub
            End If
        End If
        ' The frame is decoded only when the byte count equals the expected frame length.
        If iCounter > 4 And iCounter = iLengthFrame Then
            DecodeMessage(sBufferRx)
            bFirstByte = False
            sBufferRx = ""
            iCounter = 0
        End If
        Exit Sub
Erro:
    End Sub

    Private Sub DecodeMessage(ByVal sBufferRx As String)
        On Error GoTo Erro
        ' This replaces the GoTo handler, so a failing statement is skipped and decoding continues
        ' with the next one.
        On Error Resume Next
        Dim iBufferRxLength As Integer
        Dim iLengthOfDataUnit As Integer
        Dim sptr As Integer

        sByteDSAP = ""
        sByteSSAP = ""


        ' Byte n of the buffer, counting from 0, starts at character 3n+1. If the first byte
        ' matches none of these values, sByteSD keeps its previous value.
        If Mid(sBufferRx, 1, 2) = "10" Then
            sByteSD = "SD1"
        ElseIf Mid(sBufferRx, 1, 2) = "68" Then
            sByteSD = "SD2"
        ElseIf Mid(sBufferRx, 1, 2) = "A2" Then
            sByteSD = "SD3"
        ElseIf Mid(sBufferRx, 1, 2) = "DC" Then
            sByteSD = "SD4"
        ElseIf Mid(sBufferRx, 1, 2) = "E5" Then
            sByteSD = "SC"
        End If

        'Decode the messages
        If sByteSD = "SD1" Then
            sByteDA = Mid(sBufferRx, 4, 2)
            sByteSA = Mid(sBufferRx, 7, 2)
            sByteFC = Mid(sBufferRx, 10, 2)
            sByteFCS = Mid(sBufferRx, 13, 2)
            sByteED = Mid(sBufferRx, 16, 2)
        ElseIf sByteSD = "SD2" Then
            sByteLE = Mid(sBufferRx, 4, 2)
            sByteLER = Mid(sBufferRx, 7, 2)
            sByteDA = Mid(sBufferRx, 13, 2)
            sByteSA = Mid(sBufferRx, 16, 2)
            sByteFC = Mid(sBufferRx, 19, 2)
            sByteDSAP = Mid(sBufferRx, 22, 2)
            sByteSSAP = Mid(sBufferRx, 25, 2)
            ' The length field counts DA, SA and FC plus the data unit, hence the subtraction of
            ' 3.
            iLengthOfDataUnit = CInt("&H" & Mid(sBufferRx, 4, 2))
            iLengthOfDataUnit = iLengthOfDataUnit - 3
            ' The data unit starts at DSAP, byte 7, so sByteDATA_UNIT(0) and (1) repeat DSAP and
            ' SSAP. For example, LE 08 gives 5 entries read at characters 22 to 34, then FCS at 37
            ' and ED at 40.
            sptr = 22

            'Put the bytes of the data unit in sByteDATA_UNIT
            'The max length of data that ProfiBusDP can carry is 240 bytes
            For iBufferRxLength = 0 To iLengthOfDataUnit - 1
                sByteDATA_UNIT(iBufferRxLength) = Mid(sBufferRx, sptr, 2)
                sptr = sptr + 3
            Next iBufferRxLength

            sByteFCS = Mid(sBufferRx, sptr, 2)
            sByteED = Mid(sBufferRx, sptr + 3, 2)

        ElseIf sByteSD = "SD3" Then
            sByteDA = Mid(sBufferRx, 4, 2)
            sByteSA = Mid(sBufferRx, 7, 2)
            sByteFC = Mid(sBufferRx, 10, 2)
            sByteFCS = Mid(sBufferRx, 16, 2)
            sByteED = Mid(sBufferRx, 19, 2)
        ElseIf sByteSD = "SD4" Then
            sByteDA = Mid(sBufferRx, 4, 2)
            sByteSA = Mid(sBufferRx, 7, 2)
            sByteFCS = Mid(sBufferRx, 10, 2)
            sByteED = Mid(sBufferRx, 13, 2)

        ElseIf sByteSD = "SC" Then
            sByteFCS = Mid(sBufferRx, 4, 2)
            sByteED = Mid(sBufferRx, 7, 2)
        End If

        ' Every decoded frame is written and flushed to the log before the device response is
        ' handled.
        sr.WriteLine("ACK - " & sBufferRx)
        sr.Flush()

        ' These are substring matches on the whole text, so the three bytes may appear anywhere in
        ' the frame.
        If sBufferRx.IndexOf("E5") >= 0 Then
            If sBufferRx.IndexOf("14") >= 0 Then
                If sBufferRx.IndexOf("26") >= 0 Then
                    sByteSD = "SC"
                End If
            End If
        End If
        Call ControlDevResponse()
        Exit Sub
Erro:
    End Sub

    Sub GetData()
        On Error GoTo Erro
        Dim iBufferRxLength As Integer
        Dim iLengthOfDataUnit As Integer
        Dim sData As String = ""

        ' The entry at index 5 holds the count of values that follow it. For example, 03 copies
        ' entries 6 to 8 into sDataReceived.
        iLengthOfDataUnit = CInt("&H" & sByteDATA_UNIT(5))
        'Radio takes the first bytes out from the data unit.Only the value
        'from 6th position until the length of the data unit will be shown.
        For iBufferRxLength = 1 To iLengthOfDataUnit
            If sData = "" Then
                sData = sData & sByteDATA_UNIT(iBufferRxLength + 5)
            Else
                sData = sData & " " & sByteDATA_UNIT(iBufferRxLength + 5)
            End If
        Next
        sDataReceived = sData
        Exit Sub
Erro:
    End Sub

    Sub GetLiveList()
        On Error GoTo Erro
        Dim iBufferRxLength As Integer
        Dim iLengthOfDataUnit As Integer
        Dim sLiveList As String = ""

        ' Uses LE from the last decoded frame and takes LE minus 3 entries starting at index 0.
        ' For example, 07 joins entries 0 to 3, then appends " : " and sVersion.
        iLengthOfDataUnit = CInt("&H" & sByteLE)
        For iBufferRxLength = 1 To iLengthOfDataUnit - 3
            If sLiveList = "" Then
                sLiveList = sLiveList & sByteDATA_UNIT(iBufferRxLength - 1)
            Else
                sLiveList = sLiveList & " " & sByteDATA_UNIT(iBufferRxLength - 1)
            End If
        Next
        sDataLiveList = sLiveList & " " & ":" & sVersion
        Exit Sub
Erro:
    End Sub

End Module
