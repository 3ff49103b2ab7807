''' <summary>
''' Three severity levels an Alerts value can carry: WARNING, CRITICAL and ERR.
''' </summary>
Public Enum AlertsSevirity
    WARNING
    CRITICAL
    ERR
End Enum
