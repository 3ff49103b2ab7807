''' <summary>
''' Supplies driver configuration as streams: an overall config, individual named driver files, and
''' a public flag.
''' </summary>
Public Interface IConfigDriversGetter
    Function GetConfigDrivers() As IO.Stream
    Function GetDriverFile(driverFileName As String) As IO.Stream

    ReadOnly Property IsPublic As Boolean
End Interface
