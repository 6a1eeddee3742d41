' Holds the program-wide state shared by the reply handler in mCommunication and the state-machine
' thread in mMachineState. This includes addresses, request flags, the fields of the last received
' frame as hex strings, the sStateCOMM state name, log streams and timing values.
Imports System.Threading
Imports System.IO

Module mGeral

    Public iDevAdd As Integer
    Public iMasAdd As Integer
    Public sSerialPort As String
    Public sNewAddress As String
    Public sIdentNumberHi, sIdentNumberLo As String
    Public sMasterAdd As String
    Public bConnected As Boolean = False
    Public bFlagRead As Boolean = False
    Public bFlagWrite As Boolean = False
    Public bAbortReq As Boolean = False
    Public bFlagLiveList As Boolean = False
    Public bFlagChngAddr As Boolean = False
    Public bFlagDisconnectVCI As Boolean = False
    Public bErrorWrite As Boolean = False

    ''' <summary>
    ''' Holds 251 elements (0 to 250); the shown code reads data bytes starting at index 1.
    ''' </summary>
    Public sByteDATA_UNIT(250) As String
    Public sByteSD As String
    Public sByteSA As String
    Public sByteDSAP As String
    Public sByteSSAP As String
    Public sByteDA As String
    Public sByteFC As String
    Public sByteFCS As String
    Public sByteED As String
    Public sByteLE As String
    Public sByteLER As String
    Public FcsHigh As VariantType
    Public FcsLow As VariantType
    Public iCounter As Integer
    Public iCountConfirm As Integer
    Public iCountMessage As Integer
    Public bSendMessage As Boolean
    Public bCntrlMess As Boolean
    Public bFirstByte As Boolean
    Public bFlagSmpConnect As Boolean
    Public sVersion As String

    Public bIdleTime As Boolean
    Public bOpenPort As Boolean
    Public sTypeMess As String
    Public sBufferRx As String
    Public sBufferTx As String
    Public strFCS As String
    Public FcsHighAux As String
    Public FcsLowAux As String
    Public sMessage(250) As Single
    Public sByteControl As String
    Public iLengthFrame As Integer
    Public sIndex As String
    Public sSlotRel As String
    Public sDataReceived As String
    Public sDataRead As String
    Public sDataWrite As String

    Public sDataLiveList As String
    ''' <summary>
    ''' ThreadTask dispatches on this text and ControlDevResponse changes it, so a name spelled
    ''' differently matches no Case and that pass does nothing.
    ''' </summary>
    Public sStateCOMM As String
    Public PathFile As String
    Public fs As FileStream
    Public sr As StreamWriter
    Public lSlotTime As Long
    Public lCRWTime As Long
    Public oTimer As System.Threading.Timer
    Public tmr As System.Threading.Timer
    ''' <summary>
    ''' Created in InitVariables, released by ControlDevResponse, and waited on by the state steps
    ''' for up to lSlotTime each.
    ''' </summary>
    Public smpSlotTime As Semaphore
    Public trd As Thread
    Public PathXml As String
    Public sTypeConnection As String

End Module
