Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.DateTime
Imports System.Threading
Imports System.Runtime.InteropServices
<ComClass(UCModbusNet.ClassId, UCModbusNet.InterfaceId, UCModbusNet.EventsId)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged
#Region "Enumeration"


#End Region ' Enumeration
#Region "Component Designer generated code"

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is only created by designer code that adds components, so it can be Nothing
        ' here. The base Dispose must still run either way.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UCModbusNet))

        Me.SuspendLayout()
        '
        'UCModbusNet
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Red
        Me.Name = "UCModbusNet"
        Me.ResumeLayout(False)

    End Sub


#End Region 'Component Designer generated code
    Private Sub timer1_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timer1.Disposed

    End Sub

#Region "Events"
    Public Event dc As dcEventHandler
    Public Event DebugSent As DebugSentEventHandler
    Public Event TPLChanged As TPLChangedEventHandler
    Public Event TPLErrorLoop As TPLErrorLoopEventHandler
    Public Event TPLLoopOK As TPLLoopOKEventHandler
    Public Event TPLWriteDone As TPLWriteDoneEventHandler
    Public Event TPLLoopPosition As TPLLoopPositionEventHandler
    Public Event NeedPolling As NeedPollingEventHandler
    Public Event GotEvent As GotEventEventHandler
    Public Event AlarmOnBus2 As AlarmOnBus2EventHandler
    Public Event errortrt As errortrtEventHandler
    Public Event UCDebugInfo As UCDebugInfoEventHandler
    Public Event IOChangedFromUC As IOChangedFromUCEventHandler
    Public Event IOChangedModbusFromUC As IOChangedModbusFromUCEventHandler
    Public Event DDSErrorFromUC As WELDAVIKErrorFromUCEventHandler

    'Raised when a Modbus Network Reflex object has been returned
    Public Event NetworkReflexFromUC As NetworkReflexFromUCEventHandler
#End Region ' Events

#Region "Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Event AnError As AnErrorEventHandler

#End Region ' Property Changed
#Region "Callback self test"
    Public mycallbackfunc As ModuleModBus.CallbackFunc
#End Region ' Callback self test
#Region "PingTimeout Parameter"
    Private m_PingTimeout As Integer
#End Region ' PingTimeout Parameter
    Dim WithEvents timer1 As System.Timers.Timer
    Private Const UseTimer1 As Boolean = False
