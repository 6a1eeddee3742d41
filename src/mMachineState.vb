' Runs the communication state machine on a worker thread. ThreadTask first calls InitVariables,
' which opens the log and the port and sets CONFIG_MASTER_ADD. It then loops: each pass sleeps 3
' ms, calls the step for sStateCOMM, and sleeps 50 ms more if bSendMessage is still False. Most
' steps send one frame and block on smpSlotTime for up to lSlotTime, so the reply handler can
' release them early and change sStateCOMM before the next pass. Setting bAbortReq or
' bFlagDisconnectVCI ends the loop after an abort frame.
Imports VPWComm.mMessageTx
Imports System.Threading
Imports System.Timers
Imports System.IO

Friend Module mMachineState

    Private o_frmTime As New cTime

    Public Sub ThreadTask()

        On Error GoTo Err_Release

        Call InitVariables()

        ' InitVariables sets bOpenPort to False before calling OpenPort, so the loop runs only if
        ' it has become True by this point.
        If bOpenPort = True Then

            While 1

                bSendMessage = False

                Call Thread.Sleep(3)

                If bAbortReq = False Then

                    'If flag Disconnect VCI True then send this message and abort the thread
                    If bFlagDisconnectVCI = True Then

                        Call AbortComm()
                        Call DisconnectVCI()

                        bAbortReq = True

                        trd.Abort()

                        Exit Sub

                    End If

                    Select Case sStateCOMM
                          
                        Case "CONFIG_MASTER_ADD"

                            Call ConfigMasterAdd()

                        Case "ENABLE_COMM"

                            Call EnableComm()

                        Case "INIT_COMM"

                            Call InitComm()

                        Case "ABORT_COMM"

                            Call AbortComm()

                        Case "CONFIRM_COMM"

                            Call Confirmation()

                        Case "READ_WRITE"

                            Call ReadWrite()

                        Case "IDLE_COMM"
                       
                            Call Idle()

                        Case "CHNG_ADD_COMM"

                            Call ChangeAddress()

                        Case "DISCONNECT_VCI"

                            Call DisconnectVCI()

                        Case "GET_LIVE_LIST"
                       
                            ' The live-list frame repeats because InitComm sees bFlagLiveList and
                            ' sets this state again, until a live-list reply sets bAbortReq.
                            bFlagLiveList = True

                            Call InitComm()

                    End Select

                    If bSendMessage = False Then
                        Call Thread.Sleep(50)
                    End If

                    Dim iCount As Integer

                    If sTypeConnection = "1" Then
                        iCount = 10
                    Else
                        iCount = 12
                    End If

                    'Set VCI no conected
                    If iCountMessage >= iCount Then

                        ' After iCount or more unanswered messages the link counts as lost and
                        ' restarts from INIT_COMM. Replies reset iCountMessage to 0.
                        bConnected = False
                        sStateCOMM = "INIT_COMM"


                    End If


                Else

                    ' Reached once bAbortReq is True, for example after a live-list reply; an
                    ' abort frame is sent before the thread ends.
                    Call AbortComm()

                    trd.Abort()

                    Exit Sub

                End If

            End While

        End If

        trd.Abort()

        Exit Sub

Err_Release:

    End Sub

    Private Sub InitVariables()

        ' Create empties an existing file, so each connection's log starts clean. A log that cannot
        ' be opened is skipped, and the port is still opened.
        On Error Resume Next

        fs = File.Open(PathFile, FileMode.Create, FileAccess.Write)
        sr = New StreamWriter(fs)

        sr.WriteLine("******************************************************************************************")
        sr.WriteLine("Port: " & sSerialPort & "   - Device Address: " & iDevAdd)
        sr.WriteLine("******************************************************************************************")
        sr.Flush()

        On Error GoTo Err_Release

        ' Implicit text-to-integer conversion: sMasterAdd "2" gives iMasAdd 2, then padding makes
        ' it "02" to match two-character received addresses. A non-numeric value raises, and the
        ' handler skips the rest of the setup, including OpenPort.
        iMasAdd = sMasterAdd

        If Len(sMasterAdd) = 1 Then

            sMasterAdd = "0" & sMasterAdd

        End If

        bOpenPort = False
    
        ' OpenPort creates o_Interface; the state is set afterwards so the first pass sends the
        ' master-address frame.
        OpenPort()
        sStateCOMM = "CONFIG_MASTER_ADD"

        'Control the number of CRW sent by VCI
        sByteControl = "30"

        bIdleTime = False
        iCountMessage = 0

        ' Starts with a count of 0 and a maximum of 3, so each WaitOne blocks until a reply
        ' releases it or lSlotTime passes.
        smpSlotTime = New Semaphore(0, 3)

        o_frmTime.StartIdleTime()

        Exit Sub

