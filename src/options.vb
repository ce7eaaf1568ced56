' Holds shared settings as module fields that the whole assembly can read and write, each starting
' at its type default until assigned.
Option Strict Off
Option Explicit On
Module options
    Public Com_ShowCommands As Boolean
    Public PingTimeout As Long
    Public PingAsync As Boolean
    Public WaitFirstPing As Byte
    Public woReconnect As Boolean
    Public isDBCom1 As Boolean
    Public isDBCom2 As Boolean
    Public isDBCom4 As Boolean
    Public isDBCom8 As Boolean
    Public WaitNextPing As Integer
End Module
