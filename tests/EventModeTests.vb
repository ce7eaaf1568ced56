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
End Class
