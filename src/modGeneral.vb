Module modGeneral
    Declare Sub OutputDebugString Lib "kernel32" Alias "OutputDebugStringA" (ByVal lpOutputString As String)
    ''' <summary>
    ''' Milliseconds since the system started.
    ''' </summary>
    Declare Function timeGetTime Lib "winmm" () As Integer

    ''' <summary>
    ''' Blocks the calling thread for the given number of seconds.
    ''' </summary>
    Public Sub Pause(ByVal seconds As Double)
        Threading.Thread.Sleep(CInt(seconds * 1000))
    End Sub

    ''' <summary>
    ''' The XML attribute value of a flag.
    ''' </summary>
    Public Function IIfTrue(ByVal value As Boolean) As String
        Return IIf(value, "true", "false")
    End Function

    ''' <summary>
    ''' The text of a value, "" for Nothing.
    ''' </summary>
    Public Function IIfNull(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return CStr(value)
    End Function
End Module
