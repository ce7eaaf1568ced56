<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LifeCycleTests
    <Fact>
    Public Sub InitStartsBothThreadsAndTerminateEndsThem()
        Dim host As New Host()
        Dim data() As Short = {0}
        Assert.Equal(FileVersionInfo.GetVersionInfo(GetType(UCModbusNet).Assembly.Location).FileVersion, host.Uc.GetVersion)
        ' Not connected: ToSend sends the poll as a simulated transaction and SendEvents raises the
        ' error position.
        host.Uc.AddLoop("K1", 1, 3, 10, 1, data)
        host.WaitFor("TPLLoopPosition|K1|")
        host.Uc.RemoveALLLoop()
        host.Uc.UserControl_Terminate()
        host.Clear()
        host.Uc.AddLoop("K2", 1, 3, 10, 1, data)
        Threading.Thread.Sleep(1000)
        Assert.Empty(host.Events())
    End Sub

    <Fact>
    Public Sub RemovedLoopsLeaveThePollingQueueWithTheirLoopData()
        Using host As New Host()
            Dim data() As Short = {0}
            host.Uc.AddLoop("A", 1, 3, 10, 1, data)
            host.Uc.AddLoop("A", 1, 3, 20, 1, data)
            host.Uc.AddLoop("B", 1, 3, 30, 1, data)
            host.Uc.RemoveLoop("A")
            host.WaitFor("TPLLoopPosition|B|")
            Host.WaitUntil(Function() host.Uc.PollingQueueNotEmpty(), 5, "B was dropped")
            host.Uc.MarkCtlInError("B")
            Assert.DoesNotContain(host.Events(), Function(e) e.StartsWith("errortrt"))
            Host.WaitUntil(Function()
                               host.Uc.MarkCtlInError("A")
                               Return host.Events().Any(Function(e) e.StartsWith("errortrt|"))
                           End Function, 5, "the loop data of A stays")
            host.Uc.RemoveLoop("B")
            Host.WaitUntil(Function() Not host.Uc.PollingQueueNotEmpty(), 5, "B stays polled")
        End Using
    End Sub
End Class
