' Runs the life cycle and send path of a Modbus link hosted in a user control: dialing a modem,
' disconnecting, starting and stopping the reconnect logic, and shutting down the worker threads.
' IdConnect is the shared connection handle, and 0 means not connected. While it is 0, ReadData
' and WriteData only mark the transaction as Simulated and wake the notification worker instead of
' touching the bus. The workers are woken through ToSendMutex and NotificationMutex, which
' UserControl_Terminate signals and then releases. StopConnecting must finish before Deconnect
' closes the handle, and Deconnect calls it first for that reason.
Imports System
Imports System.ComponentModel
Imports System.Threading
Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl
    Implements INotifyPropertyChanged

#Region " Intelligent Stuff "
    ' si SetConnectionString n'a pas été jouee sur isTCP ou modem tombe dans un cas d'erreur
    Function ConnectModem(ByVal ModemDeviceName As String, ByVal PhoneNumber As String, ByVal Timeout As Integer, ByVal Protocol As Integer) As Boolean
        ' Returns True only when the call state reaches "Connected!" within about 45 seconds. Any
        ' runtime error goes to ehConnectModem, which reports it and leaves the result False.
        On Error GoTo ehConnectModem
        Dim DP As DialParams, lCallHandle As Long
        FirstErrorDate = Nothing
        myTimeout = Timeout
        isTCP = False
        isMODEM = True
        m_TriedToConnect = False 'so that it won't show a debug if m_TriedToConnect
        bStopConnecting = False
        ' The mode flags above are set before this early return, so calling this while already
        ' connected still switches the control to modem mode and clears bStopConnecting.
        If IdConnect <> 0 Then Return True
        DP.PhoneNumber = PhoneNumber
        DP.Protocol = Protocol
        DP.hWnd = Me.Handle 'the handle of the VB app window
        DP.Timeout = Timeout
        ' A new, empty loop collection and a currentIndex of 1 mean GetLoopPosition starts from
        ' the first entry after each dial.
        cl = New CollectionLoop()  'holds the definition of the request to be sent
        currentIndex = 1
        Dim i, found As Integer, s2 As String = "test", TempDate As Date
        'now look for the modem name
        found = -1
        ' Takes the first line device whose name starts with ModemDeviceName. The buffer is
        ' refilled before each call so the native side has room to write the name; found stays -1
        ' when no device matches.
        For i = 0 To NumberOfLineDevices() - 1
            s2 = "0123456789012345678901234567890123456789012345678901234567890" 'allocates 60 characters
            GetLineDeviceName(i, s2, 40)
            If Mid(s2, 1, Len(ModemDeviceName)) = ModemDeviceName Then
                found = i
                Exit For
            End If
        Next
        If found = -1 Then
            Shell(localFolder + "Msg.exe  No Such Modem Installed", AppWinStyle.NormalFocus)
        End If
        s2 = "0123456789012345678901234567890123456789012345678901234567890" 'allocates 60 characters
        ' DialCall returns -1 when the call cannot be started, and the wait loop is skipped in
        ' that case.
        lCallHandle = DialCall(found, DP) ' go waiting the answer
        If lCallHandle <> -1 Then
            TempDate = Now
            ' Busy-waits on the call state and pumps window messages so the UI stays responsive.
            ' The loop ends on "Connected!" or once more than 45 seconds have passed since
            ' TempDate.
            Do
                GetCallState(s2, 40)
                System.Windows.Forms.Application.DoEvents()
            Loop Until Mid(s2, 1, 10) = "Connected!" Or Math.Abs(DateDiff("s", TempDate, Now)) > 45 'pred 15 secs  
            If Mid(s2, 1, 10) <> "Connected!" Then
                lCallHandle = -1
            End If
        End If
        ' On success the handle becomes IdConnect, which ReadData and WriteData use to decide
        ' between real and simulated transfers.
        If lCallHandle <> -1 Then
            IdConnect = CInt(lCallHandle)
            SetCallback(IdConnect, mycallbackfunc)
            EnableTimer1(False)
            ConnectModem = True
            ConnectionStatus = True
            Exit Function
        Else
            s2 = "0123456789012345678901234567890123456789012345678901234567890" 'allocates 60 characters
            GetCallState(s2, 40) 'just to check what is the state of the modem, not used at all
            ' A failed dial sets ShouldReconnect so the reconnect logic will try again.
            ConnectModem = False
            ShouldReconnect = True
            Exit Function
        End If
