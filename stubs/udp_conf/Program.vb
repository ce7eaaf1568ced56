' Stand-in for udp_conf.exe, the configuration tool of the serial-to-Ethernet servers, and (copied
' as Msg.exe) for the message tool that ConnectModem starts: it only appends its command line to a
' log beside it named after its own file (udp_conf.log, Msg.log).
Module Program
    Sub Main()
        Dim file As String = Reflection.Assembly.GetExecutingAssembly().Location
        IO.File.AppendAllText(IO.Path.ChangeExtension(file, ".log"), Microsoft.VisualBasic.Command() & Environment.NewLine)
    End Sub
End Module
