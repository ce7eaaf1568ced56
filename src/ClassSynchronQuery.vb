' Carries one query together with its outcome: the query type, the command parameters, a write
' buffer, a result code, retry and reconnect flags, and the answer words. The class only stores
' these values; nothing here sends or interprets them, so the meaning of Result, nbRetry, ToRetry
' and Reconnect comes from whoever fills them in. Each property accessor and the constructor catch
' exceptions and report them through errortrt, using the assembly, version, type and member-name
' context built in New.
Imports System.Runtime.InteropServices
Imports UC.UCModbusNet
Class ClassSynchronQuery


#Region "Errortrt"

    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

#End Region

#Region "WELDAVIKErrorHandle"
    Private weldavikErrContext As String
    Private messageWELDAVIKErrContext As String
    '--------------------------------------------------------------------------
#End Region

#Region "WELDAVIKErrorHandle"
    Sub New()
        Try
            messageWELDAVIKErrContext = My.Application.Info.AssemblyName & "_Version_" & _
                My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
        Catch Ex As Exception
            weldavikErrContext = IIf(messageWELDAVIKErrContext Is Nothing, "", messageWELDAVIKErrContext) & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
        End Try

    End Sub
#End Region

#Region "Class Attributes"
    ''' <summary>
    ''' A public field, so reads and writes skip the error handling the properties have.
    ''' </summary>
    Public qType As QueryTypes
    Private mvarParams As ClassLoopBuff
    ''' <summary>
    ''' Stores the reference it is given, not a copy, so changes made through either holder of the
    ''' ClassLoopBuff are visible to both.
    ''' </summary>
    Property Params() As ClassLoopBuff
        Get
            Try
                Params = mvarParams
            Catch Ex As Exception
                Params = Nothing
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try

        End Get
        Set(ByVal value As ClassLoopBuff)
            Try
                mvarParams = value
            Catch Ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try

        End Set
    End Property


    ''' <summary>
    ''' Created along with the object, so writeParams returns an instance until a caller assigns
    ''' another value, possibly Nothing.
    ''' </summary>
    Private mvarWriteParams As New ClassWriteOnceBuff
    Property writeParams() As ClassWriteOnceBuff
        Get
            Try
                writeParams = mvarWriteParams
            Catch Ex As Exception
                writeParams = Nothing
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try

        End Get
        Set(ByVal value As ClassWriteOnceBuff)
            Try
                mvarWriteParams = value
            Catch Ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try

        End Set
    End Property

    Public Result As Integer
    Public nbRetry As Integer
    ''' <summary>
    ''' Separate from ToRetry on the ClassLoopBuff held in Params; setting one does not change the
    ''' other.
    ''' </summary>
    Public ToRetry As Boolean
    Public Reconnect As Boolean

    Private pAnswerData() As Short
    ''' <summary>
    ''' Unlike Params, the setter copies the words into a new array sized to the source's upper
    ''' bound, so the answer does not follow later edits to the caller's array. The getter, however,
    ''' returns the stored array itself.
    ''' </summary>
    Property AnswerData() As Short()
        Get

            Try
                AnswerData = pAnswerData
            Catch Ex As Exception
                AnswerData = Nothing
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try


        End Get
        Set(ByVal vtPar() As Short)
            Dim i As Integer
            Try
                ' A zero-length source yields an empty answer. Nothing makes UBound throw, so the
                ' previous answer is kept and errortrt is raised.
                ReDim pAnswerData(UBound(vtPar))


                For i = LBound(pAnswerData) To UBound(pAnswerData)
                    pAnswerData(i) = vtPar(i)
                Next

            Catch Ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try

        End Set
    End Property

#End Region

End Class
