' Manages a Modbus connection inside a user control. Init resets defaults, then creates the wait
' handles, the AsyncOperation and delegates, and starts the ToSend worker thread and the events
' thread. myConnect opens either a TCP link, optionally resetting the device first with an
' external tool, or a serial link through ModuleModBus, where Response is registered as the
' callback. Events reach the host in two ways: RaiseEventAsync posts to the context captured in
' InitializeThreadsAndMutexes, and timer1_Elapsed takes one queued ClassEventToRaise per tick from
' ColEventsToRaise. Because myConnect and RaiseEventAsync use mycallbackfunc, ToSendasyncOp and
' onEventsReportDelegate, InitializeThreadsAndMutexes must run before either of them.
Imports System.Threading
Imports System.Timers
Imports System.ComponentModel
Imports System.Reflection


Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl
    Implements _UCModbusNet
    Implements System.ComponentModel.INotifyPropertyChanged

    Private TryingToConnect As Boolean = False

    Private lastSyncSent As ClassSynchronQuery = New ClassSynchronQuery
    Private colSyncToSend As Collection = New Collection ' Collection of Sync Send requests

    ' Hold messages to be transmitted, if COM cannot accept/send new data
    Private WriteOnceBuff As Collection = New Collection
    ''' <summary>
    ''' Pending events for the host, read from the front (index 1) by timer1_Elapsed; it is public,
    ''' so other code can add items.
    ''' </summary>
    Public ColEventsToRaise As Collection = New Collection

    ''' <summary>
    ''' Its Count is all that PollingQueueNotEmpty reads.
    ''' </summary>
    Private cl As CollectionLoop = New CollectionLoop
    Private ReadOnceBuff As Collection = New Collection
    Private queuesHandler As ClassQueuesHandler = New ClassQueuesHandler
    ''' <summary>
    ''' Declared WithEvents so that TimerListen_Elapsed handles its Elapsed event.
    ''' </summary>
    Private WithEvents Timerlisten As System.Timers.Timer = New System.Timers.Timer

''' <summary>
''' Returns True only when a link was opened. If any step raises an error, the handler posts an
''' errortrt and the function returns its default False without updating ShouldReconnect.
''' </summary>
Private Function myConnect() As Boolean
    On Error GoTo ErrorHandler
    Dim res As Long
    Dim mypid As Long
    Dim sc As ModuleModBus.SerialConfig
    Dim PwdStructure As ModuleModBus.PasswordParams
    If (isTCP) Then
        If (pResetTibbo) Then
            RaiseEventAsync(New errortrtClass("--1", Now & " Reset Tibbo No:" & CStr(TCPReconnectCount), "UCModbusNet WriteData"), ToSendasyncOp)
            ' Runs the device-reset tool with the stored IP and waits for that process to finish,
            ' so the TCP connect happens only after the reset.
            mypid = Shell(myLocalPath & "udp_conf.exe /ip:" & pIP_Addr & " /cd:_LR /ex", AppWinStyle.MinimizedFocus)
            AsyncShell.WaitOnProgram(mypid, False)
        End If
        ' A result of -1 means failure; any other value counts as connected.
        res = myConnectTCP(pIP_Addr, pIP_Port, pTimeout, pProtocol)
        ' Counts every TCP attempt, whether it succeeds or fails.
        NbReconnect += 1

        If (isDBCom4) Then
            RaiseDebugInfoEvent(Now & " " & pIP_Addr & " Reconnect result " & CStr(res) & " Number:" & CStr(NbReconnect), m_NetID)
        End If
        myConnect = res <> -1
    ElseIf Not isMODEM Then
        RaiseDebugInfoEvent(Now & " myConnect:Close Connection  COM" & CStr(myport), m_NetID)
        ' Closes the old serial handle before reopening. The pause and clearing IdConnect keep the
        ' old handle from being reused if the open fails.
        res = ModuleModBus.CloseConnection(IdConnect)
        '4.1.7.3 28.10.2008
        Thread.Sleep(500)
        IdConnect = 0

        sc.dwBaudRate = CInt(myBaudRate)
        sc.bParity = myParity
        sc.bDataBits = myDatabits
        sc.bStopBits = myStopBits
        PwdStructure = PreparePasswordStruct(m_Activated, m_lPassword)
        DebugString("Before ConnectWELDAVIK" & vbCrLf, DebugLevelType.Functional)
        If Not bStopConnecting Then
            res = ModuleModBus.new2ConnectDDS(0, CInt(myport), myTimeout, sc, myProtocol, PwdStructure)
        Else
            res = -1
        End If
        DebugString("After ConnectWELDAVIK" & vbCrLf, DebugLevelType.Functional)
        If (isDBCom4) Then
            RaiseDebugInfoEvent(Now & " ReOpen Connection COM" & CStr(myport) & " result " & CStr(res), m_NetID)
        End If

        If Not (res = -1) Then
            IdConnect = CInt(res)
            ' Only a successful serial open gets the callback, which routes device replies to
            ' Response.
            ModuleModBus.SetCallback(IdConnect, mycallbackfunc)
            myConnect = (True)
        Else
            myConnect = (False)
        End If
    End If

    If myConnect Then
        ModuleModBus.setDebugLevel(m_DebugLevel)
    End If
    ' Failed while still allowed to connect gives True, a success gives False, and a failure after
    ' a stop request gives False.
    ShouldReconnect = Not myConnect And Not bStopConnecting
    If Not myConnect Then
        DebugString("Reconnection failed." & vbCrLf, DebugLevelType.Functional)
    Else
        ' A good connection clears the error tracking, so the next failure is treated as a first
        ' error again.
        FirstErrorDate = Nothing  'Reset FirstErrorDate
        ComErrorAlreadyRaised = False
    End If
    Exit Function
