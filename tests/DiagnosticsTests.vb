Public Class DiagnosticsTests
    <Fact>
    Public Sub DebugFlagsReportTheFramesSentAndErrorsReachAnError()
        Using controllers As New Controllers("1"), host As New Host(Sub(uc)
                                                                          uc.wantDebug = True
                                                                          uc.isDBCom1 = True
                                                                          uc.isDBCom4 = True
                                                                      End Sub)
            Try
                host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
                Dim data() As Short = {&H1234, 5}
                host.Uc.WriteOnce(1, 16, 33, 2, data, "W1", 0, False)
                host.WaitFor("DebugSent|1 10 00 20 00 2 4 12 34 00 05")
                host.WaitFor("dc|1 10 00 20 00 2 4 12 34 00 05")
                host.Uc.AddLoop("K1", 1, 3, 10, 1, data)
                Assert.Contains(host.Events(), Function(e) e.StartsWith("UCDebugInfo|") And e.EndsWith(" Addloop K1|0"))
                ' More than 128 registers: the length is corrected and the correction reported.
                Dim big(130) As Short
                host.Uc.WriteOnce(1, 16, 40, 130, big, "W2", 0, False)
                host.WaitFor("AnError|--1|")
            Finally
                host.Uc.isDBCom1 = False
                host.Uc.isDBCom4 = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PropertyChangedTellsOfPauseResetAndDelays()
        Using host As New Host()
            host.Uc.ShouldPause = True
            host.Uc.ShouldPause = True
            host.Uc.ResetTibbo = True
            host.Uc.Delay = 50
            host.Uc.Delay = 50
            host.Uc.RetryDelay = 10
            host.Uc.ShouldPause = False
            Assert.Equal(New String() {"PropertyChanged|ShouldPause", "PropertyChanged|ResetTibbo", "PropertyChanged|Delay",
                                       "PropertyChanged|Delay", "PropertyChanged|RetryDelay", "PropertyChanged|ShouldPause"}, host.Events())
        End Using
    End Sub
End Class
