' Runs the Modbus network's send loop on a worker thread, along with the public calls that feed
' it. Callers queue work in WriteOnceBuff (queued writes) or colSyncToSend (blocking WriteSync)
' and then call ConditionalToSend, which signals ToSendMutex to wake the waiting loop. Each pass
' of ToSend takes one action in a fixed priority: retry the last synchronous query, send the next
' synchronous query, send a buffered write interleaved with polling, listen, or poll the current
' controller in cl. If none applies, it sleeps until the next poll is due. When a reconnect is
' needed, ToSendReconnect paces the attempts and flags controllers after a grace period. Error and
' debug events raised on the worker thread are posted through ToSendasyncOp or queued in
' ColEventsToRaise rather than raised directly.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl

#Region "Events"

#End Region

#Region "BackGroundworker Toconnect"

#End Region


#Region "Class Variables"

    'Boolean used to track the connection status of the UC

    'Boolean which informs the ToSend Thread that it should try to terminate

    'LoopCounter used to track the total number of times
    'Modbus has looped through all controllers in the list

    'Time Delay after which the ToSend is called again
    'on Timeout

    'Boolean which informs the Reconnect OpenConnection Thread
    'that it should Abort (when Disconnect is called for instance)

#End Region
#Region "ParallelThreads variabes"
    'Looping though collection of Type Controller

#End Region
#Region "ToConnect BackGround Worker Thread Subs"


#End Region

#Region "GetSetProperties"
#End Region


#Region "Timings Manipulation"
    ''' <summary>
    ''' Sets the wait used by the next ToSendMutex.WaitOne. -1 passes through unchanged, and WaitOne
    ''' treats it as an infinite wait. Any value below -1 becomes 1 ms. FromWhere only labels the
    ''' caller and is not used here.
    ''' </summary>
    Private Sub SetTimeout(ByVal newTimeout As Long, Optional ByVal FromWhere As String = "")
        If newTimeout < -1 Then newTimeout = 1
        millisecondsTimeout = newTimeout
    End Sub

#End Region


#Region "ToSend"

    ''' <summary>
    ''' Wakes the send loop after new work has been queued. A running listen is stopped first and
    ''' NotificationMutex is set, so listening does not hold up the queued item. The loop is
    ''' signalled only when lastQueryType is QueryNone, meaning no query is in progress. Otherwise
    ''' only a log line is written, and the item waits in its queue for the loop's next pass.
    ''' InternalCall only lowers the log level of that line.
    ''' </summary>
    Private Sub ConditionalToSend(Optional ByVal InternalCall As Boolean = False)

        On Error GoTo ToSendError

        Dim DebugLevel As DebugLevelType
        If InternalCall Then
            DebugLevel = DebugLevelType.Detailed
        Else
            DebugLevel = DebugLevelType.Functional
        End If
        If lastQueryType = QueryTypes.QueryListen Then
            StopListenDLL()

            NotificationMutex.Set()

        End If
        If lastQueryType = QueryTypes.QueryNone Then
            If Not ToSendMutex Is Nothing Then

                DebugString("ConditionalToSend::Release ToSendMutex" & vbCrLf, DebugLevelType.Detailed)

                SetToSendMutex("ConditionalToSend")
            Else
                DebugString("ToSendMutex not defined" & vbCrLf, DebugLevelType.Functional)
            End If

        Else
            DebugString("ToSendMutex not set because lastQueryType is:" & lastQueryType & vbCrLf, DebugLevel)
        End If
        Exit Sub