ErrorHandler:
    RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet myConnect - m_NetID " & CStr(m_NetID)), ToSendasyncOp)
End Function

    'Handles raising of events to the main application in a thread safe way.
Private Sub RaiseEventAsync(ByVal aResult As SimpleEventClass, ByVal asyncop As AsyncOperation)

    Dim eventArgs As System.ComponentModel.ProgressChangedEventArgs = Nothing

    ' Wraps the result with progress 0 and the operation's user state, so EventsReport can recover
    ' aResult on the receiving side.
    eventArgs = New UCProgressChangedEvents(aResult, _
                                        0, _
                                    asyncop.UserSuppliedState)


    ' Post runs onEventsReportDelegate on the context captured when ToSendasyncOp was created, not
    ' on the calling thread.
    asyncop.Post(onEventsReportDelegate, eventArgs)
End Sub
Public Function PollingQueueNotEmpty() As Boolean Implements _UCModbusNet.PollingQueueNotEmpty
    ' If reading cl.Count raises an error, the function returns its default False.
    On Error Resume Next
    PollingQueueNotEmpty = (cl.Count > 0)
End Function
Private Function GetThreadName() As String
    ' Thread-pool threads have no useful Name, so they get a fixed label in the debug output.
    If (Thread.CurrentThread.IsThreadPoolThread = True) Then
        GetThreadName = "WorkerThread"
    Else
        GetThreadName = Thread.CurrentThread.Name
    End If
