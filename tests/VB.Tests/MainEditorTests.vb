Imports DriverManager
Imports WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model

Public Class MainEditorTests
    ''' <summary>A saved catalogue with one revision, open in the editor as the program opens it.</summary>
    Private Shared Function OpenEditor() As MainDriverEditorManager
        Dim file = NewCatalogue()
        Dim drv = Drivers.GetInstance()
        ' One revision with three commands. Power_On belongs to a shared group, while Lamp_Reset
        ' and Freeze are in no shared group.
        drv.AddVendor(Driver("Acme", "P1", "A", "Power_On", "Lamp_Reset", "Freeze"))
        SaveAndLoad(file)
        ' SetDrivers, then SetSelectedDriver, then Initialize: this is the order in which the
        ' editor is opened here.
        Dim editor As New MainDriverEditorManager()
        editor.SetDrivers(Drivers.GetInstance())
        editor.SetSelectedDriver(New DriverTreeNode("Acme", "P1", "A"))
        editor.Initialize()
        Return editor
    End Function

    Private Shared Function Revision() As Revision
        Return New DriverTreeNode("Acme", "P1", "A").GetRevision()
    End Function

    <Fact>
    Public Sub EditorChangesTheRevisionAndSavesOrCancels()
        Dim editor = OpenEditor()
        ' Power_Off is listed though the revision never had it, so the Power group shows the
        ' commands tree's names and not only the revision's. Commands outside every group fall
        ' under Device-Specific.
        Assert.Equal("Power_On,Power_Off", ChildNames(Find(editor.DriverDataList, "Serial", "Power")))
        Assert.Equal("Lamp_Reset,Freeze", ChildNames(Find(editor.DriverDataList, "Serial", "Device-Specific")))
        Assert.Equal("Power_Status,Lamp_Hours", ChildNames(Find(editor.DriverDataList, "Queries", "Shared")))
        Dim view As IMainDriverEditorModel = editor
        Dim answers As New Queue(Of String)({"Aspect_Wide", "Freeze"})
        DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) answers.Dequeue()
        DriversGlobals.GetDialogMessageResult = Function(title, text) True

        ' Add, refuse a name that exists, duplicate, move, delete.
        editor.SelectedDriverData = Find(editor.DriverDataList, "Serial", "Device-Specific")
        view.AddCommand()
        view.AddCommand()
        Assert.Equal("Lamp_Reset,Freeze,Aspect_Wide", ChildNames(Find(editor.DriverDataList, "Serial", "Device-Specific")))
        Assert.Single(Messages)
        editor.SelectedDriverData = Find(editor.DriverDataList, "Serial", "Device-Specific", "Lamp_Reset")
        view.DuplicateCommand()
        editor.SelectedDriverData = Find(editor.DriverDataList, "Serial", "Device-Specific", "Aspect_Wide")
        ' Moves Aspect_Wide one place up, above Freeze.
        view.UpCommand()
        Assert.Equal("Lamp_Reset,Aspect_Wide,Freeze", String.Join(",", ChildNames(Find(editor.DriverDataList, "Serial", "Device-Specific")).Split(","c).Where(Function(n) Not n.StartsWith("Lamp_Reset_"))))
        editor.SelectedDriverData = Find(editor.DriverDataList, "Serial", "Device-Specific", "Freeze")
        view.DeleteCommand()
        Assert.DoesNotContain("Freeze", ChildNames(Find(editor.DriverDataList, "Serial", "Device-Specific")))

        ' Syntax and name of the selected command; it has no bytes yet, so the test panel has none.
        editor.SelectedDriverData = Find(editor.DriverDataList, "Serial", "Device-Specific", "Aspect_Wide")
        ' A command with no bytes gives the test panel no current command.
        Assert.Null(CType(editor.TestCommandModel, DriverTestCommandManager).CurrentCommand)
        Dim info = editor.CommandInfoModel
        ' Syntax is comma-separated quoted text and 0x hex bytes. 0xZZ is not hex, so it is a
        ' format error; 0x0D and a [prm:Mode] placeholder are accepted.
        info.CommandSyntax = """ASPECT 1"",0xZZ"
        Assert.Equal(CommandSyntaxState.FORMAT_ERROR, info.CommandSyntaxCurrentState)
        info.CommandSyntax = """ASPECT 1"",0x0D"
        Assert.Equal(CommandSyntaxState.SUCCESS_FORMAT, info.CommandSyntaxCurrentState)
        info.CommandSyntax = """ASPECT "",[prm:Mode],0x0D"
        Assert.Equal(CommandSyntaxState.SUCCESS_FORMAT, info.CommandSyntaxCurrentState)
        ' ValidationFunc uses the same rule, and it rejects an empty string.
        Assert.Equal({True, False, False}, {info.ValidationFunc("0x01,[prm:Mode]"), info.ValidationFunc("0x01,[prm:Mode],0xZZ"), info.ValidationFunc("")})
        info.CommandSyntax = """ASPECT 1"",0x0D"
        ' The space makes the name illegal, so SetCommand stores nothing and the bytes stay
        ' Nothing.
        info.CommandName = "Aspect Wide"
        info.SetCommand()
        Assert.Null(Revision().GetCommandByName("Aspect_Wide", False, False).Bytes)
        Assert.False(DriverViewUtl.ValidateCommandName("Aspect_Wide_Long", True))
        Assert.Equal({"Command Name Error Name can only contain Alpha Numeric and Underscore chars.",
                      "Command Name Error Name cannot exceed 15 chars."}, Messages.Skip(1))
        info.CommandName = "Aspect_Wide"
        info.SetCommand()
        ' With a legal name, "ASPECT 1" plus 0x0D are stored as ASCII bytes ending in a carriage
        ' return.
        Assert.Equal("ASPECT 1" & vbCr, System.Text.Encoding.ASCII.GetString(Revision().GetCommandByName("Aspect_Wide", False, False).Bytes))

        ' Serial and Ethernet settings.
        Dim details = editor.DetailsAndSettingsModel
        details.SelectedSerialBaudRate = 19200
        details.SelectedSerialParities = "Even"
        details.EthernetIpAddress = Net.IPAddress.Parse("127.0.0.1")
        details.EthernetPortNumber = 5000
        details.SelectedEthernetProtocol = "UDP"
        editor.Save()

        ' The checks below read what Save wrote, after a reload from disk.
        Drivers.LoadDefault()
        Dim saved = Revision()
        Assert.Equal("ASPECT 1" & vbCr, System.Text.Encoding.ASCII.GetString(saved.GetCommandByName("Aspect_Wide", False, False).Bytes))
        Assert.Null(saved.GetCommandByName("Freeze", False, False))
        Assert.Equal(19200, saved.SerialSettings.BaudRate)
        Assert.Equal(SerialParities.Even, saved.SerialSettings.Parity)
        Assert.Equal("127.0.0.1:5000 UDP", saved.EthernetSettings.IpAddress.ToString() & ":" & saved.EthernetSettings.PortNumber & " " & saved.EthernetSettings.Protocol.ToString())

        ' A change that is cancelled is gone after the reload.
        editor.SetDrivers(Drivers.GetInstance())
        editor.Initialize()
        editor.SelectedDriverData = Find(editor.DriverDataList, "Serial", "Device-Specific")
        answers.Enqueue("Zoom")
        view.AddCommand()
        ' The add reaches the revision at once. Cancel must undo it.
        Assert.NotNull(Revision().GetCommandByName("Zoom", False, False))
        editor.Cancel()
        Assert.Null(Revision().GetCommandByName("Zoom", False, False))
    End Sub

    <Fact>
    Public Sub ExportAndPdfSummaryAreWritten()
        Dim editor = OpenEditor()
        Dim view As IMainDriverEditorModel = editor
        Dim dir = Path.GetDirectoryName(Drivers.DriversFileName)
        ' The save dialog returns folder\title.ext, so the export and the PDF are named from the
        ' revision: Acme_P1_A.
        DriversGlobals.ShowSaveFileDialog = Function(folder, title, ext, filter) Path.Combine(dir, title & "." & ext)
        view.ExportDriverCommand()
        view.PDFSummaryCommand()
        Dim drvFile = Path.Combine(dir, "Acme_P1_A.drv")
        ' Clearing the vendors means that only the exported file can bring the revision back.
        Drivers.GetInstance().Vendors.Clear()
        Assert.True(Drivers.GetInstance().AddDriverFromFile(drvFile))
        Assert.Equal("Acme/P1/A:Power_On,Lamp_Reset,Freeze", Names(Drivers.GetInstance()))
        Dim pdf = System.IO.File.ReadAllBytes(Path.Combine(dir, "Acme_P1_A.pdf"))
        ' A PDF file begins with the ASCII bytes "%PDF".
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf, 0, 4))
        ' A cancelled save dialog returns Nothing. The PDF command must then return without an
        ' error.
        DriversGlobals.ShowSaveFileDialog = Function(folder, title, ext, filter) Nothing
        view.PDFSummaryCommand()
    End Sub

    ''' <summary>Reads an IR code as the view's Read button does, and waits until it is stored or a message is shown.</summary>
    Private Shared Sub ReadIR(editor As MainDriverEditorManager)
        Dim reader = DirectCast(editor.ReadIRCommandModel, DriverReadIRCommandManager)
        Dim done As New Threading.ManualResetEvent(False)
        ' The wait ends in one of two ways: the tree changes, which means the code was stored, or
        ' a message is shown, which means the read failed.
        Dim stored As DriverReadIRCommandManager.TreeChangedEventHandler = Sub(keepSelection) done.Set()
        Dim showMessage = DriversGlobals.ShowMessage
        AddHandler reader.TreeChanged, stored
        ' The original ShowMessage is kept and called first, so Messages still records the text
        ' before the wait is released.
        DriversGlobals.ShowMessage = Sub(first, second)
                                         showMessage(first, second)
                                         done.Set()
                                     End Sub
        Try
            ' The reading completes on the caller's context, which the program's view pumps; here it is the pool's.
            Threading.SynchronizationContext.SetSynchronizationContext(New Threading.SynchronizationContext())
            reader.ReadCommand()
            ' The wait is limited to 10 seconds, so a read that never completes fails the test
            ' instead of hanging it.
            Assert.True(done.WaitOne(10000))
        Finally
            RemoveHandler reader.TreeChanged, stored
            DriversGlobals.ShowMessage = showMessage
        End Try
    End Sub

    <Fact>
    Public Sub IrCodeIsReadFromTheDeviceIntoTheCommand()
        Dim editor = OpenEditor()
        ' The device object answers an IR read with IrCode and records every request it gets in
        ' Received.
        Dim device As New DeviceStandIn.Device() With {.IrCode = "38,0,1,ABC,END"}
        DriversGlobals.GetDialogMessageResult = Function(title, text) True
        ' The connection dialog is replaced by a TCP connection to the device's loopback port.
        DriverViewUtl.GetConnectionDialog = Function(current) New KComm.Connections.ConnectionTCP(New Net.IPEndPoint(Net.IPAddress.Loopback, device.Port))
        Try
            editor.SelectedDriverData = Find(editor.DriverDataList, "IR", "Power", "Power_On")
            ReadIR(editor)
            Dim command = Revision().GetCommandByName("Power_On", True, False)
            ' From "38,0,1,ABC,END" the command keeps the bytes "ABC,". The read sends the single
            ' request "#IRCP".
            Assert.Equal("ABC,", System.Text.Encoding.ASCII.GetString(command.Bytes))
            Assert.Equal({"#IRCP"}, device.Received)

            ' With no code the read fails, a message is shown, and the stored bytes stay as they
            ' were.
            device.IrCode = Nothing
            ReadIR(editor)
            Assert.Equal({"Failed to get IR from device."}, Messages)
            Assert.Equal("ABC,", System.Text.Encoding.ASCII.GetString(Revision().GetCommandByName("Power_On", True, False).Bytes))
        Finally
            ' Closes the editor and stops the device, then clears the hook so other tests open the
            ' real dialog.
            editor.Close()
            device.Stop()
            DriverViewUtl.GetConnectionDialog = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub CommandTreeAndParamSetAreEditedThroughTheViews()
        Dim editor = OpenEditor()
        Dim view As IMainDriverEditorModel = editor
        ' The tree editor hook does its edits itself: it adds Standby to Projector's Power group,
        ' saves, and returns True as if OK were pressed.
        DriverViewUtl.GetDriverCommandsTreeEditorDialogResult =
            Function(treeEditor)
                DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) "Standby"
                treeEditor.DeviceEditorPanelModel.SelectedItem = treeEditor.DeviceEditorPanelModel.Items.First(Function(i) i.Text = "Projector")
                treeEditor.GroupEditorPanelModel.SelectedItem = treeEditor.GroupEditorPanelModel.Items.First(Function(i) i.Text = "Power")
                treeEditor.CommandsAction(CommandTreeActionType.Add)
                treeEditor.Save()
                Return True
            End Function
        DriverViewUtl.GetDriverParamSetDialogResult =
            Function(paramSet)
                Dim edited As New KConfigData.DriverParams.DriverParamSet()
                Dim vol As New KConfigData.DriverParams.DriverParam With {.Name = "Vol", .ParamType = KConfigData.DriverParams.DriverParamType.PossibleInterval}
                vol.PossibleInterval.MaxVal = 100
                edited.DriverParamList.AddRange({vol, New KConfigData.DriverParams.DriverParam With {.Name = "Empty"}})
                Return edited
            End Function
        Try
            view.EditCommand()
            ' After the tree editor closes, Standby appears in the driver tree's Power group.
            Assert.Equal("Power_On,Power_Off,Standby", ChildNames(Find(editor.DriverDataList, "Serial", "Power")))
            editor.CommandInfoModel.EditDriverParamSet()
            Assert.Equal({"Vol"}, Revision().ParamSet.DriverParamList.Select(Function(p) p.Name))
            Assert.Equal({"Vol"}, editor.CommandInfoModel.ParamList)
        Finally
            DriverViewUtl.GetDriverCommandsTreeEditorDialogResult = Nothing
            DriverViewUtl.GetDriverParamSetDialogResult = Nothing
        End Try
    End Sub
End Class
