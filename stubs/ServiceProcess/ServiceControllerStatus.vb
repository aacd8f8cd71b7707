' Stands in for Windows' service control manager (System.ServiceProcess) on this machine: the
' states a service can be in, with the framework's values.
Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
    ContinuePending = 5
    PausePending = 6
    Paused = 7
End Enum