ToSendError:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet ConditionalToSend " & " m_NetID " & m_NetID)

    End Sub
    ''' <summary>
    ''' Routes an error event by thread. On the ToSend worker thread, the event is posted through
    ''' ToSendasyncOp to the operation's context. On any other thread, errortrt is raised
    ''' synchronously on the caller.
    ''' </summary>
    Private Sub RaiseErrorEventByThread(ByVal number As String, ByVal Desc As String, ByVal Context As String)
        Dim currentThreadId As Integer

        currentThreadId = Thread.CurrentThread.ManagedThreadId
        Select Case currentThreadId
            Case ToSendThreadID
                RaiseEventAsync(New errortrtClass(number, Desc, Context), ToSendasyncOp)
            Case Else
                RaiseEvent errortrt(number, Desc, Context)
        End Select
    End Sub
    ''' <summary>
    ''' On the ToSend thread, the debug message is queued in ColEventsToRaise instead of being
    ''' raised. On other threads, UCDebugInfo is raised at once.
    ''' </summary>
    Private Sub RaiseDebugInfoEvent(ByVal msg As String, ByVal NetID As Integer)
        Dim currentThreadId As Integer

        currentThreadId = Thread.CurrentThread.ManagedThreadId
        Select Case currentThreadId
            Case ToSendThreadID
                AddEventToCollection(ClassEventToRaise.RaiseTypes.UCDebugInfo, 0, msg, NetID, "", "", "", "", Nothing)
            Case Else
                RaiseEvent UCDebugInfo(msg, NetID)
        End Select
    End Sub
    ''' <summary>
    ''' Worker-thread loop that runs until CloseThreads is set. Each pass blocks on ToSendMutex,
    ''' then performs at most one send, listen or poll action. A result of 0 leads to Notification.
    ''' Any other value except -1 (nothing sent) leads to a 200 ms retry wait.
    ''' </summary>
    Private Sub ToSend()

        On Error GoTo ToSendError
        ' Stored so that RaiseErrorEventByThread and RaiseDebugInfoEvent can recognise calls made
        ' from this thread.
        ToSendThreadID = Thread.CurrentThread.ManagedThreadId

        Dim Current_timeout As Double

        DebugString("ToSend:: Entered, for Network: " & m_NetID & " On ThreadID " & ToSendThreadID & vbCrLf, DebugLevelType.Functional)
        ' The first wait is infinite, so the loop sleeps until ConditionalToSend or another
        ' signaller sets ToSendMutex.
        SetTimeout(-1)
        Dim currentProcessor As Integer
        Dim completionPorts As Integer
        Do Until CloseThreads

            'Added For my Diagnostics to track how many times has
            'the Loop Repeated until now

            If LoopCounter < 20 Then LoopCounter = LoopCounter + 1
            DebugString("WriteOnceBug.counter " & WriteOnceBuff.Count & " colSyncToSend.Count:" & colSyncToSend.Count & "  ColEventsToRaise.Count : " & ColEventsToRaise.Count & " ReadOnceBuff " & ReadOnceBuff.Count & vbCrLf, DebugLevelType.Detailed)

            ' A warning is logged when fewer than 5 thread-pool worker threads are free.
            ThreadPool.GetAvailableThreads(currentProcessor, completionPorts)
            If currentProcessor < 5 Then
                DebugString(vbCrLf & " ********WARNING: workerThreads:" & currentProcessor & vbCrLf, DebugLevelType.Functional)
            End If

            DebugString("ToSend:: Waiting for signaling of mutex for " & millisecondsTimeout & " milliseconds...." & vbCrLf, DebugLevelType.Detailed)
            DebugString("ToSend ThreadID is " & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
            'Wait for a time of "ToSendTimeOut" , if nothing is signaled 
            'in this time, exit the wait, and exucute the section of code 
            'a the top of the loop again.
            ToSendMutex.WaitOne(millisecondsTimeout, False)

            ' After each wake-up the wait goes back to infinite. Only the branches below that call
            ' SetTimeout (the idle schedule or the 200 ms error retry) give the next wait a limit.
            SetTimeout(-1, "ToSend")
            DebugString("ToSend:: Finished Waiting for mutex...." & vbCrLf, DebugLevelType.Detailed)

            ToSendNumber = ToSendNumber + 1

            Dim t_timeout As Integer
            'used to take the delay Variable locally , it is normally a constant
            t_timeout = Delay

            ' The event is reset before any work is done, so a signal that arrives during this
            ' pass still wakes the next wait.
            Me.ToSendMutex.Reset()
            ' The poll interval is normally Delay. It becomes RetryDelay when the current
            ' controller is marked for retry, so retries can run on their own pacing.
            If cl.Count > 0 Then
                If cl.Item(currentIndex).ToRetry Then
                    t_timeout = Me.RetryDelay
                End If
            End If

            ' Reconnects are tried only when a reconnect is requested, the control is not
            ' terminating, and connecting has not been stopped. m_TriedToConnect records that at
            ' least one attempt has run.
            If ShouldReconnect And Not TryingToTerminate And Not bStopConnecting Then

                DebugString("Calling ToSendReconnect on thread:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                ToSendReconnect()
                If Not m_TriedToConnect Then
                    m_TriedToConnect = True
                End If

            End If
            ' Time left until the next poll. For example, with t_timeout 1000 and 400 ms since the
            ' last poll, the result is 600, so no poll happens and the idle branch schedules a 600
            ' ms wait. At 998 ms elapsed the result is 2, which is within the 3 ms tolerance, so
            ' the poll runs now.
            Current_timeout = t_timeout - EllapsedMs()

            Dim ReturnValue As Long = -1

            'Check if Timeout elapsed
            ShouldPollNow = Current_timeout <= 3 And (cl.Count > 0) And Not (ShouldPause)
            DebugString("ShouldPollNow " & ShouldPollNow & vbCrLf, DebugLevelType.Detailed)
            ' A synchronous query marked for retry is sent again with its stored parameters before
            ' any other work, and the queue is not touched.
            If lastSyncSent.ToRetry = True Then
                DebugString("lastSyncSent.ToRetry=true" & vbCrLf, DebugLevelType.Detailed)

                Select Case lastQueryType
                    Case QueryTypes.Queryread
                        ReturnValue = ReadData(lastSyncSent.Params, ToSendThreadID)
                    Case QueryTypes.Querywrite
                        ReturnValue = WriteData(lastSyncSent.writeParams, ToSendThreadID)
                End Select
            Else
                ' Synchronous queries are served first-in first-out. Item 1 is removed as it is
                ' sent, and it stays in lastSyncSent so it can be retried.
                If colSyncToSend.Count > 0 Then
                    DebugString("colSyncToSend.Count > 0 ,ThreadID :" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                    lastSyncSent = colSyncToSend.Item(1)
                    colSyncToSend.Remove(1)

                    lastQueryType = lastSyncSent.qType
                    Select Case lastQueryType
                        Case QueryTypes.Queryread
                            ReturnValue = ReadData(lastSyncSent.Params, ToSendThreadID)
                        Case QueryTypes.Querywrite

                            DebugString("Writing sync" & vbCrLf, DebugLevelType.Functional)
                            ReturnValue = WriteData(lastSyncSent.writeParams, ToSendThreadID)
                    End Select

                Else

                    ' Buffered writes share the line with polling. While polling is possible and
                    ' fewer than MaxPollingMsgCounter polls have run since the last write, the
                    ' loop polls instead. Otherwise it sends one buffered write and resets the
                    ' counter, so writes go out roughly once every MaxPollingMsgCounter polls.
                    If WriteOnceBuff.Count > 0 Then

                        DebugString("WriteOnceBuff.Count, ThreadID: " & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                        If cl.Count > 0 And Not (ShouldPause) And PollingMsgCounter < MaxPollingMsgCounter And Not ShouldListen Then
                            GoTo pollNow
                        Else
                            lastCommand = QueryTypes.QueryWriteAsync

                            lastQueryType = QueryTypes.QueryWriteAsync

                            ReturnValue = WriteData(getNextWriteBuff(), ToSendThreadID)
                            PollingMsgCounter = 0
                        End If
                    Else
                        ' Listening starts only when there are no synchronous queries and no
                        ' buffered writes.
                        If ShouldListen Then
                            DebugString("ShouldListen, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)

                            ReturnValue = StartListenDLL()
                        Else
                            'This code section will check if the condition: TimeOutEllapsed is
                            'met and then reads
                            If (ShouldPollNow) Then
' Shared entry point for a due poll and for buffered writes that yield to polling.
' PollingMsgCounter stays within 1 to 250 because it wraps from 251 back to 1.
pollNow:
                                DebugString("Entered ShouldPollNow, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                                PollingMsgCounter = PollingMsgCounter + 1
                                If PollingMsgCounter = 251 Then PollingMsgCounter = 1
                                lastCommand = QueryTypes.QueryLoop
                                lastQueryType = QueryTypes.QueryLoop

                                ' A controller in communication error is skipped. The index moves
                                ' to the next controller, and the idle branch schedules a 200 ms
                                ' wait, so the loop comes back quickly instead of sitting idle
                                ' until the next poll.
                                If cl.loopData(cl.Item(currentIndex).Key).ShouldTryCommunication() Then
                                    ReturnValue = ReadData(cl.Item(currentIndex), ToSendThreadID)
                                Else
                                    DebugString("No communicating with " & cl.Item(currentIndex).Key & "  controller, because its in COM Error, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                                    IncrementCurrentIndex()

                                    Current_timeout = 200
                                    GoTo nextControllerOnLoop ' No communication
                                End If
                            Else

' Idle path, also reached from the skip above and from the error handler. Marking the query as
' QueryNone lets ConditionalToSend signal the loop again. The computed remaining time then becomes
' the next wait.
nextControllerOnLoop:
                                lastQueryType = QueryTypes.QueryNone
                                DebugString("lastqueryType is set to QueryNone" & vbCrLf, DebugLevelType.Detailed)

                                'Do not read if there is nothing to Read

                                If Not (ShouldPause) And cl.Count > 0 Then
                                    ' Fractional milliseconds are rounded by CLng. Any result
                                    ' below -1 is turned into 1 ms by SetTimeout.
                                    SetTimeout(CLng(Current_timeout))
                                    DebugString("Trying Wake up call in Ellapsed Time: " & Current_timeout & vbCrLf, DebugLevelType.Detailed)
                                Else
                                    DebugString("ShouldPause:" & ShouldPause & " cl.Count:" & cl.Count & vbCrLf, DebugLevelType.Detailed)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Only a result of 0 counts as success. -1 means nothing was sent on this pass, so
            ' neither branch runs.
            If ReturnValue = 0 Then

                DebugString("ToSend:: Calling Notification" & vbCrLf, DebugLevelType.Detailed)
                Notification()
            ElseIf ReturnValue <> -1 Then
                DebugString("ToSend:: Error r=" & ReturnValue & vbCrLf, DebugLevelType.Detailed)
                SetTimeout(200)
            End If

        Loop
        ' Runs once the loop has exited because CloseThreads was set.
        ToSendNumber = ToSendNumber - 1
        DebugString("ToSend thread ID " & ToSendThreadID & " has ended" & vbCrLf, DebugLevelType.Functional)
        ' Clearing the handle makes later ConditionalToSend calls log that ToSendMutex is not
        ' defined instead of signalling it.
        ToSendMutex = Nothing
        ' Reports completion of the worker operation through ToSendasyncOp. The canceled flag
        ' comes from TaskCanceled, which returns False.
        Me.CompletionMethod(Nothing, TaskCanceled(ToSendasyncOp.UserSuppliedState), ToSendasyncOp, onToSendCompletedDelegate)
        Exit Sub


' The error is posted through ToSendasyncOp, and execution resumes at the idle label. That label
' sets lastQueryType to QueryNone and reschedules the wait, so the loop keeps running after the
' failure.
ToSendError:
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet ToSend" & " - m_NetID " & m_NetID), ToSendasyncOp)

        Resume nextControllerOnLoop

    End Sub

    ''' <summary>
    ''' A positive interval arms ToSendTimer as a one-shot timer because AutoReset is False. Zero or
    ''' a negative value disables it.
    ''' </summary>
    Private Sub SetToSendTimer(ByVal Ellapsedtime As Integer)
        If Ellapsedtime > 0 Then
            ToSendTimer.Interval = Ellapsedtime
            ToSendTimer.AutoReset = False
            ToSendTimer.Enabled = True
        Else
            ToSendTimer.Enabled = False
        End If
    End Sub
    Private Function TaskCanceled(ByVal taskId As Object) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Wraps the outcome in AsyncCompletedEventArgs that carry the operation's user state.
    ''' PostOperationCompleted then runs CompletionDelegate on the operation's captured context and
    ''' ends the AsyncOperation, so it can take no further posts afterwards.
    ''' </summary>
    Private Sub CompletionMethod(ByVal exc As Exception, _
                             ByVal canceled As Boolean, _
                             ByVal asyncOp As AsyncOperation, _
                             ByVal CompletionDelegate As SendOrPostCallback)

        Dim ce As AsyncCompletedEventArgs

        ce = New AsyncCompletedEventArgs(exc, _
            canceled, _
            asyncOp.UserSuppliedState)


        asyncOp.PostOperationCompleted(CompletionDelegate, ce)

    End Sub


    ''' <summary>
    ''' Milliseconds since the last poll. Whole seconds between LastPollingDate and now are
    ''' multiplied by 1000, and the gap between the current system-time milliseconds and
    ''' LastPollingDateMs is added. For example, a last poll at second 5 with 900 ms and a current
    ''' time of second 6 with 100 ms gives 1*1000 + (100 - 900) = 200. On error the event is posted
    ''' and the function returns 0.
    ''' </summary>
    Private Function EllapsedMs() As Double
        On Error GoTo EllapsedError
        Dim Now1 As ModuleModBus.SYSTEMTIME
        ModuleModBus.GetSystemTime(Now1)
        Dim n As Date
        n = Now
        EllapsedMs = Math.Abs(DateDiff("s", CStr(LastPollingDate), CStr(n), FirstDayOfWeek.Sunday) * 1000 + (Now1.wMilliseconds - LastPollingDateMs))
        Exit Function
EllapsedError:
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet EllapsedMs" & " - m_NetID " & m_NetID), ToSendasyncOp)

    End Function
    ''' <summary>
    ''' Paces reconnect attempts when options.woReconnect is False. An attempt is skipped until
    ''' enough seconds have passed since LastErrorDate: WaitFirstPing before the first attempt of an
    ''' outage, then WaitNextPing. Every exit path, including the error handler, clears
    ''' TryingToConnect.
    ''' </summary>
    Private Sub ToSendReconnect()
        On Error GoTo ToSendReconnectErr

        Dim waitMs As Integer
        Dim skipReconnect As Boolean
        skipReconnect = False
        If options.woReconnect = False Then
            If LastErrorDate = Date.MinValue Then
                LastErrorDate = Now
            End If
            DebugString("ToSendReconnect" & vbCrLf, DebugLevelType.Functional)
            If FirstErrorDate = Date.MinValue Then

                ' Before the first attempt of an outage the wait is WaitFirstPing seconds since
                ' LastErrorDate. Once FirstErrorDate is set it is WaitNextPing. waitMs only
                ' feeds the log line.
                If Math.Abs(DateDiff("s", Now, LastErrorDate, FirstDayOfWeek.Sunday)) < options.WaitFirstPing Then
                    waitMs = CInt((options.WaitFirstPing - Math.Abs(DateDiff("s", LastErrorDate, Now, FirstDayOfWeek.Sunday))) * 1000)
                    DebugString("Haven't yet WaitFirstPing (  " & options.WaitFirstPing & ") " & vbCrLf & " Reached Waiting for ( " & CStr(waitMs) & ") for next ToSend " & vbCrLf, DebugLevelType.Detailed)
                    TryingToConnect = False
                    skipReconnect = True
                Else
                    LastErrorDate = Now
                End If
            Else
                Dim margin As Integer
                ' Rnd lies in [0,1), so 1 - 2*Rnd lies in (-1,1]. CInt rounds this to -1, 0 or 1,
                ' which jitters the WaitNextPing threshold by up to one second. For example, Rnd
                ' 0.8 gives -0.6, which rounds to -1.
                margin = CInt(1 - 2 * Rnd())
                If Math.Abs(DateDiff("s", Now, LastErrorDate, FirstDayOfWeek.Sunday)) < options.WaitNextPing + margin Then
                    ' For example, with WaitNextPing 10 and 7 seconds since LastErrorDate, waitMs
                    ' is 3000. The attempt is skipped, and waitMs is only logged.
                    waitMs = CInt((options.WaitNextPing - Math.Abs(DateDiff("s", Now, LastErrorDate, FirstDayOfWeek.Sunday))) * 1000)
                    DebugString("Haven't yet reached WaitPing (  " & options.WaitNextPing & ") " & vbCrLf & " Reached Waiting for ( " & CStr(waitMs) & ") for next ToSend , margin: " & margin & vbCrLf, DebugLevelType.Detailed)
                    TryingToConnect = False
                    skipReconnect = True
                Else
                    LastErrorDate = Now
                End If

            End If
            If skipReconnect = False Then


                If isTCP Then
                    ' The counter wraps to 0 after passing 30000.
                    TCPReconnectCount = TCPReconnectCount + 1
                    If TCPReconnectCount > 30000 Then TCPReconnectCount = 0
                End If
                If FirstErrorDate = Date.MinValue Then
                    FirstErrorDate = Now
                End If

                ' Once m_minSecondError seconds have passed since the first failed attempt, and
                ' only while ComErrorAlreadyRaised is False, each controller whose key does not
                ' start with "IO" and is not yet flagged is marked. A TPLErrorLoop event carrying
                ' NotConnectedResult is queued for it.
                If DateDiff("s", FirstErrorDate, Now, FirstDayOfWeek.Sunday) >= m_minSecondError And Not (ComErrorAlreadyRaised) Then

                    ComErrorAlreadyRaised = True
                    Dim i As Integer
                    For i = 1 To cl.Count
                        If Not (Strings.Left(cl.Item(i).Key, 2) = "IO") And Not cl.loopData(cl.Item(i).Key).isErrorRaised() Then
                            cl.loopData(cl.Item(i).Key).ErrorRaised()
                            AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLErrorLoop, NotConnectedResult, cl.Item(i).Key)
                        End If

                    Next

                End If

                DebugString("ToSendReconnect::Trying to reconnect" & vbCrLf, DebugLevelType.Functional)
                ConnectionStatus = myConnect()
                ' An IdConnect of 0 is treated as a failed connect. ErrorState rises from stNone
                ' to stLow without overwriting a higher state. Any other value clears ErrorState
                ' and ErrorCount.
                If IdConnect = 0 Then
                    If ErrorState = stNone Then
                        ErrorState = stLow
                    End If
                Else

                    ErrorState = stNone
                    ErrorCount = 0
                End If
            End If
        End If
        DebugString("ToSendReconnect:exited" & vbCrLf, DebugLevelType.Detailed)
        TryingToConnect = False
        Exit Sub

ToSendReconnectErr:
        TryingToConnect = False
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet ToSendReconnect" & " - m_NetID " & m_NetID), ToSendasyncOp)

    End Sub


    ''' <summary>
    ''' Packs an event for later raising and appends it to ColEventsToRaise. The lock on the
    ''' collection keeps adds from different threads from overlapping. Array is stored only when it
    ''' is supplied.
    ''' </summary>
    Private Sub AddEventToCollection(ByVal EventType As ClassEventToRaise.RaiseTypes, _
                            ByVal Result As Long, ByVal Key As String, _
                                  Optional ByVal CtrAddress As Long = 0, _
                                  Optional ByVal ErrorNumber As String = "", Optional ByVal ErrorDesc As String = "", _
                                  Optional ByVal Location As String = "", Optional ByVal Answer As String = "", Optional ByVal Array() As Short = Nothing, _
                                  Optional ByVal MsgID As String = "", Optional ByVal MsgLength As Byte = 0)

        Dim newEvent As New ClassEventToRaise
        newEvent.Result = Result
        newEvent.RaiseKey = Key
        newEvent.EventType = EventType
        newEvent.ErrorNumber = ErrorNumber
        newEvent.ErrorDesc = ErrorDesc
        newEvent.MsgID = MsgID
        newEvent.MsgLength = MsgLength
        newEvent.Location = Location
        newEvent.CtrAddress = CtrAddress
        newEvent.Answer = Answer
        If Not (Array Is Nothing) Then newEvent.data = Array

        Monitor.Enter(ColEventsToRaise)
        ColEventsToRaise.Add(newEvent)
        Monitor.Exit(ColEventsToRaise)
    End Sub

#End Region

    ''' <summary>
    ''' Moves currentIndex round-robin over the 1-based list cl, wrapping from Count+1 back to 1.
    ''' For example, with 3 controllers, index 3 becomes 1. With one controller the index does not
    ''' change. It also skips controllers whose loop data is in retry while the item itself is not
    ''' marked for retry.
    ''' </summary>
    Private Sub IncrementCurrentIndex()
        On Error GoTo error1
        If Not cl.Count = 1 Then
            'loop through the collection always
findindexagain:
            currentIndex = currentIndex + 1
            If currentIndex = cl.Count + 1 Then
                currentIndex = 1
            End If
            'If the current Network ToRetry then do not switch
            'Else access another network
            If cl.loopData(cl.Item(currentIndex).Key).ToRetry Then
                If Not cl.Item(currentIndex).ToRetry Then
                    GoTo findindexagain
                End If
            End If
        End If

        DebugString("IncrementCurrentIndex:currentIndex=" & currentIndex & vbCrLf, DebugLevelType.Detailed)
        Exit Sub
error1:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet IncrementCurrentIndex" & " - m_NetID " & m_NetID)
    End Sub


    ''' <summary>
    ''' Returns True at the first index where the arrays differ and False if they all match. Only
    ''' the bounds of data1 are walked, so data2 must be at least as long. If an index is out of
    ''' range, the handler raises an error event and the function returns False.
    ''' </summary>
    Private Function compareData(ByVal data1() As Short, ByVal data2() As Short) As Boolean

        On Error GoTo error1
        Dim index As Long
        For index = LBound(data1) To UBound(data1)
            If data1(index) <> data2(index) Then
                Return True
            End If
        Next
        Return False

error1:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet compareData" & " - m_NetID " & m_NetID)

    End Function

    ''' <summary>
    ''' Queues a write that does not wait for an answer, then wakes the loop. The AtBaudRate
    ''' argument is overwritten with 0, so the stored value is always 0. A MsgDdscomID already used
    ''' as a key makes Collection.Add fail, and errortrt is raised on the caller's thread.
    ''' </summary>
    Public Sub WriteOnce(ByVal CtlAddr As Byte, _
                                       ByVal ModBusFunction As Byte, _
                                       ByVal TPLCmd As Integer, _
                                       ByVal Length As Integer, _
                                        ByRef Data() As Short, _
                                       ByVal MsgDdscomID As String, _
                                       ByVal AtBaudRate As Integer, _
                                       ByVal Immediately As Boolean)
        On Error GoTo WriteOnceError
        Dim i As Long
        Dim setParams As New ClassLoopBuff
        AtBaudRate = 0
        setParams.CtlAddr = CtlAddr
        setParams.ModBusFunction = ModBusFunction
        setParams.TPLCmd = TPLCmd
        setParams.Length = Length

        Dim res As New ClassWriteOnceBuff

        res.Params = setParams
        ' The buffer has Length+1 elements (0 to Length). Data must fit within those indices, or
        ' the copy fails.
        Dim dataWrite(Length) As Short

        For i = LBound(Data) To UBound(Data)
            dataWrite(i) = Data(i)
        Next

        res.data = dataWrite
        res.ID = MsgDdscomID
        res.AtBaudRate = AtBaudRate

        ' An immediate write is inserted before item 2, making it next in line after the head of
        ' the queue. With fewer than 2 items, a normal append already places it no later than
        ' second.
        If Immediately = True And WriteOnceBuff.Count >= 2 Then

            WriteOnceBuff.Add(res, MsgDdscomID, 2)
        Else
            WriteOnceBuff.Add(res, MsgDdscomID)

        End If

        ConditionalToSend()
        Exit Sub
WriteOnceError:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet WriteOnce" & " - m_NetID " & m_NetID)
    End Sub
#Region "SyncPart"
    ''' <summary>
    ''' Queues a synchronous write under the key MsgID and blocks the caller until the send loop
    ''' changes the query's Result from -1. It returns that Result as a Short, or -1 if the wait
    ''' times out.
    ''' </summary>
    Public Function WriteSync(ByVal CtlAddr As Byte, _
                                       ByVal ModBusFunction As Byte, _
                                       ByVal TPLCmd As Short, _
                                       ByVal Length As Short, _
                                        ByRef Data() As Short, _
                                       ByVal MsgID As String, _
                            ByRef AnswerData() As Short, _
                            Optional ByVal AtBaudRate As Integer = 0, _
                                       Optional ByVal Reconnect As Boolean = False, _
                                       Optional ByVal strTaskId As String = "") As Short
        On Error GoTo SyncError


        Dim i As Long
        Dim setParams As New ClassLoopBuff
        setParams.CtlAddr = CtlAddr
        setParams.ModBusFunction = ModBusFunction
        setParams.TPLCmd = TPLCmd
        setParams.Length = Length

        DebugString(Now & " Entered Write Sync " & vbCrLf, DebugLevelType.Functional)
        Dim res As New ClassWriteOnceBuff
        res.Params = setParams

        Dim dataWrite(Length) As Short

        For i = LBound(Data) To UBound(Data)
            dataWrite(i) = Data(i)
        Next

        res.data = dataWrite
        res.ID = MsgID
        res.AtBaudRate = AtBaudRate
        res.Reconnect = Reconnect

        Dim SyncQuery As New ClassSynchronQuery
        SyncQuery.writeParams = res
        SyncQuery.Result = -1
        SyncQuery.nbRetry = 0

        SyncQuery.qType = QueryTypes.Querywrite
        ' The send loop takes this query from colSyncToSend ahead of buffered writes and polling.
        ' A duplicate MsgID key makes Add fail, and the error is raised through errortrt.
        colSyncToSend.Add(SyncQuery, MsgID)

        If strTaskId = "" Then strTaskId = GenerateGUID()
        'wait for return

        ConditionalToSend()

        Dim t_ticStart As Date = Now

        While SyncQuery.Result = -1

            ' DoEvents keeps the caller's message loop running while it waits, so posted events
            ' and UI input are still processed.
            Application.DoEvents()
            ' The time limit is 25 times myTimeout, measured in whole seconds. For example, a
            ' myTimeout of 1000 gives 25 seconds. On timeout the loop exits and Result is still
            ' -1.
            If Math.Abs(DateDiff("s", t_ticStart, Now, FirstDayOfWeek.Sunday)) > 25 * (myTimeout / 1000) Then
                DebugString(Now & " Write Sync exit abnormally on Timeout " & 25 * (myTimeout / 1000) & vbCrLf, DebugLevelType.Functional)
                Exit While
            End If

        End While

        WriteSync = CType(SyncQuery.Result, Short)
        DebugString(Now & " Write Sync exited normally" & vbCrLf, DebugLevelType.Functional)

        Exit Function

SyncError:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet WriteSync" & " - m_NetID " & m_NetID)
    End Function
#End Region
End Class