ehConnectModem:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet ConnectModem - m_NetID " & m_NetID)
        Exit Function
    End Function
    Public Function Deconnect() As Short
        On Error GoTo ehClose
        ' Returns 0, or the result of CloseConnection when a handle was open. Errors raised before
        ' the Resume Next point jump to ehClose, which returns silently.
        DebugString("Deconnect::Entered" & vbCrLf, DebugLevelType.Functional)
        StopConnecting()
        Dim t As Date
        Deconnect = 0
        t = Now
        DebugString("WriteOnceBuff.Count:" & WriteOnceBuff.Count & vbCrLf, DebugLevelType.Functional)
        ' Gives the workers up to about 5 seconds to drain pending writes and queued events before
        ' the link closes. It sleeps m_def_Delay between checks.
        Do While Not WriteOnceBuff.Count = 0 Or ColEventsToRaise.Count > 0
            DebugString("WriteOnceBuff.:" & WriteOnceBuff.Count & " EventsToRaise: " & ColEventsToRaise.Count & vbCrLf, DebugLevelType.Functional)
            Thread.Sleep(m_def_Delay)
            If DateDiff("s", t, Now) > 5 Then Exit Do 'security
        Loop
        ' From here on errors are ignored, so the cleanup steps always run and IdConnect is reset.
        On Error Resume Next
        Timerlisten.Enabled = False
        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " Deconnect Unhook ", m_NetID)
        End If
        If isMODEM Then AbortTheCall(IdConnect)
        If IdConnect > 0 Then
            Deconnect = CloseConnection(IdConnect)
            ' Only the serial link waits 500 ms after closing.
            If Not (isTCP Or isMODEM) Then Thread.Sleep(500)
            ' Clearing IdConnect makes later sends fall into the simulated path, and lastQueryType
            ' goes back to QueryNone.
            IdConnect = 0
            lastQueryType = QueryTypes.QueryNone
        End If
        FirstErrorDate = Nothing
        DebugString("Deconnect::Exit  " & vbCrLf, DebugLevelType.Functional)
        EnableTimer1(False)
        Exit Function
' Reached only by an error before the Resume Next point; the function returns whatever Deconnect
' held, normally 0.
ehClose:   'we will be here if the link has not been closed correctly
    End Function
#End Region

#Region "Pulling Blocks"
    ''' <summary>
    ''' Reads the head of ReadOnceBuff without removing it. If Item(1) fails, for example on an
    ''' empty buffer, the error is reported by thread and the result is Nothing.
    ''' </summary>
    Private Function getNextReadBuff() As ClassLoopBuff
        On Error GoTo ehGetNextReadBuff
        Return ReadOnceBuff.Item(1)
