' Manages the on-disk driver configuration held by the shared Drivers object. It finds and loads
' the main configuration file, falling back to a backup copy, and keeps a per-revision driver
' directory in step as vendors, devices and revisions are written, deleted or renamed. Every
' driver file is named by GetDriverFileName from vendor, device and revision names, so the write,
' delete, rename, cleanup and lookup methods agree on names without extensions. Locations under
' ConfigDriversDir are derived from Drivers.DriversFileName, so that name must be set (as
' LoadFullConfigDrivers does) before they are used. Many methods swallow exceptions and report
' failure through empty, Nothing or False results.
Imports System.IO
Imports TelvilorForm

Public Class DriverUtl

    ''' <summary>
    ''' Loads the driver set into Drivers and returns True on success. It tries ConfigDrivers.xml in
    ''' dir first (new format), then Drivers3.xml (old format), then whatever path
    ''' Drivers.DriversFileName already holds, trying new and then old format. A successful load
    ''' from either fallback is saved again as dir\ConfigDrivers.xml, so the next start takes the
    ''' first branch. Example: dir holds only Drivers3.xml and it loads, so ConfigDrivers.xml is
    ''' written next to it and then copied to the backup directory.
    ''' </summary>
    Public Shared Function LoadFullConfigDrivers(dir As String, driverSaveDir As String) As Boolean
        Dim ret As Boolean = False

        If File.Exists(Path.Combine(dir, "ConfigDrivers.xml")) Then
            Drivers.DriversFileName = Path.Combine(dir, "ConfigDrivers.xml")

            ' No re-save here, because the file already has the target name and format. If this
            ' load fails, only the backup below can recover the data.
            ret = Drivers.NewEncryptLoad(Drivers.DriversFileName)
        Else
            If File.Exists(Path.Combine(dir, "Drivers3.xml")) Then
                Drivers.DriversFileName = Path.Combine(dir, "Drivers3.xml")

                ret = Drivers.OldEncryptLoad(Drivers.DriversFileName)
            ElseIf File.Exists(Drivers.DriversFileName) Then
                ret = Drivers.NewEncryptLoad(Drivers.DriversFileName) OrElse _
                      Drivers.OldEncryptLoad(Drivers.DriversFileName)
            End If

            ' Moves the loaded data to the new name and format in dir.
            If ret Then
                Drivers.DriversFileName = Path.Combine(dir, "ConfigDrivers.xml")
                Drivers.Save(Drivers.DriversFileName)
            End If
        End If

        If Directory.Exists(driverSaveDir) Then
            ' The backup is always named ConfigDrivers.xml, the name every successful load leaves
            ' in DriversFileName.
            Dim driverSavePath As String = Path.Combine(driverSaveDir, "ConfigDrivers.xml")

            ' On success the backup is refreshed by overwriting it. On failure the backup is the
            ' only source left.
            If ret Then
                Try
                    ' A failed backup copy does not change the result, because the load itself
                    ' already succeeded.
                    File.Copy(Drivers.DriversFileName, driverSavePath, True)
                Catch ex As Exception
                End Try
            ElseIf File.Exists(driverSavePath) Then
                ' The backup is always written in the new format, so only NewEncryptLoad is tried.
                ' On success the data is saved back into dir, restoring the main file.
                ret = Drivers.NewEncryptLoad(driverSavePath)

                If ret Then
                    Drivers.DriversFileName = Path.Combine(dir, "ConfigDrivers.xml")
                    Drivers.Save(Drivers.DriversFileName)
                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Writes each revision as plain XmlSerializer output into a fixed scratch directory, one file
    ''' per revision named vendor_device_revision.xml. The names are joined without
    ''' ReplaceIllegalFileNameCharacters, so a revision whose name gives an invalid path throws
    ''' inside its own Try and is skipped while the loop goes on.
    ''' </summary>
    Public Shared Sub SerializeNotEncryptedFiles(drivers As Drivers)
        Dim drvDir As String = "C:\tmp\_TestDeleteMe\DriverDir"

        If Not Directory.Exists(drvDir) Then
            Directory.CreateDirectory(drvDir)
        End If

        For Each vendor As Vendor In drivers.Vendors
            For Each device As Device In vendor.Devices
                For Each revision As Revision In device.Revisions

                    Try
                        ' The serializer is built from the runtime type, so a Revision subclass is
                        ' written with its own members.
                        Dim ser = New System.Xml.Serialization.XmlSerializer(revision.[GetType]())
                        Using writer As New StreamWriter(Path.Combine(drvDir, vendor.Name & "_" & device.Name & "_" & revision.Name & ".xml"))
                            Call ser.Serialize(writer, revision)
                            writer.Close()
                        End Using
                    Catch exc As Exception
                    End Try
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Top of the write chain: Populate, then WriteVendor, WriteDevice, WriteRevision and
    ''' WriteRevisionToDriverFile. Each level has its own Try, so one failing revision still leaves
    ''' the others written. Vendors are taken in GetSortedVendors order.
    ''' </summary>
    Public Shared Sub PopulateDriverDir(drivers As Drivers, drvDir As String)
        Try
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If
            For Each vndr As Vendor In drivers.GetSortedVendors()
                WriteVendorInDriverDir(vndr, drvDir)
            Next
        Catch exc As Exception
        End Try
    End Sub

    Public Shared Sub WriteVendorInDriverDir(vndr As Vendor, drvDir As String)
        Try
            ' Each level checks for the directory and creates it itself, so any level can be
            ' called on its own, e.g. after adding a single device.
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If
            For Each dev As Device In vndr.GetDevices()
                WriteDeviceInDriverDir(vndr, dev, drvDir)
            Next
        Catch exc As Exception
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
        Catch exc As Exception
        End Try
    End Sub

    Public Shared Sub WriteRevisionInDriverDir(vndr As Vendor, dev As Device, rev As Revision, drvDir As String)
        Try
            If Not Directory.Exists(drvDir) Then
                Directory.CreateDirectory(drvDir)
            End If
            ' The file name has no extension: vendor "V", device "D" and revision "1" give
            ' drvDir\V_D_1. The delete, rename and cleanup methods look for exactly that name.
            Dim dstDriverFile As String = Path.Combine(drvDir, DriverUtl.GetDriverFileName(vndr, dev, rev))

            WriteRevisionToDriverFile(vndr, dev, rev, dstDriverFile)

        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the revision's creation date, serial settings and queries into a fresh Driver and
    ''' hands it to the shared Drivers instance, which writes dstDriverFile. Baud rate, data bits
    ''' and stop bits are converted with CType into the Serial* enums, so their numeric values must
    ''' match members of those enums. Parity is assigned as it is.
    ''' </summary>
    Public Shared Sub WriteRevisionToDriverFile(vndr As Vendor, dev As Device, rev As Revision, dstDriverFile As String)
        Try
            Dim driver As New Driver()

            driver.DriverDate = rev.CreationDate
            driver.Serial_BaudRate = CType(rev.SerialSettings.BaudRate, SerialBaudRates)
            driver.Serial_DataBits = CType(rev.SerialSettings.DataBits, SerialDataBits)
            driver.Serial_Parity = rev.SerialSettings.Parity
            driver.Serial_StopBits = CType(rev.SerialSettings.StopBits, SerialStopBits)
            driver.Queries = rev.Queries
            Drivers.GetInstance().WriteDriverFile(dstDriverFile, vndr, dev, rev, driver)
        Catch exc As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Deletion mirrors the write chain, going from vendor to each device to each revision and
    ''' removing only the files whose names GetDriverFileName gives. Nothing happens when drvDir
    ''' does not exist. Files for revisions no longer in the model are left for
    ''' RemoveNotExistingFilesFromDriverDir.
    ''' </summary>
    Public Shared Sub DeleteVendorFromDriverDir(vndr As Vendor, drvDir As String)
        Try
            If Directory.Exists(drvDir) Then
                For Each dev As Device In vndr.GetDevices()
                    DeleteDeviceFromDriverDir(vndr, dev, drvDir)
                Next
            End If
        Catch exc As Exception
        End Try
    End Sub

    Public Shared Sub DeleteDeviceFromDriverDir(vndr As Vendor, dev As Device, drvDir As String)
        Try
            If Directory.Exists(drvDir) AndAlso vndr IsNot Nothing AndAlso dev IsNot Nothing Then
                For Each rev As Revision In dev.GetRevisions()
                    DeleteRevisionFromDriverDir(vndr, dev, rev, drvDir)
                Next
            End If
        Catch exc As Exception
        End Try
    End Sub

    Public Shared Sub DeleteRevisionFromDriverDir(vndr As Vendor, dev As Device, rev As Revision, drvDir As String)
        Try
            If Directory.Exists(drvDir) AndAlso vndr IsNot Nothing AndAlso dev IsNot Nothing AndAlso rev IsNot Nothing Then
                Dim srcDriverFile As String = Path.Combine(drvDir, DriverUtl.GetDriverFileName(vndr, dev, rev))
                ' A missing file is not an error here, since it may never have been written.
                If File.Exists(srcDriverFile) Then
                    File.Delete(srcDriverFile)
                End If
            End If
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renames every revision file of vndrOld's devices to the new vendor name through the (old
    ''' vendor, new vendor, device) overload, keeping the device and revision parts. E.g. V_D_1
    ''' becomes W_D_1 when vendor V is renamed W. It returns one change record per revision, or an
    ''' empty list when drvDir is missing, an argument is Nothing, or an exception stops the loop.
    ''' </summary>
    Public Shared Function RenameVendorInDriverDir(vndrOld As Vendor, vndrNew As Vendor, drvDir As String) As List(Of DriverFileChangeData)
        Dim resLst As New List(Of DriverFileChangeData)()
        Try
            If Directory.Exists(drvDir) AndAlso vndrOld IsNot Nothing AndAlso vndrNew IsNot Nothing Then
                For Each dev As Device In vndrOld.GetDevices()
                    resLst.AddRange(RenameDeviceInDriverDir(vndrOld, vndrNew, dev, drvDir))
                Next

            End If
        Catch exc As Exception
        End Try
        Return resLst
    End Function

    ''' <summary>
    ''' Device rename: the vendor stays, and each of devOld's revision files moves from
    ''' vendor_devOld_rev to vendor_devNew_rev. This overload and the next one differ only in the
    ''' parameter types at positions two and three (Device, Device here; Vendor, Device below).
    ''' </summary>
    Public Shared Function RenameDeviceInDriverDir(vndr As Vendor, devOld As Device, devNew As Device, drvDir As String) As List(Of DriverFileChangeData)
        Dim resLst As New List(Of DriverFileChangeData)()
        Try
            If Directory.Exists(drvDir) AndAlso vndr IsNot Nothing AndAlso devOld IsNot Nothing AndAlso devNew IsNot Nothing Then
                For Each rev As Revision In devOld.GetRevisions()
                    ' The added item is Nothing when the inner rename fails, so users of the list
                    ' must check each entry.
                    resLst.Add(RenameRevisionInDriverDir(vndr, devOld, devNew, rev, drvDir))
                Next

            End If
        Catch exc As Exception
        End Try
        Return resLst
    End Function

    ''' <summary>
    ''' Vendor rename for one device; RenameVendorInDriverDir calls it once per device.
    ''' </summary>
    Public Shared Function RenameDeviceInDriverDir(vndrOld As Vendor, vndrNew As Vendor, dev As Device, drvDir As String) As List(Of DriverFileChangeData)
        Dim resLst As New List(Of DriverFileChangeData)()
        Try
            If Directory.Exists(drvDir) AndAlso vndrOld IsNot Nothing AndAlso vndrNew IsNot Nothing AndAlso dev IsNot Nothing Then
                For Each rev As Revision In dev.GetRevisions()
                    resLst.Add(RenameRevisionInDriverDir(vndrOld, vndrNew, dev, rev, drvDir))
                Next

            End If
        Catch exc As Exception
        End Try
        Return resLst
    End Function

    ''' <summary>
    ''' The three five-argument overloads all forward to the seven-argument one, passing the same
    ''' object as old and new for the parts that do not change.
    ''' </summary>
    Public Shared Function RenameRevisionInDriverDir(vndrOld As Vendor, vndrNew As Vendor, dev As Device, rev As Revision, drvDir As String) As DriverFileChangeData
        Return RenameRevisionInDriverDir(vndrOld, vndrNew, dev, dev, rev, rev, drvDir)
    End Function

    Public Shared Function RenameRevisionInDriverDir(vndr As Vendor, devOld As Device, devNew As Device, rev As Revision, drvDir As String) As DriverFileChangeData
        Return RenameRevisionInDriverDir(vndr, vndr, devOld, devNew, rev, rev, drvDir)
    End Function

    ''' <summary>
    ''' Revision rename: only the revision part of the name changes, e.g. V_D_1 becomes V_D_2.
    ''' </summary>
    Public Shared Function RenameRevisionInDriverDir(vndr As Vendor, dev As Device, revOld As Revision, revNew As Revision, drvDir As String) As DriverFileChangeData
        Return RenameRevisionInDriverDir(vndr, vndr, dev, dev, revOld, revNew, drvDir)
    End Function

    ''' <summary>
    ''' Moves drvDir\oldName to drvDir\newName. The change record is returned even when the source
    ''' file does not exist and nothing moved, so it describes the intended rename. Nothing is
    ''' returned when drvDir is missing, any argument is Nothing, or File.Move throws, e.g. because
    ''' the destination already exists.
    ''' </summary>
    Public Shared Function RenameRevisionInDriverDir(vndrOld As Vendor, vndrNew As Vendor, devOld As Device, devNew As Device, revOld As Revision, revNew As Revision, drvDir As String) As DriverFileChangeData
        Try
            If Directory.Exists(drvDir) AndAlso vndrOld IsNot Nothing AndAlso vndrNew IsNot Nothing AndAlso devOld IsNot Nothing AndAlso devNew IsNot Nothing AndAlso revOld IsNot Nothing AndAlso revNew IsNot Nothing Then
                Dim srcDriverFile As String = Path.Combine(drvDir, DriverUtl.GetDriverFileName(vndrOld, devOld, revOld))
                Dim dstDriverFile As String = Path.Combine(drvDir, DriverUtl.GetDriverFileName(vndrNew, devNew, revNew))
                If File.Exists(srcDriverFile) Then
                    File.Move(srcDriverFile, dstDriverFile)
                End If
                Return New DriverFileChangeData(srcDriverFile, dstDriverFile)
            End If
        Catch exc As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the singleton's structure to ConfigDriversStruct.xml in the directory derived from
    ''' Drivers.DriversFileName.
    ''' </summary>
    Public Shared Sub SerializeConfigDrivers()
        SerializeConfigDrivers(Drivers.GetInstance(), DriverUtl.GetConfigDriversStructPath())
    End Sub


    ''' <summary>
    ''' The order matters. The has-commands flags are updated while Commands still hold values, then
    ''' queries and commands are cleared so the XML holds structure only, then vendor and device
    ''' names are set again on each revision. The passed object is changed in place, so afterwards
    ''' its revisions have Queries and Commands set to Nothing. Each step has its own Try, so a
    ''' failed write still runs the final step.
    ''' </summary>
    Public Shared Sub SerializeConfigDrivers(drivers As Drivers, configDriversStructPath As String)
        Try
            Try
                DriverUtl.SetAllRevisinonsUpdateHasCommandsOfType(drivers)
            Catch ex As Exception
            End Try
            Try
                DriverUtl.SetAllRevisinonsQueriesAndCommandsNull(drivers)
            Catch exc As Exception
            End Try
            Try
                ' StreamWriter overwrites any existing file. If the target directory does not
                ' exist, the constructor throws, the exception is swallowed and nothing is
                ' written.
                Using wr As New StreamWriter(configDriversStructPath)
                    Dim ser As New System.Xml.Serialization.XmlSerializer(drivers.[GetType]())
                    Call ser.Serialize(wr, drivers)
                    wr.Close()
                End Using

            Catch exc8 As Exception
            End Try
            DriverUtl.SetAllRevisionsVendorAndDeviceName(drivers)

        Catch exc As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Returns Nothing when the file cannot be opened or does not deserialize as Drivers. After
    ''' deserializing, vendor and device names are pushed down into every revision, the same step
    ''' SerializeConfigDrivers ends with.
    ''' </summary>
    Public Shared Function LoadConfigDriversStruct(configDriversStructPath As String) As Drivers
        Dim res As Drivers = Nothing

        Try
            Using stream As New FileStream(configDriversStructPath, FileMode.Open, FileAccess.Read)
                Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(Drivers))
                Try
                    res = DirectCast(ser.Deserialize(stream), Drivers)
                    DriverUtl.SetAllRevisionsVendorAndDeviceName(res)
                Catch exc11 As Exception
                Finally
                    stream.Close()
                End Try
            End Using
        Catch exc As Exception
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Works like the path overload, but the caller owns configDriversStream: it is read from its
    ''' current position and is not closed here.
    ''' </summary>
    Public Shared Function LoadConfigDriversStruct(configDriversStream As Stream) As Drivers
        Dim res As Drivers = Nothing
        Try
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(Drivers))
            res = DirectCast(ser.Deserialize(configDriversStream), Drivers)
            DriverUtl.SetAllRevisionsVendorAndDeviceName(res)
        Catch exc As Exception
        End Try

        Return res
    End Function


    ''' <summary>
    ''' Replaces each character that Path.GetInvalidFileNameChars reports with % followed by its
    ''' lowercase hex code, without padding. E.g. on Windows '/' (code 47) becomes %2f, so "A/B"
    ''' gives "A%2fB", and a tab (code 9) becomes %9. The '%' character itself is left as it is.
    ''' </summary>
    Public Shared Function ReplaceIllegalFileNameCharacters(fileName As String) As String
        Dim illegalFileNameChars As Char() = Path.GetInvalidFileNameChars()
        Dim resStr As String = fileName

        For Each c As Char In illegalFileNameChars
            resStr = resStr.Replace(c, "%" & Asc(c).ToString("x"))
        Next
        Return resStr
    End Function

    ''' <summary>
    ''' Returns String.Empty unless all three names contain non-whitespace text. Otherwise it
    ''' returns vendor_device_revision with illegal characters escaped and no extension.
    ''' </summary>
    Public Shared Function GetDriverFileName(drvVendorName As String, drvDeviceName As String, drvRevisionName As String) As String
        Dim drvFileName As String = String.Empty

        If Not String.IsNullOrWhiteSpace(drvVendorName) AndAlso Not String.IsNullOrWhiteSpace(drvDeviceName) AndAlso Not String.IsNullOrWhiteSpace(drvRevisionName) Then
            drvFileName = drvVendorName & "_" & drvDeviceName & "_" & drvRevisionName
            drvFileName = ReplaceIllegalFileNameCharacters(drvFileName)
        End If

        Return drvFileName
    End Function

    ''' <summary>
    ''' Unlike the string overload, this one rejects only Nothing objects; blank names are not
    ''' checked and are joined as they are.
    ''' </summary>
    Public Shared Function GetDriverFileName(drvVendor As Vendor, drvDevice As Device, drvRevision As Revision) As String
        Dim res As String = ""

        If drvVendor Is Nothing Or drvDevice Is Nothing Or drvRevision Is Nothing Then
            Return ""
        Else
            res = drvVendor.Name & "_" & drvDevice.Name & "_" & drvRevision.Name
            res = ReplaceIllegalFileNameCharacters(res)
            Return res
        End If
    End Function

    ''' <summary>
    ''' Derived from the directory of Drivers.DriversFileName, e.g. D\ConfigDrivers.xml gives
    ''' D\ConfigDriversDir. The getters below build on this one, so they only make sense after
    ''' DriversFileName is set. Any exception gives String.Empty.
    ''' </summary>
    Public Shared Function GetConfigDriversDir() As String
        Dim res As String = String.Empty

        Try
            Dim basePath As String = Path.GetDirectoryName(Drivers.DriversFileName)
            res = Path.Combine(basePath, "ConfigDriversDir")
        Catch exc As Exception
        End Try

        Return res
    End Function

    ''' <summary>
    ''' E.g. D\ConfigDriversDir\DrvDir, the directory holding the per-revision driver files.
    ''' </summary>
    Public Shared Function GetConfigDriversDrvDir() As String
        Dim res As String = String.Empty

        Try
            res = Path.Combine(GetConfigDriversDir(), "DrvDir")
        Catch exc As Exception
        End Try

        Return res
    End Function

    ''' <summary>
    ''' E.g. D\ConfigDriversDir\ConfigDriversStruct.xml, the file SerializeConfigDrivers writes and
    ''' LoadConfigDriversStruct reads.
    ''' </summary>
    Public Shared Function GetConfigDriversStructPath() As String
        Dim res As String = String.Empty

        Try
            Dim basePath As String = GetConfigDriversDir()
            res = Path.Combine(basePath, "ConfigDriversStruct.xml")
        Catch exc As Exception
        End Try

        Return res
    End Function

    ''' <summary>
    ''' E.g. D\ConfigDriversDir\Temp.
    ''' </summary>
    Public Shared Function GetConfigDriversDirTemp() As String
        Return Path.Combine(GetConfigDriversDir(), "Temp")
    End Function

    ''' <summary>
    ''' Copies only when the path is non-blank and the file exists. The destination name drops the
    ''' extension, so X\V_D_1.xml becomes DrvDir\V_D_1, matching the names GetDriverFileName
    ''' produces. An existing file is overwritten. The target directory is not created, so when
    ''' DrvDir is missing the copy throws and the exception is swallowed.
    ''' </summary>
    Public Shared Sub CopyFileToConfigDriversDrvDir(srcFilePath As String)
        Try
            If Not (String.IsNullOrWhiteSpace(srcFilePath) OrElse Not File.Exists(srcFilePath)) Then
                Dim dstFilePath As String = Path.Combine(GetConfigDriversDrvDir(), Path.GetFileNameWithoutExtension(srcFilePath))

                File.Copy(srcFilePath, dstFilePath, True)
            End If
        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes one line per revision as vendor;device;revision;DeviceType, in model order. Revisions
    ''' that pass the flag check below are collected into a second block printed after the others.
    ''' </summary>
    Public Shared Sub PrintDriverList(destPath As String)
        Dim driverLst As New List(Of String)
        Dim kTouchDriversLst As New List(Of String)

        For Each vndr As Vendor In Drivers.GetInstance().Vendors
            For Each dev As Device In vndr.Devices
                For Each rev As Revision In dev.Revisions
                    If rev.IsKTouch Then
                        kTouchDriversLst.Add(vndr.Name & ";" & dev.Name & ";" & rev.Name & ";" & rev.DeviceType)
                    Else
                        driverLst.Add(vndr.Name & ";" & dev.Name & ";" & rev.Name & ";" & rev.DeviceType)
                    End If
                Next
            Next
        Next
        ' No Try here, so a write failure reaches the caller; an existing file at destPath is
        ' overwritten.
        Using sr As New StreamWriter(destPath)
            For Each line As String In driverLst
                sr.WriteLine(line)
            Next
            ' Each WriteLine(Environment.NewLine) emits two line breaks, so the two blocks are
            ' separated by six empty lines.
            sr.WriteLine(Environment.NewLine)
            sr.WriteLine(Environment.NewLine)
            sr.WriteLine(Environment.NewLine)
            For Each line As String In kTouchDriversLst
                sr.WriteLine(line)
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Deletes every top-level file in DrvDir whose name is not the driver file name of a revision
    ''' currently in the model, e.g. a file left by a revision removed without updating the
    ''' directory. Names are compared exactly with List.Contains, so a file with an extension, such
    ''' as V_D_1.xml, is also deleted. Subdirectories are not touched, and a file that cannot be
    ''' deleted is skipped.
    ''' </summary>
    Public Shared Sub RemoveNotExistingFilesFromDriverDir()
        Dim drvDir As String = GetConfigDriversDrvDir()

        If Directory.Exists(drvDir) Then
            Dim files As String() = Directory.GetFiles(drvDir)

            If files IsNot Nothing AndAlso files.Length > 0 Then
                Dim legalFilesLst As New List(Of String)

                For Each vendor As Vendor In Drivers.GetInstance().GetSortedVendors()
                    For Each device As Device In vendor.GetDevices()
                        For Each revision As Revision In device.GetRevisions()
                            legalFilesLst.Add(GetDriverFileName(vendor, device, revision))
                        Next
                    Next
                Next

                For Each filePath As String In files
                    If Not legalFilesLst.Contains(Path.GetFileName(filePath)) Then
                        Try
                            File.Delete(filePath)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first driver file name, in model order, that occurs anywhere inside filePath, or
    ''' Nothing if none does. The test is a substring match rather than equality, so dir\V_D_1 and
    ''' dir\V_D_1.bak both return V_D_1.
    ''' </summary>
    Public Shared Function GetDriverNameByFilePath(filePath As String) As String
        If Not String.IsNullOrWhiteSpace(filePath) Then
            For Each vendor As Vendor In Drivers.GetInstance().Vendors
                For Each device As Device In vendor.Devices
                    For Each revision As Revision In device.Revisions
                        Dim driverFileName As String = GetDriverFileName(vendor, device, revision)

                        If Not String.IsNullOrWhiteSpace(driverFileName) AndAlso filePath.Contains(driverFileName) Then
                            Return driverFileName
                        End If
                    Next
                Next
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up vendor, device and revision in turn by name, taking the first match at each level.
    ''' Returns String.Empty when any level has no match.
    ''' </summary>
    Public Shared Function GetDriverType(vendorName As String, deviceName As String, revisionName As String) As String
        Dim vendor As Vendor = Drivers.GetInstance().Vendors.FirstOrDefault(Function(x As Vendor) x.Name = vendorName)

        If vendor IsNot Nothing Then
            Dim device As Device = vendor.Devices.FirstOrDefault(Function(x As Device) x.Name = deviceName)

            If device IsNot Nothing Then
                Dim revision As Revision = device.Revisions.FirstOrDefault(Function(x As Revision) x.Name = revisionName)

                If revision IsNot Nothing Then
                    Return revision.DeviceType
                End If
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Rewrites a command made of quoted text and 0x hex bytes into \x escapes, dropping a leading
    ''' quote before # or ~. Example: "A",0x41 becomes "A"\x41, then every quote becomes \x22,
    ''' giving \x22A\x22\x41; with slashToDubble set the result is \\x22A\\x22\\x41. Any exception,
    ''' e.g. commandString being Nothing, gives String.Empty.
    ''' </summary>
    Public Shared Function GetMaestroFormatCommandString(commandString As String, slashToDubble As Boolean) As String
        Try
            If commandString.StartsWith("""#") OrElse commandString.StartsWith("""~") Then
                commandString = commandString.Substring(1)
            End If
            ' The order of these replacements matters. A quote closing right before 0x0D is
            ' removed rather than escaped, and ,0x is handled before a bare 0x so the separating
            ' comma goes. Example: "#PWR",0x0D becomes #PWR\x0D.
            commandString = commandString.Replace(""",0x0D", "\x0D")
            commandString = commandString.Replace(",0x", "\x")
            commandString = commandString.Replace("0x", "\x")
            commandString = commandString.Replace("""", "\x22")
            ' Removes the comma left in front of a quote that opens a later text part, e.g.
            ' 0x41,"B" ends as \x41\x22B\x22.
            commandString = commandString.Replace(",\x22", "\x22")

            If slashToDubble Then
                ' Doubles the backslash of every \x escape, including any that were already in the
                ' input.
                commandString = commandString.Replace("\x", "\\x")
            End If

            Return commandString
        Catch exc As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Replaces target with a copy of source. Target is deleted (best effort) and recreated, then
    ''' files are copied with overwrite and subdirectories are copied recursively. A file that fails
    ''' to copy is skipped, while errors from listing source reach the caller.
    ''' </summary>
    Public Shared Sub CopyAll(source As DirectoryInfo, target As DirectoryInfo)
        If Directory.Exists(target.FullName) Then
            TryDeleteDirectory(target.FullName)
        End If
        Directory.CreateDirectory(target.FullName)

        For Each fi As FileInfo In source.GetFiles()
            Try

                ' Clears attributes such as read-only on a file still there after the delete above
                ' failed, so CopyTo can overwrite it.
                If File.Exists(Path.Combine(target.FullName, fi.Name)) Then
                    File.SetAttributes(Path.Combine(target.FullName, fi.Name), FileAttributes.Normal)
                End If
                fi.CopyTo(Path.Combine(target.FullName, fi.Name), True)
            Catch ex As Exception

            End Try
        Next

        For Each diSourceSubDir As DirectoryInfo In source.GetDirectories()
            ' CreateSubdirectory makes the child directory, and the recursive call then deletes
            ' and recreates it; this does no harm because it is still empty.
            Dim nextTargetSubDir As DirectoryInfo = target.CreateSubdirectory(diSourceSubDir.Name)
            CopyAll(diSourceSubDir, nextTargetSubDir)
        Next
    End Sub

    ''' <summary>
    ''' Resets the attributes first so a read-only file can be deleted; all failures are swallowed.
    ''' </summary>
    Public Shared Sub TryDeleteFile(filePath As String)
        Try
            If File.Exists(filePath) Then
                File.SetAttributes(filePath, FileAttributes.Normal)
                File.Delete(filePath)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only files directly in path get their attributes reset; Directory.Delete(path, True) then
    ''' removes everything recursively. Any failure, e.g. a locked file, is swallowed and the
    ''' directory may remain.
    ''' </summary>
    Public Shared Sub TryDeleteDirectory(path As String)
        Try
            If Directory.Exists(path) Then
                For Each filePath In Directory.GetFiles(path)
                    TryDeleteFile(filePath)
                Next

                Directory.Delete(path, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the per-revision step that DoAllRevisinonsAction performs; each of the three
    ''' wrappers below passes one value.
    ''' </summary>
    Private Enum RevisionActionType

        SetQueriesAndCommandsNull

        SetVendorAndDeviceName

        UpdateHasCommansOfType

    End Enum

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
    ''' Walks every revision of every vendor in GetSortedVendors order, skipping vendors or devices
    ''' whose collections are Nothing. The per-revision Try lets the walk go on past a failing
    ''' revision. The outer Try ends the walk only on errors from the collections themselves.
    ''' </summary>
    Private Shared Sub DoAllRevisinonsAction(drivers As Drivers, actionType As RevisionActionType)
        Try

            For Each vendor As Vendor In drivers.GetSortedVendors()
                If vendor.GetDevices() IsNot Nothing Then
                    For Each device As Device In vendor.GetDevices()
                        If device.GetRevisions() IsNot Nothing Then
                            For Each revision As Revision In device.GetRevisions()
                                Try
                                    Select Case actionType
                                        Case RevisionActionType.SetQueriesAndCommandsNull
                                            revision.UpdateHasToPopulateFromFile(False)
                                            revision.Queries = Nothing
                                            revision.Commands = Nothing
                                        Case RevisionActionType.SetVendorAndDeviceName
                                            ' Runs after serializing and after loading, so each
                                            ' revision carries the names of the vendor and device
                                            ' that contain it.
                                            revision.SetVendorAndDeviceName(vendor.Name, device.Name)
                                        Case RevisionActionType.UpdateHasCommansOfType
                                            revision.UpdateHasCommandsOfType()
                                    End Select
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    Next
                End If
            Next

        Catch exc14 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Searches a fixed series of directories in order and returns the first file whose name
    ''' contains vendor_device_revision. Returns String.Empty when nothing matches.
    ''' Directory.GetFiles throws if a directory is missing, and there is no Try, so the caller gets
    ''' that exception.
    ''' </summary>
    Private Shared Function GetDriverOriginDir(vendorName As String, deviceName As String, revisionName As String) As String
        Dim res As String = String.Empty

        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Existing Telvilor Drivers")
            If (Path.GetFileName(filePath).Contains(vendorName & "_" & deviceName & "_" & revisionName)) Then
                res = filePath

                Return res
            End If
        Next

        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Existing Telvilor K-Config 2 Drivers")
            If (Path.GetFileName(filePath).Contains(vendorName & "_" & deviceName & "_" & revisionName)) Then
                res = filePath

                Return res
            End If
        Next

        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Official")
            If (Path.GetFileName(filePath).Contains(vendorName & "_" & deviceName & "_" & revisionName)) Then
                res = filePath

                Return res
            End If
        Next

        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\other")
            If (Path.GetFileName(filePath).Contains(vendorName & "_" & deviceName & "_" & revisionName)) Then
                res = filePath

                Return res
            End If
        Next

        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\other\NEC Flatpanel")
            If (Path.GetFileName(filePath).Contains(vendorName & "_" & deviceName & "_" & revisionName)) Then
                res = filePath

                Return res
            End If
        Next

        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\other\Sharp\Flatpanel")
            If (Path.GetFileName(filePath).Contains(vendorName & "_" & deviceName & "_" & revisionName)) Then
                res = filePath

                Return res
            End If
        Next

        ' This last directory is matched on deviceName alone, so any file containing the device
        ' name counts, whatever its vendor and revision.
        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\Converted K-Touch Drivers (created by Dana W)")
            If (Path.GetFileName(filePath).Contains(deviceName)) Then
                res = filePath

                Return res
            End If
        Next

        Return res
    End Function

    ''' <summary>
    ''' Case-insensitive check for any file in a fixed directory whose name contains the vendor and
    ''' device names joined by a space; e.g. vendor "Abc" and device "X1" match a file named "abc
    ''' x1.xml". A missing directory throws to the caller.
    ''' </summary>
    Private Shared Function IsIRuleOriginDir(vendorName As String, deviceName As String, revisionName As String) As Boolean
        Dim res As Boolean = False
        For Each filePath As String In Directory.GetFiles("R:\Software Repository\Development\Drivers\Drivers\iRule\Devices")
            If (Path.GetFileName(filePath).ToLower().Contains(vendorName.ToLower() & " " & deviceName.ToLower())) Then
                res = True

                Return res
            End If
        Next

        Return res
    End Function

End Class
