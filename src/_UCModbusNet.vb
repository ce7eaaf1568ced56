''' <summary>
''' The calls of UCModbusNet that a host makes to start it and to check its state.
''' </summary>
Public Interface _UCModbusNet
    Function PollingQueueNotEmpty() As Boolean
    Sub Init()
    Sub InitializeTimers()
    Sub InitializeVariables()
    Sub InitializeThreadsAndMutexes()
    Function IsAppThread() As Boolean
End Interface
