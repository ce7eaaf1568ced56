' Lets a host drive one Modbus network link, over a serial port or TCP, through a native library
' reached via ModuleModBus, and tracks connection and listening state in shared fields. Connect
' and ConnectTCP only store settings and start a timer-driven connect, and myConnectTCP performs
' the actual TCP open with an optional ping first. Cyclic reads are queued with AddLoop and marked
' for removal with RemoveLoop or RemoveALLLoop, and one-shot reads go through ReadSync. Listening
' is paused while the loop list changes, with WasListen recording that StartListen should resume
' it. ShouldListen, lastQueryType and isListening pass the listen request from StartListen and
' StopListen to the DLL calls.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Net.NetworkInformation

Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl
    Implements INotifyPropertyChanged



    ''' <summary>
    ''' Stores the callback that myConnectTCP registers with the library after each successful open,
    ''' so it must be set before connecting for the new connection to get it.
    ''' </summary>
    Public Sub SetCallBackFunction(pMycallbackfunc As ModuleModBus.CallbackFunc)
        mycallbackfunc = pMycallbackfunc
    End Sub


    ''' <summary>
    ''' Queues one read, then blocks the caller while pumping UI messages until the query's Result
    ''' leaves -1 or a time limit passes. On timeout the result is still -1 and AnswerData is
    ''' whatever the query holds. If an error is raised, errortrt fires, the Short result stays at
    ''' its default of 0 and AnswerData is not assigned.
    ''' </summary>
    Public Function ReadSync(ByVal CtlAddr As Byte, _
        ByVal ModBusFunction As Byte, _
                    ByVal TPLCmd As Short, _
                    ByVal Length As Short, _
                    ByVal MsgID As String, _
                    ByRef AnswerData() As Short, Optional ByVal Reconnect As Boolean = False, Optional ByVal strTaskId As String = "") As Short

        On Error GoTo error_handler
        Dim Param As New ClassLoopBuff
        Dim ClSync As ClassSynchronQuery
        Dim StartTime As Date

        ' The logged address is CtlAddr minus one, so a CtlAddr of 5 appears as 4.
        DebugString(Now() & " ReadSync Entered: CtrlAdd:" & (CtlAddr - 1).ToString & " TPLCmd:" & TPLCmd.ToString & vbCrLf, DebugLevelType.Functional)
        Param.CtlAddr = CtlAddr
        Param.ModBusFunction = ModBusFunction
        Param.TPLCmd = TPLCmd
        Param.Length = Length


        ' Result starts at -1 because the wait loop below treats -1 as not answered yet, and the
        ' query is keyed by MsgID in colSyncToSend.
        ClSync = New ClassSynchronQuery
        ClSync.Params = Param
        ClSync.nbRetry = 0
        ClSync.Result = -1
        ClSync.qType = QueryTypes.QueryRead
        ClSync.Reconnect = Reconnect
        colSyncToSend.Add(ClSync, MsgID)

        ' Wakes the send logic so the queued query is picked up without waiting for a timer.
        ConditionalToSend(False)

        StartTime = Now()
        While ClSync.Result = -1
            Threading.Thread.Sleep(10)
            ' Sleep plus DoEvents keeps the form responsive while this call blocks on the UI
            ' thread.
            Application.DoEvents()
            ' The limit is 25 times the timeout in seconds, for example a myTimeout of 1000 ms
            ' gives (1000 / 1000) * 25 = 25 seconds. DateDiff counts whole seconds, so the wait
            ' runs slightly past that.
            If Math.Abs(DateDiff(DateInterval.Second, StartTime, Now)) > (myTimeout / 1000) * 25 Then
                DebugString("UCModbusNet.ReadSync Exit timeout*25", DebugLevelType.Detailed)
                Exit While
            End If
        End While

        AnswerData = ClSync.AnswerData
        ReadSync = CType(ClSync.Result, Short)

        DebugString(Now() & " ReadSync exited " & vbCrLf, DebugLevelType.Functional)

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet ReadSync - m_NetID " & CStr(m_NetID))

    End Function
    ''' <summary>
    ''' Writes to the debugger output only when the control's m_DebugLevel is at or above Level, and
    ''' prefixes each message with a timestamp, instance number, connection ID and network ID.
    ''' </summary>
    Public Sub DebugString(ByVal msg As String, Optional ByVal Level As DebugLevelType = DebugLevelType.Detailed)
        If m_DebugLevel >= Level Then
            modGeneral.OutputDebugString(Format(Now, "yyyy-MM-dd hh-mm-ss") & ":  Amadeus.Net:  InstanceNo: " & UCInstanceNo & " ConnectionID " & IdConnect & " NetID" & CStr(m_NetID) & ":  " & msg)
        End If

    End Sub

    ''' <summary>
    ''' Adds a cyclic query, with the control's retry count and error interval, to the loop list cl,
    ''' then pauses listening so the new entry can be polled. Nothing happens when cl has not been
    ''' created.
    ''' </summary>
    Public Sub AddLoop(ByVal Key As String, _
                               ByVal CtlAddr As Byte, _
                               ByVal ModBusFunction As Byte, _
                               ByVal TPLCmd As Short, _
                               ByVal Length As Short, _
                               ByRef paramData() As Short, Optional ByVal ReadMemoryOnly As Boolean = False, Optional ByVal InComError As Boolean = False, Optional ByVal strTaskId As String = "")
        On Error GoTo error_handler
        If cl Is Nothing Then Exit Sub
        DebugString("Key " & Key & " CtrAdd " & CtlAddr & vbCrLf, DebugLevelType.Functional)

        If isDBCom4 = True Then
            RaiseDebugInfoEvent(Now & " Addloop " & Key, m_NetID)
        End If

        cl.Add(Key, CtlAddr, ModBusFunction, TPLCmd, Length, m_maxRetry, m_minSecondError, paramData, ReadMemoryOnly, InComError, "")


        ' A new entry cancels the state left by RemoveALLLoop.
        m_bRemoveAllLoopCalled = False
        ' WasListen is set only if listening was requested or active, so RemoveLoop and
        ' RemoveALLLoop restart listening only when it had been running.
        If ShouldListen Or isListening Then
            WasListen = True
        End If
        StopListen()
        ConditionalToSend(False)

        Exit Sub
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet AddLoop - m_NetID " & CStr(m_NetID))

    End Sub

    ''' <summary>
    ''' Flags the loop entry for key as errored in its ClassLoopData. A key unknown to cl goes to
    ''' the error handler.
    ''' </summary>
    Public Sub MarkCtlInError(ByVal key As String)
        Dim loopData As ClassLoopData
        On Error GoTo error_handler

        loopData = cl.loopData(key)
        loopData.ErrorRaised()

        Exit Sub
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet MarkCtlInError" & key)

    End Sub
    ''' <summary>
    ''' Returns a new GUID string, or an empty string after raising AnError if creation fails.
    ''' </summary>
    Public Function GenerateGUID() As String
        Dim result As String = ""

        Try
            result = System.Guid.NewGuid().ToString()

        Catch ex As Exception
            RaiseEvent AnError(New ErrorTrt(0, ex.Message, "GenerateGUID"))
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Marks every entry whose Key matches for deletion instead of removing it here, so the list is
    ''' not shrunk while it is walked by index. Duplicate keys are all marked and an unknown key
    ''' changes nothing.
    ''' </summary>
    Public Sub RemoveLoop(ByVal Key As String)
        Dim I As Integer
        On Error GoTo error_handler
        If cl Is Nothing Then Exit Sub
        For I = 1 To cl.Count
            If cl.Item(I).Key = Key Then
                cl.Item(I).ToDelete = True
            End If
        Next I

        ' Resumes the listening that AddLoop or StopListen paused, and clears WasListen so it is
        ' resumed only once.
        If WasListen = True Then
            StartListen()
            WasListen = False
        End If

        Exit Sub
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet RemoveLoop - m_NetID " & CStr(m_NetID))
    End Sub

    ''' <summary>
    ''' Marks every loop entry for deletion, clears ShouldPause and sets m_bRemoveAllLoopCalled,
    ''' then resumes listening if it had been paused.
    ''' </summary>
    Public Sub RemoveALLLoop()

        On Error GoTo error_handler
        DebugString("Enterd RemoveALLLooop" & vbCrLf, DebugLevelType.Functional)
        Dim I As Integer

        If cl IsNot Nothing Then

            ShouldPause = False
            For I = 1 To cl.Count
                cl.Item(I).ToDelete = True

                'if you are trying to remove but you get an error
                If cl.Item(I).ToRetry = True And cl.loopData(cl.Item(I).Key).isErrorRaised() = True Then
                    'reset it first
                    cl.loopData(cl.Item(I).Key).NoError()

                    ' NoError, NewError and ErrorRaised run in that order so an entry that was
                    ' retrying in error is put back into a raised error state from a fresh start.
                    cl.loopData(cl.Item(I).Key).NewError()

                    cl.loopData(cl.Item(I).Key).ErrorRaised()

                End If
            Next I

            m_bRemoveAllLoopCalled = True
            If WasListen = True Then
                StartListen()
                WasListen = False
            End If
        End If
        DebugString("Exited RemoveALLLooop" & vbCrLf, DebugLevelType.Functional)
        Exit Sub
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet RemoveALLLoop - m_NetID " & CStr(m_NetID))
    End Sub

    ''' <summary>
    ''' Returns -1 unless a path sets it. On TCP only the baud rate is applied, through the remote
    ''' configuration program, and the result is 0. On serial the new rate is kept in myBaudRate and
    ''' the library's result is returned.
    ''' </summary>
    Public Function SetSerialCfg(ByVal BdRate As Integer, ByVal bParity As Integer, ByVal bDataBits As Integer, ByVal bStopBits As Integer, ByVal Definitif As Boolean) As Integer
        On Error GoTo error_handler
        SetSerialCfg = -1
        If isTCP Then
            SetTibboBaudRate(BdRate, Definitif)
            SetSerialCfg = 0
        Else
            Dim myserialconfig As New ModuleModBus.SerialConfig
            myBaudRate = BdRate
            myserialconfig.dwBaudRate = BdRate
            myserialconfig.bParity = bParity
            myserialconfig.bDataBits = bDataBits
            myserialconfig.bStopBits = bStopBits
            SetSerialCfg = ModuleModBus.SetSerialCfg(IdConnect, myserialconfig)

        End If

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet SetSerialCfg - m_NetID " & CStr(m_NetID))
    End Function

    ''' <summary>
    ''' Maps a standard baud rate to a small code and runs an external configuration program in
    ''' myLocalPath against pIP_Addr, waiting for it to exit.
    ''' </summary>
    Private Sub SetTibboBaudRate(ByVal BdRate As Long, ByVal Definitif As Boolean)
        On Error GoTo error_handler

        Dim TibboBaudRate As Integer
        DebugString("Entered: SetTibboBaudRate, BdRate" & BdRate & vbCrLf, DebugLevelType.Functional)
        ' For example, 19200 selects 4. A rate not listed leaves the code at 0.
        Select Case BdRate
            Case 4800
                TibboBaudRate = 2
            Case 9600
                TibboBaudRate = 3
            Case 19200
                TibboBaudRate = 4
            Case 38400
                TibboBaudRate = 5
            Case 57600
                TibboBaudRate = 6
            Case 115200
                TibboBaudRate = 7
        End Select

        Dim parsedAddr As System.Net.IPAddress = Nothing
        ' pIP_Addr is the address stored by ConnectTCP. If it does not parse, the program is not
        ' launched.
        If Not System.Net.IPAddress.TryParse(pIP_Addr, parsedAddr) Then
            DebugString("SetTibboBaudRate invalid IP address" & vbCrLf, DebugLevelType.Functional)
            Exit Sub
        End If

        Dim mypid As Long
        Dim start As Object
        ' Definitif chooses the command prefix passed to the program, "_BR" or "PBR", and only the
        ' first prefix is surrounded by one-unit pauses and has its duration logged.
        If Definitif Then
            start = Now()


            Pause(1)
            mypid = Shell(myLocalPath & "udp_conf.exe /ip:" & pIP_Addr & " /cd:_BR" & TibboBaudRate & " /ex", AppWinStyle.MinimizedFocus)
            AsyncShell.WaitOnProgram(mypid, False)
            Pause(1)

            DebugString("SetTibboBaudRate " & CStr(DateDiff(DateInterval.Second, start, Now())))
        Else
            mypid = Shell(myLocalPath & "udp_conf.exe /ip:" & pIP_Addr & " /cd:PBR" & TibboBaudRate & " /ex", AppWinStyle.MinimizedFocus)
            AsyncShell.WaitOnProgram(mypid, False)
        End If
        Exit Sub
