' Holds one queued controller command: its key, controller address, function byte, command number,
' retry, delete and read-memory-only flags, a received-data length, and a private copy of the data
' words. Callers mostly set the fields and properties directly. The only behaviour beyond storage
' is the empty-message counter, which flags the entry for deletion on the fifth increment since
' the last reset. Every member catches its own exceptions and reports them through errortrt,
' tagged with the constructor's prefix plus the member name.
Imports System.Runtime.InteropServices
Public Class ClassLoopBuff
    Public Key As String
    Public CtlAddr As Byte
    Public ModBusFunction As Byte
    Public TPLCmd As Integer
    Public ToRetry As Boolean
    Public NbrRetry As Integer
    Public ToDelete As Boolean
    Public ReadMemoryOnly As Boolean
    ''' <summary>
    ''' Counts calls to IncrementEmptyMessageCounter since the last ResetEmptyMessageCounter.
    ''' </summary>
    Private EmptyMessageCounter As Integer
    ''' <summary>
    ''' Raised from each catch block with the exception's HRESULT as text, its message, and the
    ''' context string naming the failing member.
    ''' </summary>
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

#Region "WELDAVIKErrorHandle"
    Private weldavikErrContext As String
    ''' <summary>
    ''' Prefix of assembly name, version and type name, built once in New. Each catch appends its
    ''' member name to it to form weldavikErrContext.
    ''' </summary>
    Private messageWELDAVIKErrContext As String
    '--------------------------------------------------------------------------
#End Region

#Region "WELDAVIKErrorHandle"
    Sub New()
        Try
            messageWELDAVIKErrContext = My.Application.Info.AssemblyName & "_Version_" & _
                My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
        Catch Ex As Exception
            ' The prefix may still be Nothing if building it failed, so IIf puts an empty string
            ' in its place before the constructor's name is appended.
            weldavikErrContext = IIf(messageWELDAVIKErrContext Is Nothing, "", messageWELDAVIKErrContext) & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
        End Try

    End Sub
#End Region

    Private myLength As Integer
    ''' <summary>
    ''' Stored separately from paramData, so setting one does not change the other.
    ''' </summary>
    Property Length() As Integer 'length of the received data
        Get
            Try
                Length = myLength
            Catch Ex As Exception
                Length = 0
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                myLength = value

            Catch Ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try

        End Set
    End Property

    Function isReadingMemory() As Boolean
        Try
            isReadingMemory = ReadMemoryOnly
        Catch Ex As Exception
            isReadingMemory = False
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
        End Try
    End Function

    ''' <summary>
    ''' Private copy of the buffer. The getter returns this array itself, so a caller who edits the
    ''' result edits the stored data.
    ''' </summary>
    Private pData() As Short
    Property paramData() As Short()
        'Buffer
        Get
            Try
                paramData = pData
            Catch Ex As Exception
                paramData = Nothing
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try


        End Get
        Set(ByVal vtPar() As Short)
            Dim i As Integer
            Try
                ' Sizing to the source's upper bound and copying word by word detaches the buffer
                ' from the caller's array. A zero-length source gives an empty buffer and skips
                ' the loop. Nothing makes UBound throw, so the previous buffer stays in place and
                ' errortrt is raised.
                ReDim pData(UBound(vtPar))


                For i = LBound(pData) To UBound(pData)
                    pData(i) = vtPar(i)
                Next

            Catch Ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try


        End Set
    End Property
    ''' <summary>
    ''' Clears only the counter. ToDelete is left as it was, so an entry already flagged stays
    ''' flagged.
    ''' </summary>
    Public Sub ResetEmptyMessageCounter()
        Try
            EmptyMessageCounter = 0

        Catch Ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
        End Try
    End Sub
    Public Sub IncrementEmptyMessageCounter()
        Try
            EmptyMessageCounter = EmptyMessageCounter + 1
            ' The test is equality, so ToDelete is set on the fifth increment only; increments 6,
            ' 7 and so on just keep counting.
            If EmptyMessageCounter = 5 Then
                ToDelete = True
            End If


        Catch Ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
        End Try

    End Sub

End Class
