' Declares helpers, delegate signatures and enums for the UCModbusNet user control, plus a
' progress-event argument class that carries an extra data object. The helpers convert raw
' received values: they swap the two bytes of a 16-bit word, build a Date from separate parts, and
' turn a binary digit string into an integer through the COM helpers. On Error Resume Next
' suppresses errors in each helper, so callers get whatever partial or default value results.
Option Strict Off
Option Explicit On

Imports System.Reflection
Partial Public Class UCModbusNet
	Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Splits Number into its high and low bytes and rebuilds it with them exchanged: for 4660
    ''' (0x1234) the high byte is 18 and the low byte 52, giving 52*256+18 = 13330 (0x3412). The
    ''' return is untyped, so callers receive an Object.
    ''' </summary>
    Private Function InverseNum(ByRef Number) 'Inverse the 2 bytes of the received data
        On Error Resume Next
        Dim HighByte As Object
        Dim LowByte As Short
        HighByte = Number \ 256
        LowByte = Number - (HighByte * 256)
        InverseNum = LowByte * 256 + HighByte
    End Function

    ''' <summary>
    ''' Formats the date part through DateSerial, appends the time parts and parses the whole string
    ''' back with CDate, so both steps follow the current culture; if any step fails, the default
    ''' Date value is returned.
    ''' </summary>
    Private Function ReturnDate(ByRef Mday, ByRef mMonth, ByRef mYear, ByRef mHour, ByRef mMinute, ByRef mSecond) As Date
        On Error Resume Next
        ReturnDate = CDate(CStr(DateSerial(mYear, mMonth, Mday)) & "  " & mHour & ":" & mMinute & ":" & mSecond)
    End Function

    Public Function Bin2Dec(ByRef s As String) As Integer
        On Error Resume Next
        ' s is ByRef, so the caller's string is replaced by the COM.Zero result.
        s = COM.Zero(s, 16)
        Dim returnDouble As Double
        Dim TheHex As String
        ' Reads the string as four 4-character groups, passes each to COM.Hexa and joins the
        ' pieces before conversion.
        TheHex = COM.Hexa(Mid(s, 1, 4)) & COM.Hexa(Mid(s, 5, 4)) & COM.Hexa(Mid(s, 9, 4)) & COM.Hexa(Mid(s, 13, 4))

        returnDouble = COM.Hex2Dec(TheHex)
        ' The Double is narrowed to Integer on return; an overflow raises an error that is
        ' skipped, which leaves the result at 0.
        Bin2Dec = returnDouble
    End Function
    Public Property woPing() As Boolean
        Get
            Return m_woPing
        End Get
        Set(ByVal Value As Boolean)
            m_woPing = Value
        End Set
    End Property

    Public Delegate Sub AlarmOnBus2EventHandler(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
    Public Delegate Sub AnErrorEventHandler(ByVal Err As ErrorTrt)
    Public Delegate Function CallBack(ByVal result As Boolean) As Boolean
    Public Delegate Sub WELDAVIKErrorFromUCEventHandler(ByVal errornum As String, ByVal Description As String, ByVal location As String)

    Public Enum DebugLevelType As Integer
        None = 0
        Functional = 1
        Special = 2
        Detailed = 3
    End Enum

    Public Delegate Sub DebugSentEventHandler(ByVal st As String)
    Public Delegate Sub GotEventEventHandler(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
    Public Delegate Sub IOChangedFromUCEventHandler(ByVal key As String, ByVal State As String)
    Public Delegate Sub IOChangedModbusFromUCEventHandler(ByVal key As String, ByRef data() As Short)
    Public Delegate Sub NeedPollingEventHandler(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)
    Public Delegate Sub NetworkReflexFromUCEventHandler(ByVal ControllerID As Integer, ByVal NetworkReflexID As Short)

    Public Enum QueryTypes As Integer
        QueryNone = 0
        QueryRead = 1
        Querywrite = 2
        QueryLoop = 3
        QueryWriteAsync = 4
        QueryListen = 5
    End Enum

    Public Delegate Sub TPLChangedEventHandler(ByVal Key As String, ByRef Data() As Short)
    Public Delegate Sub TPLErrorLoopEventHandler(ByVal result As Integer, ByVal Key As String)
    Public Delegate Sub TPLLoopOKEventHandler(ByVal Key As String)
    Public Delegate Sub TPLLoopPositionEventHandler(ByVal Key As String, ByVal position As Short)
    Public Delegate Sub TPLWriteDoneEventHandler(ByVal result As Integer, ByVal MsgDdscomID As String)
    Public Delegate Sub UCDebugInfoEventHandler(ByVal info As String, ByVal ControllerID As Integer)
    Private Delegate Sub WorkerEventHandler()
    Public Delegate Sub aWndProc(ByRef m As System.Windows.Forms.Message)
    Public Delegate Sub dcEventHandler(ByVal st As String)
    Public Delegate Sub errortrtEventHandler(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
End Class

Friend Class UCProgressChangedEvents
    Inherits System.ComponentModel.ProgressChangedEventArgs
    ''' <summary>
    ''' Private, so only handlers inside this class can receive it.
    ''' </summary>
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
    Private aObject As Object
    Private weldavikErrContext As String
    Private messageWELDAVIKErrContext As String
    Public Sub New(ByVal data As Object, ByVal progressPercentage As Integer, ByVal UserState As Object)
        MyBase.New(progressPercentage, UserState)

        Try
            ' The prefix joins the assembly name, version and this object's ToString with
            ' underscores; appending the method name later forms the error location.
            Me.messageWELDAVIKErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
            Me.aObject = data
        Catch ex As Exception
            ' Uses an empty prefix when it has not been built, so the location is just the method
            ' name.
            Me.weldavikErrContext = (IIf((Not Me.messageWELDAVIKErrContext Is Nothing), Me.messageWELDAVIKErrContext, "")) & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Err.Number, Err.Description, Me.weldavikErrContext)
        End Try
    End Sub

    Public ReadOnly Property Data() As Object
        Get
            Try
                Return Me.aObject
            Catch ex As Exception
                Data = Nothing
                Me.weldavikErrContext = Me.messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(System.Runtime.InteropServices.Marshal.GetHRForException(ex).ToString(), ex.Message, Me.weldavikErrContext)
            End Try
        End Get
    End Property
End Class
