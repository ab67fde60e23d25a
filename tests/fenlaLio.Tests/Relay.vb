Imports System.Diagnostics

''' <summary>
''' The USB relay's stand-in run on a port of its own: plugged in while it runs, unplugged when stopped.
''' </summary>
Public Class Relay
    Implements IDisposable

    Public ReadOnly Port As String
    Private ReadOnly Lines As New List(Of String)
    Private objProcess As Process

    Public Sub New(ByVal strPort As String, Optional ByVal blnPlugIn As Boolean = True)
        Port = strPort
        If blnPlugIn Then PlugIn()
    End Sub

    Public Sub PlugIn()
        objProcess = New Process()
        objProcess.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RelayStandIn.exe") & """ " & Port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        objProcess.StartInfo.EnvironmentVariables.Remove("LD_PRELOAD")
        AddHandler objProcess.OutputDataReceived, Sub(s, e)
                                                      ' Keeps what follows the first space, so a line TIME
                                                      ' relay on is stored as relay on; a line with no
                                                      ' space is kept whole, because IndexOf gives -1 and
                                                      ' the substring starts at 0.
                                                      If e.Data IsNot Nothing Then SyncLock Lines : Lines.Add(e.Data.Substring(e.Data.IndexOf(" "c) + 1)) : End SyncLock
                                                  End Sub
        objProcess.Start()
        objProcess.BeginOutputReadLine()
        Assert.True(Controller.PumpUntil(Function() Commands().Contains("relay ready on " & Port)))
    End Sub

    Public Sub Unplug()
        Process.Start("kill", "-TERM " & objProcess.Id).WaitForExit()
        objProcess.WaitForExit()
        objProcess = Nothing
    End Sub

    ''' <summary>What the relay received and reported, without the times.</summary>
    Public Function Commands() As List(Of String)
        SyncLock Lines
            ' Returns a copy, so callers can enumerate it while more output keeps arriving.
            Return Lines.ToList()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If objProcess IsNot Nothing Then Unplug()
    End Sub
End Class
