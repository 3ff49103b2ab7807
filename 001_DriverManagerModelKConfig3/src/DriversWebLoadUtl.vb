' Fetches the server's driver catalogue through pluggable getters, turns it into a DriverData tree
' for display, and downloads chosen driver files into a temporary folder. The constructor starts a
' background task that tries each getter in ConfigDriversGetterList and remembers the first one
' that returns a stream; DownloadConfigDrivers and DownloadDriverFiles use only that remembered
' getter, so they do nothing until the task has found one. Results go out through events:
' DownloadStatusChanged when the background load ends, ShowDriversDownload after a synchronous
' reload, and DriverFilesDownload when files were saved. Failures are mostly swallowed and show up
' as Nothing values or an unchanged status.
Imports System.IO
Imports System.Threading.Tasks
Imports KConfigData

Public Class DriversWebLoadUtl

#Region "Events"

    Public Event DownloadStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ShowDriversDownload(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DriverFilesDownload(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "PROPS"

    ''' <summary>
    ''' Shared by all instances and read once by the constructor, so it must be filled before an
    ''' instance is created.
    ''' </summary>
    Public Shared Property ConfigDriversGetterList As List(Of IConfigDriversGetter)
    ''' <summary>
    ''' Set from the background task; stays Nothing until a getter has returned a catalogue stream.
    ''' </summary>
    Private _confDriverGetter As IConfigDriversGetter

    Public Property DownloadStatus As DownloadStatus
    Public Property ServerDrivers As Drivers

    Public Property DriverDataList As List(Of DriverData)
    Public Property DownloadDriverFileList As List(Of String)

#End Region

    Public Sub New()
        ' Returns at once; the catalogue loads on a worker task and the outcome arrives through
        ' DownloadStatusChanged.
        DownloadConfigDriversAsync()
    End Sub

    ''' <summary>
    ''' DownloadDriverFileList is replaced only when the input has items; files that fail are left
    ''' out, and the event fires only if at least one file was saved.
    ''' </summary>
    Public Sub DownloadDriverFiles(driverList As List(Of DriverData))
        If driverList IsNot Nothing AndAlso driverList.Count > 0 Then
            DownloadDriverFileList = New List(Of String)
            For Each driverData In driverList
                If driverData.Parent IsNot Nothing AndAlso driverData.Parent.Parent IsNot Nothing Then
                    ' For a revision item the name is vendor_device_revision, e.g. "V_D_R"; items
                    ' without both a parent and a grandparent, such as the root and vendors, are
                    ' skipped.
                    Dim driverfileName = driverData.Parent.Parent.Name & "_" & driverData.Parent.Name & "_" & driverData.Name
                    Dim fileName = DownloadDriverFile(driverfileName)
                    If Not String.IsNullOrWhiteSpace(fileName) Then
                        DownloadDriverFileList.Add(fileName)
                    End If
                End If
            Next
            If DownloadDriverFileList.Count > 0 Then
                RaiseEvent DriverFilesDownload(Me, New EventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Synchronous reload through the getter found earlier; unlike the background load it leaves
    ''' DownloadStatus unchanged, and any exception is ignored.
    ''' </summary>
    Public Sub DownloadConfigDrivers()
        If _confDriverGetter IsNot Nothing Then
            Try
                Dim confDriverStream = _confDriverGetter.GetConfigDrivers
                If confDriverStream IsNot Nothing Then
                    ServerDrivers = If(confDriverStream IsNot Nothing, DriverUtl.LoadConfigDriversStruct(confDriverStream), Nothing)
                    PopulateDriverDataList(ServerDrivers)

                    If DriverDataList.Count > 0 Then
                        RaiseEvent ShowDriversDownload(Me, New EventArgs())
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub DownloadConfigDriversAsync()
        ' With no getters, the status keeps its earlier value and no event is raised.
        If ConfigDriversGetterList IsNot Nothing AndAlso ConfigDriversGetterList.Count > 0 Then
            DownloadStatus = DownloadStatus.DowloadingNow

            Dim confDriverStream As Stream = Nothing

            ' Everything in this lambda, including raising DownloadStatusChanged, runs on a worker
            ' thread rather than the caller's.
            Task.Factory.StartNew(Sub()
                                      ' Getters are tried in list order; one that throws or
                                      ' returns Nothing is skipped.
                                      For Each confDriverGetter In ConfigDriversGetterList
                                          Try
                                              confDriverStream = confDriverGetter.GetConfigDrivers()
                                              If confDriverStream IsNot Nothing Then
                                                  _confDriverGetter = confDriverGetter
                                                  Exit For
                                              End If
                                          Catch ex As Exception
                                          End Try
                                      Next
                                      ' If no getter answered, ServerDrivers is Nothing, the
                                      ' tree holds only the root, and the status becomes
                                      ' DownloadingFailed.
                                      ServerDrivers = If(confDriverStream IsNot Nothing, DriverUtl.LoadConfigDriversStruct(confDriverStream), Nothing)

                                      Me.PopulateDriverDataList(ServerDrivers)

                                      DownloadStatus = If(ServerDrivers IsNot Nothing, DriverManagerModel.KConfig3.DownloadStatus.DowloadingSuccess, DriverManagerModel.KConfig3.DownloadStatus.DownloadingFailed)
                                      RaiseEvent DownloadStatusChanged(Me, New EventArgs())
                                  End Sub)
        End If
    End Sub

    Private Sub PopulateDriverDataList(drivers As Drivers)
        ' The list holds only the "Drivers" root, so it has one item even when drivers is Nothing;
        ' vendors, devices and revisions hang below the root through Children.
        DriverDataList = New List(Of DriverData)

        Dim driversRoot = New DriverData("Drivers") With {
            .DriverLevel = KConfigData.DriverLevels.DriversRoot,
            .IsExisting = True,
            .IsExpanded = True
        }
        DriverDataList.Add(driversRoot)

        If drivers IsNot Nothing Then
            For Each vendor In drivers.GetSortedVendors
                Dim vendorData = New DriverData(vendor.Name) With {
                    .DriverLevel = KConfigData.DriverLevels.Vendor,
                    .IsExisting = IsExisting(KConfigData.DriverLevels.Vendor, vendor.Name),
                    .Parent = driversRoot
                }
                driversRoot.Children.Add(vendorData)

                For Each device In vendor.GetDevices
                    Dim deviceData = New DriverData(device.Name) With {
                        .DriverLevel = KConfigData.DriverLevels.Device,
                        .IsExisting = IsExisting(KConfigData.DriverLevels.Device, vendor.Name, device.Name),
                        .Parent = vendorData
                    }
                    vendorData.Children.Add(deviceData)

                    For Each revision In device.GetRevisions
                        Dim revData = New DriverData(revision.Name) With {
                            .DriverLevel = KConfigData.DriverLevels.Revision,
                            .IsExisting = IsExisting(KConfigData.DriverLevels.Revision, vendor.Name, device.Name, revision.Name),
                            .Parent = deviceData
                        }
                        deviceData.Children.Add(revData)

                        ' A parent counts as existing only if it exists itself and every revision
                        ' beneath it does, e.g. device D with revision R1 found by IsExisting and
                        ' R2 not found marks both D and its vendor as not existing.
                        If Not revData.IsExisting Then
                            deviceData.IsExisting = False
                            vendorData.IsExisting = False
                        End If
                    Next
                Next
            Next

        End If
    End Sub

    ''' <summary>
    ''' Matches names exactly with "=" against the catalogue from Drivers.GetInstance; any other
    ''' level, a blank name the level needs, or an exception gives False.
    ''' </summary>
    Private Function IsExisting(ByVal driverLevel As DriverLevels, ByVal vndrName As String,
                                Optional ByVal devName As String = Nothing, Optional ByVal revName As String = Nothing) As Boolean
        Dim exists = False

        Try
            Select Case driverLevel
                Case DriverLevels.Vendor
                    exists = Drivers.GetInstance.GetSortedVendors.Any(Function(x) x.Name = vndrName)

                Case DriverLevels.Device
                    If Not String.IsNullOrWhiteSpace(devName) Then
                        Dim vndr = Drivers.GetInstance.GetSortedVendors.FirstOrDefault(Function(x) x.Name = vndrName)
                        If vndr IsNot Nothing Then
                            exists = vndr.GetDevices.Any(Function(x) x.Name = devName)
                        End If
                    End If

                Case DriverLevels.Revision
                    If Not String.IsNullOrWhiteSpace(devName) AndAlso
                       Not String.IsNullOrWhiteSpace(revName) Then
                        Dim vndr = Drivers.GetInstance.GetSortedVendors.FirstOrDefault(Function(x) x.Name = vndrName)
                        If vndr IsNot Nothing Then
                            Dim dev = vndr.GetDevices.FirstOrDefault(Function(x) x.Name = devName)
                            If dev IsNot Nothing Then
                                exists = dev.GetRevisions.Any(Function(x) x.Name = revName)
                            End If
                        End If
                    End If

            End Select

        Catch ex As Exception
        End Try

        Return exists
    End Function

    ''' <summary>
    ''' Writes the getter's stream to the temporary driver folder under the given name and returns
    ''' the full path, or Nothing when there is no getter or stream, the folder setting is blank,
    ''' the path leaves the folder, or a step throws.
    ''' </summary>
    Private Function DownloadDriverFile(driverFileName As String) As String
        If _confDriverGetter IsNot Nothing Then
            Try
                Using driverStream = _confDriverGetter.GetDriverFile(driverFileName)
                If driverStream IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(DriverUtl.GetConfigDriversDirTemp) Then

                    If Not Directory.Exists(DriverUtl.GetConfigDriversDirTemp) Then
                        Directory.CreateDirectory(DriverUtl.GetConfigDriversDirTemp)
                    End If
                    Dim fileName = Path.Combine(DriverUtl.GetConfigDriversDirTemp, driverFileName)
                    If Not IsInsideDirectory(DriverUtl.GetConfigDriversDirTemp, fileName) Then
                        Return Nothing
                    End If
                    ' The read-only flag is cleared first so the delete can succeed; if the delete
                    ' still fails, the error is ignored and File.Create below either overwrites
                    ' the file or throws into the outer catch.
                    If File.Exists(fileName) Then
                        Try
                            File.SetAttributes(fileName, FileAttributes.Normal)
                            File.Delete(fileName)
                        Catch ex As Exception
                        End Try
                    End If
                    Using fl = File.Create(fileName)
                        fl.Seek(0, SeekOrigin.Begin)
                        driverStream.CopyTo(fl)
                        fl.Close()
                    End Using
                    Return fileName
                End If
                End Using
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    Private Shared Function IsInsideDirectory(baseDir As String, filePath As String) As Boolean
        ' The appended separator keeps a sibling such as "Temp2" from passing for base "Temp", and
        ' GetFullPath resolves ".." first, so "Temp\..\x" is rejected; case is ignored.
        Dim basePath = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
