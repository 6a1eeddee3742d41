Imports System.IO
Imports System.Threading

''' <summary>
''' The host's calls. Each one sets the shared variables of mGeral and waits, at most WAIT_RESPONSE
''' ms, for ControlDevResponse to call one of the Event subs. OpenPort makes its own instance, so the
''' signal and its result are Shared.
''' </summary>
Public Class cInterface

    Private Const WAIT_RESPONSE As Integer = 10000

    Private Shared evtResponse As New AutoResetEvent(False)
    Private Shared bResponse As Boolean

    Public Function Connect(ByVal sPort As String, ByVal iDeviceAddress As Integer, ByVal sMasterAddress As String, ByVal lTime As Long, ByVal sConnection As String) As Boolean

        sTypeConnection = sConnection
        bFlagLiveList = False
        bFlagSmpConnect = True

        Connect = StartThread(sPort, iDeviceAddress, sMasterAddress, lTime)

        bFlagSmpConnect = False

        If Not Connect Then
            Disconnect()
        End If

    End Function

    ''' <summary>
    ''' Connects as Connect does, but asks the VCI for the live list; the thread then ends by itself.
    ''' </summary>
    Public Function GetLiveList(ByVal sPort As String, ByVal sMasterAddress As String, ByVal lTime As Long) As String

        bFlagLiveList = True
        bFlagSmpConnect = False

        If Not StartThread(sPort, iDevAdd, sMasterAddress, lTime) Then
            Disconnect()
            Return Nothing
        End If

        trd.Join()
        CloseLink()

        Return sDataLiveList

    End Function

    Public Function Read(ByVal iSlot As Integer, ByVal iIndex As Integer) As String

        PrepareResponse()

        sSlotRel = CStr(iSlot)
        sIndex = CStr(iIndex)
        bFlagRead = True

        If WaitResponse() Then
            Return sDataRead
        End If

        bFlagRead = False

        Return Nothing

    End Function

    ''' <summary>
    ''' sData is hex without spaces, e.g. "ABCD".
    ''' </summary>
    Public Function Write(ByVal iSlot As Integer, ByVal iIndex As Integer, ByVal sData As String) As Boolean

        PrepareResponse()

        sSlotRel = CStr(iSlot)
        sIndex = CStr(iIndex)
        sDataWrite = sData
        bFlagWrite = True

        Write = WaitResponse()

        bFlagWrite = False

    End Function

    Public Function ChangeAddress(ByVal sAddress As String, ByVal sIdentHi As String, ByVal sIdentLo As String) As Boolean

        PrepareResponse()

        sNewAddress = sAddress
        sIdentNumberHi = sIdentHi
        sIdentNumberLo = sIdentLo
        bFlagChngAddr = True

        ChangeAddress = WaitResponse()

        bFlagChngAddr = False

    End Function

    ''' <summary>
    ''' ThreadTask aborts the link, disconnects the VCI and ends; then the port and the log are closed.
    ''' </summary>
    Public Sub Disconnect()

        bFlagDisconnectVCI = True

        trd.Join()
        CloseLink()

    End Sub

    Friend Sub EventConnect()
        SetResponse(True)
    End Sub

    Friend Sub EventLiveListComplete()
        SetResponse(True)
    End Sub

    Friend Sub EventChngAddressComplete()
        SetResponse(True)
    End Sub

    Friend Sub EventWriteComplete()
        SetResponse(True)
    End Sub

    Friend Sub EventReadComplete()
        SetResponse(True)
    End Sub

    Friend Sub EventReadError()
        SetResponse(False)
    End Sub

    Friend Sub EventWriteError()
        SetResponse(False)
    End Sub

    Private Function StartThread(ByVal sPort As String, ByVal iDeviceAddress As Integer, ByVal sMasterAddress As String, ByVal lTime As Long) As Boolean

        PrepareResponse()

        sSerialPort = sPort
        iDevAdd = iDeviceAddress
        sMasterAdd = sMasterAddress
        lSlotTime = lTime
        PathFile = Path.Combine(App_Path(), "VPWComm.log")

        bAbortReq = False
        bFlagDisconnectVCI = False
        bFlagRead = False
        bFlagWrite = False
        bFlagChngAddr = False

        trd = New Thread(AddressOf ThreadTask)
        trd.Start()

        Return WaitResponse()

    End Function

    Private Sub CloseLink()

        o_SerialPort.ClosePort()

        If Not sr Is Nothing Then
            sr.Close()
        End If

    End Sub

    Private Shared Sub PrepareResponse()

        bResponse = False
        evtResponse.Reset()

    End Sub

    Private Shared Function WaitResponse() As Boolean

        Return evtResponse.WaitOne(WAIT_RESPONSE) And bResponse

    End Function

    Private Shared Sub SetResponse(ByVal bResult As Boolean)

        bResponse = bResult
        evtResponse.Set()

    End Sub

End Class
