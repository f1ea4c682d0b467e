''' <summary>
''' Members number from zero in declared order, so inserting one renumbers those after it.
''' </summary>
Public Enum DownloadStatus
    Queued
    Downloading
    Paused
    Completed
    Failed
    Scheduled ' Indicates a download is waiting for its scheduled start time
End Enum

''' <summary>
''' None is zero, so an unassigned variable of this type holds None.
''' </summary>
Public Enum SchedulerPostAction
    None
    DisconnectInternet
    ShutdownComputer
End Enum
