' Chooses which kind of query to issue next from the counts of pending reads and writes. One field
' remembers the last choice, and getNext updates and returns it. While the caller leaves Retry
' True, getNext returns the previous type unchanged. Failures are reported through errortrt, with
' a context of assembly, version, type and member name built in New.
Imports System.Runtime.InteropServices
Imports UC.UCModbusNet
Class ClassQueuesHandler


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

#Region "Process Query Type"

    ''' <summary>
    ''' Last type returned by getNext. It is kept between calls, so each result depends on the calls
    ''' before it.
    ''' </summary>
    Private qt As QueryTypes

    Private mvarRetry As Boolean
    ''' <summary>
    ''' Backing flag read by getNext on each call. Nothing here clears it, so it stays in force
    ''' until the caller sets it False.
    ''' </summary>
    Property Retry() As Boolean
        Get
            Try
                Retry = mvarRetry
            Catch Ex As Exception
                Retry = False
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                mvarRetry = value
            Catch Ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
                RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
            End Try
        End Set
    End Property

    Public Function getNext(ByVal WriteBufferCount As Integer, ByVal ReadBufferCount As Integer) As QueryTypes
        Try
            ' While qt equals QueryNone, the call returns QueryLoop and ignores the counts and
            ' Retry.
            If qt = QueryTypes.QueryNone Then
                qt = QueryTypes.QueryLoop
            ElseIf Retry = False Then
                ' Pending reads take priority over writes. With 2 reads and 3 writes queued,
                ' QueryRead is returned, and QueryWrite is chosen only when the read count is
                ' zero.
                If ReadBufferCount > 0 Then
                    qt = QueryTypes.QueryRead
                Else
                    If WriteBufferCount > 0 Then
                        qt = QueryTypes.Querywrite
                    Else
                        ' With nothing queued, the type steps to the next enum value and wraps
                        ' back to QueryRead once it would pass QueryWrite.
                        qt = qt + 1
                        If qt > QueryTypes.QueryWrite Then
                            qt = QueryTypes.QueryRead
                        End If
                    End If
                End If
            End If
            getNext = qt
        Catch Ex As Exception
            ' Callers get QueryNone here, but qt itself keeps whatever value it held before the
            ' exception.
            getNext = QueryTypes.QueryNone
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name()
            RaiseEvent errortrt(Marshal.GetHRForException(Ex).ToString, Ex.Message, weldavikErrContext)
        End Try
    End Function
#End Region

End Class
