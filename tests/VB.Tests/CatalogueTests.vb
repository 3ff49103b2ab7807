Imports KConfigData.DriverParams

''' <summary>
''' All these facts share the Drivers singleton and the static DriversGlobals callbacks. Each one
''' begins with NewCatalogue, which resets them to a new temporary folder. The assembly attribute in
''' Catalogue.vb turns off parallel runs so the shared state is not mixed.
''' </summary>
Public Class CatalogueTests
    ''' <summary>
    ''' The revision is found by its three names through DriverTreeNode.GetRevision, so it is the
    ''' live object and changes to it alter the catalogue in place.
    ''' </summary>
    Private Shared Function Revision(drv As Drivers, vendor As String, device As String, rev As String) As Revision
        Return New DriverTreeNode(vendor, device, rev).GetRevision()
    End Function

    <Fact>
    Public Sub SavedCatalogueLoadsBackFromFolderWithCommandsOnDemand()
        Dim file = NewCatalogue()
        Dim drv = Drivers.GetInstance()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On", "Power Off"))
        drv.AddVendor(Driver("Acme", "P2", "B", "Mute"))
        drv.AddVendor(Driver("Beta", "S1", "A", "Play"))
        ' The query text mixes a quoted string with a hex byte token, the same format
        ' CommandDataToBytes reads.
        Dim q As New Query("Power_Status") With {.QueryCommand = """PWR?"",0x0D"}
        Revision(drv, "Acme", "P1", "A").Queries.Add(q)
        Dim prm As New DriverParam With {.Name = "Vol", .ParamType = DriverParamType.PossibleInterval}
        prm.PossibleInterval.MaxVal = 50
        Revision(drv, "Acme", "P1", "A").ParamSet = New DriverParamSet()
        Revision(drv, "Acme", "P1", "A").ParamSet.DriverParamList.Add(prm)
        ' The True flag marks an IR command. It is appended after Mute, so it sits at index 1 in
        ' P2/B.
        Dim ir As New Command("Power_On", New Byte() {&H49, &H52, &H1, &HFF}, True)
        Revision(drv, "Acme", "P2", "B").Commands.Add(ir)
        Revision(drv, "Acme", "P2", "B").DefaultPowerOnCommand = ir
        ' This writes only the single-file catalogue; the folder does not exist until the first
        ' LoadDefault below.
        Drivers.Save(file)

        ' No folder yet: built from the single-file catalogue.
        Assert.True(Drivers.LoadDefault())
        ' The first load creates the structure file and one driver file per revision, named
        ' Vendor_Device_Revision.
        Assert.True(System.IO.File.Exists(DriverUtl.GetConfigDriversStructPath()))
        Assert.True(System.IO.File.Exists(Path.Combine(DriverUtl.GetConfigDriversDrvDir(), "Acme_P1_A")))
        ' Folder present: structure only, the rest from the driver files on demand.
        Assert.False(Drivers.LoadDefault())
        ' The instance is taken again so the checks read what GetInstance returns after the
        ' reload.
        drv = Drivers.GetInstance()
        ' Names lists vendors as GetSortedVendors orders them and revisions by name. Commands keep
        ' their stored order, so Power_On comes after Mute.
        Assert.Equal("Acme/P1/A:Power On,Power Off;Acme/P2/B:Mute,Power_On;Beta/S1/A:Play", Names(drv))
        ' The IR command keeps its name and bytes, and stays the default power-on command.
        Dim powerOn = Revision(drv, "Acme", "P2", "B").DefaultPowerOnCommand
        ' Bytes are compared as Integers because the expected literal is an Integer array.
        Assert.Equal({&H49, &H52, &H1, &HFF}, powerOn.Bytes.Select(Function(b) CInt(b)))
        Assert.True(powerOn.IsIR)
        ' Same checks identity: the loaded default power-on command must be the very object at
        ' Commands(1), not an equal copy.
        Assert.Same(Revision(drv, "Acme", "P2", "B").Commands(1), powerOn)
        Dim rev = Revision(drv, "Acme", "P1", "A")
        Assert.Equal("Power_Status", rev.Queries.Single().QueryName)
        Assert.Equal(50.0, rev.ParamSet.DriverParamList.Single().PossibleInterval.MaxVal)
    End Sub

    <Fact>
    Public Sub CatalogueThatIsNotOneLoadsNothing()
        Dim file = NewCatalogue()
        ' With garbage in the catalogue file and no folder, LoadDefault returns False.
        System.IO.File.WriteAllText(file, "not a catalogue")
        Assert.False(Drivers.LoadDefault())

        ' A broken old-format catalogue is restored from the backup of the last good load.
        Drivers.GetInstance().AddVendor(Driver("Acme", "P1", "A", "Power On"))
        ' SaveAndLoad removes the folder first, so this load goes through the catalogue file and
        ' is a good load.
        SaveAndLoad(file)
        System.IO.File.Delete(file)
        System.IO.File.Delete(DriverUtl.GetConfigDriversStructPath())
        ' With the catalogue file and the structure file both gone, only a broken Drivers3.xml is
        ' left. A True result and the Acme name therefore show recovery.
        System.IO.File.WriteAllText(Path.Combine(Path.GetDirectoryName(file), "Drivers3.xml"), "not a catalogue")
        Assert.True(Drivers.LoadDefault())
        Assert.Equal("Acme/P1/A:Power On", Names(Drivers.GetInstance()))
    End Sub

    <Fact>
    Public Sub SaveAsyncRaisesDriversSavedAndWritesTheCatalogue()
        Dim file = NewCatalogue()
        Drivers.GetInstance().AddVendor(Driver("Acme", "P1", "A", "Power On"))
        ' The base SynchronizationContext posts callbacks to the thread pool, so anything
        ' SaveAsync posts back runs even though this thread has no message loop.
        Threading.SynchronizationContext.SetSynchronizationContext(New Threading.SynchronizationContext())
        Dim saved As New Threading.ManualResetEvent(False)
        Dim savedCount = 0
        ' The handler counts raises and releases the wait below.
        Dim handler As Drivers.DriversSavedEventHandler = Sub(s, e)
                                                              savedCount += 1
                                                              saved.Set()
                                                          End Sub
        AddHandler Drivers.DriversSaved, handler
        Try
            ' A save that cannot write shows the error instead of raising DriversSaved.
            Drivers.SaveAsync(Path.Combine(Path.GetDirectoryName(file), "missing", Drivers.CONFIG_DRIVERS))
            ' Waiting until IsSaving is false keeps the failing save from overlapping the good
            ' one; each wait is capped at 10000 ms.
            Assert.True(Threading.SpinWait.SpinUntil(Function() Not Drivers.IsSaving(), 10000))
            Drivers.SaveAsync(file)
            Assert.True(saved.WaitOne(10000))
        Finally
            RemoveHandler Drivers.DriversSaved, handler
        End Try
        ' One raise means the failed save raised nothing. The single Message is its error,
        ' reported through the ShowMessage callback that NewCatalogue sets.
        Assert.Equal(1, savedCount)
        Assert.Single(Messages)
        ' NewEncryptLoad reads the saved file back, which proves the asynchronous save wrote a
        ' complete catalogue.
        Assert.True(Drivers.NewEncryptLoad(file))
        Assert.Equal("Acme/P1/A:Power On", Names(Drivers.GetInstance()))
    End Sub

    ''' <summary>
    ''' Writes Acme P1/A as a .drv next to the catalogue, with Power On as the default power-on
    ''' command, and returns its path. Driver gives the commands the bytes "POWER ON\r" and "POWER
    ''' OFF\r".
    ''' </summary>
    Private Shared Function WriteAcme(file As String) As String
        Dim drv = Drivers.GetInstance()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On", "Power Off"))
        Dim rev = Revision(drv, "Acme", "P1", "A")
        rev.DefaultPowerOnCommand = rev.Commands(0)
        Dim drvFile = Path.Combine(Path.GetDirectoryName(file), "acme.drv")
        Assert.True(drv.WriteDriverFile(drvFile, "Acme", "P1", rev, Nothing))
        Return drvFile
    End Function

    <Theory>
    <InlineData(DuplicateCommandConstants.OVERWRITE_YES, "POWER ON", "POWER OFF", Drivers.OVERWRITE_MODE_NA)>
    <InlineData(DuplicateCommandConstants.OVERWRITE_YES_ALL, "POWER ON", "POWER OFF", Drivers.OVERWRITE_MODE_ALL)>
    <InlineData(DuplicateCommandConstants.OVERWRITE_NO, "OLD", "OLD", Drivers.OVERWRITE_MODE_NA)>
    <InlineData(DuplicateCommandConstants.OVERWRITE_NO_ALL, "OLD", "OLD", Drivers.OVERWRITE_MODE_NONE)>
    Public Sub DriverFileImportsAndDuplicatesFollowTheAnswer(answer As Integer, powerOn As String, powerOff As String, mode As Integer)
        ' After writing the file, the catalogue is rebuilt with the same two commands holding
        ' "OLD". Both imported commands are therefore duplicates, and the answer decides which
        ' bytes survive.
        Dim drvFile = WriteAcme(NewCatalogue())
        Dim drv = Drivers.GetInstance()
        drv.Vendors.Clear()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On", "Power Off"))
        For Each c In Revision(drv, "Acme", "P1", "A").Commands
            c.Bytes = System.Text.Encoding.ASCII.GetBytes("OLD")
        Next
        Dim asked As New List(Of String)
        ' The callback records each command it is asked about and returns the theory's answer.
        DriversGlobals.GetDuplicateCommandDlgResult = Function(d)
                                                          asked.Add(d.Command)
                                                          Return answer
                                                      End Function
        Assert.True(drv.AddDriverFromFile(drvFile))
        Dim cmds = Revision(drv, "Acme", "P1", "A").Commands
        ' TrimEnd removes the carriage return that Driver appends.
        Assert.Equal(powerOn, System.Text.Encoding.ASCII.GetString(cmds(0).Bytes).TrimEnd(vbCr))
        Assert.Equal(powerOff, System.Text.Encoding.ASCII.GetString(cmds(1).Bytes).TrimEnd(vbCr))
        ' With YES or NO, the mode stays NA and both commands are asked about, giving 2. YES_ALL
        ' or NO_ALL sets the mode after the first answer, so Power Off is not asked and takes
        ' POWER OFF or OLD from that mode, giving 1.
        Assert.Equal(If(mode = Drivers.OVERWRITE_MODE_NA, 2, 1), asked.Count)
        Assert.Equal(mode, Drivers.GetOverwriteMode())
    End Sub

    <Fact>
    Public Sub ImportIntoAnotherCatalogueAndRejectFileThatIsNotADriver()
        Dim drvFile = WriteAcme(NewCatalogue())
        ' The copy lives outside the first catalogue's folder. The second NewCatalogue then starts
        ' an empty catalogue, so the import lands in a different one.
        Dim other = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".drv")
        System.IO.File.Copy(drvFile, other)
        NewCatalogue()
        Dim drv = Drivers.GetInstance()
        Assert.True(drv.AddDriverFromFile(other))
        Assert.Equal("Acme/P1/A:Power On,Power Off", Names(drv))
        Assert.Equal("Power On", Revision(drv, "Acme", "P1", "A").DefaultPowerOnCommand.Description)
        ' Importing also writes the revision's driver file into the new catalogue's driver folder.
        Assert.True(System.IO.File.Exists(Path.Combine(DriverUtl.GetConfigDriversDrvDir(), "Acme_P1_A")))

        Dim bad = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        System.IO.File.WriteAllText(bad, "hello")
        Assert.False(drv.AddDriverFromFile(bad))
        ' A plain text file is refused, and the message sent through ShowMessage mentions
        ' "invalid".
        Assert.Contains("invalid", Messages.Last())
    End Sub

    <Fact>
    Public Sub DecryptedDriverFileEncryptsBackAndImports()
        Dim file = NewCatalogue()
        Dim drvFile = WriteAcme(file)
        Dim xml = Path.Combine(Path.GetDirectoryName(file), "acme.xml")
        Dim again = Path.Combine(Path.GetDirectoryName(file), "again.drv")
        Dim drv = Drivers.GetInstance()
        ' Decrypting yields readable XML that contains the vendor element. Encrypting it again
        ' hides the vendor name, and the result still imports.
        Assert.True(drv.DecryptDriverFile(drvFile, xml))
        Assert.Contains("<Vendor>Acme</Vendor>", System.IO.File.ReadAllText(xml))
        Assert.True(drv.EncryptDriverFile(xml, again))
        Assert.DoesNotContain("Acme", System.IO.File.ReadAllText(again))
        drv.Vendors.Clear()
        Assert.True(drv.AddDriverFromFile(again))
        Assert.Equal("Acme/P1/A:Power On,Power Off", Names(drv))
        ' EncryptDriverFile expects XML, so handing it the already encrypted .drv returns False.
        Assert.False(drv.EncryptDriverFile(drvFile, again))
    End Sub

    <Fact>
    Public Sub CommandTreeIsCombinedAndCommandNamesAreMadeValid()
        Dim file = NewCatalogue()
        Dim drv = Drivers.GetInstance()
        ' These groups come from the DRIVERS_TREE file that NewCatalogue copies in. An unknown
        ' group gives an empty list, not an error.
        Assert.Equal({"Volume_Up", "Volume_Down", "Mute"}, drv.GetCommandsListByGroup("Volume"))
        Assert.Empty(drv.GetCommandsListByGroup("Nope"))

        Dim extra As New CommandsTreeXml With {.CommandGroups = New List(Of CommandsTreeXml.CommandGroup),
            .TableCommands = New List(Of CommandsTreeXml.CommandGroup), .QueryCommands = New List(Of CommandsTreeXml.CommandGroup),
            .DeviceTypes = New List(Of CommandsTreeXml.DeviceType)}
        Dim g As New CommandsTreeXml.CommandGroup With {.Name = "Volume"}
        g.Commands.Add(New CommandsTreeXml.CommandId With {.Name = "Volume_Max"})
        g.Commands.Add(New CommandsTreeXml.CommandId With {.Name = "Mute"})
        extra.CommandGroups.Add(g)
        Dim extraFile = Path.Combine(Path.GetDirectoryName(file), "extra.xml")
        CommandsTreeXml.CreateXml(extraFile, extra)
        ' Combining adds only names not yet present: Mute is kept once and Volume_Max goes to the
        ' end.
        drv.CombineCommandsTreeXml(extraFile)
        Assert.Equal({"Volume_Up", "Volume_Down", "Mute", "Volume_Max"}, drv.GetCommandsListByGroup("Volume"))

        ' "Power : On" becomes "Power_On", while in "Vol - Up" the hyphen stays and each space
        ' becomes an underscore.
        Assert.Equal("Power_On", DriverCommandNameUtl.ReplacedNonvalidSymbolsInCommanName("Power : On"))
        Assert.Equal("Vol_-_Up", DriverCommandNameUtl.ReplacedNonvalidSymbolsInCommanName("Vol - Up"))
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On", "Power_On", "Input HDMI"))
        ' The catalogue-wide rename turns "Power On" into "Power_On", which matches the existing
        ' command, so one Power_On remains. "Input HDMI" becomes "Input_HDMI".
        DriverCommandNameUtl.ReplacedNonvalidSymbolsInCommanName(drv)
        Assert.Equal("Acme/P1/A:Power_On,Input_HDMI", Names(drv))
    End Sub

    <Fact>
    Public Sub KTouchDeviceBecomesDeviceWithRevisionAAndIrCommands()
        Dim file = NewCatalogue()
        Dim xml = Path.Combine(Path.GetDirectoryName(file), "tv.xml")
        ' The first code is hex words and should import as IR. The others use \x escapes, and the
        ' check below expects \x02VU\x03 as bytes 2, 0x56, 0x55, 3, the letters taken as ASCII.
        System.IO.File.WriteAllText(xml, "<Device vendor=""Acme"" model=""TV 1"" type=""Display"">" &
            "<Code name=""Power On"">0000 006D 0002 0000 0010 0020 0030 0040</Code>" &
            "<Code name=""Vol +"">\x02VU\x03</Code><Code name=""Input"">INPUT 1\x0D</Code></Device>")
        Dim importer As New KTouchDriverImporter()
        Assert.Equal(Tuple.Create("Acme", "TV 1"), importer.ImportDriver(xml))
        ' A second import of the same device gets the name "TV 1_" instead of replacing the first.
        Assert.Equal(Tuple.Create("Acme", "TV 1_"), importer.ImportDriver(xml))
        Dim rev = New DriverTreeNode("Acme", "TV 1", "A").GetRevision()
        Assert.True(rev.IsKTouch)
        ' Expected renames: "Power On" to "Power_On_", "Vol +" to "Vol_Plus", and "Input"
        ' unchanged.
        Assert.Equal({"Power_On_", "Vol_Plus", "Input"}, rev.Commands.Select(Function(c) c.GetName()))
        Assert.Equal({True, False, False}, rev.Commands.Select(Function(c) c.IsIR))
        Assert.Equal({2, &H56, &H55, 3}, rev.Commands(1).Bytes.Select(Function(b) CInt(b)))
        Assert.True(System.IO.File.Exists(Path.Combine(DriverUtl.GetConfigDriversDrvDir(), "Acme_TV 1_A")))
        ' A file that is not a device description imports nothing and returns Nothing.
        Assert.Null(importer.ImportDriver(file))
    End Sub

    <Fact>
    Public Sub QueryTextForDriverFile()
        Dim fmt As New QueryFormat With {.Begin = 3, .StopF = StopField.BY_LENGTH, .StopValue = "4",
            .AnswerFormat = AnswerFormat.HEX_NUMBER_AS_TEXT, .ResponseUnits = ResponseUnits.HOUR}
        ' Begin 3 is written as 2, and StopValue "4" as 4.
        Assert.Equal("2,""L"",4,""H"",""B"",""H""", QueryDetails.GenerateQueryString(fmt))
        Assert.Equal(QueryDetails.GenerateQueryString(fmt), DriversGlobals.GenerateQueryString(fmt))
        fmt.AnswerFormat = AnswerFormat.TEXT
        fmt.StopValue = ""
        ' Changing only AnswerFormat and StopValue alters three fields: the empty stop value is
        ' written as 0, and two of the letter fields change.
        Assert.Equal("2,""L"",0,""B"",""B"",""T""", QueryDetails.GenerateQueryString(fmt))

        Dim q As New Query("Lamp")
        q.QueryFormat.AnswerFormat = AnswerFormat.NUMBER_AS_TEXT
        Dim results = q.QueryExceptedResult
        ' BETWEEN "50,10" is written as "<50,>10" and EQUALT_TO "ON" as "=ON". The entry with an
        ' empty status key is left out, so only entries 1 and 2 appear.
        results(0) = New ExceptedResult With {._statusKey = "Low", ._commandString = "50,10", ._ResultOperator = New ResultOperators(ResultOperator.BETWEEN)}
        results(1) = New ExceptedResult With {._statusKey = "On", ._commandString = """ON""", ._ResultOperator = New ResultOperators(ResultOperator.EQUALT_TO)}
        results(2) = New ExceptedResult With {._statusKey = "", ._commandString = "1"}
        q.QueryExceptedResult = results
        Assert.Equal("1 = ""<50,>10""" & vbCrLf & "2 = ""=ON""" & vbCrLf, DriversGlobals.GetExpectedResultKdrString(q, New List(Of Integer)))
        Assert.StartsWith("ExpectedResult;{;Low,", QueryDetails.GetExpectedResultDRVString(q, q.QueryExceptedResult))
        ' Quoted text becomes its ASCII bytes and each 0x token becomes one byte, so "AB",0x0D
        ' gives 0x41, 0x42, 0x0D.
        Assert.Equal({&H41, &H42, &HD}, DriversGlobals.CommandDataToBytes("""AB"",0x0D", False).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub ValidateCopyAndPrintDriverList()
        Dim file = NewCatalogue()
        Dim drv = Drivers.GetInstance()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On"))
        drv.AddVendor(Driver("Beta", "S1", "A", "Play"))
        Dim dupV, dupD, dupR, dupC As List(Of String)
        ' The four lists are filled through ByRef parameters. True means there are no duplicates.
        Assert.True(drv.ValidateDrivers(dupV, dupD, dupR, dupC))
        drv.Vendors.Add(New Vendor With {.Name = "Beta"})
        Dim rev = New DriverTreeNode("Acme", "P1", "A").GetRevision()
        rev.Commands.Add(New Command("Power On", "x"))
        ' Only dupV and dupC are reset before the second check; the asserted values must come from
        ' that call.
        dupV = Nothing : dupC = Nothing
        Assert.False(drv.ValidateDrivers(dupV, dupD, dupR, dupC))
        Assert.Equal({"Beta"}, dupV)
        Assert.Equal({"Power On"}, dupC)

        Drivers.Save(file)
        ' Saving and then loading builds the folder, so CopyConfigDriversDir has driver files to
        ' copy under CONFIG_DRIVERS_DIR and DRV_DIR.
        Drivers.LoadDefault()
        Dim copy = Path.Combine(Path.GetDirectoryName(file), "copy")
        Drivers.CopyConfigDriversDir(copy)
        Assert.True(System.IO.File.Exists(Path.Combine(copy, Drivers.CONFIG_DRIVERS_DIR, Drivers.DRV_DIR, "Acme_P1_A")))
        Dim list = Path.Combine(Path.GetDirectoryName(file), "list.txt")
        DriverUtl.PrintDriverList(list)
        ' Each printed line is vendor;device;revision;device type, and Acme comes before Beta.
        Assert.StartsWith("Acme;P1;A;Projector" & Environment.NewLine & "Beta;S1;A;Projector", System.IO.File.ReadAllText(list))
    End Sub
End Class
