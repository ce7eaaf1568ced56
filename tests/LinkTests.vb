Public Class LinkTests
    <Fact>
    Public Sub ConnectOnCom1ReachesTheRtuControllers()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "uc-com1-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MODBUSM_COM1", path)
        Using controllers As New Controllers("1", path), host As New Host()
            controllers.Send("set 1 10 4 5")
            Assert.True(host.Uc.Connect(1, 9600, 0, 8, 1, 500, 0))
            Dim data() As Short = {0}
            host.Uc.AddLoop("R1", 1, 3, 10, 2, data)
            host.WaitFor("TPLChanged|R1|4 5")
        End Using
    End Sub

    <Fact>
    Public Sub ConnectModemDialsAListedModemOnly()
        Environment.SetEnvironmentVariable("MODBUSM_MODEMS", "Modem1;Modem2")
        Environment.SetEnvironmentVariable("MODBUSM_DIAL", "127.0.0.1:" & Controllers.Port)
        Using controllers As New Controllers("1"), host As New Host()
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Msg.exe"), host.Folder & "Msg.exe")
            Assert.False(host.Uc.ConnectModem("Other", "123", 500, 0))
            Host.WaitUntil(Function() IO.File.Exists(host.Folder & "Msg.log") AndAlso IO.File.ReadAllText(host.Folder & "Msg.log").Contains("No Such Modem Installed"), 10, "Msg.exe told nothing")
            Assert.True(host.Uc.ConnectModem("Modem2", "123", 500, 0))
            controllers.Send("set 1 10 6")
            Dim data() As Short = {0}
            host.Uc.AddLoop("M1", 1, 3, 10, 1, data)
            host.WaitFor("TPLChanged|M1|6")
        End Using
    End Sub

    <Fact>
    Public Sub ALinkThatCannotOpenRaises263ForEachLoopThenResetsTheServerAndConnects()
        Using host As New Host(Sub(uc)
                                   uc.woPing = False
                                   uc.WaitNextPing = 1
                                   uc.ResetTibbo = True
                               End Sub)
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "udp_conf.exe"), host.Folder & "udp_conf.exe")
            Dim data() As Short = {0}
            host.Uc.AddLoop("K1", 1, 3, 10, 1, data)
            host.Uc.AddLoop("IO5", 1, 3, 10, 1, data)
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
            host.WaitFor("TPLErrorLoop|263|K1")
            Assert.DoesNotContain(host.Events(), Function(e) e.StartsWith("TPLErrorLoop|263|IO5"))
            Using controllers As New Controllers("1")
                controllers.Send("set 1 10 3")
                host.WaitFor("TPLChanged|K1|3")
            End Using
            Assert.Contains("/ip:127.0.0.1 /cd:_LR /ex", IO.File.ReadAllLines(host.Folder & "udp_conf.log"))
        End Using
    End Sub

    <Fact>
    Public Sub AWaitNextPingOverHalfAMinuteWaitsWithoutAnError()
        Using host As New Host(Sub(uc) uc.WaitNextPing = 60)
            Dim data() As Short = {0}
            host.Uc.AddLoop("K1", 1, 3, 10, 1, data)
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
            Host.WaitUntil(Function() host.Events().Where(Function(e) e.StartsWith("TPLLoopPosition|K1|")).Count() >= 5, 10, "K1 is not polled")
            Assert.DoesNotContain(host.Events(), Function(e) e.StartsWith("AnError") Or e.StartsWith("errortrt"))
        End Using
    End Sub

    <Fact>
    Public Sub SetSerialCfgStartsUdpConfOverTcpAndReachesTheDriverOnASerialLink()
        Using controllers As New Controllers("1"), host As New Host()
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "udp_conf.exe"), host.Folder & "udp_conf.exe")
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
            Assert.Equal(0, host.Uc.SetSerialCfg(19200, 0, 8, 1, False))
            Assert.Equal("/ip:127.0.0.1 /cd:PBR4 /ex", IO.File.ReadAllText(host.Folder & "udp_conf.log").Trim())
        End Using
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "uc-com1-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MODBUSM_COM1", path)
        Using controllers As New Controllers("1", path), host As New Host()
            host.Uc.Connect(1, 9600, 0, 8, 1, 500, 0)
            Dim data() As Short = {0}
            host.Uc.AddLoop("R1", 1, 3, 10, 1, data)
            host.WaitFor("TPLChanged|R1|")
            host.Uc.DebugLevel = UCModbusNet.DebugLevelType.Functional
            Dim trace() As String = StandardError.Trace(Sub() Assert.Equal(0, host.Uc.SetSerialCfg(19200, 2, 8, 1, True)))
            Assert.Contains("setSerialCfg 1: 19200 E 8 1", trace)
        End Using
    End Sub

    <Fact>
    Public Sub SetPasswordInDLLHandsTheDriverFourBytes()
        Using controllers As New Controllers("1"), host As New Host()
            host.Uc.ConnectTCP("127.0.0.1", Controllers.Port, 500, 0)
            Dim data() As Short = {0}
            host.Uc.AddLoop("K1", 1, 3, 10, 1, data)
            host.WaitFor("TPLChanged|K1|")
            host.Uc.DebugLevel = UCModbusNet.DebugLevelType.Functional
            Dim trace() As String = StandardError.Trace(Sub()
                                                            host.Uc.SetPasswordInDLL(1, &H12345678)
                                                            host.Uc.SetPasswordInDLL(0, 5)
                                                        End Sub)
            Assert.Contains("setPassword 1: 12 34 56 78 activated 1", trace)
            Assert.Contains("setPassword 1: 00 00 00 05 activated 0", trace)
        End Using
    End Sub
End Class
