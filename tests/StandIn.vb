Imports System.IO
Imports System.Threading

''' <summary>
''' Runs stubs/vci_standin.py on a link path of its own and keeps the frames it prints.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Link As String = Path.Combine(Path.GetTempPath(), "vpwcomm-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly oProcess As Process
    Private ReadOnly sLines As New List(Of String)

    Public Sub New()

        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory

        ' Climbs from the output directory through its parents until one of them holds
        ' stubs/vci_standin.py.
        While Not File.Exists(Path.Combine(sDir, "stubs", "vci_standin.py"))
            sDir = Path.GetDirectoryName(sDir.TrimEnd(Path.DirectorySeparatorChar))
        End While

        Dim oInfo As New ProcessStartInfo("python3", Path.Combine(sDir, "stubs", "vci_standin.py") & " " & Link)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oProcess = Process.Start(oInfo)
        ' The handler runs on a reader thread, so sLines is locked here and in Received. The
        ' Nothing that ends the output is stored too, and Received skips it.
        AddHandler oProcess.OutputDataReceived, Sub(sender, e)
                                                    SyncLock sLines
                                                        sLines.Add(e.Data)
                                                    End SyncLock
                                                End Sub
        oProcess.BeginOutputReadLine()

        ' Waits until the script has created the link path, so a Connect made right after New
        ' finds the port.
        While Not File.Exists(Link)
            Thread.Sleep(10)
        End While

    End Sub

    ''' <summary>
    ''' The frames the stand-in got whose bytes contain sBytes.
    ''' </summary>
    Public Function Received(ByVal sBytes As String) As Integer

        SyncLock sLines
            ' Only lines starting with "<-" count, and sBytes only has to appear somewhere in the
            ' line, e.g. "CC 82 5D 3E 3E 04".
            Return sLines.FindAll(Function(s) s IsNot Nothing AndAlso s.StartsWith("<-") AndAlso s.Contains(sBytes)).Count
        End SyncLock

    End Function

    Public Sub Dispose() Implements IDisposable.Dispose

        ' WaitForExit makes sure the process has ended before its link path is deleted.
        oProcess.Kill()
        oProcess.WaitForExit()
        File.Delete(Link)

    End Sub

End Class
