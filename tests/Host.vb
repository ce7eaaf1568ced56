Imports System.Windows.Forms

''' <summary>
''' A control started as a host starts it, with every event it raises recorded as a line
''' "Name|arg|arg...", data words in decimal separated by spaces.
''' </summary>
Public Class Host
    Implements IDisposable
    Public WithEvents Uc As UCModbusNet
    Public ReadOnly Folder As String
    Private ReadOnly recorded As New List(Of String)

    Public Sub New(Optional ByVal configure As Action(Of UCModbusNet) = Nothing)
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "uc-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(Folder)
        Uc = New UCModbusNet()
        Uc.AppFolder = Folder
        Uc.UserControl_InitProperties()
        Uc.UserControl_Initialize()
        Uc.Init()
        Uc.woPing = True
        Uc.minSecondError = 1
        If configure IsNot Nothing Then configure(Uc)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Uc.Deconnect()
        Uc.UserControl_Terminate()
    End Sub

    Private Sub Record(ByVal name As String, ByVal ParamArray args() As Object)
        Dim parts = args.Select(Function(a) If(TypeOf a Is Short(), String.Join(" ", CType(a, Short())), CStr(a)))
        SyncLock recorded
            recorded.Add(name & "|" & String.Join("|", parts))
        End SyncLock
    End Sub

    Public Function Events() As List(Of String)
        SyncLock recorded
            Return New List(Of String)(recorded)
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits, pumping messages, until an event line starts with the text given; fails after the
    ''' timeout.
    ''' </summary>
    Public Function WaitFor(ByVal start As String, Optional ByVal seconds As Double = 10) As String
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            Dim found As String = Events().FirstOrDefault(Function(e) e.StartsWith(start))
            If found IsNot Nothing Then Return found
            Assert.True(Now < deadline, "no event " & start & " in: " & String.Join(", ", Events()))
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Function

    Public Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Double, ByVal message As String)
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Assert.True(False, message)
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Clear()
        SyncLock recorded
            recorded.Clear()
        End SyncLock
    End Sub

    Private Sub OnTPLChanged(Key As String, ByRef Data() As Short) Handles Uc.TPLChanged
        Record("TPLChanged", Key, Data)
    End Sub
    Private Sub OnTPLLoopOK(Key As String) Handles Uc.TPLLoopOK
        Record("TPLLoopOK", Key)
    End Sub
    Private Sub OnTPLErrorLoop(result As Integer, Key As String) Handles Uc.TPLErrorLoop
        Record("TPLErrorLoop", result, Key)
    End Sub
    Private Sub OnTPLLoopPosition(Key As String, position As Short) Handles Uc.TPLLoopPosition
        Record("TPLLoopPosition", Key, position)
    End Sub
    Private Sub OnTPLWriteDone(result As Integer, MsgDdscomID As String) Handles Uc.TPLWriteDone
        Record("TPLWriteDone", result, MsgDdscomID)
    End Sub
    Private Sub OnGotEvent(CtrAddress As Byte, ByRef Data() As Short, longueur As Short) Handles Uc.GotEvent
        Record("GotEvent", CtrAddress, Data, longueur)
    End Sub
    Private Sub OnNeedPolling(CtrAddress As Byte, ByRef Data() As Short, longueur As Short) Handles Uc.NeedPolling
        Record("NeedPolling", CtrAddress, Data, longueur)
    End Sub
    Private Sub OnAlarmOnBus2(CtrAddress As Byte, ByRef Data() As Short, longueur As Short) Handles Uc.AlarmOnBus2
        Record("AlarmOnBus2", CtrAddress, Data, longueur)
    End Sub
    Private Sub OnIOChangedFromUC(key As String, State As String) Handles Uc.IOChangedFromUC
        Record("IOChangedFromUC", key, State)
    End Sub
    Private Sub OnDDSErrorFromUC(errornum As String, Description As String, location As String) Handles Uc.DDSErrorFromUC
        Record("DDSErrorFromUC", errornum, Description, location)
    End Sub
    Private Sub OnDC(st As String) Handles Uc.dc
        Record("dc", st)
    End Sub
    Private Sub OnDebugSent(st As String) Handles Uc.DebugSent
        Record("DebugSent", st)
    End Sub
    Private Sub OnUCDebugInfo(info As String, ControllerID As Integer) Handles Uc.UCDebugInfo
        Record("UCDebugInfo", info, ControllerID)
    End Sub
    Private Sub OnAnError(Err As ErrorTrt) Handles Uc.AnError
        Record("AnError", Err.Number, Err.Description, Err.Context)
    End Sub
    Private Sub OnPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Uc.PropertyChanged
        Record("PropertyChanged", e.PropertyName)
    End Sub
    Private Sub Onerrortrt(ErrorNumber As String, ErrDescription As String, location As String) Handles Uc.errortrt
        Record("errortrt", ErrorNumber, ErrDescription, location)
    End Sub
End Class

''' <summary>
''' The controller stand-in of stubs/, built beside the tests, as a process of its own.
''' </summary>
Public Class Controllers
    Implements IDisposable
    Public Const Port As Integer = 15502
    Private ReadOnly process As Process

    ''' <summary>
    ''' Over TCP on 127.0.0.1:Port, or over RTU on a pseudo-terminal linked at rtuPath.
    ''' </summary>
    Public Sub New(ByVal slaves As String, Optional ByVal rtuPath As String = Nothing)
        Dim link As String = If(rtuPath Is Nothing, "--tcp " & Port, "--rtu " & rtuPath)
        Dim info As New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "controllers"), link & " --slaves " & slaves)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardError = True
        process = Process.Start(info)
        Assert.Equal("controllers: ready", process.StandardError.ReadLine())
    End Sub

    ''' <summary>
    ''' A "set SLAVE REGISTER values..." or "event SLAVE FUNCTION REGISTER values..." line.
    ''' </summary>
    Public Sub Send(ByVal line As String)
        process.StandardInput.WriteLine(line)
        process.StandardInput.Flush()
        Threading.Thread.Sleep(100)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
        process.WaitForExit()
    End Sub
End Class

''' <summary>
''' The driver's trace, read from what the process writes on its standard error.
''' </summary>
Public Module StandardError
    Private Declare Function dup Lib "libc.so.6" (ByVal fd As Integer) As Integer
    Private Declare Function dup2 Lib "libc.so.6" (ByVal fd As Integer, ByVal fd2 As Integer) As Integer
    Private Declare Function creat Lib "libc.so.6" (ByVal path As String, ByVal mode As Integer) As Integer
    Private Declare Function close Lib "libc.so.6" (ByVal fd As Integer) As Integer

    ''' <summary>
    ''' The driver's trace lines of the calls made while the action runs.
    ''' </summary>
    Public Function Trace(ByVal action As Action) As String()
        Dim file As String = IO.Path.GetTempFileName()
        Dim saved As Integer = dup(2)
        Dim fd As Integer = creat(file, &O644)
        dup2(fd, 2)
        close(fd)
        Try
            action()
        Finally
            dup2(saved, 2)
            close(saved)
        End Try
        Return IO.File.ReadAllLines(file).Where(Function(l) l.StartsWith("modbusm: ")).Select(Function(l) l.Substring(9)).ToArray()
    End Function
End Module
