' Manages the on-disk form of the driver catalogue held by the Drivers singleton. It loads and
' migrates the main configuration file, writes one driver file per vendor/device/revision into a
' driver directory, and keeps those files in step when entries are added, deleted or renamed.
' Driver file names are built as vendor_device_revision with invalid file-name characters
' percent-encoded, and the driver directory's write, delete, rename and cleanup paths all build
' names through GetDriverFileName, so the naming rule must stay identical across them. The
' directory layout hangs off Drivers.DriversFileName: its folder holds ConfigDriversDir, which
' contains DrvDir for driver files and ConfigDriversStruct.xml for the structure-only XML, so the
' path helpers depend on that name having been set by a load. Most members catch and discard
' exceptions, so failures show up only as missing files, empty strings or Nothing results.
Imports System.Xml.Serialization
Imports System.IO

Public Class DriverUtl
    ''' <summary>
    ''' Selects which per-revision step DoAllRevisinonsAction applies, so the three traversals share
    ''' one null-guarded walk over vendors, devices and revisions.
    ''' </summary>
    Private Enum RevisionActionType
        SetQueriesAndCommandsNull
        SetVendorAndDeviceName
        UpdateHasCommansOfType
    End Enum

    ''' <summary>
    ''' Tries sources in a fixed order: ConfigDrivers.xml in dir with the new loader, then
    ''' Drivers3.xml with the old loader, then whatever DriversFileName already held with both
    ''' loaders. Only the two fallback branches re-save the result as ConfigDrivers.xml. If
    ''' ConfigDrivers.xml exists but fails to load, the other files in dir are not tried, and only
    ''' the backup in driverSaveDir can still recover. Returns True only when some load succeeded.
    ''' </summary>
    Public Shared Function LoadFullConfigDrivers(dir As String, driverSaveDir As String) As Boolean
        Dim retVal As Boolean = False
        If (File.Exists(Path.Combine(dir, "ConfigDrivers.xml"))) Then
            Drivers.DriversFileName = Path.Combine(dir, "ConfigDrivers.xml")
            retVal = Drivers.NewEncryptLoad(Drivers.DriversFileName)
        Else 'ConfigDrivers.xml does not exist
            If (File.Exists(Path.Combine(dir, "Drivers3.xml"))) Then
                Drivers.DriversFileName = Path.Combine(dir, "Drivers3.xml")
                retVal = Drivers.OldEncryptLoad(Drivers.DriversFileName)
            Else 'Drivers3.xml does not exist
                If File.Exists(Drivers.DriversFileName) Then
                    ' OrElse stops at the first loader that succeeds, so the old format is tried
                    ' only after the new one fails on the same file.
                    retVal = Drivers.NewEncryptLoad(Drivers.DriversFileName) OrElse Drivers.OldEncryptLoad(Drivers.DriversFileName)
                End If
            End If
            If retVal Then
                ' Migrates a file loaded from a fallback source to the new name and format, so the
                ' next start takes the first branch.
                Drivers.DriversFileName = Path.Combine(dir, "ConfigDrivers.xml")
                Drivers.Save(Drivers.DriversFileName)
            End If
        End If

        If Directory.Exists(driverSaveDir) Then
            ' The backup is always named ConfigDrivers.xml, the name every successful load leaves
            ' in DriversFileName.
            Dim driverSaveDirDriverPath As String = Path.Combine(driverSaveDir, "ConfigDrivers.xml")
            If retVal Then
                Try
                    ' After a good load, the backup is overwritten with the current file. A failed
                    ' copy is ignored, so the load result is not affected.
                    File.Copy(Drivers.DriversFileName, driverSaveDirDriverPath, True)
                Catch ex As Exception

                End Try
            Else 'not retVal
                ' Recovery path: when nothing in dir could be loaded, the backup copy is loaded
                ' with the new-format loader and then written back into dir as ConfigDrivers.xml.
                If File.Exists(driverSaveDirDriverPath) Then
                    retVal = Drivers.NewEncryptLoad(driverSaveDirDriverPath)
                    If retVal Then
                        Drivers.DriversFileName = Path.Combine(dir, "ConfigDrivers.xml")
                        Drivers.Save(Drivers.DriversFileName)
                    End If
                End If
            End If

        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Writes every revision as plain XML to a fixed directory, one file per revision named
    ''' vendor_device_revision.xml. These names are not passed through
    ''' ReplaceIllegalFileNameCharacters. A revision that fails to serialize, for example because
    ''' its name holds a character invalid in a path, is skipped and the loop goes on.
    ''' </summary>
    Public Shared Sub SerializeNotEncryptedFiles(ByVal drivers As Drivers)
        Dim sPath As String = "C:\tmp\_TestDeleteMe\DriverDir"
        If (Not Directory.Exists(sPath)) Then
            Directory.CreateDirectory(sPath)
        End If

        For Each vendor As Vendor In drivers.Vendors
            For Each device As Device In vendor.Devices
                For Each revision As Revision In device.Revisions
                    Dim streamWriter As StreamWriter = Nothing
                    Try

                        Dim objectXmlSerializer As XmlSerializer = New XmlSerializer(revision.GetType())
                        streamWriter = New StreamWriter(Path.Combine(sPath, vendor.Name & "_" & device.Name & "_" & revision.Name & ".xml"))
                        objectXmlSerializer.Serialize(streamWriter, revision)
                        streamWriter.Close()
                        streamWriter.Dispose()
                    Catch ex As Exception

                    Finally
                        If streamWriter IsNot Nothing Then
                            streamWriter.Dispose()
                        End If
                    End Try
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Entry point of a four-level chain (vendor, device, revision, file), where each level creates
    ''' drvDir if needed and catches its own exceptions. Because of that, a failure on one revision
    ''' does not stop the remaining ones from being written.
    ''' </summary>
    Public Shared Sub PopulateDriverDir(drivers As Drivers, drvDir As String)
        Try
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If

            ' Walks vendors in GetSortedVendors order, so files are produced in that order.
            For Each vndr As Vendor In drivers.GetSortedVendors()
                WriteVendorInDriverDir(vndr, drvDir)
            Next

        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub WriteVendorInDriverDir(vndr As Vendor, drvDir As String)
        Try
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If

            For Each dev As Device In vndr.GetDevices()
                WriteDeviceInDriverDir(vndr, dev, drvDir)
            Next

        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub WriteDeviceInDriverDir(vndr As Vendor, dev As Device, drvDir As String)
        Try
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If

            For Each rev As Revision In dev.GetRevisions()
                WriteRevisionInDriverDir(vndr, dev, rev, drvDir)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The file name comes from GetDriverFileName. If any of the three objects is Nothing, that
    ''' name is empty and the combined path is drvDir itself, so the write fails and is swallowed.
    ''' </summary>
    Public Shared Sub WriteRevisionInDriverDir(vndr As Vendor, dev As Device, rev As Revision, drvDir As String)
        Try
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If

            Dim drvPath As String = Path.Combine(drvDir, GetDriverFileName(vndr, dev, rev))
            WriteRevisionToDriverFile(vndr, dev, rev, drvPath)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the revision's creation date, its four serial settings, its Queries and its ParamSet
    ''' into a fresh Driver. It then hands that Driver to the Drivers singleton's WriteDriverFile,
    ''' which writes dstDriverFile. A revision whose SerialSettings is Nothing throws here, and no
    ''' file is written.
    ''' </summary>
    Public Shared Sub WriteRevisionToDriverFile(vndr As Vendor, dev As Device, rev As Revision, dstDriverFile As String)
        Try
            Dim tmpDriver As New Driver()
            tmpDriver.DriverDate = rev.CreationDate
            tmpDriver.Serial_BaudRate = rev.SerialSettings.BaudRate
            tmpDriver.Serial_DataBits = rev.SerialSettings.DataBits
            tmpDriver.Serial_Parity = rev.SerialSettings.Parity
            tmpDriver.Serial_StopBits = rev.SerialSettings.StopBits
            tmpDriver.Queries = rev.Queries
            tmpDriver.ParamSet = rev.ParamSet
            Drivers.GetInstance().WriteDriverFile(dstDriverFile, vndr, dev, rev, tmpDriver)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Resolves the vendor, device and revision objects through a DriverTreeNode built from the
    ''' values stored in the DriverFile, then writes into the configuration's DrvDir. If the lookup
    ''' fails, the write step fails and the error is swallowed.
    ''' </summary>
    Public Shared Sub WriteRevisionInDriverDir(tmpDriver As DriverFile)
        Try
            Dim drvNode = New DriverTreeNode(tmpDriver.Vendor, tmpDriver.Device, tmpDriver.Revision)
            Dim vndr = drvNode.GetVendor()
            Dim dev = drvNode.GetDevice()
            Dim rev = drvNode.GetRevision()
            WriteRevisionInDriverDir(vndr, dev, rev, GetConfigDriversDrvDir())
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Unlike the device and revision levels, this level does not check vndr for Nothing. A Nothing
    ''' vendor throws inside the Try and nothing is deleted.
    ''' </summary>
    Public Shared Sub DeleteVendorFromDriverDir(vndr As Vendor, drvDir As String)
        Try
            If (Directory.Exists(drvDir)) Then
                For Each dev As Device In vndr.GetDevices()
                    DeleteDeviceFromDriverDir(vndr, dev, drvDir)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub DeleteDeviceFromDriverDir(vndr As Vendor, dev As Device, drvDir As String)
        Try
            If (Directory.Exists(drvDir) AndAlso vndr IsNot Nothing AndAlso dev IsNot Nothing) Then
                For Each rev As Revision In dev.GetRevisions()
                    DeleteRevisionFromDriverDir(vndr, dev, rev, drvDir)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deletes only the exact file name GetDriverFileName produces. A missing file is not an error.
    ''' </summary>
    Public Shared Sub DeleteRevisionFromDriverDir(vndr As Vendor, dev As Device, rev As Revision, drvDir As String)
        Try
            If (Directory.Exists(drvDir) AndAlso vndr IsNot Nothing AndAlso dev IsNot Nothing AndAlso rev IsNot Nothing) Then
                Dim drvPath As String = Path.Combine(drvDir, GetDriverFileName(vndr, dev, rev))
                If (File.Exists(drvPath)) Then
                    File.Delete(drvPath)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Renames the files of every device under the old vendor. Device and revision names stay the
    ''' same, so only the vendor part of each name changes. The returned list collects one change
    ''' record per revision.
    ''' </summary>
    Public Shared Function RenameVendorInDriverDir(vndrOld As Vendor, vndrNew As Vendor, drvDir As String) As List(Of DriverFileChangeData)
        Dim retVal = New List(Of DriverFileChangeData)
        Try
            If (Directory.Exists(drvDir) AndAlso vndrOld IsNot Nothing AndAlso vndrNew IsNot Nothing) Then
                For Each devOld As Device In vndrOld.GetDevices()
                    retVal.AddRange(RenameDeviceInDriverDir(vndrOld, vndrNew, devOld, drvDir))
                Next
            End If
        Catch ex As Exception

        End Try
        Return retVal
    End Function
    Public Shared Overloads Function RenameDeviceInDriverDir(vndr As Vendor, devOld As Device, devNew As Device, drvDir As String) As List(Of DriverFileChangeData)
        Dim retVal = New List(Of DriverFileChangeData)
        Try
            If (Directory.Exists(drvDir) AndAlso vndr IsNot Nothing AndAlso devOld IsNot Nothing AndAlso devNew IsNot Nothing) Then
                For Each revOld As Revision In devOld.GetRevisions()
                    ' The inner call returns Nothing on a failed guard or an exception, so the
                    ' list can contain Nothing entries.
                    retVal.Add(RenameRevisionInDriverDir(vndr, devOld, devNew, revOld, drvDir))
                Next
            End If
        Catch ex As Exception

        End Try
        Return retVal
    End Function
    Public Shared Overloads Function RenameDeviceInDriverDir(vndrOld As Vendor, vndrNew As Vendor, dev As Device, drvDir As String) As List(Of DriverFileChangeData)
        Dim retVal = New List(Of DriverFileChangeData)
        Try
            If (Directory.Exists(drvDir) AndAlso vndrOld IsNot Nothing AndAlso vndrNew IsNot Nothing AndAlso dev IsNot Nothing) Then
                For Each revOld As Revision In dev.GetRevisions()
                    retVal.Add(RenameRevisionInDriverDir(vndrOld, vndrNew, dev, revOld, drvDir))
                Next
            End If
        Catch ex As Exception

        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' The three five-argument overloads fix two of the three levels to the same object and all
    ''' delegate to the seven-argument form, so only that form holds logic.
    ''' </summary>
    Public Shared Overloads Function RenameRevisionInDriverDir(vndrOld As Vendor, vndrNew As Vendor, dev As Device, rev As Revision, drvDir As String) As DriverFileChangeData
        Return RenameRevisionInDriverDir(vndrOld, vndrNew, dev, dev, rev, rev, drvDir)
    End Function
    Public Shared Overloads Function RenameRevisionInDriverDir(vndr As Vendor, devOld As Device, devNew As Device, rev As Revision, drvDir As String) As DriverFileChangeData
        Return RenameRevisionInDriverDir(vndr, vndr, devOld, devNew, rev, rev, drvDir)
    End Function
    Public Shared Overloads Function RenameRevisionInDriverDir(vndr As Vendor, dev As Device, revOld As Revision, revNew As Revision, drvDir As String) As DriverFileChangeData
        Return RenameRevisionInDriverDir(vndr, vndr, dev, dev, revOld, revNew, drvDir)
    End Function
    ''' <summary>
    ''' Returns the old/new path pair whenever the guard passes, even when the old file did not
    ''' exist and nothing was moved. Returns Nothing when any argument is Nothing, drvDir is
    ''' missing, or File.Move throws, for example when a file with the new name already exists.
    ''' </summary>
    Public Shared Overloads Function RenameRevisionInDriverDir(vndrOld As Vendor, vndrNew As Vendor, devOld As Device, devNew As Device, revOld As Revision, revNew As Revision, drvDir As String) As DriverFileChangeData
        Try
            If (Directory.Exists(drvDir) AndAlso vndrOld IsNot Nothing AndAlso vndrNew IsNot Nothing AndAlso devOld IsNot Nothing AndAlso devNew IsNot Nothing AndAlso revOld IsNot Nothing AndAlso revNew IsNot Nothing) Then
                Dim drvPathOld As String = Path.Combine(drvDir, GetDriverFileName(vndrOld, devOld, revOld))
                Dim drvPathNew As String = Path.Combine(drvDir, GetDriverFileName(vndrNew, devNew, revNew))

                If (File.Exists(drvPathOld)) Then
                    File.Move(drvPathOld, drvPathNew)
                End If
                Return New DriverFileChangeData(drvPathOld, drvPathNew)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes the singleton to the struct path derived from DriversFileName. Example:
    ''' "C:\data\ConfigDrivers.xml" gives "C:\data\ConfigDriversDir\ConfigDriversStruct.xml".
    ''' </summary>
    Public Shared Sub SerializeConfigDrivers()
        SerializeConfigDrivers(Drivers.GetInstance(), GetConfigDriversStructPath())
    End Sub

    ''' <summary>
    ''' Mutates the passed drivers object. HasCommandsOfType is updated first, while Queries and
    ''' Commands are still set. Then Queries, Commands and ParamSet are cleared on every revision,
    ''' so the XML holds only the tree and flags. Vendor and device names are restored afterwards.
    ''' After this call the in-memory revisions no longer carry their queries, commands or parameter
    ''' sets. Each step has its own Try, so a failed step does not stop the next.
    ''' </summary>
    Public Shared Sub SerializeConfigDrivers(ByVal drivers As Drivers, configDriversStructPath As String)
        Try
            Try
                SetAllRevisinonsUpdateHasCommandsOfType(drivers)
            Catch ex As Exception

            End Try
            Try
                SetAllRevisinonsQueriesAndCommandsNull(drivers)
            Catch ex As Exception

            End Try
            Try
                Using streamWriter As New StreamWriter(configDriversStructPath)
                    Dim objectXmlSerializer As New XmlSerializer(drivers.GetType)
                    objectXmlSerializer.Serialize(streamWriter, drivers)
                    streamWriter.Close()
                End Using
            Catch ex As Exception

            End Try

            ' Runs after serialization, so names set on revisions reflect the vendor and device
            ' they sit under at this point.
            SetAllRevisionsVendorAndDeviceName(drivers)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing if the file is missing, unreadable or not valid Drivers XML. On success,
    ''' each revision has its vendor and device names filled in from its place in the tree, because
    ''' those are not taken from the file by this method.
    ''' </summary>
    Public Shared Function LoadConfigDriversStruct(configDriversStructPath As String) As Drivers
        Dim retDrivers As Drivers = Nothing
        Try
            Using fs As FileStream = New FileStream(configDriversStructPath, FileMode.Open, FileAccess.Read)
                Dim objectXmlSerializer As XmlSerializer = New XmlSerializer(GetType(Drivers))
                Try
                    retDrivers = objectXmlSerializer.Deserialize(fs)
                    SetAllRevisionsVendorAndDeviceName(retDrivers)
                Catch ex As Exception

                Finally
                    fs.Close()
                End Try

            End Using
        Catch ex As Exception
        End Try
        Return retDrivers
    End Function

    ''' <summary>
    ''' Same as the path overload, but it does not dispose the stream. The caller keeps ownership
    ''' and its position is left wherever deserialization stopped.
    ''' </summary>
    Public Shared Function LoadConfigDriversStruct(ByVal configDriversStream As Stream) As Drivers
        Dim retDrivers As Drivers = Nothing
        Try

            Dim objectXmlSerializer As XmlSerializer = New XmlSerializer(GetType(Drivers))
            retDrivers = objectXmlSerializer.Deserialize(configDriversStream)
            SetAllRevisionsVendorAndDeviceName(retDrivers)

        Catch ex As Exception

        End Try
        Return retDrivers
    End Function
    ''' <summary>
    ''' Replaces each character that Path.GetInvalidFileNameChars reports with "%" and its lowercase
    ''' hex code. Example: "TV/2" becomes "TV%2f2", since Asc("/") is 47, which is 2f in hex. The
    ''' "%" character itself is left as is.
    ''' </summary>
    Public Shared Function ReplaceIllegalFileNameCharacters(fileName As String) As String
        Dim invalidCharArr() As Char = Path.GetInvalidFileNameChars
        Dim retFileName As String = fileName

        For Each ch As Char In invalidCharArr
            retFileName = retFileName.Replace(ch, "%" & Asc(ch).ToString("x"))
        Next
        Return retFileName
    End Function

    ''' <summary>
    ''' Returns an empty string if any part is Nothing, empty or whitespace; otherwise it returns
    ''' the encoded vendor_device_revision name. The name has no extension, and
    ''' RemoveNotExistingFilesFromDriverDir relies on that when it compares file names.
    ''' </summary>
    Public Shared Function GetDriverFileName(drvVendorName As String, drvDeviceName As String, drvRevisionName As String) As String
        Dim retStr As String = String.Empty
        If (Not String.IsNullOrWhiteSpace(drvVendorName) AndAlso Not String.IsNullOrWhiteSpace(drvDeviceName) AndAlso Not String.IsNullOrWhiteSpace(drvRevisionName)) Then
            retStr = drvVendorName & "_" & drvDeviceName & "_" & drvRevisionName
            retStr = ReplaceIllegalFileNameCharacters(retStr)
        End If
        Return retStr
    End Function
    ''' <summary>
    ''' Guards only against Nothing objects, not empty names. A revision named "" still yields
    ''' "Vnd_Dev_", while the string overload would return "". Example: "Vnd", "TV:1", "A" gives
    ''' "Vnd_TV%3a1_A".
    ''' </summary>
    Public Shared Function GetDriverFileName(drvVendor As Vendor, drvDevice As Device, drvRevision As Revision) As String
        Dim retStr As String = ""
        If (drvVendor Is Nothing Or drvDevice Is Nothing Or drvRevision Is Nothing) Then
            Return ""
        End If
        retStr = drvVendor.Name & "_" & drvDevice.Name & "_" & drvRevision.Name
        retStr = ReplaceIllegalFileNameCharacters(retStr)
        Return retStr
    End Function

    ''' <summary>
    ''' Derived from the folder of Drivers.DriversFileName. If the path calls throw, the result
    ''' stays empty, and callers that combine onto it get relative paths such as "DrvDir".
    ''' </summary>
    Public Shared Function GetConfigDriversDir() As String
        Dim configDriversDirPath As String = String.Empty
        Try
            Dim driversFilePath As String = IO.Path.GetDirectoryName(Drivers.DriversFileName)
            configDriversDirPath = Path.Combine(driversFilePath, "ConfigDriversDir")
        Catch ex As Exception

        End Try
        Return configDriversDirPath
    End Function

    Public Shared Function GetConfigDriversDrvDir() As String
        Dim configDriversDrvDirPath As String = String.Empty
        Try
            configDriversDrvDirPath = Path.Combine(GetConfigDriversDir(), "DrvDir")
        Catch ex As Exception

        End Try
        Return configDriversDrvDirPath
    End Function

    Public Shared Function GetConfigDriversStructPath() As String
        Dim configDriversStructPath As String = String.Empty
        Try
            Dim configDriversDirPath As String = GetConfigDriversDir()
            configDriversStructPath = Path.Combine(configDriversDirPath, "ConfigDriversStruct.xml")
        Catch ex As Exception

        End Try
        Return configDriversStructPath
    End Function
    Public Shared Function GetConfigDriversDirTemp() As String
        Return Path.Combine(GetConfigDriversDir(), "Temp")
    End Function

    ''' <summary>
    ''' Overwrites an existing file of the same name. DrvDir is not created here, so when it is
    ''' missing the copy throws and is silently skipped.
    ''' </summary>
    Public Shared Sub CopyFileToConfigDriversDrvDir(srcFilePath As String, destFileName As String)
        Try
            If (Not String.IsNullOrWhiteSpace(srcFilePath) AndAlso File.Exists(srcFilePath) AndAlso Not String.IsNullOrWhiteSpace(destFileName)) Then
                Dim dstFilePath As String = Path.Combine(GetConfigDriversDrvDir(), destFileName)
                File.Copy(srcFilePath, dstFilePath, True)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes one line per revision in the form vendor;device;revision;device type, in Vendors
    ''' order rather than sorted order. Non-K-Touch revisions come first, then K-Touch ones. Each
    ''' WriteLine(NewLine) emits two line breaks, so the two groups are separated by six empty
    ''' lines. Exceptions from opening destPath are not caught here.
    ''' </summary>
    Public Shared Sub PrintDriverList(destPath As String)
        Dim nonKTouchDrivers As New List(Of String)
        Dim kTouchDrivers As New List(Of String)

        For Each vndr As Vendor In Drivers.GetInstance().Vendors
            For Each dev As Device In vndr.Devices
                For Each rev As Revision In dev.Revisions
                    If (rev.IsKTouch) Then
                        kTouchDrivers.Add(vndr.Name & ";" & dev.Name & ";" & rev.Name & ";" & rev.DeviceType)
                    Else
                        nonKTouchDrivers.Add(vndr.Name & ";" & dev.Name & ";" & rev.Name & ";" & rev.DeviceType)
                    End If
                Next
            Next
        Next

        Using writer As New StreamWriter(destPath)
            For Each revStr As String In nonKTouchDrivers
                writer.WriteLine(revStr)
            Next
            writer.WriteLine(System.Environment.NewLine)
            writer.WriteLine(System.Environment.NewLine)
            writer.WriteLine(System.Environment.NewLine)

            For Each revStr As String In kTouchDrivers
                writer.WriteLine(revStr)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every file in DrvDir whose exact file name is not the generated name of some
    ''' revision in the singleton. A file with an extension, or one left under an old vendor, device
    ''' or revision name, is removed. A file that cannot be deleted is skipped.
    ''' </summary>
    Public Shared Sub RemoveNotExistingFilesFromDriverDir()
        Dim driverDirPath As String = GetConfigDriversDrvDir()
        If (Directory.Exists(driverDirPath)) Then
            Dim drvFileArr = Directory.GetFiles(driverDirPath) 'Files in DriverDir directory
            If (drvFileArr IsNot Nothing AndAlso drvFileArr.Length > 0) Then
                Dim existingDriverFileNamesList As New List(Of String)

                For Each vndr As Vendor In Drivers.GetInstance().GetSortedVendors()
                    For Each dev As Device In vndr.GetDevices()
                        For Each rev As Revision In dev.GetRevisions()
                            existingDriverFileNamesList.Add(GetDriverFileName(vndr, dev, rev)) 'Files list in configDrivers struct
                        Next
                    Next
                Next

                For Each drvFilePath As String In drvFileArr
                    If (Not existingDriverFileNamesList.Contains(Path.GetFileName(drvFilePath))) Then
                        Try
                            File.Delete(drvFilePath) 'Delete the not existing files
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches by substring and returns the first generated name found in Vendors order. Example: a
    ''' path containing "V_D_R2" also contains "V_D_R", so if V_D_R comes first it is returned.
    ''' Returns Nothing for a blank path or when no name occurs.
    ''' </summary>
    Public Shared Function GetDriverNameByFilePath(filePath As String) As String
        If (Not String.IsNullOrWhiteSpace(filePath)) Then
            For Each vndr As Vendor In Drivers.GetInstance().Vendors
                For Each dev As Device In vndr.Devices
                    For Each rev As Revision In dev.Revisions
                        Dim tmpDriverName = GetDriverFileName(vndr, dev, rev)
                        If Not String.IsNullOrWhiteSpace(tmpDriverName) Then
                            If filePath.Contains(tmpDriverName) Then
                                Return tmpDriverName
                            End If
                        End If
                    Next
                Next
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Lookups use exact, case-sensitive name equality and take the first match at each level. Any
    ''' level not found yields an empty string.
    ''' </summary>
    Public Shared Function GetDriverType(vendorName As String, deviceName As String, revisionName As String) As String
        Dim vndr As Vendor = Drivers.GetInstance().Vendors.FirstOrDefault(Function(x) x.Name = vendorName)
        If vndr IsNot Nothing Then
            Dim dev As Device = vndr.Devices.FirstOrDefault(Function(x) x.Name = deviceName)
            If dev IsNot Nothing Then
                Dim rev As Revision = dev.Revisions.FirstOrDefault(Function(x) x.Name = revisionName)
                If rev IsNot Nothing Then
                    Return rev.DeviceType
                End If
            End If
        End If
        Return String.Empty
    End Function 'GetDriverType
    ''' <summary>
    ''' Converts command bytes to text via DriversGlobals.BytesVectorToMix, then rewrites it into
    ''' "\x" escape form. The order of the replacements matters. ",0x" must be handled before the
    ''' bare "0x" so the comma goes with it. Quote characters must still be present for the `",0x0D`
    ''' pattern before they become "\x22". Example: `"AB",0x0D` becomes `"AB\x0D`, then
    ''' `\x22AB\x0D`. With slashToDubble set, every "\x" is finally doubled to "\\x".
    ''' </summary>
    Public Shared Function GetMaestroFormatCommandString(commandBytes() As Byte, slashToDubble As Boolean) As String
        Try

            Dim commandString As String = DriversGlobals.BytesVectorToMix(commandBytes, False)
            If (slashToDubble) Then
                ' Done before any "\x" escapes are introduced, so only backslashes from the
                ' original text become "\x5C" escapes.
                commandString = ReplaceBackslash(commandString)
            End If
            commandString = commandString.Replace(vbCrLf, "\x0D\x0A")
            commandString = commandString.Replace(vbCr, "\x0D")
            ' A leading quote is dropped only when it opens a string starting with # or ~, so such
            ' commands begin with the character itself rather than "\x22".
            If commandString.StartsWith("""#") OrElse commandString.StartsWith("""~") Then
                commandString = commandString.Substring(1)
            End If
            commandString = commandString.Replace(""",0x0D", "\x0D")
            commandString = commandString.Replace(",0x", "\x")
            commandString = commandString.Replace("0x", "\x")
            commandString = commandString.Replace("""", "\x22")
            commandString = commandString.Replace(",\x22", "\x22")
            If (slashToDubble) Then
                commandString = commandString.Replace("\x", "\\x")
            End If
            Return commandString
        Catch ex As Exception

            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Replaces target entirely: it is deleted and recreated before copying, then subdirectories
    ''' are copied by recursion. A file that fails to copy is skipped. Errors from enumerating
    ''' source files or directories are not caught and reach the caller.
    ''' </summary>
    Public Shared Sub CopyAll(ByVal source As DirectoryInfo, ByVal target As DirectoryInfo)
        If Directory.Exists(target.FullName) Then
            TryDeleteDirectory(target.FullName)
        End If
        Directory.CreateDirectory(target.FullName)

        ' Copy each file into the new directory.
        For Each fi As FileInfo In source.GetFiles()
            Try
                If (File.Exists(Path.Combine(target.FullName, fi.Name))) Then
                    ' Clears attributes such as read-only on an existing destination file, so the
                    ' overwriting CopyTo can replace it.
                    File.SetAttributes(Path.Combine(target.FullName, fi.Name), FileAttributes.Normal)
                End If
                fi.CopyTo(System.IO.Path.Combine(target.FullName, fi.Name), True)
            Catch ex As Exception

            End Try

        Next

        ' Copy each subdirectory using recursion.
        For Each diSourceSubDir As DirectoryInfo In source.GetDirectories()
            Dim nextTargetSubDir As DirectoryInfo =
            target.CreateSubdirectory(diSourceSubDir.Name)
            CopyAll(diSourceSubDir, nextTargetSubDir)
        Next diSourceSubDir

    End Sub

    ''' <summary>
    ''' Resets attributes first, so a read-only file can still be deleted. All errors are swallowed.
    ''' </summary>
    Public Shared Sub TryDeleteFile(filePath As String)
        Try
            If (File.Exists(filePath)) Then
                File.SetAttributes(filePath, FileAttributes.Normal)
                File.Delete(filePath)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Attributes are cleared only on files directly inside path, not in its subdirectories. The
    ''' recursive delete can therefore still fail on a read-only file deeper down, and that failure
    ''' is swallowed.
    ''' </summary>
    Public Shared Sub TryDeleteDirectory(path As String)
        Try
            If (Directory.Exists(path)) Then
                For Each filepath In Directory.GetFiles(path)
                    TryDeleteFile(filepath)
                Next
                Directory.Delete(path, True)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Appends underscores until no device under the node's vendor has the name. Example: with "TV"
    ''' and "TV_" taken, "TV" becomes "TV__". Returns the name unchanged when the node, its vendor
    ''' or the vendor's device list is missing or empty.
    ''' </summary>
    Public Shared Function GetUniqueDeviceName(driverNode As DriverTreeNode, deviceName As String) As String
        If (driverNode IsNot Nothing AndAlso driverNode.GetVendor() IsNot Nothing AndAlso driverNode.GetVendor().Devices IsNot Nothing AndAlso driverNode.GetVendor().Devices.Count > 0) Then
            Dim retVal = deviceName
            While driverNode.GetVendor().Devices.Any(Function(x) x.Name = retVal)
                retVal = retVal & "_"
            End While
            Return retVal
        Else
            Return deviceName
        End If

    End Function
    Private Shared Sub SetAllRevisinonsUpdateHasCommandsOfType(drivers As Drivers)
        DoAllRevisinonsAction(drivers, RevisionActionType.UpdateHasCommansOfType)
    End Sub
    Private Shared Sub SetAllRevisinonsQueriesAndCommandsNull(drivers As Drivers)
        DoAllRevisinonsAction(drivers, RevisionActionType.SetQueriesAndCommandsNull)
    End Sub
    Private Shared Sub SetAllRevisionsVendorAndDeviceName(drivers As Drivers)
        DoAllRevisinonsAction(drivers, RevisionActionType.SetVendorAndDeviceName)
    End Sub
    ''' <summary>
    ''' Walks vendors in sorted order and skips Nothing device or revision lists. Each revision's
    ''' action sits in its own Try, so one failing revision does not stop the rest.
    ''' </summary>
    Private Shared Sub DoAllRevisinonsAction(drivers As Drivers, actionType As RevisionActionType)
        Try
            For Each vndr As Vendor In drivers.GetSortedVendors()
                If (vndr.GetDevices() IsNot Nothing) Then
                    For Each dev As Device In vndr.GetDevices()
                        If (dev.GetRevisions() IsNot Nothing) Then
                            For Each rev As Revision In dev.GetRevisions()
                                Try
                                    Select Case (actionType)
                                        Case RevisionActionType.SetQueriesAndCommandsNull
                                            ' UpdateHasToPopulateFromFile is called with False
                                            ' before the three collections are cleared.
                                            rev.UpdateHasToPopulateFromFile(False)
                                            rev.Queries = Nothing
                                            rev.Commands = Nothing
                                            rev.ParamSet = Nothing
                                        Case RevisionActionType.SetVendorAndDeviceName
                                            rev.SetVendorAndDeviceName(vndr.Name, dev.Name)
                                        Case RevisionActionType.UpdateHasCommansOfType
                                            rev.UpdateHasCommandsOfType()
                                    End Select

                                Catch ex As Exception

                                End Try

                            Next
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Searches a fixed sequence of folders and returns the first file whose name contains
    ''' vendor_device_revision. The last folder is matched on the device name alone. Returns an
    ''' empty string when nothing matches. A folder that does not exist makes GetFiles throw to the
    ''' caller.
    ''' </summary>
    Private Shared Function GetDriverOriginDir(vendorName As String, deviceName As String, revisionName As String) As String
        Dim retVal As String = String.Empty

        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Existing Telvilor Drivers")
            If Path.GetFileName(dirPath).Contains(vendorName & "_" & deviceName & "_" & revisionName) Then
                retVal = dirPath
                Return retVal
            End If
        Next
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Existing Telvilor K-Config 2 Drivers")
            If Path.GetFileName(dirPath).Contains(vendorName & "_" & deviceName & "_" & revisionName) Then
                retVal = dirPath
                Return retVal
            End If
        Next
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Official")
            If Path.GetFileName(dirPath).Contains(vendorName & "_" & deviceName & "_" & revisionName) Then
                retVal = dirPath
                Return retVal
            End If
        Next
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\other")
            If Path.GetFileName(dirPath).Contains(vendorName & "_" & deviceName & "_" & revisionName) Then
                retVal = dirPath
                Return retVal
            End If
        Next
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\other\NEC Flatpanel")
            If Path.GetFileName(dirPath).Contains(vendorName & "_" & deviceName & "_" & revisionName) Then
                retVal = dirPath
                Return retVal
            End If
        Next
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\other\Sharp\Flatpanel")
            If Path.GetFileName(dirPath).Contains(vendorName & "_" & deviceName & "_" & revisionName) Then
                retVal = dirPath
                Return retVal
            End If
        Next
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Converted K-Touch Drivers (created by Alex R)")
            If Path.GetFileName(dirPath).Contains(deviceName) Then
                retVal = dirPath
                Return retVal
            End If
        Next

        Return retVal
    End Function 'GetDriverOriginDir
    ''' <summary>
    ''' Compares case-insensitively against "vendor device" joined by a space, not an underscore.
    ''' Example: "Vnd" and "Tv" look for "vnd tv" in the file names.
    ''' </summary>
    Private Shared Function IsIRuleOriginDir(vendorName As String, deviceName As String, revisionName As String) As Boolean
        Dim retVal As Boolean = False
        For Each dirPath In System.IO.Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\iRule\Devices")
            If Path.GetFileName(dirPath).ToLower().Contains(vendorName.ToLower() & " " & deviceName.ToLower()) Then
                retVal = True
                Return retVal
            End If
        Next

        Return retVal
    End Function 'IsIRuleOriginDir
    ''' <summary>
    ''' Scans from the end, so inserting at i+1 never shifts positions not yet visited and the
    ''' inserted "x" is never re-examined. A backslash that is last, or not followed by x or X, gets
    ''' "x5C" inserted after it. Example: `a\b` becomes `a\x5Cb`, while `\x41` is left unchanged.
    ''' </summary>
    Private Shared Function ReplaceBackslash(commandString As String) As String

        Try

            Dim charList As New List(Of Char)(commandString)
            For i As Integer = charList.Count - 1 To 0 Step -1
                If (charList.Item(i) = "\") Then
                    If i = charList.Count - 1 OrElse (charList.Item(i + 1) <> "x" AndAlso charList.Item(i + 1) <> "X") Then
                        charList.InsertRange(i + 1, {"x", "5", "C"})
                    End If
                End If

            Next

            Return New String(charList.ToArray())

        Catch ex As Exception

            Return commandString
        End Try

    End Function

End Class
