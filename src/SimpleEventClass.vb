''' <summary>
''' An event posted from the ToSend thread to the application thread. EventValue tells EventsReport
''' which of the classes below it is.
''' </summary>
Class SimpleEventClass
    ''' <summary>
    ''' The member order fixes the numeric values, from errortrt = 0 to TPLWriteDone = 11, so
    ''' anything comparing stored numbers depends on this order.
    ''' </summary>
    Public Enum EventType
        errortrt
        TPLLoopPosition
        UCDebugInfo
        TPLErrorLoop
        DebugSent
        DC
        AlarmOnBus2
        GotEvent
        NeedPolling
        TPLChanged
        TPLLoopOK
        TPLWriteDone
    End Enum
    ''' <summary>
    ''' Only errortrtClass and DebugSent set this in a constructor. For the other subclasses it
    ''' stays errortrt (0) unless whoever creates them assigns it.
    ''' </summary>
    Public EventValue As EventType
End Class

Class errortrtClass
    Inherits SimpleEventClass
    Public m_Number As String
    Public m_Description As String
    Public m_DDSContext As String
    ''' <summary>
    ''' Tags the object as errortrt so EventsReport can tell it apart from the other posted events.
    ''' </summary>
    Sub New(ByVal number As String, ByVal desc As String, ByVal context As String)
        EventValue = EventType.errortrt
        m_Number = number
        m_Description = desc
        m_DDSContext = context
    End Sub
End Class

Class DebugSent
    Inherits SimpleEventClass
    Public m_str As String
    Sub New(ByVal s As String)
        EventValue = EventType.DebugSent
        m_str = s
    End Sub
End Class

Class DCClass
    Inherits SimpleEventClass
    Public m_str As String
End Class

Class TPLLoopPositionClass
    Inherits SimpleEventClass
    Public m_Key As String
    Public m_position As Integer
End Class

Class UCDebugInfoClass
    Inherits SimpleEventClass
    Public m_Message As String
    Public m_NetID As Integer
End Class

Class TPLErrorLoopclass
    Inherits SimpleEventClass
    Public m_result As Integer
    Public m_Key As String
End Class

Class TPLGenericEventClass
    Inherits SimpleEventClass
    Public m_event As ClassEventToRaise
End Class

''' <summary>
''' The error handed to the application by the AnError event.
''' </summary>
Public Class ErrorTrt
    Public Number As String
    Public Description As String
    Public Context As String
    ''' <summary>
    ''' Number is kept as text. The sample host prints Number, Description and Context separated by
    ''' spaces.
    ''' </summary>
    Sub New(ByVal number As String, ByVal description As String, ByVal context As String)
        Me.Number = number
        Me.Description = description
        Me.Context = context
    End Sub
End Class
