Public Class SyncTests
    <Fact>
    Public Sub ReadSyncReturnsTheRegistersOrTheErrorOfASilentController()
        Using controllers As New Controllers("1"), host As New Host()
            ' Controller 1 is primed so that registers 20 and 21 hold 11 and 12, which the read of
            ' unit 1 below must return in that order.
            controllers.Send("set 1 20 11 12")
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 300, 0)
            Dim answer() As Short = Nothing
            Assert.Equal(0S, host.Uc.ReadSync(1, 3, 20, 2, "R1", answer))
            Assert.Equal(New Short() {11, 12}, answer)
            ' Only controller "1" exists, so unit 2 never answers and ReadSync reports 110.
            Assert.Equal(110S, host.Uc.ReadSync(2, 3, 20, 2, "R2", answer))
        End Using
    End Sub

    <Fact>
    Public Sub WriteSyncReturnsZeroOrTheErrorOfASilentController()
        Using controllers As New Controllers("1"), host As New Host()
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 300, 0)
            Dim data() As Short = {77}
            Dim answer() As Short = Nothing
            Assert.Equal(0S, host.Uc.WriteSync(1, 16, 30, 1, data, "S1", answer))
            ' Reading register 30 back from unit 1 confirms that the write changed the
            ' controller's register.
            host.Uc.ReadSync(1, 3, 30, 1, "R1", answer)
            Assert.Equal(New Short() {77}, answer)
            ' Unit 2 is silent here too, and WriteSync reports the same 110 as ReadSync.
            Assert.Equal(110S, host.Uc.WriteSync(2, 16, 30, 1, data, "S2", answer))
        End Using
    End Sub
End Class
