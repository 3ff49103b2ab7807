' Stand-in for the drivers server, which is not in this code base. It serves a server folder:
' ConfigDriversStruct.xml (the server's catalogue, as DriverUtl.SerializeConfigDrivers writes it)
' and the driver files named vendor_device_revision (as Drivers.WriteDriverFile writes them).
Imports System.IO

Public Class FolderDriversGetter
    Implements IConfigDriversGetter

    Private ReadOnly _folder As String

    Public Sub New(folder As String)
        _folder = folder
    End Sub

    Public ReadOnly Property IsPublic As Boolean Implements IConfigDriversGetter.IsPublic
        Get
            Return True
        End Get
    End Property

    ''' <summary>The server's catalogue, or Nothing when the folder has none.</summary>
    Public Function GetConfigDrivers() As Stream Implements IConfigDriversGetter.GetConfigDrivers
        Return OpenFile(Drivers.CONFIG_DRIVERS_STRUCT)
    End Function

    ''' <summary>One driver file, or Nothing when the server has no such file.</summary>
    Public Function GetDriverFile(driverFileName As String) As Stream Implements IConfigDriversGetter.GetDriverFile
        Return OpenFile(DriverUtl.ReplaceIllegalFileNameCharacters(driverFileName))
    End Function

    Private Function OpenFile(name As String) As Stream
        Dim filePath = Path.Combine(_folder, name)
        If Not File.Exists(filePath) Then Return Nothing
        Return New MemoryStream(File.ReadAllBytes(filePath))
    End Function
End Class
