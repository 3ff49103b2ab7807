''' <summary>
''' Supplies streams for the driver configuration and for individual driver files, plus a public
''' flag.
''' </summary>
Public Interface IConfigDriversGetter
    Function GetConfigDrivers() As IO.Stream
    Function GetDriverFile(ByVal driverFileName As String) As IO.Stream
    ReadOnly Property IsPublic() As Boolean
End Interface
