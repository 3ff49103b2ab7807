''' <summary>
''' Groups one manufacturer's devices, built up from driver files. Each driver file either creates a
''' new device or adds a revision to the existing device whose name matches, ignoring case. Vendors
''' sort by name and answer filter queries by vendor name and device type. AddDevice matches through
''' the shared TestName field, which it sets just before searching, so SameDevice only works as that
''' search's predicate.
''' </summary>
Public Class Vendor
    Implements IComparable
    Public Name As String = ""
    Public Devices As New List(Of Device)
#Region "Constructor"
    Public Sub New()
    End Sub
    Public Sub New(ByVal data As DriverFile)
        Name = data.Vendor
        AddDevice(data)
    End Sub
#End Region

    ''' <summary>
    ''' The new vendor gets its own list holding the same Device objects, so a change to a device
    ''' shows in both vendors.
    ''' </summary>
    Public Function Clone() As Vendor
        Dim v As New Vendor
        v.Name = Name
        v.Devices.AddRange(Devices)
        Return v
    End Function
#Region "IComparable"
    ''' <summary>
    ''' Orders by Name using culture-sensitive string comparison; a non-Vendor argument throws
    ''' ArgumentException.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf obj Is Vendor Then
            Dim d2 As Vendor = CType(obj, Vendor)
            Dim Result As Integer = Name.CompareTo(d2.Name)
            Return Result
        Else
            Throw New ArgumentException("object is not a Vendor")
        End If
    End Function
#End Region
    Private Shared TestName As String
    Public Function SameDevice(Dev As Device) As Boolean
        If TestName.ToLower = Dev.GetName.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub AddDevice(driverFile As DriverFile)
        If driverFile.Device Is Nothing Then Return
        TestName = driverFile.Device
        Dim dev As Device = Devices.Find(AddressOf SameDevice)
        If IsNothing(dev) Then
            Devices.Add(New Device(driverFile))
        Else
            dev.AddRevision(driverFile)
        End If
    End Sub
#Region "Get/Set"
    Public Sub SetName(name As String)
        Me.Name = name
    End Sub
    Public Function GetName() As String
        Return Name
    End Function
    ''' <summary>
    ''' Sorts the list in place on every call and returns the live list, not a copy.
    ''' </summary>
    Public Function GetDevices() As List(Of Device)
        Devices.Sort()
        Return Devices
    End Function
    Public Function HasDevice(dev As Device) As Boolean
        Dim devices As List(Of Device) = GetDevices()
        ' Matches on an exact, case-sensitive Name, unlike the case-insensitive match that
        ' AddDevice uses.
        If devices Is Nothing OrElse devices.Count < 1 OrElse Not devices.Any(Function(x) x.Name = dev.Name) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function HasCommandsOfType(ByVal typeIR As Boolean, ByVal typeSerial As Boolean) As Boolean
        For Each dev As Device In Devices
            If dev.HasCommandsOfType(typeIR, typeSerial) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' The vendor name must be non-blank and contain filterName, ignoring case; a Nothing filter
    ''' counts as empty and matches every named vendor. If the devices report any types, at least
    ''' one must also contain filterType; with no types, the name test alone decides.
    ''' </summary>
    Public Function IsFilterNameCondition(filterName As String, filterType As String) As Boolean
        If filterName Is Nothing Then filterName = String.Empty
        Dim res As Boolean = Not String.IsNullOrWhiteSpace(Name) AndAlso Name.ToLower.Contains(filterName.ToLower)
        Try
            If res Then

                Dim devTypes As List(Of String) = GetDeviceTypeList()
                If (Not devTypes Is Nothing AndAlso devTypes.Count > 0) Then

                    If filterType Is Nothing Then filterType = String.Empty
                    res = devTypes.Any(Function(x) x.ToLower.Contains(filterType.ToLower))

                End If
            End If
        Catch ex As Exception

        End Try
        Return res
    End Function
    ''' <summary>
    ''' Concatenates the type lists of all devices, keeping duplicates; an empty device list gives
    ''' an empty list.
    ''' </summary>
    Public Function GetDeviceTypeList() As List(Of String)
        Dim resultList As New List(Of String)
        Try
            If Devices Is Nothing OrElse Devices.Count <= 0 Then Return resultList


            resultList = Devices.SelectMany(Function(x) x.GetDeviceTypeList()).ToList()
        Catch ex As Exception

        End Try
        Return resultList
    End Function
#End Region
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
