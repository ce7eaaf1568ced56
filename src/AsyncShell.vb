Module AsyncShell
    ''' <summary>
    ''' Waits until the process started by Shell with this id has ended, pumping messages while it
    ''' waits when DoEventsWhileWaiting is set. Returns 0.
    ''' </summary>
    Public Function WaitOnProgram(ByVal ProcessId As Long, ByVal DoEventsWhileWaiting As Boolean) As Long
        Try
            Using p As Process = Process.GetProcessById(CInt(ProcessId))
                Do Until p.WaitForExit(50)
                    If DoEventsWhileWaiting Then Application.DoEvents()
                Loop
            End Using
        Catch ex As ArgumentException
            ' The process has already ended.
        End Try
        Return 0
    End Function
End Module
