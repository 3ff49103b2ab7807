''' <summary>
''' Flags for the IR, serial and Ethernet connection interfaces, each set to True by default.
''' </summary>
Public Class ConnectionInterfaces
    Public Property HasIR As Boolean = True
    Public Property HasSerial As Boolean = True
    Public Property HasEthernet As Boolean = True
End Class
