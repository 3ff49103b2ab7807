''' <summary>
''' Holds a vendor, device and revision path, either given directly or parsed from a
''' backslash-separated string, and resolves it against the catalog from Drivers.GetInstance. The
''' lookups chain: GetRevision and GetLatestRevision call GetDevice, which calls GetVendor, so a
''' missing vendor or device gives Nothing at every level below it. ToString shows the same path
''' with spaced separators, stopping at the first empty part. The three fields are public, so
''' callers may also set them directly.
''' </summary>
Public Class DriverTreeNode

#Region "Members"
    Public strVendor As String
    Public strDevice As String
    Public strRevision As String
#End Region

#Region "Properties"
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' VB string equality treats Nothing as equal to "", so fields that are Nothing also
            ' count as empty here.
            Return _
                If(((strVendor = String.Empty) AndAlso (strDevice = String.Empty)) AndAlso (strRevision = String.Empty), True, False)
        End Get
    End Property
#End Region

#Region "Constructor"
    ' <summary>
    '   Constructor.
    ' </summary>
    Public Sub New()
        ' Splitting "" leaves every field empty, so a node built this way reports IsEmpty as True.
        Me.New("")
    End Sub

    Public Sub New(ByVal vendor As String, ByVal device As String, ByVal rev As String)
        strVendor = vendor
        strDevice = device
        strRevision = rev
    End Sub

    ' <summary>
    '   Constructor.
    ' </summary>
    Public Sub New(ByVal str As String)

        ' Parts beyond the third are ignored. For example, "V\D" gives vendor "V", device "D" and
        ' an empty revision.
        Dim parts As String() = Split(str, "\")

        strVendor = String.Empty
        strDevice = String.Empty
        strRevision = String.Empty

        If parts.Length >= 1 Then
            strVendor = parts(0)
        End If
        If parts.Length >= 2 Then
            strDevice = parts(1)
        End If
        If parts.Length >= 3 Then
            strRevision = parts(2)
        End If
    End Sub
#End Region

#Region "Methods"
    Public Overrides Function ToString() As String

        Dim strTmp As String = String.Empty

        ' Each level is appended only when every level above it is non-empty. A node with a device
        ' but no vendor prints "".
        If Not String.IsNullOrEmpty(strVendor) Then
            strTmp = strTmp & strVendor
            If Not String.IsNullOrEmpty(strDevice) Then
                strTmp = strTmp & " \ " & strDevice
                If Not String.IsNullOrEmpty(strRevision) Then
                    strTmp = strTmp & " \ " & strRevision
                End If

            End If
        End If

        Return strTmp
    End Function

    Public Function GetVendor() As Vendor
        Try
            For Each oVendor In Drivers.GetInstance.GetSortedVendors
                ' Vendor names match without regard to case, while device and revision names below
                ' must match exactly. Any exception during the scan is swallowed and the method
                ' returns Nothing.
                If oVendor.GetName IsNot Nothing AndAlso strVendor IsNot Nothing AndAlso oVendor.GetName.ToLower = strVendor.ToLower Then
                    Return (oVendor)
                End If
            Next
        Catch ex As Exception

        End Try
        Return (Nothing)
    End Function

    Public Function GetDevice() As Device
        Dim oVendor As Vendor = GetVendor()
        If oVendor Is Nothing Then
            Return (Nothing)
        End If
        For Each oDevice In oVendor.GetDevices
            If oDevice.GetName = strDevice Then
                Return (oDevice)
            End If
        Next
        Return (Nothing)
    End Function

    Public Function GetRevision() As Revision
        Dim oDevice As Device = GetDevice()
        If oDevice Is Nothing Then
            Return (Nothing)
        End If
        For Each rev In oDevice.GetRevisions
            If rev.GetName = strRevision Then
                Return (rev)
            End If
        Next
        Return (Nothing)
    End Function

    Public Function GetLatestRevision() As Revision
        Dim oDevice As Device = GetDevice()
        If oDevice Is Nothing Then
            Return (Nothing)
        End If
        ' strRevision plays no part here; the device decides which revision is latest.
        Return (oDevice.GetLatestRevision)
    End Function

    Public Sub Clear()
        strVendor = String.Empty
        strDevice = String.Empty
        strRevision = String.Empty
    End Sub
#End Region

End Class