ehGetNextReadBuff:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet getNextReadBuff - m_NetID " & m_NetID)
    End Function
    ''' <summary>
    ''' Same pattern as getNextReadBuff for the head of WriteOnceBuff.
    ''' </summary>
    Private Function getNextWriteBuff() As ClassWriteOnceBuff
        On Error GoTo ehgetNextWriteBuff
        Return WriteOnceBuff.Item(1)
ehgetNextWriteBuff:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet getNextReadBuff - m_NetID " & m_NetID)
    End Function
#End Region

    ''' <summary>
    ''' Must run before any send, since it creates the completion delegate and puts the connection
    ''' state back to not connected.
    ''' </summary>
    Public Sub UserControl_Initialize()
        On Error GoTo ehUCInitialize
        DebugString("UserControl_Initialize" & vbCrLf, DebugLevelType.Functional)
        lastQueryType = QueryTypes.QueryNone
        IdConnect = 0
        ' The loop collection is 1-based: polling before any Connect starts at its first entry.
        currentIndex = 1
        HasHook = False 'pas encore hooké
        myLocalPath = localFolder
        myBaudRate = 0
        ' Gives 30 as the default only when no value has been set yet, so a configured value
        ' survives re-initialisation.
        If m_minSecondError = 0 Then m_minSecondError = 30
        DLLversion = Get_Modbus_DLL_Revision()
        TryingToTerminate = False
        SleepingDelay = 1
        onToSendCompletedDelegate = New SendOrPostCallback(AddressOf ToSendCompleted)
        Exit Sub
ehUCInitialize:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet UserControl_Initialize - m_NetID " & m_NetID)
    End Sub
    Public Sub ToSendCompleted(ByVal state As Object)
        DebugString("ToSend Completed" & vbCrLf, DebugLevelType.Detailed)
    End Sub
    Public Sub NotificationCompleted(ByVal state As Object)
        DebugString("Notification Completed" & vbCrLf, DebugLevelType.Detailed)
    End Sub
    ''' <summary>
    ''' The flags are set before the signal so the woken send worker sees the reconnect request.
    ''' </summary>
    Public Sub Startconnecting(ByVal from As String)
        ShouldReconnect = True
        bStopConnecting = False
        SetToSendMutex(from)
    End Sub
    ''' <summary>
    ''' SetTimeout(-1) is called before the wait, and the flags are set so the worker stops
    ''' retrying.
    ''' </summary>
    Public Sub StopConnecting()
        DebugString("StopConnecting:Entered" & vbCrLf, DebugLevelType.Functional)
        ShouldReconnect = False
        bStopConnecting = True
        SetTimeout(-1, "StopConnecting")
        ' This blocks the caller until TryingToConnect is cleared, polling every 20 ms. It has no
        ' time limit, so it must not be called from the code that clears the flag.
        Do While TryingToConnect
            DebugString("Waiting to stop reconnection" & vbCrLf, DebugLevelType.Functional)
            Thread.Sleep(20)
        Loop
        DebugString("StopConnecting:Exited" & vbCrLf, DebugLevelType.Functional)
    End Sub
    ''' <summary>
    ''' Does nothing unless the isHardWare compilation constant is defined.
    ''' </summary>
    Private Sub EnableTimer1(ByVal state As Boolean)
#If isHardWare Then
        timer1.Enabled = state
#End If
    End Sub
    ''' <summary>
    ''' Sets CloseThreads and TryingToTerminate first, so the workers woken below see them and stop,
    ''' and no notifications are fired.
    ''' </summary>
    Public Sub UserControl_Terminate()
        On Error GoTo ehUserControl_Terminate
        EnableTimer1(False)
        CloseThreads = True
        DebugString("UserControl_Terminate Entered" & vbCrLf, DebugLevelType.Functional)
        TryingToTerminate = True 'so that notification won't be fired
        Dim IsSetSend As Boolean = False, t As Date
        bStopConnecting = False
        t = Now
        DebugString("UserControl_Terminate: Entered, ToSendMutex Is Nothing:=" & (ToSendMutex Is Nothing) & " bSendEventEnded" & bSendEventEnded & vbCrLf, DebugLevelType.Functional)
        ' Signals both wait handles once, then pumps messages until ToSendMutex is Nothing and
        ' bSendEventEnded is True, or 5 seconds pass. Abs is needed because the DateDiff arguments
        ' are reversed and give a negative count.
        Do While (Not ToSendMutex Is Nothing Or Not bSendEventEnded) And Math.Abs(DateDiff(DateInterval.Second, Now, t)) < 5
            If Not IsSetSend Then
                SetToSendMutex("UserControl_Terminate")
                SetNotificationMutex()
                IsSetSend = True
            End If
            System.Windows.Forms.Application.DoEvents()
        Loop
        ' The handles are released even if the workers did not finish within the 5 seconds.
        If Not ToSendMutex Is Nothing Then
            ToSendMutex = Nothing
        End If
        If Not NotificationMutex Is Nothing Then
            NotificationMutex = Nothing
        End If
        DebugString(vbCrLf & "*** UserControl_Terminate Killed all threads. ***" & vbCrLf, DebugLevelType.Functional)
        MyBase.Finalize()
        Exit Sub
ehUserControl_Terminate:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet UserControl_Terminate - m_NetID " & m_NetID)
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Allows to notify the NotificiationBackgroundWorker that it can raise its OnEvents
    ''' </summary>
    Public Sub SetNotificationMutex()
        ' Does nothing once the handle is Nothing, as it is after UserControl_Terminate.
        If NotificationMutex IsNot Nothing Then
            NotificationMutex.Set()
            DebugString("SetNotificationMutex" & vbCrLf, DebugLevelType.Detailed)
        End If
    End Sub
    ''' <summary>
    ''' Allows to notify the ToSendBackgroundWorker that it can proceed
    ''' </summary>
    Public Sub SetToSendMutex(ByVal FromFunc As String)
        If ToSendMutex IsNot Nothing Then
            ToSendMutex.Set()
            DebugString("SetToSendMutex. Called from " & FromFunc & "  Timeout is :" & millisecondsTimeout & vbCrLf, DebugLevelType.Detailed)
        End If
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Sets design-time defaults: the delay comes from m_def_Delay and debug output is off.
    ''' </summary>
    Sub UserControl_InitProperties()
        On Error GoTo ehUserControl_InitProperties
        BeetweenNotification = False
        m_Delay = m_def_Delay
        m_wantDebug = False
        Exit Sub
