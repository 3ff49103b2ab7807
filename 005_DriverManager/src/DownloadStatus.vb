''' <summary>
''' Tracks where a download stands: not begun, in progress, succeeded or failed.
''' </summary>
Public Enum DownloadStatus
    NotStarted
    DowloadingNow
    DowloadingSuccess
    DownloadingFailed
End Enum
