' Stand-in for Microsoft.VisualBasic's AppActivate(ProcessId): Mono's never reports a program that
' has ended, so ShellAndWait would wait for ever. This one activates nothing (no window manager is
' asked) and, as on Windows, raises an error once the process is gone. The program compiles it in.
Module AppActivateStandIn
    Public Sub AppActivate(ByVal ProcessId As Integer)
        If Process.GetProcessById(ProcessId).HasExited Then Throw New ArgumentException("Process '" & ProcessId & "' was not found.")
    End Sub
End Module