ehUserControl_InitProperties:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet UserControl_InitProperties - m_NetID " & m_NetID)
    End Sub
    Public Property wantDebug() As Boolean
        Get
            On Error Resume Next
            wantDebug = m_wantDebug
        End Get
        Set(ByVal New_wantDebug As Boolean)
            On Error Resume Next
            m_wantDebug = New_wantDebug
        End Set
    End Property
    Public Property MaxRetry() As Integer
        Get
            MaxRetry = m_maxRetry
        End Get
        Set(ByVal New_maxRetry As Integer)
            m_maxRetry = New_maxRetry
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Looks at the loop entries whose Key matches. The first match is taken as the retry entry,
    ''' and any later match overwrites the timeout values. The TPLCmd of the first one flagged
    ''' ToRetry is returned; otherwise the first match wins only if it was the entry just sent
    ''' (currentIndex - 1). Example: matches at 3 and 7, neither flagged, currentIndex 4 gives
    ''' cl(3).TPLCmd; currentIndex 8 gives cl(7).TPLCmd. With no match, or cl Nothing, the result is
    ''' 0.
    ''' </summary>
    Private Function GetLoopPosition(ByVal Key As String) As Integer
        On Error GoTo ehGetLoopPosition
        Dim RetryPos As Integer, position As Integer, FoundRetry As Boolean, FoundTimeOut As Boolean
        Dim RetValueRetry As Integer, RetValueTimeout As Integer
        If cl Is Nothing Then Exit Function

        For position = 1 To cl.Count
            If cl(position).Key = Key Then
                If RetryPos = 0 Then
                    RetryPos = position
                    RetValueRetry = cl(position).TPLCmd
                    FoundRetry = cl(position).ToRetry
                Else
                    RetValueTimeout = cl(position).TPLCmd
                    FoundTimeOut = cl(position).ToRetry
                End If
            End If
        Next
        If FoundRetry Then
            GetLoopPosition = RetValueRetry
        ElseIf FoundTimeOut Then
            GetLoopPosition = RetValueTimeout
        Else
            If RetryPos = currentIndex - 1 Then
                GetLoopPosition = RetValueRetry
            Else
                GetLoopPosition = RetValueTimeout
            End If
        End If
        Exit Function
