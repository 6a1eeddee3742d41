Imports System.IO.Ports
Imports System.Threading

Friend Class cSerialPort

    Private oPort As SerialPort
    Private trdRead As Thread

    ''' <summary>
    ''' Opens sSerialPort at 19200 baud, 8 data bits, even parity and one stop bit, sets bOpenPort and
    ''' starts the thread that reads it. An error opening the port reaches the caller.
    ''' </summary>
    Public Sub SettingComm()

        oPort = New SerialPort(sSerialPort, 19200, Parity.Even, 8, StopBits.One)
        oPort.Open()

        bOpenPort = True

        trdRead = New Thread(AddressOf ReadPort)
        trdRead.IsBackground = True
        trdRead.Start()

    End Sub

    ''' <summary>
    ''' Writes a frame given as hex bytes separated by spaces, e.g. "E5 00 16".
    ''' </summary>
    Public Sub SendMessage(ByVal sMessage As String)

        Dim sBytes() As String = sMessage.Split(" "c)
        Dim bytMessage(sBytes.Length - 1) As Byte
        Dim i As Integer

        For i = 0 To sBytes.Length - 1
            bytMessage(i) = CByte("&H" & sBytes(i))
        Next

        oPort.Write(bytMessage, 0, bytMessage.Length)

    End Sub

    Public Sub ClosePort()

        oPort.Close()

        ' The reader ends once the port is closed; it is waited for so that it reads no later port.
        If Not trdRead Is Nothing Then
            trdRead.Join()
        End If

    End Sub

    ''' <summary>
    ''' Hands each received byte to BuildMessage as two upper-case hex digits while the port is open.
    ''' DataReceived is not raised under Mono, so BytesToRead is polled.
    ''' </summary>
    Private Sub ReadPort()

        On Error GoTo Err_Release

        While oPort.IsOpen

            If oPort.BytesToRead = 0 Then
                Thread.Sleep(1)
            Else
                BuildMessage(HexByte(oPort.ReadByte()))
            End If

        End While

        Exit Sub

Err_Release:

    End Sub

End Class
