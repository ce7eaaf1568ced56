''' <summary>
''' One queued write: the request, the words to write, the caller's ID, a baud rate for this write
''' only (0 for none) and whether to reconnect before sending it.
''' </summary>
Class ClassWriteOnceBuff
    Public Params As ClassLoopBuff
    Public data() As Short
    Public ID As String
    Public AtBaudRate As Integer
    Public Reconnect As Boolean
End Class