error_handler:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet SetTibboBaudRate - m_NetID " & CStr(m_NetID))
    End Sub
    ''' <summary>
    ''' Builds the password structure, keeps Activated and lPassword so Connect and myConnectTCP can
    ''' rebuild the same structure for later connections, and sends it to the library for the
    ''' current IdConnect. The result is -1 if an error occurs before the library call.
    ''' </summary>
    Public Function SetPasswordInDLL(ByVal Activated As Byte, ByVal lPassword As Integer) As Integer
        Dim PwdParamStruc As ModuleModBus.PasswordParams
        SetPasswordInDLL = -1
        On Error GoTo error_handler

        PwdParamStruc = PreparePasswordStruct(Activated, lPassword)

        m_Activated = Activated
        m_lPassword = lPassword


        DebugString("SetPasswordInDLL Activated:" & CStr(Activated) & vbCrLf, DebugLevelType.Functional)
        SetPasswordInDLL = ModuleModBus.setPassword(IdConnect, PwdParamStruc)

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet SetPasswordInDLL - m_NetID " & CStr(m_NetID))

    End Function

    ''' <summary>
    ''' Fills the Activated flag and the four password bytes used by SetPasswordInDLL, Connect and
    ''' myConnectTCP.
    ''' </summary>
    Private Function PreparePasswordStruct(ByVal Activated As Byte, ByVal lPassword As Integer) As ModuleModBus.PasswordParams
        On Error GoTo error_handler
        Dim tempStr As String
        PreparePasswordStruct.Activated = Activated
        ' Splits the password into four bytes from its hex text, lowest pair into Byte4. For
        ' example, &H12345678 gives "78" to Byte4, "56" to Byte3, "34" to Byte2 and "12" to Byte1.
        ' The hex text is padded to eight digits, so all four pairs are present.
        tempStr = COM.Zero(Hex(lPassword), 8)
        PreparePasswordStruct.Byte4 = Hex2Dec(Strings.Right(tempStr, 2))
        If Len(tempStr) > 2 Then
            tempStr = Strings.Left(tempStr, Len(tempStr) - 2)
        End If
        PreparePasswordStruct.Byte3 = Hex2Dec(Strings.Right(tempStr, 2))
        If Len(tempStr) > 2 Then
            tempStr = Strings.Left(tempStr, Len(tempStr) - 2)
        End If
        PreparePasswordStruct.Byte2 = Hex2Dec(Strings.Right(tempStr, 2))
        If Len(tempStr) > 2 Then
            tempStr = Strings.Left(tempStr, Len(tempStr) - 2)
        End If
        ' After three two-digit pairs are stripped, only the top pair is left, so Byte1 receives
        ' it whole.
        PreparePasswordStruct.Byte1 = Hex2Dec(tempStr)

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet PreparePasswordStruct - m_NetID " & CStr(m_NetID))


    End Function
    ''' <summary>
    ''' Only records the request. The DLL is switched to event mode later by the send logic, so
    ''' listening has not started when this returns.
    ''' </summary>
    Public Function StartListen(Optional ByVal strTaskId As String = "") As Integer

        On Error GoTo error_handler

        DebugString("*** StartListen::ShouldListen=True ***" & vbCrLf, DebugLevelType.Functional)
        ' This sets the flag and wakes ToSend, whose StartListenDLL starts event mode in the DLL.
        ShouldListen = True
        ConditionalToSend()


        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet StartListen - m_NetID " & CStr(m_NetID))
    End Function

    ''' <summary>
    ''' Clears the listen request and stops event mode in the DLL only if the last query was a
    ''' listen, which StartListenDLL is the one to set.
    ''' </summary>
    Public Function StopListen() As Integer

        On Error GoTo error_handler
        DebugString("StopListen::Entered" & vbCrLf, DebugLevelType.Functional)

        ' WasListen records that listening was on, so RemoveLoop or RemoveALLLoop can resume it
        ' later.
        If ShouldListen Or isListening Then
            WasListen = True
        End If


        ShouldListen = False

        DebugString("StopListen::ShouldListen=False " & vbCrLf, DebugLevelType.Functional)
        If lastQueryType = QueryTypes.QueryListen Then

            StopListenDLL()


        End If

        If isDBCom4 = True Then
            RaiseDebugInfoEvent(Now & " Stop Listen", m_NetID)
        End If
        DebugString("StopListen::Exited" & vbCrLf, DebugLevelType.Functional)
        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet StopListen  - m_NetID " & CStr(m_NetID))
    End Function


    ''' <summary>
    ''' Switches the open connection to event mode and enables Timerlisten. With no connection
    ''' (IdConnect 0) it returns -1, clears lastQueryType and calls SetTimeout(1000, "") instead.
    ''' </summary>
    Private Function StartListenDLL() As Long

        On Error GoTo error_handler
        If IdConnect = 0 Then
            StartListenDLL = -1
            lastQueryType = QueryTypes.QueryNone
            SetTimeout(1000, "")
            DebugString("StartListenDLL:: NotConnected" & vbCrLf, DebugLevelType.Detailed)
            Exit Function
        End If


        If isDBCom4 = True Then
            RaiseDebugInfoEvent(Now & " Start Listen", m_NetID)
        End If
        ' lastQueryType is set before the DLL call so a later StopListen knows that event mode has
        ' to be stopped.
        lastQueryType = QueryTypes.QueryListen

        StartListenDLL = ModuleModBus.StartEventMode(IdConnect)

        ' isListening is set whatever StartEventMode returns, and WasListen is cleared because
        ' listening is active again.
        isListening = True
        WasListen = False


        DebugString("TimerListen.Enabled" & vbCrLf, DebugLevelType.Detailed)


        Timerlisten.Enabled = True

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet StartListen  - m_NetID " & CStr(m_NetID))

    End Function

    ''' <summary>
    ''' Returns -1 and leaves isListening and lastQueryType unchanged when there is no connection.
    ''' Otherwise it stops event mode and clears both.
    ''' </summary>
    Private Function StopListenDLL() As Integer

        On Error GoTo error_handler

        DebugString("StopListenDLL" & vbCrLf, DebugLevelType.Functional)
        If IdConnect = 0 Then
            StopListenDLL = -1
            Exit Function
        End If
        StopListenDLL = ModuleModBus.StopEventMode(IdConnect)
        isListening = False
        lastQueryType = QueryTypes.QueryNone

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet StopListen - m_NetID " & CStr(m_NetID))

    End Function
    ''' <summary>
    ''' Stores the serial settings in fields and starts an asynchronous connect, returning True at
    ''' once. The outcome is left to Startconnecting and the timer enabled by EnableTimer1.
    ''' </summary>
    Public Function Connect(ByVal Port As Integer, _
                            ByVal BaudRate As Integer, _
                            ByVal Parity As Byte, _
                            ByVal Databits As Byte, _
                            ByVal StopBits As Byte, _
                            ByVal Timeout As Short, _
                            ByVal Protocol As Short) As Boolean


        On Error GoTo error_handler
        Dim mySerialConfig As ModuleModBus.SerialConfig
        Dim myPasswordStruct As ModuleModBus.PasswordParams
        TryingToConnect = True

        DebugString("Connect:: Entered. COM Port: " & CStr(Port) & vbCrLf, DebugLevelType.Functional)
        FirstErrorDate = Nothing
        myTimeout = Timeout
        myport = Port
        myBaudRate = BaudRate
        myParity = Parity
        myDatabits = Databits
        myStopBits = StopBits
        myProtocol = Protocol
        ' Clearing isTCP makes SetSerialCfg use the serial path.
        isTCP = False
        isMODEM = False
        m_TriedToConnect = False

        myPasswordStruct = PreparePasswordStruct(m_Activated, m_lPassword)
        lastQueryType = QueryTypes.QueryNone
        mySerialConfig.dwBaudRate = BaudRate
        mySerialConfig.bParity = Parity
        mySerialConfig.bDataBits = Databits
        mySerialConfig.bStopBits = StopBits

        currentIndex = 1

        Connect = True
        ' LastErrorDate is moved back by options.WaitFirstPing seconds, for example 10 gives a
        ' time 10 seconds ago, so the first attempt is not held back by that wait.
        LastErrorDate = DateAdd("s", -options.WaitFirstPing, Now)
        FirstErrorDate = Nothing
        SetTimeout(-1, "Connect")
        Startconnecting("Connect")

        DebugString("Timer1 Enabled " & vbCrLf, DebugLevelType.Detailed)
        EnableTimer1(True)
        DebugString("Connect:: Left" & vbCrLf, DebugLevelType.Functional)
        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet Connect - m_NetID " & CStr(m_NetID))
    End Function

    ''' <summary>
    ''' Marks responses as real rather than simulated, logs the calling thread's ID and calls
    ''' SetNotificationMutex.
    ''' </summary>
    Public Sub Response()

        Simulated = False
        Dim intId As Integer
        intId = Threading.Thread.CurrentThread.ManagedThreadId
        DebugString("Response ThreadID is " & intId & vbCrLf)
        SetNotificationMutex()

    End Sub

    ''' <summary>
    ''' Stores the TCP target in the pIP fields, which SetTibboBaudRate also reads, and starts an
    ''' asynchronous connect, returning True at once. Unlike Connect, the timer is enabled before
    ''' Startconnecting is called.
    ''' </summary>
    Public Function ConnectTCP(ByVal IP_Addr As String, _
                           ByVal IP_Port As Integer, _
                            ByVal Timeout As Integer, _
                                ByVal Protocol As Integer) As Boolean
        On Error GoTo error_handler
        DebugString("ConnectTCP:: Entered: IPADDRESS" & IP_Addr & vbCrLf, DebugLevelType.Functional)
        FirstErrorDate = Nothing
        myTimeout = Timeout
        TryingToConnect = True
        isMODEM = False
        isTCP = True
        m_TriedToConnect = False

        pIP_Addr = IP_Addr
        pIP_Port = IP_Port
        pTimeout = Timeout
        pProtocol = Protocol

        lastQueryType = QueryTypes.QueryNone

        currentIndex = 1

        ConnectTCP = True

        SetTimeout(-1, "ConnectTCP")
        LastErrorDate = DateAdd("s", -options.WaitFirstPing, Now)
        FirstErrorDate = Nothing

        EnableTimer1(True)
        Startconnecting("ConnectTCP")

        DebugString("TCPConnect:: Left" & vbCrLf, DebugLevelType.Functional)
        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet ConnectTCP - m_NetID " & CStr(m_NetID))
    End Function

    ''' <summary>
    ''' Closes any current connection, optionally pings the host, then opens a new TCP connection
    ''' with the stored password settings. It returns the new connection ID, or -1 if another
    ''' reconnect is in progress, the ping fails or the open fails.
    ''' </summary>
    Private Function myConnectTCP(ByVal IP_Addr As String, _
                               ByVal IP_Port As Long, _
                                ByVal Timeout As Integer, _
                                    ByVal Protocol As Integer) As Long
        On Error GoTo error_handler


        DebugString(" myConnectTCP:Entered " & vbCrLf, DebugLevelType.Functional)
        ' DuringReconnection keeps reconnect attempts from overlapping. Every path past this guard
        ' clears it again, including the error handler.
        If DuringReconnection = True Then

            DebugString(" myConnectTCP:DuringReconnection=true " & vbCrLf, DebugLevelType.Detailed)

            myConnectTCP = -1
            Exit Function
        End If
        DuringReconnection = True


        Dim ErrDescription As String
        If isDBCom4 = True Then
            RaiseDebugInfoEvent(Now & " Close Connection " & IP_Addr, m_NetID)
        End If
        myConnectTCP = ModuleModBus.CloseConnection(IdConnect)
        ' IdConnect is zeroed first, so StartListenDLL and StopListenDLL treat the link as closed
        ' while this attempt runs.
        IdConnect = 0
        Dim myPasswordStruct As ModuleModBus.PasswordParams
        Dim idConn As Long
        Dim pingok As Boolean
        Dim Reply As PingReply

        ' The ping runs unless m_woPing is set. A failed reply ends the attempt with -1 before any
        ' connect call, and an exception from Ping.Send, such as for an unresolvable host, goes to
        ' the error handler.
        If m_woPing = False Then

            If pingClient Is Nothing Then pingClient = New Ping

            DebugString(" myConnectTCP:Pinging  " & IP_Addr & " timeout: " & CStr(options.PingTimeout) & vbCrLf, DebugLevelType.Functional)

            Reply = pingClient.Send(IP_Addr, options.PingTimeout)
            If Reply.Status = IPStatus.Success Then
                pingok = True
            Else
                pingok = False
            End If
            If pingok = False Then
                myConnectTCP = -1
                DebugString(" myConnectTCP::=> Ping is not ok yet " & IP_Addr & vbCrLf, DebugLevelType.Functional)
                DuringReconnection = False
                Exit Function
            End If

        End If

        If isDBCom4 = True Then
            RaiseEvent UCDebugInfo(Now & " Pinging succeeded for:" & IP_Addr, NetID)
        End If

        myPasswordStruct = PreparePasswordStruct(m_Activated, m_lPassword)
        ctlStartTime = timeGetTime()

        DebugString("Try to reconnect to TCP Port:" & IP_Addr & vbCrLf, DebugLevelType.Functional)

        idConn = ModuleModBus.new2ConnectDDS2(ModuleModBus.inet_addr(IP_Addr), _
                                       IP_Port, _
                                       Timeout, _
                                       0, _
                                       Protocol, _
                                       myPasswordStruct)
        If isDBCom4 = True Then
            RaiseDebugInfoEvent(" Open Connection " & IP_Addr & " result " & idConn & " Network ", m_NetID)
        End If

        ' Only a successful open replaces IdConnect and registers the callback stored by
        ' SetCallBackFunction. On failure IdConnect stays 0.
        If idConn <> -1 Then
            DebugString("Connected successfully. Connection ID " & idConn & "  TCP:" & IP_Addr & vbCrLf, DebugLevelType.Functional)

            IdConnect = idConn
            ModuleModBus.SetCallback(IdConnect, mycallbackfunc)
        Else
            DebugString("Failed to connect to TCP Port:" & IP_Addr & vbCrLf, DebugLevelType.Functional)
        End If
        myConnectTCP = idConn
        DuringReconnection = False

        Exit Function
        '*****************************************************************************
error_handler:
        '*****************************************************************************
        DuringReconnection = False
        ' The error text is captured once so the log line and the raised event report the same
        ' description.
        ErrDescription = Err.Description

        DebugString(" myConnectTCP::Error:" & ErrDescription & " " & IP_Addr & vbCrLf, DebugLevelType.Functional)
        RaiseErrorEventByThread(Err.Number, ErrDescription, "UCModbusNet myConnectTCP - m_NetID " & CStr(m_NetID))

    End Function

End Class
