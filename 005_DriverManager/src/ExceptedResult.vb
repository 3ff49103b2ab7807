''' <summary>
''' Bundles a command's status, comparison operator, status key and command string.
''' </summary>
Public Structure ExceptedResult
    Public _CommandStatus As CommandStatus
    Public _ResultOperator As ResultOperators
    Public _statusKey As String
    Public _commandString As String
End Structure
