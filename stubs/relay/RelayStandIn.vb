' Stand-in for the USB relay that switches the electric bell. It opens a pseudo-terminal, links its
' far end under the port name it is given (for example /dev/ttyUSB9, a name Mono lists as a serial
' port), and prints one line with the time for each command the controller writes to that port:
' relay on ({255,1,1}), relay off ({255,1,0}), anything else as unknown bytes. It removes the link
' when it is stopped (SIGINT or SIGTERM). The controller opens the port with ptyserial.so preloaded.
Imports System.Runtime.InteropServices
Imports Mono.Unix
Imports Mono.Unix.Native

Module RelayStandIn
    <DllImport("libc")> Private Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Function read(ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
    End Function

    Sub Main(ByVal args() As String)
        Dim strPort As String = If(args.Length > 0, args(0), "/dev/ttyUSB9")
        Dim fdRelay As Integer = posix_openpt(OpenFlags.O_RDWR Or OpenFlags.O_NOCTTY)
        If fdRelay < 0 OrElse grantpt(fdRelay) <> 0 OrElse unlockpt(fdRelay) <> 0 Then
            Console.WriteLine("Relay stand-in: no pseudo-terminal.")
            Environment.Exit(1)
        End If
        Dim strFarEnd As String = Marshal.PtrToStringAnsi(ptsname(fdRelay))
        ' The far end is held open here too, so that reading goes on while the controller has closed it.
        Syscall.open(strFarEnd, OpenFlags.O_RDWR Or OpenFlags.O_NOCTTY)
        Syscall.unlink(strPort)
        If Syscall.symlink(strFarEnd, strPort) <> 0 Then
            Console.WriteLine("Relay stand-in: cannot link " & strPort & ".")
            Environment.Exit(1)
        End If
        Console.WriteLine(Now.ToLongTimeString() & " relay ready on " & strPort)

        Dim thrRead As New Threading.Thread(Sub() ReadCommands(fdRelay)) With {.IsBackground = True}
        thrRead.Start()
        UnixSignal.WaitAny({New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)})
        Syscall.unlink(strPort)
        Console.WriteLine(Now.ToLongTimeString() & " relay unplugged from " & strPort)
        Environment.Exit(0)
    End Sub

    Private Sub ReadCommands(ByVal fdRelay As Integer)
        Dim bytes(63) As Byte
        Dim ltPending As New List(Of Byte)
        Do
            Dim intRead As Long = read(fdRelay, bytes, New IntPtr(bytes.Length)).ToInt64()
            If intRead <= 0 Then Return
            ltPending.AddRange(bytes.Take(CInt(intRead)))
            Do While ltPending.Count > 0 AndAlso (ltPending(0) <> 255 OrElse ltPending.Count >= 3)
                Dim intTake As Integer = If(ltPending(0) = 255, 3, 1)
                Dim command() As Byte = ltPending.Take(intTake).ToArray()
                ltPending.RemoveRange(0, intTake)
                Dim strCommand As String = String.Join(",", command)
                If strCommand = "255,1,1" Then
                    strCommand = "relay on"
                ElseIf strCommand = "255,1,0" Then
                    strCommand = "relay off"
                Else
                    strCommand = "unknown bytes " & strCommand
                End If
                Console.WriteLine(Now.ToLongTimeString() & " " & strCommand)
            Loop
        Loop
    End Sub
End Module
