''' <summary>
''' Running states reported by sites and application pools, including Unknown.
''' </summary>
Public Enum RunningState
    Started
    Starting
    Stopped
    Stopping
    Unknown
End Enum