#Region "Threads and Mutex declaration"
    ' this is to keep time to do asynchronous notifications from 
    '  another thread running "DoAsyncOp" to the main thread

    '  -> raise to the below event handlers for what happened

    'Here we encapsulate the three delegates/event Contexts to the thread pool to which 
    ' we feed the SendOrPostCallBack objects constructed from constructed
    ' from from the above Send or Post Callback delegates. 
    'The SendOrPostCallBack delegate object is defined to take one parameter of type object.
    Friend onEventsReportDelegate As SendOrPostCallback
    Friend onToSendCompletedDelegate As SendOrPostCallback


    'Asynchronous operation object
    Private ToSendasyncOp As AsyncOperation


    Private myThread As Thread

    Private myEventsThread As Thread
    Private AppThreadID As Integer
    Private ToSendThreadID As Integer

    ''' <summary>
    ''' Lock object used only to serialize TPLChanged raises in TPLGenericEvent.
    ''' </summary>
    Private TPLChangedObject As Object

#End Region ' Threads and Mutex declaration

#Region "Transmission variables"

    ''' <summary>
    ''' These GUIDs identify the COM class, interface and events interface named in ComClass.
    ''' Changing any of them breaks COM clients registered against the current values.
    ''' </summary>
    Public Const ClassId As String = "9394C3E1-C49F-4a8a-AB8C-BE3E4A0DF270"
    Public Const InterfaceId As String = "4CB244D0-98A7-49a6-BA59-86F4E806B969"
    Public Const EventsId As String = "EC96AC3A-C746-4a41-86C1-ED5289022A22"

    Private ToSendNumber As Long
    Private ToSendTimer As System.Timers.Timer
    Private lastCommand As QueryTypes
    Private lastQueryType As QueryTypes

#End Region ' Transmission variables

#Region "UCModbusNet Parameters"

    Private UCInstanceNo As Long

    Private m_bRemoveAllLoopCalled As Boolean

    Private m_woPing As Boolean

    Private m_PollingTimeOut As Integer
    Private m_NetID As Integer
    Private m_lPassword As Integer
    Private m_Activated As Byte
    Private m_minSecondError As Integer
    Public MaxPollingMsgCounter As Byte
    Private PollingMsgCounter As Byte
    ''' <summary>
    ''' Assigning this public field directly skips the ModuleModBus.setDebugLevel call made by the
    ''' DebugLevel setter, leaving the two levels out of step.
    ''' </summary>
    Public m_DebugLevel As DebugLevelType
    Private m_EventModeKeepAliveYesNo As Boolean
    Private m_EventModeKeepAlive As Integer
    Public m_maxRetry As Integer
    Private m_Protocol As Integer
    Private m_TriedToConnect As Boolean
    Public m_isPollingToFile As Boolean
    Public m_WrongEventStop As Boolean
    Private pShouldPause As Boolean
    Private pResetTibbo As Boolean
    Private DLLversion As Long
#End Region ' UCModbusNet Parameters

    Public m_localFolder As String

#Region "Events to be raised to listen:"

    Private ShouldListen As Boolean

    Private WasListen As Boolean

    Private isListening As Boolean

    Private LastRaisedEventTime As Double

#End Region ' Events to be raised to listen:

    Private LoopCounter As Long
    Private millisecondsTimeout As Long
    Private ToSendMutex As ManualResetEvent
    ''' <summary>
    ''' Both "mutexes" are ManualResetEvents. Once Set, one stays signalled and lets all waiters
    ''' through until something calls Reset.
    ''' </summary>
    Private NotificationMutex As ManualResetEvent

    ' this is to tell the TPLthread that it is OK to send events now.
    ' since application has received all events and writing to the modem
    '  will erase the buffer of data read of the events.

    ' It also tells the asyncthresd (  loop raising events of serial events )
    '  that he's ok to do it and post to the TPLthread for calling sub.
    ' it is due if ToSendTimer becomes Not Nothing.
    ' it serves at synchronizing the asynch thread raising serial events notifications
    '  ( remember here that the program does not raise event by itself anymore
    '    , just posts it to the TPL thread,  and the event are only raised
    ' when called by the application )

    Private bSendEventEnded As Boolean 'Condition variable False.

    Private ReconnectMutex As ManualResetEvent

    Private BeetweenNotification As Boolean
    Private Interrupt As Boolean

    Dim bStopConnecting As Boolean

    Dim ConnectionStatus As Boolean
    Dim CloseThreads As Boolean
    Dim Simulated As Boolean
    Dim TryingToTerminate As Boolean

    Dim ListenEventReceivedDate As DateTime

    Dim pingClient As System.Net.NetworkInformation.Ping
#Region "Properties of the custom control"

    ' to indicate wether the application wants debug
    'This variable is to debug the Server-side communication handler

    'if true, than debuglevel must be set to detailed
    ' in order to be saved by DebugString function
    Private Const m_def_wantDebug As Integer = 0
    Private m_wantDebug As Boolean

    ' sleeping time before sending the Next Modbus-Serial port character
    Private Const m_def_Delay As Integer = 50
    Private m_Delay As Integer
    Private m_RetryDelay As Integer
    Public SleepingDelay As Integer


    Dim localFolder As String

    Dim m_fileversion As String

 

#End Region 'Properties of the custom control

#Region "BaseTPLThread thread variables-Parameters"

    Private currentIndex As Long
    Private ShouldPollNow As Boolean
    Private LastPollingDate As DateTime
    Private LastPollingDateMs As Double

#End Region 'BaseTPLThread thread variables-Parameters

#Region "BaseTPLEvents thread variables-Parameters"

    Private HasHook As Boolean
    Private lpPrevWndProc As Long

#End Region ' BaseTPLEvents thread variables-Parameters
    'Synchronization and Reliability notifications mutexes on the reception events

#Region "Variables for Bug Tracking-Loop Control Logging"
    ' these used to be in order to see what's going on when compiled if a bug
    ' occurs.

    Private ctlStartTime As Long
    Private ctlEndTime As Long

    Private Const stNone As Integer = 0
    Private Const stLow As Integer = 1
    Private Const stHigh As Integer = 2
    Private ErrorState As Integer
    Private ErrorCount As Integer
    Private LastErrorDate As DateTime
    Private FirstErrorDate As DateTime
    Private ComErrorAlreadyRaised As Boolean
#End Region ' Variables for Bug Tracking-Loop Control Logging

#Region "Connection Related Variables and Parameters - Callbackfunction"

    ' to tell the thread that it is under reconnection process
    ' in order to terminate it before another Reconnect request can be taken care
    Private DuringReconnection As Boolean

    Private ShouldReconnect As Boolean
    Private TCPReconnectCount As Integer
    Private NbReconnect As Long
    Private IdConnect As Integer

    Private myport As Long
    Private myBaudRate As Long
    Private myParity As Byte
    Private myDatabits As Byte
    Private myStopBits As Byte
    Private myProtocol As Integer
    Private myTimeout As Integer
    Private myLocalPath As String

    Private Const DefaultParity As Integer = 0
    Private Const DefaultDataBits As Integer = 8
    Private Const DefaultStopBits As Integer = 2
    Private Const DefaultPingTimeout As Integer = 500
    Private Const DefaultWaitNextPing As Integer = 20
    Private Const defaultWaitFirstPing As Integer = 5

    Private isMODEM As Boolean
    Private isTCP As Boolean
    Private pIP_Addr As String
    Private pIP_Port As Long
    Private pTimeout As Integer
    Private pProtocol As Integer
#End Region ' Connection Related Variables and Parameters - Callbackfunction

    Const MaxColToRaise = 5

#Region "Window messages"
    ''' <summary>
    ''' Message 1025 is WM_USER + 1. Whatever posts it to this control's window handle gets
    ''' NotificationMutex set on the UI thread, which releases every thread waiting on it.
    ''' NotificationMutex must exist before the handle can receive this message.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case MODBUSDLL_RESPONSE_MSG
                Dim threadId As Integer = Thread.CurrentThread.ManagedThreadId
                DebugString("WndProc ThreadID is " & threadId & vbCrLf, DebugLevelType.Detailed)
                NotificationMutex.Set()
        End Select
        ' Every message, 1025 included, still reaches the base handler, so normal control
        ' behaviour is kept.
        MyBase.WndProc(m)
    End Sub
#End Region ' Window messages

    ''' <summary>
    ''' Raised synchronously on the calling thread, so PropertyChanged handlers run on whichever
    ''' thread sets the property.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#Region "Public properties"
    Public ReadOnly Property GetVersion() As String
        Get
            Return m_fileversion
        End Get
    End Property

    Public Property DebugLevel() As DebugLevelType
        Get
            Return m_DebugLevel
        End Get
        Set(ByVal value As DebugLevelType)
            m_DebugLevel = value
            ' Keeps the module's debug level equal to this control's.
            ModuleModBus.setDebugLevel(m_DebugLevel)
            modGeneral.OutputDebugString("Debug Level is set to:" & m_DebugLevel & vbCrLf)
        End Set
    End Property

    ''' <summary>
    ''' The getter narrows with CShort, so m_Protocol must stay within Short range or reading the
    ''' property throws OverflowException.
    ''' </summary>
    Public Property Protocol() As Short
        Get
            Return CShort(m_Protocol)
        End Get
        Set(ByVal value As Short)
            m_Protocol = value
        End Set
    End Property

    Public Property EventModeKeepAliveYesNo() As Boolean
        Get
            Return m_EventModeKeepAliveYesNo
        End Get
        Set(ByVal value As Boolean)
            m_EventModeKeepAliveYesNo = value
            DebugString(" EventModeKeepAlive is set to " & m_EventModeKeepAliveYesNo & vbCrLf, DebugLevelType.Functional)
        End Set
    End Property

    Public Property EventModeKeepAlive() As Integer
        Get
            Return m_EventModeKeepAlive
        End Get
        Set(ByVal value As Integer)
            m_EventModeKeepAlive = value
            DebugString(" EventModeKeepAlive is set to " & m_EventModeKeepAlive & vbCrLf, DebugLevelType.Functional)
        End Set
    End Property

    Public Property PollingTimeout() As Integer
        Get
            Return m_PollingTimeOut
        End Get
        Set(ByVal value As Integer)
            m_PollingTimeOut = value
        End Set
    End Property

    Public Property minSecondError() As Integer
        Get
            Return m_minSecondError
        End Get
        Set(ByVal value As Integer)
            m_minSecondError = value
        End Set
    End Property

    Public Property NetID() As Integer
        Get
            Return m_NetID
        End Get
        Set(ByVal value As Integer)
            m_NetID = value
        End Set
    End Property

    Public Property Activated() As Byte
        Get
            Return m_Activated
        End Get
        Set(ByVal value As Byte)
            m_Activated = value
        End Set
    End Property

    Public Property lPassword() As Integer
        Get
            Return m_lPassword
        End Get
        Set(ByVal value As Integer)
            m_lPassword = value
        End Set
    End Property

    Public Property AppFolder() As String
        Get
            Return localFolder
        End Get
        Set(ByVal value As String)
            localFolder = value
            ' Every assignment is also persisted through BackupXML.SaveLocalFolder, not only kept
            ' in localFolder.
            BackupXML.SaveLocalFolder(value)
        End Set
    End Property

    Public Property PingTimeout() As Integer
        Get
            Return m_PingTimeout
        End Get
        Set(ByVal value As Integer)
            m_PingTimeout = value
        End Set
    End Property

    Public Property WaitNextPing() As Integer
        Get
            ' WaitNextPing and the isDBCom flags live in options, not in fields of this control.
            Return options.WaitNextPing
        End Get
        Set(ByVal value As Integer)
            options.WaitNextPing = value
        End Set
    End Property

    Public Property isDBCom1() As Boolean
        Get
            Return options.isDBCom1
        End Get
        Set(ByVal value As Boolean)
            options.isDBCom1 = value
        End Set
    End Property

    Public Property isDBCom2() As Boolean
        Get
            Return options.isDBCom2
        End Get
        Set(ByVal value As Boolean)
            options.isDBCom2 = value
        End Set
    End Property

    Public Property isDBCom4() As Boolean
        Get
            Return options.isDBCom4
        End Get
        Set(ByVal value As Boolean)
            options.isDBCom4 = value
        End Set
    End Property

    Public Property isDBCom8() As Boolean
        Get
            Return options.isDBCom8
        End Get
        Set(ByVal value As Boolean)
            options.isDBCom8 = value
        End Set
    End Property

    Public Property ShouldPause() As Boolean
        Get
            On Error Resume Next
            ShouldPause = pShouldPause
        End Get
        Set(ByVal value As Boolean)
            ' On Error Resume Next swallows any error in this setter, including one thrown by a
            ' PropertyChanged handler or by ConditionalToSend. The caller never sees an exception
            ' and execution continues with the next statement.
            On Error Resume Next
            ' Assigning the current value again raises no PropertyChanged and sends nothing.
            If Not (pShouldPause = value) Then
                pShouldPause = value
                NotifyPropertyChanged("ShouldPause")
                DebugString("ShoulldPause is set to : " & value & vbCrLf, DebugLevelType.Functional)
                ' Only lifting the pause calls ConditionalToSend(False). Setting the pause just
                ' stores the flag and notifies.
                If Not pShouldPause Then
                    ConditionalToSend(False)
                End If
            End If
        End Set
    End Property

    Public Property ResetTibbo() As Boolean
        Get
            On Error Resume Next
            ResetTibbo = pResetTibbo
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            ' As with ShouldPause, only a real change raises PropertyChanged, and errors are
            ' swallowed.
            If Not (pResetTibbo = value) Then
                pResetTibbo = value
                NotifyPropertyChanged("ResetTibbo")
            End If
        End Set
    End Property

    Public ReadOnly Property TriedToConnect() As Boolean
        Get
            Return m_TriedToConnect
        End Get
    End Property

    Public Property Delay() As Integer
        Get
            On Error Resume Next
            Delay = m_Delay
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            m_Delay = value
            ' Unlike ShouldPause, this raises PropertyChanged on every assignment, even when the
            ' value is unchanged.
            NotifyPropertyChanged("Delay")
        End Set
    End Property

    Public Property RetryDelay() As Integer
        Get
            On Error Resume Next
            RetryDelay = m_RetryDelay
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            m_RetryDelay = value
            NotifyPropertyChanged("RetryDelay")
        End Set
    End Property

    Public Property isPollingToFiles() As Boolean
        Get
            Return m_isPollingToFile
        End Get
        Set(ByVal value As Boolean)
            m_isPollingToFile = value
        End Set
    End Property
