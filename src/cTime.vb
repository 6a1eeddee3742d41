Imports System.Threading

Friend Class cTime

    ''' <summary>
    ''' Starts oTimer, which sets bIdleTime once a second so that Idle sends one idle frame a second.
    ''' The timer of an earlier connection is stopped first.
    ''' </summary>
    Public Sub StartIdleTime()

        If Not oTimer Is Nothing Then
            oTimer.Dispose()
        End If

        oTimer = New System.Threading.Timer(AddressOf SetIdleTime, Nothing, 1000, 1000)

    End Sub

    Public Sub ChangeIdleTime()

        bIdleTime = False

    End Sub

    Private Sub SetIdleTime(ByVal oState As Object)

        bIdleTime = True

    End Sub

End Class
