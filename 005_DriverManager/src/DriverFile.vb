Imports KUtils
Imports KConfigData
Imports KDefaultsDataConverter

''' <summary>
''' A value type: assigning or passing a DriverFile copies its fields, but Commands, Queries and
''' Groups are references, so every copy shares the same lists and a change made through one
''' copy shows in all.
''' </summary>
Public Structure DriverFile
    Public Vendor As String         ' The property contains vendor name
    Public Device As String         ' The property contains device name
    Public Revision As String       ' The property contains revision name
    Public RevisionDate As Date     ' The property contains creation date
    Public DeviceType As String     ' The property contains device type
    Public Commands As List(Of Command)         ' The list contains all commands in this driver
    Public SerParams As SerialParams            ' The property contains serial command parameters
    Public EthParams As EthernetProperties      ' The property contains ethernet command parameters
    Public Queries As List(Of Query)            ' The list contains all queries in this driver
    Public PowerOn As String
    Public PowerOff As String
    Public Groups As List(Of String)          ' The list contains all groups in this driver
    ''' <summary>
    ''' Driver source property.
    ''' </summary>
    Public Property IsKTouch As Boolean

End Structure
