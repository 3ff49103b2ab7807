' Groups the revisions of one driver device under its name and merges incoming DriverFile data
' into them. AddRevision looks up a revision by name through the SameRevision predicate, which
' reads the shared TestName field, so TestName must be set before each Find. A matching revision
' receives the file's commands and queries; otherwise a new Revision is built from the file.
' Devices sort by name, and the latest-revision, command-type and device-type filter queries all
' work over the Revisions list.
Imports System.Collections.Generic

Public Class Device
    Implements IComparable

    Public Name As String ' Driver Device
    Public Revisions As List(Of Revision)   'driver revision list
    ''' <summary>
    ''' Search key for SameRevision. AddRevision sets it right before each Find, and being Shared it
    ''' is common to every Device instance.
    ''' </summary>
    Private Shared TestName As String

    Sub New()
        Me.Name = "" 'default blank
        Revisions = New List(Of Revision)
    End Sub

    ''' <summary>
    ''' Builds a device from a file and seeds it with that file's revision; if Data.Revision is
    ''' Nothing, the device starts with no revisions.
    ''' </summary>
    Sub New(ByVal Data As DriverFile)
        Me.Name = Data.Device
        Revisions = New List(Of Revision)
        AddRevision(Data)
    End Sub

    ''' <summary>
    ''' Shallow copy: the new device gets its own list, but it holds the same Revision objects, so
    ''' an edit to a revision shows through both devices.
    ''' </summary>
    Function Clone() As Device
        Dim Device As Device = New Device()
        Device.Name = Me.Name
        Device.Revisions.AddRange(Me.Revisions)
        Return Device
    End Function

    ''' <summary>
    ''' Orders devices by Name with String.CompareTo, which is culture-aware. Nothing or any
    ''' non-Device argument raises ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If (TypeOf (obj) Is Device) Then
            Dim objDevice As Device = obj
            Return Me.Name.CompareTo(objDevice.Name)
        Else
            Throw New ArgumentException(("object is not a Device"))
        End If
    End Function

    Public Function AddRevision(ByVal data As DriverFile) As Revision
        Dim NewRev As Revision = Nothing
        ' A file without a revision name adds nothing and returns Nothing.
        If Not data.Revision Is Nothing Then
            TestName = data.Revision
            ' Revision names match ignoring case, so a file revision named A1 merges into an
            ' existing a1.
            Dim Rev As Revision = Me.Revisions.Find(AddressOf SameRevision)
            If Rev Is Nothing Then
                NewRev = New Revision(data)
                ' A new revision is stamped with the current time, which overrides the file's
                ' RevisionDate, so it sorts as the newest.
                NewRev.CreationDate = DateTime.Now
                Me.Revisions.Add(NewRev)
            Else
                ' Commands are merged before queries, and both merges may ask the user about
                ' conflicting duplicates.
                Rev.AddCommands(data)
                Rev.AddQueries(data)
                NewRev = Rev
            End If
        End If
        Return NewRev
    End Function

#Region "Get/Set Functions"

    Public Sub SetName(ByVal name As String)
        Me.Name = name
    End Sub

    Public Function GetName() As String
        Return Me.Name
    End Function

    Public Function SameRevision(ByVal Rev As Revision) As Boolean
        If TestName.ToLower = Rev.GetName.ToLower Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sorts the live list in place, newest first as Revision.CompareTo orders it, and returns that
    ''' list, not a copy.
    ''' </summary>
    Public Function GetRevisions() As List(Of Revision)
        Me.Revisions.Sort()
        Return Me.Revisions
    End Function

    Public Function GetLatestRevision() As Revision
        Dim retVal As Revision = Nothing
        If Me.Revisions IsNot Nothing AndAlso Me.Revisions.Count > 0 Then
            ' Picks by CreationDate alone. Order By is stable, so among equal dates the
            ' earliest-added revision is returned.
            retVal = (From x In Revisions Order By x.CreationDate Descending).FirstOrDefault
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns True as soon as any revision reports the requested type, based on each revision's
    ''' cached type flags.
    ''' </summary>
    Public Function HasCommandsOfType(ByVal typeIR As Boolean, ByVal typeSerial As Boolean) As Boolean
        For Each revision As Revision In Me.Revisions
            If revision.HasCommandsOfType(typeIR, typeSerial) Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

    Public Function IsFilterNameCondition(ByVal filterName As String, ByVal filterType As String) As Boolean
        If filterName Is Nothing Then
            filterName = String.Empty
        End If
        ' Name must be non-blank and contain filterName ignoring case; for example, Projector X
        ' passes with proj.
        Dim corresponds As Boolean = (Not String.IsNullOrWhiteSpace(Name)) AndAlso Name.ToLower.Contains(filterName.ToLower)
        Try
            If corresponds Then
                Dim devicesTypes As List(Of String) = GetDeviceTypeList()
                ' The type filter applies only when the device has revisions. In that case some
                ' revision's DeviceType must contain filterType, and an empty filterType matches
                ' any non-null type. If an exception occurs, the name result stands.
                If devicesTypes IsNot Nothing AndAlso devicesTypes.Count > 0 Then
                    If filterType Is Nothing Then
                        filterType = String.Empty
                    End If
                    corresponds = devicesTypes.Any(Function(x) x.ToLower.Contains(filterType.ToLower))
                End If
            End If
        Catch ex As Exception
            'do nothing
        End Try

        Return corresponds
    End Function

    ''' <summary>
    ''' Lists one DeviceType per revision, duplicates included; the list is empty when there are no
    ''' revisions.
    ''' </summary>
    Public Function GetDeviceTypeList() As List(Of String)
        Dim devicesTypes As List(Of String) = New List(Of String)
        If Me.Revisions IsNot Nothing AndAlso Me.Revisions.Count > 0 Then
            devicesTypes = (From x In Revisions Select x.DeviceType).ToList
        End If
        Return devicesTypes
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
