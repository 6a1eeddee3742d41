''' <summary>
''' Opens the serial port and interprets each received frame, whose fields mGeral holds as hex
''' strings. It uses those fields to move the shared sStateCOMM state and to raise completion or
''' error events on o_Interface. ControlDevResponse checks the frame in a fixed order: a live-list
''' reply, then the master-address and version replies, then control replies keyed on sByteSD or on
''' the destination address. Unless it returns early, it ends by releasing smpSlotTime, which wakes
''' the mMachineState step that is waiting for a reply.
''' </summary>
Module mCommunication

    Private o_Interface As cInterface
    Private o_frmTime As New cTime

    Public o_SerialPort As New cSerialPort

    Public Declare Function GetTickCount Lib "kernel32" () As Long

    Public Sub OpenPort()

        On Error GoTo Err_Release

        o_SerialPort.SettingComm()

        ' Created only after SettingComm returns without raising; on an error the empty handler
        ' ends the sub and o_Interface stays Nothing, which the Nothing checks below allow for.
        o_Interface = New cInterface()

        Exit Sub

Err_Release:

    End Sub
    
    Public Sub ControlDevResponse()

        ' Comparing received message and expected message and send the next
        ' action for the VCI, or if the VCI will send the same message last time

        On Error GoTo Err_Release

        If (sByteDA = "AA" And sByteSA = "AA") Then

            ' This branch returns before the smpSlotTime release at the end, so the waiting
            ' InitComm step goes on only when its lSlotTime wait runs out.
            If (sByteLE = "03" And sByteLER = "03") And (Not sByteDATA_UNIT(1) = "00") Then

                GetLiveList()

                'If we are in Live list mode receive DA
                bAbortReq = True

                If Not o_Interface Is Nothing Then
                    
                    bConnected = True

                    If bFlagSmpConnect = True Then
                        o_Interface.EventConnect()
                    End If

                    o_Interface.EventLiveListComplete()

                End If

                Exit Sub

            End If

        End If

        ' Only a matching reply advances CONFIG_MASTER_ADD; otherwise the state stays and the
        ' thread sends the master-address frame again.
        If sStateCOMM = "CONFIG_MASTER_ADD" Then

            If (sByteLE = "09" And sByteLER = "09") And (sByteFC = "08") Then

                sStateCOMM = "ENABLE_COMM"

            End If

        End If

        If (sByteLE = "18") And (sByteLER = "18") And (sByteSA = "CC") And (sByteFC = "5D") Then

            sVersion = sByteDATA_UNIT(2)
            sStateCOMM = "ENABLE_COMM"

        End If

        If bCntrlMess = True Then

            bCntrlMess = False

            If sByteSD = "SC" Then

                ' Checked while ChangeAddress is still blocked on smpSlotTime, because it sets
                ' IDLE_COMM only after its wait ends.
                If bFlagChngAddr And sStateCOMM = "CHNG_ADD_COMM" Then

                    bFlagChngAddr = False

                    o_Interface.EventChngAddressComplete()

                ElseIf bFlagWrite And (sDataWrite = "0A98" Or sDataWrite = "09CA") Then

                    bFlagWrite = False
                    bErrorWrite = False

                    If Not o_Interface Is Nothing Then
                        o_Interface.EventWriteComplete()
                    End If

                Else

                    iCountMessage = 0

                    If sStateCOMM = "ABORT_COMM" Then

                        sStateCOMM = "INIT_COMM"

                    Else

                        sStateCOMM = "CONFIRM_COMM"

                    End If

                End If

            Else

                ' The reply is routed by its destination address as text, so sMasterAdd must be
                ' two characters, as InitVariables pads it.
                Select Case sByteDA  'Receive DA

                    Case sMasterAdd

                        iCountMessage = 0

                        ' A repeated reply of this kind alternates the state between ABORT_COMM
                        ' and INIT_COMM.
                        If sByteSD = "SD1" And sByteFC = "03" Then

                            If sStateCOMM = "ABORT_COMM" Then

                                sStateCOMM = "INIT_COMM"

                            Else

                                sStateCOMM = "ABORT_COMM"

                            End If

                        End If

                    ' Master address with bit 7 set: iMasAdd 2 gives 2 Or 128 = 130, and Hex gives
                    ' "82"; the value is at least 128, so the text always has two or more digits.
                    Case Hex(iMasAdd Or 128)  'Receive DA

                        Dim iIndexRx As Integer
                        Dim iSlotRelRx As Integer

                        iCountMessage = 0

                        If sByteDSAP = "32" And sByteSSAP = "31" And sByteDATA_UNIT(2) = "56" Then

                            sStateCOMM = "CONFIRM_COMM"
                            sByteControl = sByteDATA_UNIT(3)

                        ElseIf sByteLE = "08" And sByteLER = "08" And sByteFC = "08" Then

                            sStateCOMM = "INIT_COMM"

                        ElseIf sByteDSAP = "32" And sByteSSAP = sByteControl Then

                            sStateCOMM = "READ_WRITE"

                            If sByteDATA_UNIT(2) = "57" And bConnected = False Then

                                bConnected = True

                                If Not o_Interface Is Nothing Then
                                    If bFlagSmpConnect = True Then
                                        o_Interface.EventConnect()
                                    End If
                                End If

                            ElseIf sByteDATA_UNIT(2) = "5E" And bFlagRead = True Or sByteDATA_UNIT(2) = "5F" And bFlagWrite = True Then

                                'Collect slot and rel answered to check if answer is valid

                                iIndexRx = "&H" + sByteDATA_UNIT(4)
                                ' Hex text becomes a number by implicit conversion, for example
                                ' "1A" becomes "&H1A" = 26. It is compared with the requested
                                ' sIndex and sSlotRel, so a reply to a different request raises no
                                ' event.
                                iSlotRelRx = "&H" + sByteDATA_UNIT(3)

                                If iIndexRx = sIndex And iSlotRelRx = sSlotRel Then

                                    If sByteDATA_UNIT(2) = "5E" Then

                                        bFlagRead = False

                                        If Not o_Interface Is Nothing Then
                                            GetData()
                                            sDataRead = sDataReceived
                                            o_Interface.EventReadComplete()
                                        End If

                                    ElseIf sByteDATA_UNIT(2) = "5F" And bFlagWrite = True Then

                                        bFlagWrite = False
                                        bErrorWrite = False

                                        If Not o_Interface Is Nothing Then
                                            o_Interface.EventWriteComplete()
                                        End If

                                    End If

                                End If

                            ElseIf sByteDATA_UNIT(2) = "DE" And bFlagRead = True Then

                                ' A read error leaves bFlagRead set, so ReadWrite sends the same
                                ' read again on a later pass.
                                If Not o_Interface Is Nothing Then
                                    o_Interface.EventReadError()
                                End If

                            ElseIf sByteDATA_UNIT(2) = "DF" And bFlagWrite = True Then

                                bFlagWrite = False
                                bErrorWrite = True

                                If Not o_Interface Is Nothing Then
                                    o_Interface.EventWriteError()
                                End If

                            End If

                        End If
                End Select
            End If
        End If

        ' Wakes the state step blocked in WaitOne(lSlotTime) before its slot time runs out; the
        ' semaphore holds at most 3 pending releases.
        smpSlotTime.Release()

        Exit Sub

Err_Release:

    End Sub
    
End Module
