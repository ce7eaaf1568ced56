''' <summary>
''' The polled requests in order (1-based) and one ClassLoopData per key, shared by every request of
''' that key.
''' </summary>
Public Class CollectionLoop
    Private mCol As New Collection
    Private mLoopData As New Collection

    Public Sub Add(ByVal Key As String, ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Integer, ByVal Length As Integer, _
                   ByVal maxRetry As Integer, ByVal minSecondError As Long, ByRef paramData() As Short, _
                   ByVal ReadMemoryOnly As Boolean, ByVal InComError As Boolean, ByVal strTaskId As String)
        Dim clb As New ClassLoopBuff
        clb.Key = Key
        clb.CtlAddr = CtlAddr
        clb.ModBusFunction = ModBusFunction
        clb.TPLCmd = TPLCmd
        clb.Length = Length
        clb.paramData = paramData
        clb.ReadMemoryOnly = ReadMemoryOnly
        ' The first request of a key creates its loop data; later ones only count themselves in it.
        If Not mLoopData.Contains(Key) Then
            Dim ld As New ClassLoopData
            ld.Key = Key
            ld.maxRetry = maxRetry
            ld.minSecondError = minSecondError
            If InComError Then ld.StartInError()
            mLoopData.Add(ld, Key)
        End If
        loopData(Key).RefCount += 1
        mCol.Add(clb)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mCol.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As ClassLoopBuff
        Get
            Return mCol.Item(index)
        End Get
    End Property

    Public Function loopData(ByVal Key As String) As ClassLoopData
        Return mLoopData.Item(Key)
    End Function

    ''' <summary>
    ''' Removes the requests flagged ToDelete, and the loop data of a key once none of its requests
    ''' is left.
    ''' </summary>
    Public Sub RemoveToDelete()
        Dim i As Integer
        For i = mCol.Count To 1 Step -1
            If Item(i).ToDelete Then
                Dim ld As ClassLoopData = loopData(Item(i).Key)
                ld.RefCount -= 1
                If ld.RefCount = 0 Then mLoopData.Remove(ld.Key)
                mCol.Remove(i)
            End If
        Next
    End Sub
End Class
