' Runs a background delivery loop that drains a shared queue of pending notices and raises the
' matching control events. It also decodes controller data packets into TPL values or IO status,
' and forces re-verification of errored loops for one controller address.
' SerialConnection_TPLChanged_uc turns each packet either into queue entries through
' AddEventToCollection or into one TPLChangedAnalyse_uc call per decoded block. SendEvents later
' takes those entries from ColEventsToRaise and raises them. It runs until CloseThreads is set,
' sleeps m_def_Delay between passes, and sets bSendEventEnded when it leaves.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Threading
Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Runs as a long-lived loop on its own thread and logs that thread's ID. bSendEventEnded stays
    ''' False while it runs and becomes True only after CloseThreads ends the loop.
    ''' </summary>
    Private Sub SendEvents()

        Dim NumEvents As Int32
        bSendEventEnded = False
        Dim EventToRaise As ClassEventToRaise
        Dim ThreadID As Long
        ThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId
        DebugString("SendEvents::Entered SendEvents , thread name " & GetThreadName() & _
            " ThreadID" & ThreadID & vbCrLf, DebugLevelType.Functional)

        Do Until CloseThreads

            Try

                ' The count is read without the lock only to decide whether this pass has work;
                ' each removal below is done under the lock.
                NumEvents = ColEventsToRaise.Count
                If NumEvents > 0 Then
                    DebugString("SendEvents::EventsToRaise > 0 , thread name " & GetThreadName() & _
                        " Events in collection: " & NumEvents & vbCrLf, DebugLevelType.Functional)

                    ' The inner loop drains every entry, including ones added while draining,
                    ' before sleeping, so a burst of notices is raised back to back.
                    Do Until ColEventsToRaise.Count = 0

                        'look for the next  message in the queue
                        ' The collection object is the lock, so every writer to the queue must
                        ' lock the same object. Item(1) is the oldest entry because Collection is
                        ' 1-based, so notices come out in queue order.
                        System.Threading.Monitor.Enter(ColEventsToRaise)
                        EventToRaise = ColEventsToRaise.Item(1)
                        ColEventsToRaise.Remove(1)
                        System.Threading.Monitor.Exit(ColEventsToRaise)
                        ' NumEvents is the count taken when the drain began, not the queue's
                        ' current size.
                        DebugString("SendEvents:Event EventsToRaise:" & NumEvents & "type received: " & EventToRaise.EventType & vbCrLf, DebugLevelType.Functional)

                        ' RaiseEvent runs the subscribers' handlers on this thread, so a slow
                        ' handler delays every notice queued after it.
                        Select Case EventToRaise.EventType

                            Case ClassEventToRaise.RaiseTypes.TPLWriteDone
                                RaiseEvent TPLWriteDone(EventToRaise.Result, EventToRaise.MsgID)
                            Case ClassEventToRaise.RaiseTypes.TPLLoopOK
                                RaiseEvent TPLLoopOK(EventToRaise.RaiseKey)
                            Case ClassEventToRaise.RaiseTypes.TPLChanged
                                If isDBCom4 Then
                                    If Not Strings.Left(EventToRaise.RaiseKey, 2) = "IO" Then
                                        ' The text shows the queue size before and after this
                                        ' entry was taken, e.g. "3->2" when two remain. Keys
                                        ' starting with "IO" get a plain label instead.
                                        RaiseEvent UCDebugInfo(Now & " UC.RE " & ColEventsToRaise.Count + 1 & "->" & ColEventsToRaise.Count & ": " & EventToRaise.RaiseKey, m_NetID)
                                    Else
                                        RaiseEvent UCDebugInfo(Now & " UC.RE " & "TPLChanged : " & EventToRaise.RaiseKey, m_NetID)
                                    End If
                                End If
                                RaiseEvent TPLChanged(EventToRaise.RaiseKey, EventToRaise.Data)
                            Case ClassEventToRaise.RaiseTypes.TPLErrorLoop
                                RaiseEvent TPLErrorLoop(EventToRaise.Result, EventToRaise.RaiseKey)
                            Case ClassEventToRaise.RaiseTypes.AlarmOnBus2
                                RaiseEvent AlarmOnBus2(EventToRaise.CtrAddress, EventToRaise.Data, EventToRaise.MsgLength)
                            Case ClassEventToRaise.RaiseTypes.NeedPolling
                                RaiseEvent NeedPolling(EventToRaise.CtrAddress, EventToRaise.Data, EventToRaise.MsgLength)
                            Case ClassEventToRaise.RaiseTypes.GotEvent
                                RaiseEvent GotEvent(EventToRaise.CtrAddress, EventToRaise.Data, EventToRaise.MsgLength)
                            Case ClassEventToRaise.RaiseTypes.errortrt
                                ' Result goes out as text, like the "0" the catch block sends.
                                RaiseEvent errortrt(CStr(EventToRaise.Result), EventToRaise.MsgID, EventToRaise.Location)
                            Case ClassEventToRaise.RaiseTypes.DC
                                RaiseEvent dc(EventToRaise.RaiseKey)
                            Case ClassEventToRaise.RaiseTypes.DebugSent
                                RaiseEvent DebugSent(EventToRaise.RaiseKey)
                            Case ClassEventToRaise.RaiseTypes.UCDebugInfo
                                RaiseEvent UCDebugInfo(EventToRaise.RaiseKey, EventToRaise.CtrAddress)
                            Case ClassEventToRaise.RaiseTypes.TPLLoopPosition
                                RaiseEvent TPLLoopPosition(EventToRaise.RaiseKey, EventToRaise.Result)
                            Case ClassEventToRaise.RaiseTypes.NetworkReflexFromUC
                                RaiseEvent NetworkReflexFromUC(EventToRaise.CtrAddress, EventToRaise.Result)
                            Case ClassEventToRaise.RaiseTypes.IOChangedFromUC
                                RaiseEvent IOChangedFromUC(EventToRaise.RaiseKey, EventToRaise.Answer)
                            Case ClassEventToRaise.RaiseTypes.IOChangedModbusFromUC
                                RaiseEvent IOChangedModbusFromUC(EventToRaise.RaiseKey, EventToRaise.Data)
                            Case ClassEventToRaise.RaiseTypes.DDSErrorFromUC
                                RaiseEvent DDSErrorFromUC(EventToRaise.ErrorNumber, EventToRaise.ErrorDesc, EventToRaise.Location)

                        End Select
                    Loop
                    DebugString("SendEvents::Exiting, TryingToTerminate:" & TryingToTerminate & vbCrLf, DebugLevelType.Detailed)
                End If
            Catch ex As Exception
                Dim sStack As String = ""
                Dim sText As String = ""

                DebugString("SendEvents:Error: " & ex.ToString & vbCrLf, DebugLevelType.Functional)

                ' StackTrace and Message are checked against Nothing so the report is still built
                ' when either is missing.
                If Not ex.StackTrace Is Nothing Then
                    sStack = ex.StackTrace
                End If

                If Not ex.Message Is Nothing Then
                    sText = ex.Message
                End If
                If isDBCom4 Then RaiseEvent UCDebugInfo(Now & " UC.Timer1_Elapsed Error " & sText, m_NetID)
                RaiseEvent errortrt("0", sText, "UCModbusNet SendEvents - m_NetID " & m_NetID & " at:" & sStack)

            End Try

            ' The sleep follows every pass, busy or empty, so m_def_Delay sets the polling rate.
            ' CloseThreads is only seen again at the top of the next pass.
            Thread.Sleep(m_def_Delay)

        Loop
        bSendEventEnded = True
        DebugString("SendEvents:Exiting" & vbCrLf, DebugLevelType.Functional)

    End Sub


    ''' <summary>
    ''' Walks cl from 1 to Count and calls ForceVerification on loop data that has an error raised
    ''' and belongs to controller CtlAddr. Keys beginning with "IO" are skipped, so IO entries are
    ''' never forced.
    ''' </summary>
    Private Sub CheckForComError(ByVal CtlAddr As Byte)
        Dim i As Integer
        For i = 1 To cl.Count

            If Not Strings.Left(cl(i).key, 2) = "IO" Then
                If cl.loopData(cl(i).key).isErrorRaised = True Then
                    If cl(i).CtlAddr = CtlAddr Then
                        cl.loopData(cl(i).key).ForceVerification()
                    End If
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Decodes one packet for key. IO keys become two IO notices; other packets are walked as a
    ''' series of blocks, each passed to TPLChangedAnalyse_uc as up to nine values. Any runtime
    ''' error jumps to TPLChanged_Error.
    ''' </summary>
    Private Sub SerialConnection_TPLChanged_uc(ByRef key As String, ByRef data() As Short)
        Dim formatTPL As PollingMessage
        Dim i As Object
        Dim Base2 As Object
        Dim ValLen As Short
        Dim TplNewValues() As Short
        Dim IOstatus As String
        Dim xmlFile As System.Xml.XmlDocument
        Dim sDataHex As Object

        On Error GoTo TPLChanged_Error

        ' Reading data(0) to data(10) needs at least 11 elements; a shorter array sends the packet
        ' straight to the error handler.
        Debug.Print(">>read UC:" & COM.Zero(Hex(data(0)), 2) & ": " & COM.Zero(Hex(data(1)), 2) & ": " & COM.Zero(Hex(data(2)), 2) & ": " & COM.Zero(Hex(data(3)), 2) & ": " & COM.Zero(Hex(data(4)), 2) & ": " & COM.Zero(Hex(data(5)), 2) & ": " & COM.Zero(Hex(data(6)), 2) & ": " & COM.Zero(Hex(data(7)), 2) & ": " & COM.Zero(Hex(data(8)), 2) & ": " & COM.Zero(Hex(data(9)), 2) & ": " & COM.Zero(Hex(data(10)), 2))

        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " UC.TPLChanged " & key, NetID)
        End If

        ' Example: key "IO12" gives "12" through Mid(key, 3, Len(key) - 2). The first entry
        ' carries Analyse0B's status as Answer and the second the raw array as Data, which is what
        ' SendEvents raises for these two types.
        If Strings.Left(key, 2) = "IO" Then
            IOstatus = Analyse0B(data)
            AddEventToCollection(ClassEventToRaise.RaiseTypes.IOChangedFromUC, 0, Mid(key, 3, Len(key) - 2), 0, "", "", _
                 "", IOstatus, Nothing)
            AddEventToCollection(ClassEventToRaise.RaiseTypes.IOChangedModbusFromUC, 0, Mid(key, 3, Len(key) - 2), 0, "", "", _
                "", "", data)
            Exit Sub
        End If

        ' ReDim gives indices 0 to 8, all zero. The array is reused across blocks, so a type-2
        ' block, which sets only 0 to 3, passes on whatever 4 to 8 held from an earlier block of
        ' the same packet.
        ReDim TplNewValues(8)
        formatTPL = New PollingMessage

        ' Message Analyse
        ' Lettura Lunghezza

        For i = LBound(data) To UBound(data)
            ' A zero element ends the packet: blocks before it have already been analysed, and
            ' writeEventToFile is called with the end flag before leaving.
            If data(i) = &H0 Then
                writeEventToFile(Nothing, xmlFile, True)
                Exit Sub
            End If
            ' The first element must be &H60 or &H70; any other header drops the whole packet
            ' without analysis.
            If i = 0 Then
                If data(i) = &H60 Then      '60
                ElseIf data(i) = &H70 Then  '70
                Else
                    Exit Sub
                End If
            Else
                ' The top two bits of a block's first element pick its layout, e.g. &H15 \ &H40 =
                ' 0, &H9A \ &H40 = 2, &HC3 \ &H40 = 3. Values &H40 to &H7F match no case, and the
                ' loop simply steps one element on.
                Base2 = data(i) \ &H40
                Select Case Base2
                    Case 0
                        ' Example: a header of &H15 gives &H15 \ &H10 = 1, so ValLen is 10; other
                        ' type-0 headers such as &H05 or &H2A give 9.
                        If (data(i) \ &H10 = 1) Then
                            ValLen = 10
                        Else
                            ValLen = 9
                        End If

                        ' Base2 is reused as the loop counter after serving as the selector. The
                        ' If operator evaluates only the chosen branch, so elements past the block
                        ' are never indexed.
                        For Base2 = 0 To 7
                            ' Each value joins two elements as high*256+low, e.g. &H01 and &H2C
                            ' give 300. Elements past the block's ValLen count as 0.
                            TplNewValues(Base2) = UnSign(If(2 * Base2 < ValLen, data(i + (2 * Base2)), 0) * &H100 + If(2 * Base2 + 1 < ValLen, data(i + (2 * Base2) + 1), 0))
                        Next Base2
                        ' The For's own step adds one more, so the next block starts right after
                        ' this one. A 10-element block at i = 1 sets i to 10, and the loop
                        ' continues at 11.
                        i = i + ValLen - 1
                        Debug.Print(">>>>read *DC* TPLChangedAnalyse:" & i & Now & TplNewValues(0) & TplNewValues(1) & TplNewValues(2) & TplNewValues(3) & TplNewValues(4) & TplNewValues(5) & TplNewValues(6) & TplNewValues(7))
                        TPLChangedAnalyse_uc(key, TplNewValues, formatTPL, xmlFile)
                    Case 2
                        ' A type-2 block has a fixed 8 elements read with no length check; if data
                        ' ends early, the index error goes to the handler.
                        For Base2 = 0 To 3
                            TplNewValues(Base2) = UnSign(data(i + (2 * Base2)) * &H100 + data(i + (2 * Base2) + 1))
                        Next Base2
                        i = i + 7
                        TPLChangedAnalyse_uc(key, TplNewValues, formatTPL, xmlFile)
                    Case 3                          ' Letture letture_TPL_modbus
                        ' data(i + 5) is added to a base length of 6. For example, 4 gives ValLen
                        ' 10, so pairs 0 to 4 come from data and pairs 5 to 8 are 0.
                        ValLen = 6 + UnSign(data(i + 5))
                        For Base2 = 0 To 8
                            TplNewValues(Base2) = UnSign(If(2 * Base2 < ValLen, data(i + (2 * Base2)), 0) * &H100 + If(2 * Base2 + 1 < ValLen, data(i + (2 * Base2) + 1), 0))
                        Next Base2
                        i = i + ValLen - 1
                        TPLChangedAnalyse_uc(key, TplNewValues, formatTPL, xmlFile)
                End Select
            End If
        Next i

        Exit Sub