End Function
Sub New()

    MyBase.New()
    ' Debug output starts disabled until a level is set elsewhere.
    m_DebugLevel = DebugLevelType.None

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    GetComponentVersion()
End Sub
Private Sub GetComponentVersion()
    Dim myversion As FileVersionInfo

    ' CodeBase is a URI, so GetDirectoryName gives something like "file:\C:\app". InStr finds the
    ' prefix at 1, and Mid(…, 7) leaves "C:\app".
    localFolder = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
    Dim p As Integer
    p = InStr(localFolder, "file:\")
    If p > 0 Then localFolder = Mid(localFolder, p + 6)

    Dim myfile As String = System.Reflection.Assembly.GetExecutingAssembly.Location
    ' If the version cannot be read, the error is ignored and m_fileversion keeps its earlier
    ' value.
    Try
        myversion = FileVersionInfo.GetVersionInfo(myfile)
        With myversion
            m_fileversion = .FileVersion.ToString
        End With
    Catch ex As SystemException
    End Try
End Sub
''' <summary>
''' Order matters: defaults first, then the threads, which start running immediately, then the
''' timers.
''' </summary>
Public Sub Init() Implements _UCModbusNet.Init
    ' Rnd returns a value from 0 up to but not including 1, so after CLng rounding the instance
    ' number lies between 0 and 1000.
    UCInstanceNo = CLng(Rnd() * 1000)
    InitializeVariables()
    InitializeThreadsAndMutexes()
    InitializeTimers()

    DebugString(vbCrLf & _
              "******************************" & vbCrLf & _
            " File: " & localFolder & "\uc.dll " & _
            vbCrLf & " Version number:" & m_fileversion & vbCrLf & _
               "****************************" & vbCrLf, DebugLevelType.Functional)
End Sub
Public Sub InitializeTimers() Implements _UCModbusNet.InitializeTimers
    Try
        Dim ticktime As Boolean = False
        If (ticktime) Then
            timer1 = New System.Timers.Timer(50)  '50 milliseconds
        End If
    Catch ex As Exception
        RaiseEvent errortrt(0, ex.Message, "UC:InitializeTimers")
    End Try
End Sub
Public Sub InitializeVariables() Implements _UCModbusNet.InitializeVariables
    'init default values
    m_maxRetry = 3
    LoopCounter = 0
    ' Default is one polling message.
    MaxPollingMsgCounter = 1  'Initialize to default value =1
    options.WaitNextPing = DefaultWaitNextPing
    options.PingTimeout = DefaultPingTimeout
    options.WaitFirstPing = defaultWaitFirstPing
    m_woPing = False
End Sub
    ' ---------------------------------------------------------------------------
    ' Initialize the mutex and auxiliary threads.
    ' If using create thread, note that we are calling an external object.
    ' If using class_initialize, the external threads are not yet initalized,
    ' so initilize right after finishing class_initialize.
Public Sub InitializeThreadsAndMutexes() Implements _UCModbusNet.InitializeThreadsAndMutexes
    DebugString("Entered InitializeThreadsAndMutexes" & vbCrLf, DebugLevelType.Functional)
    Dim threadsmaxworkerthreads As Integer
    Dim threadsmaxCompletionPortThreads As Integer


    Try
        ' GetMaxThreads fills its first argument with the worker-thread limit, so the logged value
        ' is that limit.
        System.Threading.ThreadPool.GetMaxThreads(threadsmaxCompletionPortThreads, threadsmaxworkerthreads)
        DebugString(" MaxThreads is: " & CStr(threadsmaxCompletionPortThreads) & vbCrLf, DebugLevelType.Functional)

        ' ManualResetEvents stay signaled until they are reset. ToSend and Notification start
        ' unsignaled, so waiters block, while Reconnect starts signaled.
        ToSendMutex = New Threading.ManualResetEvent(False)
        NotificationMutex = New Threading.ManualResetEvent(False)
        ReconnectMutex = New Threading.ManualResetEvent(True)

        If ((ToSendMutex Is Nothing) Or _
        (NotificationMutex Is Nothing)) Then
            DebugString(vbCrLf & "*** Failed to initialize mutexes *** " & vbCrLf, DebugLevelType.Functional)
        Else
            DebugString("All mutex initialized successfully" & vbCrLf, DebugLevelType.Functional)
        End If

        ' Cleared before any worker thread starts.
        CloseThreads = False


        'Asynch 
        ToSendasyncOp = AsyncOperationManager.CreateOperation(GenerateGUID)

        ' The thread is created here but started only after the delegates, AppThreadID and
        ' mycallbackfunc below are set.
        myThread = New Thread(New ThreadStart(AddressOf ToSend))


        onEventsReportDelegate = New SendOrPostCallback(AddressOf EventsReport)
        onToSendCompletedDelegate = New SendOrPostCallback(AddressOf ToSendCompleted)
        'Store the application thread id.
        AppThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId

        ' myConnect hands this delegate to ModuleModBus.SetCallback.
        mycallbackfunc = New ModuleModBus.CallbackFunc(AddressOf Response)
        myThread.Start()

        ' noEvents is fixed to True, so the events thread is started on every call.
        Dim noEvents As Boolean = True
        If (noEvents) Then
            myEventsThread = New Thread(New ThreadStart(AddressOf SendEvents))
            myEventsThread.Name = "Events Thread"
            myEventsThread.Start()
        End If
        DebugString("Exited InitializeThreadsAndMutexes" & vbCrLf, DebugLevelType.Functional)
    Catch ex As Exception
        RaiseEvent errortrt(0, ex.Message, "UC:InitializeThreadsAndMutexes")
    End Try
End Sub
Public Function IsAppThread() As Boolean Implements _UCModbusNet.IsAppThread
    ' Compares against the thread that ran InitializeThreadsAndMutexes.
    IsAppThread = (AppThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId)
End Function
Private Sub TimerListen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timerlisten.Elapsed
    '02.10.2008 4.1.7.0 status stays to connected even if connection is lost

    On Error Resume Next
    DebugString("TimerListen_Tick Entered " & vbCrLf, DebugLevelType.Detailed)
    ' Acts only when keep-alive checking is enabled and the control is listening.
    If m_EventModeKeepAliveYesNo Then
        If isListening Then
            DebugString("Checking if to reconnect? " & vbCrLf, DebugLevelType.Detailed)
            ' Measures whole seconds since the last event. With a keep-alive of 30, a last event
            ' at 10:00:00 and now 10:00:31, 31 ≥ 30 forces a reconnect.
            If DateDiff("s", ListenEventReceivedDate, Now) >= m_EventModeKeepAlive Then
                DebugString("TimerListen_Tick Entered " & vbCrLf, DebugLevelType.Functional)
                DebugString(" EventModeKeepAlive delay expire. Close and reOpen connection" & vbCrLf, DebugLevelType.Functional)
                If isDBCom4 Then RaiseEvent UCDebugInfo(Now & " EventModeKeepAlive delay expire. Close and reOpen connection", NetID)
                ' Resetting the date and disabling the timer keep the next tick from firing the
                ' same reconnect again.
                ListenEventReceivedDate = Now
                Timerlisten.Enabled = False

                ' Set before the close, so other code sees a reconnect request while the link is
                ' down.
                ShouldReconnect = True

                StopListen()
                ' Do a reconnection

                ModuleModBus.CloseConnection(IdConnect)
                ' Listening restarts after the close, then NotificationMutex is signaled to wake
                ' any thread waiting on it.
                StartListen("")

                NotificationMutex.Set()

            End If
        End If
    End If
End Sub

Private Sub timer1_Elapsed1(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer1.Elapsed
    timer1.Enabled = False
    Dim EventItem As ClassEventToRaise
    ' Only one event is raised per tick, even when many are waiting.
    Dim events As Integer = ColEventsToRaise.Count


    If events > 0 Then
        Try
            DebugString("Timer1_Elapsed::Entered Timer1_Elapsed , thread name " & GetThreadName() & " Events in collection: " & events & vbCrLf, DebugLevelType.Detailed)

            ' VB Collection indexes start at 1. The item is removed before being raised, so a
            ' failing handler does not cause it to be raised again.
            EventItem = ColEventsToRaise.Item(1)

            '19 feb 2007 change events 4.1.0.0.8
            ColEventsToRaise.Remove(1) '19 feb 2007

            DebugString("Timer1_Elapsed:Event EventsToRaise:" & events & "type received: " & EventItem.EventType & vbCrLf, DebugLevelType.Functional)

            Select Case EventItem.EventType
                Case ClassEventToRaise.RaiseTypes.TPLWriteDone
                    RaiseEvent TPLWriteDone(EventItem.Result, EventItem.MsgID)
                Case ClassEventToRaise.RaiseTypes.TPLLoopOK
                    RaiseEvent TPLLoopOK(EventItem.RaiseKey)

                Case ClassEventToRaise.RaiseTypes.TPLChanged
                    If (isDBCom4) Then
                        ' Keys starting with "IO" get a short message, while other keys also log
                        ' the queue size.
                        If Not (Strings.Left(EventItem.RaiseKey, 2) = "IO") Then

                            ' Count + 1 is the queue size before this item was removed.
                            RaiseEvent UCDebugInfo(Now & " UC.RE " & ColEventsToRaise.Count + 1 & "->" & ColEventsToRaise.Count & ": " & EventItem.RaiseKey, m_NetID)
                        Else
                            RaiseEvent UCDebugInfo(Now & " UC.RE TPLChanged : " & EventItem.RaiseKey, m_NetID)
                        End If
                    End If
                    RaiseEvent TPLChanged(EventItem.RaiseKey, EventItem.data)
                Case ClassEventToRaise.RaiseTypes.TPLErrorLoop
                    RaiseEvent TPLErrorLoop(EventItem.Result, EventItem.RaiseKey)
                Case ClassEventToRaise.RaiseTypes.AlarmOnBus2
                    RaiseEvent AlarmOnBus2(EventItem.CtrAddress, EventItem.data, EventItem.MsgLength)
                Case ClassEventToRaise.RaiseTypes.NeedPolling
                    RaiseEvent NeedPolling(EventItem.CtrAddress, EventItem.data, EventItem.MsgLength)
                Case ClassEventToRaise.RaiseTypes.GotEvent
                    RaiseEvent GotEvent(EventItem.CtrAddress, EventItem.data, EventItem.MsgLength)
                    '4.1.0.12 29.10.2008
                Case ClassEventToRaise.RaiseTypes.errortrt
                    RaiseEvent errortrt(EventItem.Result, EventItem.MsgID, EventItem.Location)
                Case ClassEventToRaise.RaiseTypes.dc
                    RaiseEvent dc(EventItem.RaiseKey)
                Case ClassEventToRaise.RaiseTypes.DebugSent
                    RaiseEvent DebugSent(EventItem.RaiseKey)
                Case ClassEventToRaise.RaiseTypes.UCDebugInfo
                    RaiseEvent UCDebugInfo(EventItem.RaiseKey, EventItem.CtrAddress)
                Case ClassEventToRaise.RaiseTypes.TPLLoopPosition
                    RaiseEvent TPLLoopPosition(EventItem.RaiseKey, EventItem.Result)
                Case Else
            End Select
        Catch ex As Exception
            Dim st As String = ""
            Dim e1 As String = ""

            ' Guards keep the error text as empty strings rather than Nothing when the exception
            ' lacks a trace or message.
            If (Not ex.StackTrace Is Nothing) Then
                st = ex.StackTrace
            End If
            If (Not ex.Message Is Nothing) Then
                e1 = ex.Message
            End If
            If isDBCom4 Then
                RaiseEvent UCDebugInfo(Now & " UC.Timer1_Elapsed Error " & e1, m_NetID)
            End If

            RaiseEvent errortrt(0, e1, "UCModbusNet Timer1_Elapsed - m_NetID " & CStr(m_NetID) & " at:" & st)
        End Try

        DebugString("Timer1_Elapsed::Exiting, TryingToTerminate:" & TryingToTerminate & vbCrLf _
              , DebugLevelType.Detailed)
    End If
    timer1.Enabled = True
End Sub

End Class