ehGetLoopPosition:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet GetLoopPosition - m_NetID " & m_NetID)
    End Function

    ''' <summary>
    ''' Builds the request prepare by the worker routine
    ''' </summary>
    ''' <param name="clb">
    ''' The request to be sent
    ''' </param>
    ''' <param name="threadID">
    ''' The threadID for Debug reasons, equals the m_NetID
    ''' </param>
    Private Function ReadData(ByVal clb As ClassLoopBuff, ByVal threadID As Short) As Long
        ' Sends one loop request: function 16 writes clb.paramData, and every other function is
        ' polled. Returns the native result, 0 when simulated, or -1 after an error.
        On Error GoTo ehReadData
        If clb Is Nothing Then Exit Function
        DebugString("ReadData:: Entered, threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
        Dim msg As ModuleModBus.ModbusMsg, i As Integer, s As String, WriteArray() As Short
        msg.Address = CShort(clb.TPLCmd)
        msg.CmdId = clb.ModBusFunction
        msg.Length = CShort(clb.Length)
        msg.SlaveId = clb.CtlAddr
        If clb.ModBusFunction = 16 Then
            WriteArray = clb.paramData
        Else
            ' Non-write functions still get a zeroed array of indices 0 to 220.
            ReDim WriteArray(220)
        End If


        ' The DC trace shows TPLCmd - 1 in hex, cut to its last two characters, while msg.Address
        ' keeps TPLCmd itself. The byte count is Length * 2.
        If isDBCom1 Or isDBCom2 Then
            s = Zero(clb.CtlAddr, 0) & " 10 00 " & Strings.Right(Zero(Hex(clb.TPLCmd - 1), 0), 2)
            s = s & " 00 " & Zero(Hex(clb.Length), 0) & " "
            s = s & Zero(Hex(clb.Length * 2), 0) & " "
            If clb.ModBusFunction = 16 Then
                For i = LBound(WriteArray) To UBound(WriteArray)
                    s = s & Mid(Zero(Hex(WriteArray(i)), 4), 1, 2) & " " & Mid(Zero(Hex(WriteArray(i)), 4), 3, 2) & " "
                Next
            End If
            s = Mid(s, 1, Len(s) - 7) 'removes 4 bytes and the spaces
            AddEventToCollection(ClassEventToRaise.RaiseTypes.DC, 0, s, 0)
            DebugString("ReadData:: Cmd Sent: " & s & vbCrLf, DebugLevelType.Detailed)
        End If
        ' With no connection the request is only simulated: the notification worker is woken as if
        ' a reply had arrived.
        If IdConnect = 0 Then
            Simulated = True
            SetNotificationMutex()
            Return 0
        End If

        ' The timeout is set again on every request because WriteData can lower it to m_def_Delay
        ' for the gateway reset.
        If msg.Address = 130 Or msg.Address = 194 Then 'the two cmd where you can write the polling timeout
            ModuleModBus.SetTimeout(IdConnect, m_PollingTimeOut)
        Else
            ModuleModBus.SetTimeout(IdConnect, myTimeout) 'timeout needs to be below 20 for tcp com
        End If
        msg.BaudRate = 0
        DebugString("ReadData , threadID:" & threadID & " Msg:" & Hex(msg.Address) & vbCrLf, DebugLevelType.Detailed)
        If clb.ModBusFunction = 16 Then
            ' The first array element is passed as the start of the data, as in WriteData.
            ReadData = WriteMODBUS(IdConnect, msg, WriteArray(0))
        Else
            ReadData = PollMODBUS(IdConnect, msg)
        End If
        DebugString("Exiting ReadData , threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
        Exit Function
ehReadData:
        ' Errors are raised asynchronously on ToSendasyncOp so the worker thread does not raise
        ' the event directly.
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet ReadData - m_NetID " & m_NetID), ToSendasyncOp)
        ReadData = -1
    End Function

    ''' <summary>
    ''' Builds the request prepare by the worker routine
    ''' </summary>
    ''' <param name="cwob">
    ''' The request to be sent
    ''' </param>
    ''' <param name="threadID">
    ''' The threadID for Debug reasons, equals the m_NetID
    ''' </param>
    Private Function WriteData(ByVal cwob As ClassWriteOnceBuff, ByVal threadID As Short) As Short
        ' Sends one queued write through WriteMODBUS. Returns its nonzero error code, 0 on success
        ' or simulation, or -1 after a runtime error.
        On Error GoTo ehWriteData
        If cwob Is Nothing Then Exit Function
        Dim msg As ModuleModBus.ModbusMsg, i As Integer, s As String, WriteArray() As Short, k As Integer, idc As Short

        ' The "-1" ID only reconfigures the serial port to AtBaudRate and returns 0. AtBaudRate is
        ' not cleared on this path.
        If cwob.ID = "-1" Then 'permanently changes the baud rate without executing any action
            OutputDebugString(Now & "**permanently changeBaudRate WriteData**")
            SetSerialCfg(cwob.AtBaudRate, myParity, myDatabits, myStopBits, True)
            Exit Function
        End If
        DebugString("Entering WriteData , IDConnect = " & IdConnect & ", threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
        If IdConnect <> 0 Then
            ' TPLCmd 88 (87 after the -1) is the gateway reset, which gets the short m_def_Delay
            ' timeout.
            If cwob.Params.TPLCmd - 1 = 87 Then 'reset command for gateways, Force the timeout to be very low
                ModuleModBus.SetTimeout(IdConnect, m_def_Delay)
            Else
                ModuleModBus.SetTimeout(IdConnect, myTimeout)
            End If
        End If
        'comment this line to avoid multiple reconnection to tcp devices
        If cwob.Reconnect Then ToSendReconnect()
        msg.Address = CShort(cwob.Params.TPLCmd)
        msg.CmdId = cwob.Params.ModBusFunction
        msg.Length = CShort(cwob.Params.Length)
        msg.SlaveId = cwob.Params.CtlAddr
        WriteArray = cwob.data
        ' The hex trace is built when debugging is on or a DBCom flag is set. It goes out as a
        ' DebugSent event, a DC event, or both.
        If wantDebug Or isDBCom1 Or isDBCom2 Or isDBCom8 Then
            s = Zero(cwob.Params.CtlAddr, 0) & " 10 00 " & Zero(Hex(cwob.Params.TPLCmd - 1), 0)
            s = s & " 00 " & Zero(Hex(cwob.Params.Length), 0) & " "
            s = s & Zero(Hex(cwob.Params.Length * 2), 0) & " "
            For i = LBound(WriteArray) To UBound(WriteArray)
                s = s & Mid(Zero(Hex(WriteArray(i)), 4), 1, 2) & " " & Mid(Zero(Hex(WriteArray(i)), 4), 3, 2) & " "
            Next
            s = Mid(s, 1, Len(s) - 7) 'removes 4 bytes and the spaces
            If wantDebug Then
                Me.RaiseEventAsync(New DebugSent(s), ToSendasyncOp)
            End If
            If isDBCom1 Or isDBCom2 Or isDBCom8 Then AddEventToCollection(ClassEventToRaise.RaiseTypes.DC, 0, s, 0)
        End If
        If IdConnect = 0 Then
            Simulated = True
            DebugString("WriteData:Not Connected, creating a simulated transaction, and exiting" & vbCrLf, DebugLevelType.Detailed)
            SetNotificationMutex()
            Return 0
        End If
        ' A nonzero AtBaudRate is applied for this write only; on TCP the device baud rate is
        ' changed and then restored to myBaudRate after the write.
        If cwob.AtBaudRate <> 0 Then
            msg.BaudRate = cwob.AtBaudRate
            If isTCP Then SetTibboBaudRate(cwob.AtBaudRate, False)
        End If
        ' For writes longer than 128, Length is recomputed from the array as 1 + 2 * UBound. For
        ' example, indices 0 to 99 give 199, and the change is reported as an error event.
        If msg.CmdId = 16 And msg.Length > 128 Then
            s = Zero(Hex(cwob.Params.TPLCmd - 1), 2) & " " 'adds the address
            For i = LBound(WriteArray) To UBound(WriteArray)
                s = s & Mid(Zero(Hex(WriteArray(i)), 4), 1, 2) & " " & Mid(Zero(Hex(WriteArray(i)), 4), 3, 2) & " "
            Next
            s = Mid(s, 1, Len(s) - 7) 'removes 4 bytes and the spaces
            k = 1 + 2 * UBound(WriteArray)
            RaiseEventAsync(New errortrtClass("--1", Now & " Correction of the msg.length in WriteData from " & msg.Length & " to " & k & " - Msg: " & s, "UCModbusNet WriteData"), ToSendasyncOp)
            msg.Length = CShort(k)
        End If
        idc = CShort(IdConnect)
        WriteData = CShort(WriteMODBUS(idc, msg, WriteArray(0)))
        DebugString("Writing data , WriteArray(0): " & WriteArray(0) & " threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
        ' Any nonzero return from WriteMODBUS is reported with the address and the data dump.
        If WriteData Then    'means that the issue is connection related
            s = Zero(Hex(cwob.Params.TPLCmd - 1), 2) & " " 'adds the address
            For i = LBound(WriteArray) To UBound(WriteArray)
                s = s & Mid(Zero(Hex(WriteArray(i)), 4), 1, 2) & " " & Mid(Zero(Hex(WriteArray(i)), 4), 3, 2) & " "
            Next
            s = Mid(s, 1, Len(s) - 7) 'removes 4 bytes and the spaces
            RaiseEventAsync(New errortrtClass("--1", Now & " WriteData error No:" & WriteData & ": " & s, "UCModbusNet WriteData"), ToSendasyncOp)
            If isDBCom4 Then RaiseDebugInfoEvent(Now & " WriteData error No:" & WriteData & ": " & s, NetID)
        End If
        If cwob.AtBaudRate <> 0 Then
            msg.BaudRate = 0
            If isTCP Then SetTibboBaudRate(myBaudRate, False)
        End If
        ' Cleared so that the same buffer, if sent again, does not repeat the baud change.
        cwob.AtBaudRate = 0
        DebugString("Exiting WriteData threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
        Exit Function
ehWriteData:
        ' After a runtime error the function returns -1, matching ReadData's failure value.
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet WriteData - m_NetID " & m_NetID)
        WriteData = -1
    End Function

End Class
