''' <summary>
''' Pairs an alert's severity level with its text, both as public fields.
''' </summary>
Public Structure Alerts
    Public _sevirity As AlertsSevirity
    Public _value As String
End Structure
