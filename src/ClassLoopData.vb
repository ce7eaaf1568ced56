Imports System.threading.Thread
''' <summary>
''' Per-device retry and communication-error state: counts failed attempts, times the first failure
''' and throttles further attempts once an error has been raised.
''' </summary>
Public Class ClassLoopData
    Public Key As String 'Object key
    Public RefCount As Integer
    Public maxRetry As Integer 'Max retry

    Public minSecondError As Long 'Minmum seconds before Error

    Private ComErrorAlreadyRaised As Boolean 'Flag indiquing if a error was already raised
    Private FirstErrorDate As Date 'Time of the first Communication Error
    '--------------------------------------------------------------------------- 
#Region "Command Retry Control"
    'Make the decision to Retry a Command depending on the COM port situation
    '  StartInError      : Start class in error - COM port is inactive
    '  NoError           : Start class in No Error - COM port is active
    '  NewError          : Start error condition 
    '  MaxRetryReached   : Max retry Retry reached yet
    '  ErrorToRaise      : Minimum time elasped to raise the Communication Error
    '  ErrorRaised       : Flag that the Communication Error was raised
    '  ForceVerification : Force to verify the Communication after a click on the Communication Error Picture
    '--------------------------------------------------------------------------- 
    Private pData() As Short 'Buffer
    Private mvarToRetry As Boolean
    Private mvarNbrRetry As Long

    Private LastSec As Long
    ''' <summary>
    ''' Seconds after the first error during which every attempt is allowed. After that, one attempt
    ''' per 60 seconds.
    ''' </summary>
    Const DelayTryingCommunication As Integer = 120
    Private MyForceVerification As Boolean

    Sub ForceVerification()
        MyForceVerification = True
    End Sub
    Sub StartInError()
        On Error Resume Next

        ' NbrRetry equal to maxRetry makes MaxRetryReached true at once. The error counts as
        ' already raised. The fixed past date puts ShouldTryCommunication straight into its
        ' 60-second throttling.
        NbrRetry = maxRetry
        ComErrorAlreadyRaised = True
        FirstErrorDate = #11/4/2005#
    End Sub
    Sub NoError()
        On Error Resume Next

        ' With zero, the next NewError reaches 1 and records the time of the first failure.
        NbrRetry = 0
        ComErrorAlreadyRaised = False
        FirstErrorDate = #1/1/2005#
    End Sub
    Sub NewError()
        On Error Resume Next

        NbrRetry = NbrRetry + 1
        ' The count wraps from 25000 to 1. That also resets FirstErrorDate to Now, which restarts
        ' the error timer.
        If NbrRetry = 25000 Then
            NbrRetry = 1
        End If
        If NbrRetry = 1 Then FirstErrorDate = Now
    End Sub
    Function MaxRetryReached() As Boolean
        On Error Resume Next

        ' True at every multiple of maxRetry: with 3, at 0, 3, 6, 9. If maxRetry is 0, the Mod
        ' error is skipped and the result stays False.
        MaxRetryReached = (NbrRetry Mod maxRetry = 0)
    End Function
    Function ErrorToRaise() As Boolean
        On Error Resume Next

        ' With minSecondError 30 and a first error at T, this is true from T+30 until ErrorRaised
        ' latches the flag. Only NoError clears it.
        ErrorToRaise = (DateDiff("s", FirstErrorDate, Now) >= minSecondError And Not ComErrorAlreadyRaised)
    End Function
    Function isErrorRaised() As Boolean
        On Error Resume Next

        isErrorRaised = ComErrorAlreadyRaised
    End Function
    Sub ErrorRaised()
        On Error Resume Next

        ComErrorAlreadyRaised = True
    End Sub

    Function ShouldTryCommunication() As Boolean
        ' Retry communication with the device with an interval of X Seconds after a COM error.
        ' X = 60S; Always try communicating


        On Error Resume Next
        Dim diff As Long

        ' A forced check is granted once. LastSec 0 also means the next throttled call is allowed
        ' whenever diff exceeds 60.
        If MyForceVerification Then
            MyForceVerification = False
            ShouldTryCommunication = True
            LastSec = 0
            Exit Function
        End If

        If Not ComErrorAlreadyRaised Then
            ShouldTryCommunication = True
            LastSec = 0
            Exit Function
        End If

        On Error Resume Next
        diff = DateDiff("s", FirstErrorDate, Now)
        ' Example with LastSec 100 from the free window: at diff 130, 130 > 160 is false. At 161
        ' it is allowed and LastSec becomes 161. The next attempt needs diff above 221.
        If diff > DelayTryingCommunication Then 'Retry
            ShouldTryCommunication = (diff > LastSec + 60) 'retry communication after ... seconds
            OutputDebugString(Format(Now, "yyyy-MM-dd hh-mm-ss") & ": Key:" & Key & " ShouldTryCommunication:" & ShouldTryCommunication & " ControllerID:" & Key & " Sec:" & diff & " LastSec:" & LastSec & " FirstErrorDate:" & FirstErrorDate & vbCrLf)
            If ShouldTryCommunication Then ' Autorize communication
                LastSec = diff
            End If
        Else
            ShouldTryCommunication = True
            ' Inside the free window LastSec follows diff, so the first throttled attempt waits 60
            ' seconds past the last call in the window.
            LastSec = diff
        End If
    End Function

    ''' <summary>
    ''' Changed only through StartInError, NoError and NewError.
    ''' </summary>
    Private Property NbrRetry() As Long
        Set(ByVal value As Long)
            On Error Resume Next
            mvarNbrRetry = value
        End Set
        Get
            On Error Resume Next
            NbrRetry = mvarNbrRetry
        End Get
    End Property

    Property ToRetry() As Boolean
        Set(ByVal value As Boolean)
            On Error Resume Next
            mvarToRetry = value
        End Set
        Get
            On Error Resume Next
            ToRetry = mvarToRetry
        End Get
    End Property
#End Region

#Region "Buffer Management and Initialization"
    Property data() As Short()
        Set(ByVal vtPar() As Short)
            Dim i As Long

            On Error Resume Next

            ReDim pData(UBound(vtPar))


            For i = LBound(pData) To UBound(pData)
                pData(i) = vtPar(i)
            Next
        End Set
        Get
            On Error Resume Next
            data = pData
        End Get
    End Property
    Sub New()
        On Error Resume Next

        FirstErrorDate = #1/1/2005# 'Error date in the past to avoid a command retry for a command delayed
    End Sub
#End Region

#Region "Errortrt"


#End Region

End Class
