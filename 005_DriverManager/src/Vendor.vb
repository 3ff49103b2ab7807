''' <summary>
''' Groups Device objects under one vendor name, built from DriverFile records. The constructor
''' takes the vendor name from the first record, then passes that record to AddDevice. AddDevice
''' looks for a device with the same name, ignoring case. If it finds one, it adds the record to it
''' as a revision; if not, it creates a new Device. The class also offers sorted access to its
''' devices and filtering by vendor name and device type.
''' </summary>
Public Class Vendor 'Vendor of several Devices
    Implements IComparable
    Public Name As String = ""
    Public Devices As New List(Of Device)

    Public Sub New()
    End Sub
    Public Sub New(Data As DriverFile)
        Name = Data.Vendor
        AddDevice(Data)
    End Sub
    Public Function Clone() As Vendor
        ' A shallow copy: the clone's list holds the same Device objects, so changing a device
        ' through one vendor also changes it in the other.
        Dim tm As New Vendor
        tm.Name = Name
        tm.Devices.AddRange(Devices)
        Return tm
    End Function
    ''' <summary>
    ''' Compare this vendor with another object by name, only Vendor to Vendor.
    ''' Any other object throws an ArgumentException.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf obj Is Vendor Then
            Dim temp As Vendor = obj
            Return Me.Name.CompareTo(temp.Name)
        Else
            Throw New ArgumentException("object is not a Vendor")
        End If
    End Function
    ''' <summary>
    ''' Shared by all Vendor instances, not held per instance. AddDevice sets it just before
    ''' Devices.Find, so that SameDevice, used as the Find predicate, has a name to compare with.
    ''' </summary>
    Private Shared TestName As String
    Public Function SameDevice(Dev As Device) As Boolean
        If TestName.ToLower = Dev.GetName.ToLower Then Return True
        Return False
    End Function
    Public Sub AddDevice(Data As DriverFile)
        ' A record with no device name is skipped. This also keeps TestName from being Nothing
        ' when SameDevice calls ToLower on it.
        If Data.Device Is Nothing Then Exit Sub
        TestName = Data.Device
        Dim dd As Device = Devices.Find(AddressOf SameDevice)
        If IsNothing(dd) Then
            Devices.Add(New Device(Data))
        Else
            dd.AddRevision(Data)
        End If
    End Sub
    Public Sub SetName(name As String)
        Me.Name = name
    End Sub
    Public Function GetName() As String
        Return Name
    End Function
    Public Function GetDevices() As List(Of Device)
        ' Sorts the Devices list itself, in place, on every call, using Device's own comparison,
        ' so the order of the field changes as a side effect.
        Devices.Sort()
        Return Devices
    End Function

    Public Function HasDevice(dev As Device) As Boolean
        ' Compares names exactly, so case matters here, unlike in SameDevice.
        Return GetDevices IsNot Nothing AndAlso GetDevices.Count > 0 AndAlso GetDevices.Any(Function(x) x.Name = dev.Name)
    End Function

    Public Function HasCommandsOfType(typeIR As Boolean, typeSerial As Boolean) As Boolean
        For Each d In Devices
            If d.HasCommandsOfType(typeIR, typeSerial) Then Return True
        Next
        Return False
    End Function

    Public Function IsFilterNameCondition(filterName As String, filterType As String) As Boolean
        If filterName Is Nothing Then filterName = String.Empty
        ' A blank vendor name never matches. An empty or Nothing filterName matches any non-blank
        ' name, because Contains("") is True.
        Dim output = Not String.IsNullOrWhiteSpace(Name) AndAlso Name.ToLower.Contains(filterName.ToLower)
        Try
            If output Then
                Dim DeviceTypeList As List(Of String) = GetDeviceTypeList()
                ' If the devices list no types, only the name test counts. Otherwise at least one
                ' type must contain filterType, ignoring case.
                If DeviceTypeList IsNot Nothing AndAlso DeviceTypeList.Count > 0 Then
                    If filterType Is Nothing Then filterType = String.Empty
                    output = DeviceTypeList.Any(Function(x) x.ToLower.Contains(filterType.ToLower))
                End If
            End If
        Catch ex As Exception
        End Try
        Return output
    End Function
    Public Function GetDeviceTypeList() As List(Of String)
        Dim output As New List(Of String)
        Try
            If Devices IsNot Nothing AndAlso Devices.Count > 0 Then
                ' Joins every device's type list into one flat list, and duplicates are kept.
                output = (From x As Device In Devices Select deviceTypes = x.GetDeviceTypeList).SelectMany(Function(x) x).ToList()
            End If
        Catch ex As Exception
        End Try
        Return output
    End Function
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
