Imports System.Diagnostics
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the controller stand-in on a free loopback port and points the link's port setting at it.
''' </summary>
Friend NotInheritable Class StandIn
    Implements IDisposable

    Private ReadOnly process As Process

    Public Sub New(ByVal deviceType As String)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RMCController.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & deviceType & " 0")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        process = Process.Start(info)
        Dim line = process.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("RMCLINK_PORT", line.Substring(line.LastIndexOf(" "c) + 1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not process.HasExited Then process.Kill()
        process.WaitForExit()
    End Sub
End Class