TPLChanged_Error:
        ' The error is kept first, as On Error clears it. Resume Next lets the hex dump skip
        ' missing elements, so a short array still gets reported.
        Dim ErrNumber As Integer = Err.Number, ErrDescription As String = Err.Description
        On Error Resume Next
        sDataHex = IIfNull(COM.Zero(Hex(data(0)), 4)) & " " & IIfNull(COM.Zero(Hex(data(1)), 4)) & " " & IIfNull(COM.Zero(Hex(data(2)), 4)) & " " & IIfNull(COM.Zero(Hex(data(3)), 4)) & " " & IIfNull(COM.Zero(Hex(data(4)), 4)) & " " & IIfNull(COM.Zero(Hex(data(5)), 4)) & " " & IIfNull(COM.Zero(Hex(data(6)), 4)) & " " & IIfNull(COM.Zero(Hex(data(7)), 4))
        ' SendEvents raises ErrNumber, ErrDescription and the location text, which holds the first
        ' eight elements in hex, as DDSErrorFromUC's ErrorNumber, ErrorDesc and Location.
        AddEventToCollection(ClassEventToRaise.RaiseTypes.DDSErrorFromUC, 0, "", 0, ErrNumber, ErrDescription, "DDSCOM TPLChanged   " & sDataHex, "", Nothing)
        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " UC.TPLChanged Error " & ErrDescription & sDataHex, NetID)
        End If

    End Sub
End Class
