' Stand-in for udp_conf.exe, the configuration tool of the serial-to-Ethernet servers: it only
' appends its command line to udp_conf.log beside it.
Module Program
    Sub Main()
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        IO.File.AppendAllText(IO.Path.Combine(folder, "udp_conf.log"), Microsoft.VisualBasic.Command() & Environment.NewLine)
    End Sub
End Module