Err_Release:

    End Sub

    Private Sub ConfigMasterAdd()

        On Error GoTo Err_Release
      
        bConnected = False

        iCountConfirm = 0

        SendFrame_MasterAddress()

        'Wait response from the GetData() method - Dev Response
        smpSlotTime.WaitOne(lSlotTime, True)

        Exit Sub

Err_Release:

    End Sub

    Private Sub EnableComm()

        On Error GoTo Err_Release

        bConnected = False

        iCountConfirm = 0

        SendFrame_EnableComm()

        'Wait response from the GetData() method - Dev Response
        smpSlotTime.WaitOne(lSlotTime, True)

        ' Moves to INIT_COMM after the wait whether or not a reply came; a version reply during
        ' the wait sets ENABLE_COMM, which this line then replaces.
        sStateCOMM = "INIT_COMM"


        Exit Sub

Err_Release:

        MsgBox(Err.Description, MsgBoxStyle.Critical, "Message Error - Method: InitComm")

    End Sub

    Private Sub InitComm()

        On Error GoTo Err_Release
     
        bConnected = False

        iCountConfirm = 0

        If bFlagLiveList = True Then

            SendFrame_LiveList()
            sStateCOMM = "GET_LIVE_LIST"

        Else

            SendFrame_InitComm()

        End If

        'Wait response from the GetData() method - Dev Response

        smpSlotTime.WaitOne(lSlotTime, True)

        Exit Sub

Err_Release:

    End Sub

    Private Sub AbortComm()

        On Error GoTo Err_Release

        iCountConfirm = 0

        SendFrame_AbortComm()

        'Wait response from the GetData() method - Dev Response
        smpSlotTime.WaitOne(lSlotTime, True)

        Exit Sub

Err_Release:

    End Sub

    Private Sub Confirmation()

        On Error GoTo Err_Release

        Dim iCount As Integer

        If sTypeConnection = "1" Then
            iCount = 3
        Else
            iCount = 12
        End If

        ' With a limit of 3 (sTypeConnection "1") or 12, the fourth or thirteenth visit falls back
        ' to ABORT_COMM instead of sending. This happens when no reply moved the state away in the
        ' meantime; most other steps reset the counter.
        If iCountConfirm >= iCount Then

            iCountConfirm = 0

            'lSlot Time expired Any message received then Get Abort Frame
            sStateCOMM = "ABORT_COMM"

        Else

            SendFrame_Confirmation()

            'Wait response from the GetData() method - Dev Response
            smpSlotTime.WaitOne(lSlotTime, True)
            
            iCountConfirm = iCountConfirm + 1

        End If

        Exit Sub

Err_Release:

    End Sub

    Private Sub DisconnectVCI()

        On Error GoTo Err_Release

        SendFrame_DisconnectVCI()

        Exit Sub

Err_Release:

    End Sub

    Private Sub ReadWrite()

        On Error GoTo Err_Release

        ' A read takes priority over a write; with only bFlagChngAddr set, no frame is sent and
        ' the state moves to CHNG_ADD_COMM.
        If bFlagRead = True Or bFlagWrite = True Or bFlagChngAddr = True Then

            If bFlagRead = True Then
               
                SendFrame_Read()
            
            ElseIf bFlagWrite Then
              
                SendFrame_Write()
              
            End If

            If bFlagRead = True Or bFlagWrite = True Then

                smpSlotTime.WaitOne(lSlotTime, True)

            Else

                sStateCOMM = "CHNG_ADD_COMM"

            End If

        Else

            sStateCOMM = "IDLE_COMM"

        End If

        iCountConfirm = 0

        Exit Sub

Err_Release:

    End Sub

    Private Sub ChangeAddress()

        On Error GoTo Err_Release

        If bFlagChngAddr = True Then

            SendFrame_ChangeAddress()

            'Wait response from the GetData() method - Dev Response
            smpSlotTime.WaitOne(lSlotTime, True)

        End If

        ' Returns to IDLE_COMM after one attempt, whether or not the reply arrived within
        ' lSlotTime.
        sStateCOMM = "IDLE_COMM"

        Exit Sub

Err_Release:

    End Sub

    Private Sub Idle()

        On Error GoTo Err_Release

        If bFlagRead = False And bFlagWrite = False And bFlagChngAddr = False Then

            ' With no pending request, the idle frame is sent only while bIdleTime is True;
            ' otherwise this pass sends nothing.
            If bIdleTime = True Then

                Call o_frmTime.ChangeIdleTime()

                SendFrame_IdleComm()

                'Wait response from the GetData() method - Dev Response
                smpSlotTime.WaitOne(lSlotTime, True)

            End If

        Else

            If bFlagChngAddr Then

                sStateCOMM = "CHNG_ADD_COMM"

            Else

                sStateCOMM = "READ_WRITE"

            End If

        End If

        iCountConfirm = 0

        Exit Sub

Err_Release:
      
    End Sub

    Public Function App_Path() As String

        App_Path = My.Application.Info.DirectoryPath

    End Function
    
End Module
