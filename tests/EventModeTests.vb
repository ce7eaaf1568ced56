Public Class EventModeTests
    <Fact>
    Public Sub EachFrameRaisesTheEventOfItsFunctionCode()
        Using controllers As New Controllers("1,2"), host As New Host()
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
            host.Uc.StartListen()
            Threading.Thread.Sleep(1000)
            controllers.Send("event 1 16 5 1 2 3")
            host.WaitFor("GotEvent|1|1 2 3|3")
            controllers.Send("event 2 6 7 9")
            host.WaitFor("NeedPolling|2|9|1")
            controllers.Send("event 1 5 8 255")
            host.WaitFor("AlarmOnBus2|1|255|1")
            host.Uc.StopListen()
        End Using
    End Sub

    <Fact>
    Public Sub TheKeepAliveReopensASilentLinkAndListensAgain()
        Using controllers As New Controllers("1"), host As New Host(Sub(uc)
                                                                          uc.EventModeKeepAliveYesNo = True
                                                                          uc.EventModeKeepAlive = 2
                                                                      End Sub)
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
            host.Uc.DebugLevel = UCModbusNet.DebugLevelType.Functional
            Dim trace As String = String.Join(",", StandardError.Trace(
                Sub()
                    host.Uc.StartListen()
                    ' The link is opened again WaitFirstPing (5 s) after it was last opened.
                    Threading.Thread.Sleep(6000)
                End Sub).Select(Function(l) l.Split(" "c)(0)))
            Assert.Matches("StartEventMode.*StopEventMode.*CloseConnection.*ConnectDDS.*StartEventMode", trace)
        End Using
    End Sub
End Class
