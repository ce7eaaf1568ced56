Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Result given to a request that no driver answered, because the control is not connected.
    ''' </summary>
    Private Const NotConnectedResult As Integer = 263

    ''' <summary>
    ''' Runs on the ToSend thread after every request sent: waits for the driver's answer, reads it
    ''' and queues what it means for lastQueryType, then leaves the loop ready for its next pass.
    ''' </summary>
    Private Sub Notification()
        ' Any runtime error jumps to NotificationError, which reports it, sets result to -1 and
        ' resumes at NextPass, so every pass ends by clearing lastQueryType where it should and
        ' calling SetTimeout.
        On Error GoTo NotificationError
        Dim msg As ModuleModBus.ModbusMsg
        Dim buffer(255) As Short
        Dim size As Short = 256
        Dim answer() As Short
        Dim result As Integer
        Dim i As Integer

        ' In event mode the next frame may take any time; any other request is bounded by the
        ' connection's timeout, with a margin for the driver's own.
        If lastQueryType = QueryTypes.QueryListen Then
            NotificationMutex.WaitOne()
        Else
            ' The return value of WaitOne is not checked, so when the timeout runs out the code
            ' reads the driver's answer just as it would after a signal.
            NotificationMutex.WaitOne(myTimeout + 2000, False)
        End If
        ' Reset clears the signal, so the next pass waits for a new one instead of going straight
        ' through.
        NotificationMutex.Reset()

        ' With no connection the answer is the single word 0 and result is 263, so a loop entry
        ' counts this as an error and a queued write is kept.
        If Simulated Or IdConnect = 0 Then
            result = NotConnectedResult
            size = 0
        Else
            ' size goes in as the buffer's 256 words and is read back as the number of words
            ' answered.
            result = ModuleModBus.MODBUSResponse(IdConnect, msg, buffer(0), size)
            If size < 0 Or result <> 0 Then size = 0
        End If
        ' The answer always has at least one element: size 0 gives answer(0) = 0, and size 5 gives
        ' answer(0) to answer(4).
        ReDim answer(Math.Max(size, 1) - 1)
        For i = 0 To size - 1
            answer(i) = buffer(i)
        Next
        DebugString("Notification:: result " & result & " for query " & lastQueryType & vbCrLf, DebugLevelType.Detailed)

        Select Case lastQueryType
            Case QueryTypes.QueryLoop
                ' currentIndex is a 1-based position in cl, and it moves on only after a success
                ' or when MaxRetryReached is true.
                Dim clb As ClassLoopBuff = cl.Item(currentIndex)
                Dim ld As ClassLoopData = cl.loopData(clb.Key)
                If result = 0 Then
                    Dim Now1 As ModuleModBus.SYSTEMTIME
                    ModuleModBus.GetSystemTime(Now1)
                    LastPollingDate = Now
                    LastPollingDateMs = Now1.wMilliseconds
                    If ld.isErrorRaised() Then AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLLoopOK, 0, clb.Key)
                    ld.NoError()
                    ld.ToRetry = False
                    clb.ToRetry = False
                    ' A change is reported when nothing was stored, when the lengths differ, or
                    ' when compareData returns True for the new answer.
                    If ld.data Is Nothing OrElse UBound(ld.data) <> UBound(answer) OrElse compareData(answer, ld.data) Then
                        ld.data = answer
                        If isPollingToFiles Then
                            ' When polling to files, the answer is decoded at once on this thread.
                            ' Otherwise it is queued for SendEvents.
                            SerialConnection_TPLChanged_uc(clb.Key, answer)
                        Else
                            AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLChanged, 0, clb.Key, 0, "", "", "", "", answer)
                        End If
                    End If
                    ' For memory-only entries, each all-zero answer adds to a counter, and any
                    ' non-zero word sets it back to zero.
                    If clb.ReadMemoryOnly Then
                        If Array.TrueForAll(answer, Function(w) w = 0) Then
                            clb.IncrementEmptyMessageCounter()
                        Else
                            clb.ResetEmptyMessageCounter()
                        End If
                    End If
                    IncrementCurrentIndex()
                Else
                    ld.NewError()
                    ld.ToRetry = True
                    clb.ToRetry = True
                    AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLLoopPosition, GetLoopPosition(clb.Key), clb.Key)
                    If ld.MaxRetryReached() Then IncrementCurrentIndex()
                    If ld.ErrorToRaise() Then
                        ld.ErrorRaised()
                        AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLErrorLoop, result, clb.Key)
                    End If
                End If
                ' Removing entries can shrink cl, so an index past the end wraps: with 3 entries
                ' left, index 4 becomes 1.
                cl.RemoveToDelete()
                If currentIndex > cl.Count Then currentIndex = 1

            Case QueryTypes.QueryRead, QueryTypes.Querywrite
                If result = 0 Then
                    lastSyncSent.AnswerData = answer
                    lastSyncSent.ToRetry = False
                    lastSyncSent.Result = 0
                Else
                    ' With m_maxRetry = 3, the first two failures keep ToRetry, and the third
                    ' stores the failing code in Result.
                    lastSyncSent.nbRetry = lastSyncSent.nbRetry + 1
                    lastSyncSent.ToRetry = lastSyncSent.nbRetry < m_maxRetry
                    If Not lastSyncSent.ToRetry Then lastSyncSent.Result = result
                End If

            Case QueryTypes.QueryWriteAsync
                ' Without a connection the write stays queued until one is made.
                If Not Simulated Then
                    ' The oldest queued write is removed whether it succeeded or failed, and its
                    ' result goes out with TPLWriteDone.
                    Dim wob As ClassWriteOnceBuff = WriteOnceBuff.Item(1)
                    WriteOnceBuff.Remove(1)
                    AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLWriteDone, result, "", 0, "", "", "", "", Nothing, wob.ID)
                End If

            Case QueryTypes.QueryListen
                If result = 0 Then
                    ListenEventReceivedDate = Now
                    ' Loop entries at this slave address whose error was already raised are forced
                    ' to verify again.
                    CheckForComError(msg.SlaveId)
                    Dim busEvent As ClassEventToRaise.RaiseTypes
                    Select Case msg.CmdId
                        Case 16
                            busEvent = ClassEventToRaise.RaiseTypes.GotEvent
                        Case 6
                            busEvent = ClassEventToRaise.RaiseTypes.NeedPolling
                        Case Else
                            busEvent = ClassEventToRaise.RaiseTypes.AlarmOnBus2
                    End Select
                    ' CByte raises an overflow if msg.Length is over 255, which sends control to
                    ' the error handler.
                    AddEventToCollection(busEvent, 0, "", msg.SlaveId, "", "", "", "", answer, "", CByte(msg.Length))
                End If
        End Select

NextPass:
        ' A synchronous query still to retry keeps its type, so that ToSend sends it again.
        If Not ((lastQueryType = QueryTypes.QueryRead Or lastQueryType = QueryTypes.Querywrite) And lastSyncSent.ToRetry) Then
            lastQueryType = QueryTypes.QueryNone
        End If
        ' A failure, including the -1 set by the handler, gives 200 instead of 0.
        If result = 0 Then SetTimeout(0, "Notification") Else SetTimeout(200, "Notification")
        Exit Sub

NotificationError:
        ' The error is raised through ToSendasyncOp rather than queued in ColEventsToRaise.
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet Notification - m_NetID " & m_NetID), ToSendasyncOp)
        result = -1
        Resume NextPass
    End Sub
End Class
