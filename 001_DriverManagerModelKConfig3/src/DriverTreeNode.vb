' Holds a vendor, device and revision name path and resolves it against the vendor list from
' Drivers.GetInstance, each lookup building on the one above: GetRevision and GetLatestRevision
' call GetDevice, which calls GetVendor. A node is built either from the three names or from one
' backslash-separated string, and ToString shows only the leading non-empty names.
Imports Microsoft.VisualBasic

Public Class DriverTreeNode
    Public strVendor As String
    Public strDevice As String
    Public strRevision As String

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' VB string "=" treats Nothing like an empty string, so a node whose fields are
            ' Nothing also counts as empty.
            Return ((strVendor = String.Empty) AndAlso (strDevice = String.Empty) AndAlso (strRevision = String.Empty))
        End Get
    End Property

    Public Sub New()
        ' Split of "" yields one empty word, so all three fields end up empty and IsEmpty is True.
        Me.New("")
    End Sub

    Public Sub New(ByVal vendor As String, ByVal device As String, ByVal rev As String)
        strVendor = vendor
        strDevice = device
        strRevision = rev
    End Sub

    ''' <summary>
    ''' Missing trailing parts stay empty, e.g. "V\D" gives vendor "V", device "D" and an empty
    ''' revision; parts after the third are ignored.
    ''' </summary>
    Public Sub New(ByVal str As String)
        Dim words() As String
        words = Split(str, "\")
        strVendor = String.Empty
        strDevice = String.Empty
        strRevision = String.Empty
        If (words.Length < 1) Then Return
        strVendor = words(0)
        If (words.Length < 2) Then Return
        strDevice = words(1)
        If (words.Length < 3) Then Return
        strRevision = words(2)
    End Sub

    Public Overrides Function ToString() As String
        Dim str As String = String.Empty

        ' A later name appears only when every earlier one is present, e.g. vendor "V", empty
        ' device and revision "R" give just "V".
        If Not String.IsNullOrEmpty(strVendor) Then
            str = str + strVendor
            If Not String.IsNullOrEmpty(strDevice) Then
                str = str + " \ " + strDevice
                If Not String.IsNullOrEmpty(strRevision) Then
                    str = str + " \ " + strRevision
                End If
            End If
        End If

        Return str
    End Function

    Public Function GetVendor() As Vendor
        Try
            ' The first vendor in sorted order whose name matches ignoring case wins; any
            ' exception while reading the list yields Nothing.
            For Each vendor As Vendor In Drivers.GetInstance.GetSortedVendors
                If ((Not (vendor.GetName() Is Nothing)) AndAlso (Not (strVendor Is Nothing))) Then
                    If (vendor.GetName().ToLower() = strVendor.ToLower()) Then
                        Return vendor
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function GetDevice() As Device
        Dim vendor As Vendor = GetVendor()
        If (vendor Is Nothing) Then Return Nothing
        For Each theDevice As Device In vendor.GetDevices()
            ' Tries an exact match first, where Nothing and "" are equal, then a case-insensitive
            ' one when both names are non-blank.
            If (theDevice.GetName() = strDevice) OrElse
               (Not String.IsNullOrWhiteSpace(theDevice.GetName()) AndAlso Not String.IsNullOrWhiteSpace(strDevice) AndAlso
                theDevice.GetName().ToLower() = strDevice.ToLower()) Then
                Return theDevice
            End If
        Next

        Return Nothing
    End Function

    Public Function GetRevision() As Revision
        Dim device As Device = GetDevice()
        If (device Is Nothing) Then Return Nothing

        For Each theRevision As Revision In device.GetRevisions()
            ' Unlike vendor and device, the revision name is compared only with "=", without
            ' lowering case.
            If (theRevision.GetName() = strRevision) Then
                Return theRevision
            End If
        Next

        Return Nothing
    End Function

    Public Function GetLatestRevision() As Revision
        Dim device As Device = GetDevice()
        If (device Is Nothing) Then Return Nothing
        ' Nothing when the device can't be resolved; which revision is latest is decided by the
        ' device.
        Return device.GetLatestRevision()
    End Function

    Public Sub Clear()
        strVendor = String.Empty
        strDevice = String.Empty
        strRevision = String.Empty
    End Sub
End Class
