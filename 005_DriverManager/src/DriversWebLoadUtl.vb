' Fetches a driver catalogue from the first provider in a shared list that answers, and turns it
' into a vendor, device and revision tree for display. It also downloads chosen revision files
' into a temp folder. Construction starts the catalogue fetch on a background task, which
' remembers the responding provider. DownloadConfigDrivers and DownloadDriverFiles reuse that
' provider and do nothing if none answered. Each tree node is checked against the local driver set
' so the display can tell which drivers are already present, and three events report fetch
' completion, a refreshed catalogue and saved files.
Imports KConfigData
Imports KUtils
Imports System.IO

Public Class DriversWebLoadUtl

    Public Event DownloadStatusChanged(sender As Object, e As EventArgs)
    Public Event ShowDriversDownload(sender As Object, e As EventArgs)
    Public Event DriverFilesDownload(sender As Object, e As EventArgs)

    Private _confDriverGetter As IConfigDriversGetter

    ''' <summary>
    ''' Must be filled before an instance is created, because the constructor reads it; if it is
    ''' Nothing or empty no fetch starts and DownloadStatus keeps its default.
    ''' </summary>
    Public Shared Property ConfigDriversGetterList As List(Of IConfigDriversGetter)
    Public Property DownloadStatus As DownloadStatus
    Public Property ServerDrivers As Drivers
    Public Property DriverDataList As List(Of DriverData)
    Public Property DownloadDriverFileList As List(Of String)

    Public Sub New()
        DownloadConfigDriversAsync()
    End Sub

    Public Sub DownloadDriverFiles(driverList As List(Of DriverData))
        If driverList IsNot Nothing AndAlso driverList.Count > 0 Then
            DownloadDriverFileList = New List(Of String)
            For Each dd In driverList
                If dd.Parent IsNot Nothing AndAlso dd.Parent.Parent IsNot Nothing Then
                    ' Items are expected at revision level, with the grandparent as vendor and the
                    ' parent as device, so vendor "V", device "D" and revision "R" request
                    ' "V_D_R"; items without two ancestors are skipped.
                    Dim driverName = dd.Parent.Parent.Name & "_" & dd.Parent.Name & "_" & dd.Name
                    Dim fullFileName As String = DownloadDriverFile(driverName)
                    If Not String.IsNullOrWhiteSpace(fullFileName) Then
                        DownloadDriverFileList.Add(fullFileName)
                    End If
                End If
            Next
            ' Raised only when at least one file was saved, and DownloadDriverFileList then holds
            ' their full paths.
            If DownloadDriverFileList.Count > 0 Then
                RaiseEvent DriverFilesDownload(Me, New EventArgs())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Synchronously reloads the catalogue from the provider chosen by the background fetch; a
    ''' parse failure leaves ServerDrivers unchanged and raises no event.
    ''' </summary>
    Public Sub DownloadConfigDrivers()
        If _confDriverGetter IsNot Nothing Then
            Try
                Dim configDriversStream = _confDriverGetter.GetConfigDrivers
                If configDriversStream IsNot Nothing Then
                    ServerDrivers = If(configDriversStream IsNot Nothing, DriverUtl.LoadConfigDriversStruct(configDriversStream), Nothing)
                    PopulateDriverDataList(ServerDrivers)
                    ' PopulateDriverDataList always adds the root node, so this count is at least
                    ' one whenever it returns.
                    If DriverDataList.Count > 0 Then
                        RaiseEvent ShowDriversDownload(Me, New EventArgs())
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub DownloadConfigDriversAsync()
        If ConfigDriversGetterList IsNot Nothing AndAlso ConfigDriversGetterList.Count > 0 Then
            DownloadStatus = DriverManager.DownloadStatus.DowloadingNow
            Dim s As System.IO.Stream = Nothing

            ' The task is not awaited; completion is reported through DownloadStatusChanged, which
            ' is raised on the worker thread rather than the caller's.
            Task.Factory.StartNew(
                Sub()
                    ' Providers are tried in list order, and one that throws or returns Nothing is
                    ' skipped; the first stream obtained decides which provider later calls use.
                    For Each provider In ConfigDriversGetterList
                        Try
                            s = provider.GetConfigDrivers()
                            If s IsNot Nothing Then
                                _confDriverGetter = provider
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                    Try
                        ServerDrivers = If(s IsNot Nothing, DriverUtl.LoadConfigDriversStruct(s), Nothing)
                    Catch ex As Exception
                        ServerDrivers = Nothing
                    End Try
                    PopulateDriverDataList(ServerDrivers)
                    ' No answering provider and an unparsable stream both end as DowloadingFailed,
                    ' with DriverDataList holding only the root node.
                    Me.DownloadStatus = If(ServerDrivers IsNot Nothing, DriverManager.DownloadStatus.DowloadingOK, DriverManager.DownloadStatus.DowloadingFailed)

                    RaiseEvent DownloadStatusChanged(Me, New EventArgs())
                End Sub)
        End If

    End Sub

    ''' <summary>
    ''' Builds a four-level tree: the root "Drivers" at level 0, then vendors, devices and revisions
    ''' at levels 1 to 3, each set as its parent's child and given a Parent link. Vendors come
    ''' sorted, while devices and revisions keep their getters' order.
    ''' </summary>
    Private Sub PopulateDriverDataList(drivers As Drivers)
        DriverDataList = New List(Of DriverData)
        Dim driverDataRoot = New DriverData("Drivers")
        driverDataRoot.DriverLevel = 0
        driverDataRoot.IsExisting = True
        driverDataRoot.IsExpanded = True
        DriverDataList.Add(driverDataRoot)
        If drivers IsNot Nothing Then
            For Each vendor In drivers.GetSortedVendors
                Dim vendorData = New DriverData(vendor.Name)
                vendorData.DriverLevel = 1
                vendorData.IsExisting = IsExisting(1, vendor.Name)
                vendorData.Parent = driverDataRoot
                driverDataRoot.Children.Add(vendorData)
                For Each device In vendor.GetDevices
                    Dim deviceData = New DriverData(device.Name)
                    deviceData.DriverLevel = 2
                    deviceData.IsExisting = IsExisting(2, vendor.Name, device.Name)
                    deviceData.Parent = vendorData
                    vendorData.Children.Add(deviceData)
                    For Each revision In device.GetRevisions
                        Dim revisionData = New DriverData(revision.Name)
                        revisionData.DriverLevel = 3
                        revisionData.IsExisting = IsExisting(3, vendor.Name, device.Name, revision.Name)
                        revisionData.Parent = deviceData
                        deviceData.Children.Add(revisionData)
                        ' A missing revision marks its device and vendor as missing too, so a
                        ' parent shows as present only if all revisions below it exist locally; a
                        ' device without revisions keeps its own lookup result.
                        If Not revisionData.IsExisting Then
                            deviceData.IsExisting = False
                            vendorData.IsExisting = False
                        End If
                    Next
                Next

            Next
        End If
    End Sub

    ''' <summary>
    ''' Looks the name path up in the local Drivers singleton with exact name matches; a level
    ''' outside 1 to 3, a blank name the level needs, or an exception gives False.
    ''' </summary>
    Private Function IsExisting(driverLevel As DriverLevels, vndrName As String, Optional devName As String = Nothing, Optional revName As String = Nothing) As Boolean
        Dim result = False
        Try
            Select Case driverLevel
                Case 1
                    result = Drivers.GetInstance.GetSortedVendors.Any(Function(x) x.Name = vndrName)
                Case 2
                    If Not String.IsNullOrWhiteSpace(devName) Then
                        Dim vendor = Drivers.GetInstance.GetSortedVendors.FirstOrDefault(Function(x) x.Name = vndrName)
                        If vendor IsNot Nothing Then
                            result = vendor.GetDevices.Any(Function(x) x.Name = devName)
                        End If
                    End If
                Case 3
                    If Not String.IsNullOrWhiteSpace(devName) AndAlso Not String.IsNullOrWhiteSpace(revName) Then
                        Dim vendor = Drivers.GetInstance.GetSortedVendors.FirstOrDefault(Function(x) x.Name = vndrName)
                        If vendor IsNot Nothing Then
                            Dim device = vendor.GetDevices.FirstOrDefault(Function(x) x.Name = devName)
                            If device IsNot Nothing Then
                                result = device.GetRevisions.Any(Function(x) x.Name = revName)
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception

        End Try
        Return result
    End Function

    Private Function DownloadDriverFile(driverFileName As String) As String
        If _confDriverGetter IsNot Nothing Then
            Try
                Using driverStream = _confDriverGetter.GetDriverFile(driverFileName)
                ' Nothing is written when the provider returns no stream or no temp folder is
                ' configured.
                If driverStream IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(DriverUtl.GetConfigDriversDirTemp()) Then
                    If Not Directory.Exists(DriverUtl.GetConfigDriversDirTemp) Then Directory.CreateDirectory(DriverUtl.GetConfigDriversDirTemp)
                    Dim fullFileName As String = Path.Combine(DriverUtl.GetConfigDriversDirTemp, driverFileName)
                    ' Rejects names that resolve outside the temp folder, such as one containing
                    ' "..\", so a downloaded name cannot place a file elsewhere.
                    If Not IsInsideDirectory(DriverUtl.GetConfigDriversDirTemp, fullFileName) Then
                        Return Nothing
                    End If
                    If File.Exists(fullFileName) Then
                        Try
                            ' Clearing attributes first lets a read-only leftover be deleted; if
                            ' deletion still fails, File.Create attempts the overwrite and any
                            ' exception makes the method return Nothing.
                            File.SetAttributes(fullFileName, FileAttributes.Normal)
                            File.Delete(fullFileName)
                        Catch ex As Exception
                        End Try
                    End If
                    Using driverFileStream = File.Create(fullFileName)
                        driverFileStream.Seek(0, SeekOrigin.Begin)
                        driverStream.CopyTo(driverFileStream)
                        driverFileStream.Close()
                    End Using
                    Return fullFileName
                End If
                End Using
            Catch ex As Exception

            End Try
        End If
        Return Nothing
    End Function

    Private Shared Function IsInsideDirectory(baseDir As String, fullFileName As String) As Boolean
        ' The trailing separator keeps a sibling such as "Temp2\a" from passing as inside "Temp",
        ' and the comparison ignores case.
        Dim basePath As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim filePath As String = Path.GetFullPath(fullFileName)
        Return filePath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
