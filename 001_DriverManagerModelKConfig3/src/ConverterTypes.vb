' Defines the types that group driver definitions: a record for a duplicate command or query found
' in a file, a set of connection-interface flags, and a Device that collects revisions by name. A
' Device is built from DriverFile data through AddRevision. AddRevision either creates a new
' revision or merges the data into an existing one with the same name. Revision lookup relies on
' the shared TestName field, which is set just before List.Find calls SameRevision. Sorting,
' latest-revision selection and filtering all read the revision list.
Imports KConfigData.basic

''' <summary>
''' Holds the identifying fields of a command or query plus the file it came from; Result is an
''' integer status that callers set.
''' </summary>
Public Class DuplicateCommandData

    Public Property IsQuery As Boolean
    Public Property FileName As String

#Region "command data"
    Public Property Vendor As String
    Public Property Device As String
    Public Property Revision As String
    Public Property Command As String
#End Region

#Region "status"
    Public Property Result As Integer
#End Region

    Public Sub New()

    End Sub

    Public Sub New(ByVal isQuery As Boolean, ByVal fileName As String, ByVal vendor As String, ByVal device As String, ByVal revision As String, ByVal command As String)
        Me.IsQuery = isQuery
        Me.FileName = fileName
        Me.Vendor = vendor
        Me.Device = device
        Me.Revision = revision
        Me.Command = command
    End Sub
End Class

Public Class ConnectionInterfaces

    Public Sub New()

    End Sub

    ''' <summary>
    ''' All three flags start True, so a new instance enables every interface until a caller clears
    ''' one.
    ''' </summary>
    Public Property HasIR As Boolean = True
    Public Property HasSerial As Boolean = True
    Public Property HasEthernet As Boolean = True

End Class

Public Class Device
    Implements IComparable
    Public Name As String = ""
    Public Revisions As List(Of Revision) = New List(Of Revision)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Takes the name from the data and seeds the revision list; if Data.Revision is Nothing, no
    ''' revision is added.
    ''' </summary>
    Public Sub New(ByVal Data As DriverFile)
        Name = Data.Device
        AddRevision(Data)
    End Sub

    Public Function Clone() As Device
        Dim c As Device = New Device
        c.Name = Name
        ' The new list shares the same Revision objects, so changing a revision through one device
        ' shows in the clone too.
        c.Revisions.AddRange(Revisions)
        Return c
    End Function

    ''' <summary>
    ''' Orders devices by Name with String.CompareTo, so sorting a list of devices sorts by name;
    ''' any argument that is not a Device throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj Is Device Then
            Dim v As Device = CType(obj, Device)
            Dim test As Integer = Name.CompareTo(v.Name)
            Return test
        Else
            Throw New ArgumentException("object is not a Device")
        End If
    End Function

    ''' <summary>
    ''' Returns the new or merged revision, or Nothing when data.Revision is Nothing. A new revision
    ''' gets CreationDate set to now. A matching revision keeps its date, gains the commands and
    ''' queries, and has DeviceType and ParamSet overwritten.
    ''' </summary>
    Public Function AddRevision(ByVal data As DriverFile) As Revision
        Dim result As Revision = Nothing
        If data.Revision IsNot Nothing Then
            ' This must be set before Find, because SameRevision reads the shared field rather
            ' than taking a name.
            TestName = data.Revision
            Dim Rev As Revision = Revisions.Find(AddressOf SameRevision)
            If Rev Is Nothing Then
                result = New Revision(data)
                result.CreationDate = Date.Now
                Revisions.Add(result)
            Else
                Rev.AddCommands(data)
                Rev.AddQueries(data)
                Rev.DeviceType = data.DeviceType
                Rev.ParamSet = data.ParamSet
                result = Rev
            End If
        End If
        Return result
    End Function

    Public Sub SetName(ByVal name As String)
        Me.Name = name
    End Sub

    Public Function GetName() As String
        Return Name
    End Function

    ''' <summary>
    ''' Shared by every Device instance, not kept per device.
    ''' </summary>
    Private Shared TestName As String
    Public Function SameRevision(ByVal Rev As Revision) As Boolean
        ' Matching ignores case, so "Rev1" matches "rev1".
        If TestName.ToLower() = Rev.GetName().ToLower() Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetRevisions() As List(Of Revision)
        ' Sorts the stored list in place with Revision's own comparison and returns that same
        ' list.
        Revisions.Sort()
        Return Revisions
    End Function

    Public Function GetLatestRevision() As Revision
        Dim result As Revision = Nothing
        If Revisions IsNot Nothing AndAlso Revisions.Count > 0 Then
            ' Picks the newest CreationDate; OrderByDescending is stable, so among equal dates the
            ' one earliest in the list wins.
            result = Revisions.OrderByDescending(Function(x) x.CreationDate).FirstOrDefault
        End If
        Return result
    End Function

    Public Function HasCommandsOfType(ByVal typeIR As Boolean, ByVal typeSerial As Boolean) As Boolean
        For Each rev As Revision In Revisions
            If rev.HasCommandsOfType(typeIR, typeSerial) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The device matches when Name is not blank and contains filterName, ignoring case; a Nothing
    ''' filterName acts as empty and matches any such name. If revisions exist, at least one
    ''' DeviceType must also contain filterType. For example, "Projector X" with "proj" and "" gives
    ''' True. An exception leaves the result from the name test.
    ''' </summary>
    Public Function IsFilterNameCondition(ByVal filterName As String, ByVal filterType As String) As Boolean
        If filterName Is Nothing Then
            filterName = String.Empty
        End If
        Dim result As Boolean = Not String.IsNullOrWhiteSpace(Name) AndAlso Name.ToLower.Contains(filterName.ToLower)
        Try
            If result Then
                Dim devList As List(Of String) = GetDeviceTypeList()
                If devList IsNot Nothing AndAlso devList.Count > 0 Then
                    If filterType Is Nothing Then
                        filterType = String.Empty
                    End If
                    result = devList.Any(Function(x) x.ToLower.Contains(filterType.ToLower))
                End If
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function


    Public Function GetDeviceTypeList() As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        If Revisions IsNot Nothing AndAlso Revisions.Count > 0 Then
            ' Holds one entry per revision, so the list can contain repeats; it is empty when
            ' there are no revisions.
            result = Revisions.Select(Function(x) x.DeviceType).ToList()
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns Name, so lists that show a Device display its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