#End Region ' Public properties

#Region "Events reporting"
    ''' <summary>
    ''' Target of the SendOrPostCallback delegates. operationState must be a UCProgressChangedEvents
    ''' whose Data is a SimpleEventClass of the subclass matching its EventValue. Any bad cast or
    ''' handler exception is caught and only logged at Detailed level, so that event is dropped.
    ''' EventValues not listed are ignored.
    ''' </summary>
    Private Sub EventsReport(ByVal operationState As Object)
        Dim anEvent As SimpleEventClass
        Dim progress As UCProgressChangedEvents
        ' The Try also covers the handlers raised below, so an exception thrown by an application
        ' handler is logged rather than propagated to the posting thread.
        Try
            progress = CType(operationState, UCProgressChangedEvents)
            anEvent = CType(progress.Data, SimpleEventClass)
            Select Case anEvent.EventValue
                Case SimpleEventClass.EventType.errortrt
                    onErrorTrt(CType(anEvent, errortrtClass))
                Case SimpleEventClass.EventType.TPLLoopPosition
                    onTPLLoopPosition(CType(anEvent, TPLLoopPositionClass))
                Case SimpleEventClass.EventType.UCDebugInfo
                    onUCDebugInfo(CType(anEvent, UCDebugInfoClass))
                Case SimpleEventClass.EventType.TPLErrorLoop
                    onTPLErrorLoop(CType(anEvent, TPLErrorLoopclass))
                Case SimpleEventClass.EventType.DebugSent
                    onDebugSent(CType(anEvent, DebugSent))
                Case SimpleEventClass.EventType.DC
                    onDC(CType(anEvent, DCClass))
                Case SimpleEventClass.EventType.AlarmOnBus2
                    ' The six bus and loop event types all share TPLGenericEventClass.
                    ' TPLGenericEvent dispatches on EventValue a second time.
                    TPLGenericEvent(CType(anEvent, TPLGenericEventClass))
                Case SimpleEventClass.EventType.GotEvent
                    TPLGenericEvent(CType(anEvent, TPLGenericEventClass))
                Case SimpleEventClass.EventType.NeedPolling
                    TPLGenericEvent(CType(anEvent, TPLGenericEventClass))
                Case SimpleEventClass.EventType.TPLChanged
                    TPLGenericEvent(CType(anEvent, TPLGenericEventClass))
                Case SimpleEventClass.EventType.TPLLoopOK
                    TPLGenericEvent(CType(anEvent, TPLGenericEventClass))
                Case SimpleEventClass.EventType.TPLWriteDone
                    TPLGenericEvent(CType(anEvent, TPLGenericEventClass))
            End Select
        Catch ex As Exception
            DebugString("EventsReport:::" & ex.Message & vbCrLf, DebugLevelType.Detailed)
        End Try
    End Sub

    Private Sub onErrorTrt(ByVal err As errortrtClass)
        Try
            DebugString("onErrorTrt::Caught onErrorTrt" & vbCrLf, DebugLevelType.Detailed)
            DebugString("onErrorTrt::Error: " & err.m_Description.ToString() & err.m_Description.ToString() & " Context " & err.m_DDSContext & vbCrLf, DebugLevelType.Detailed)
            ' Errors reach the application through AnError, carrying an ErrorTrt built from the
            ' number, description and DDS context.
            RaiseEvent AnError(New ErrorTrt(err.m_Number, err.m_Description, err.m_DDSContext))
        Catch ex As Exception
            DebugString("onErrorTrt::Failed to throw exception: " & err.m_Description.ToString() & " Context " & err.m_DDSContext & vbCrLf, DebugLevelType.Detailed)
        End Try
    End Sub

    Private Sub onDebugSent(ByVal anEvent As DebugSent)
        RaiseEvent DebugSent(anEvent.m_str)
    End Sub

    Private Sub onDC(ByVal anEvent As DCClass)
        RaiseEvent dc(anEvent.m_str)
    End Sub

    Private Sub onTPLLoopPosition(ByVal anEvent As TPLLoopPositionClass)
        ' CShort narrows m_position, so positions outside -32768..32767 throw OverflowException.
        ' EventsReport then only logs it and TPLLoopPosition is not raised.
        RaiseEvent TPLLoopPosition(anEvent.m_Key, CShort(anEvent.m_position))
    End Sub

    Private Sub onUCDebugInfo(ByVal anEvent As UCDebugInfoClass)
        RaiseEvent UCDebugInfo(anEvent.m_Message, anEvent.m_NetID)
    End Sub

    Private Sub onTPLErrorLoop(ByVal err As TPLErrorLoopclass)
        RaiseEvent TPLErrorLoop(err.m_result, err.m_Key)
    End Sub

    ''' <summary>
    ''' Which fields of m_event are read depends on EventValue. CtrAddress, data and MsgLength serve
    ''' the three bus events, RaiseKey serves TPLLoopOK and TPLChanged, and Result and MsgID serve
    ''' TPLWriteDone.
    ''' </summary>
    Private Sub TPLGenericEvent(ByVal anEvent As TPLGenericEventClass)
        DebugString("TPLGenericEvent:: Entered " & vbCrLf, DebugLevelType.Functional)
        Select Case anEvent.EventValue
            Case SimpleEventClass.EventType.AlarmOnBus2
                RaiseEvent AlarmOnBus2(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)
            Case SimpleEventClass.EventType.GotEvent
                RaiseEvent GotEvent(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)
            Case SimpleEventClass.EventType.NeedPolling
                RaiseEvent NeedPolling(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)
            Case SimpleEventClass.EventType.TPLLoopOK
                RaiseEvent TPLLoopOK(anEvent.m_event.RaiseKey)
            Case SimpleEventClass.EventType.TPLWriteDone
                RaiseEvent TPLWriteDone(anEvent.m_event.Result, anEvent.m_event.MsgID)
            Case SimpleEventClass.EventType.TPLChanged
                ' TPLChanged handlers run while holding TPLChangedObject, so raises from different
                ' threads never overlap. TPLChangedObject must not be Nothing here, or
                ' SyncLock throws. A handler must not wait on another thread that is itself
                ' raising TPLChanged, because that thread blocks on this lock.
                SyncLock TPLChangedObject
                    RaiseEvent TPLChanged(anEvent.m_event.RaiseKey, anEvent.m_event.data)
                End SyncLock
        End Select
        DebugString("TPLGenericEvent:: exited" & vbCrLf, DebugLevelType.Functional)
    End Sub
#End Region ' Events reporting

End Class
