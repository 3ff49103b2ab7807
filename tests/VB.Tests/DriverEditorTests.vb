Imports DriverManager
Imports WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model

Public Class DriverEditorTests
    <Fact>
    Public Sub DeviceDescriptionWrittenLoadsBackTheSame()
        ' The catalogue file comes only from NewCatalogue; the device XML is written beside it, in
        ' the same folder.
        Dim dir = Path.GetDirectoryName(NewCatalogue())
        Dim xml As New DeviceXml With {.Model = "SL-240", .Protocol = 1, .MasterSlaveType = 1, .HasIRIn = 2, .EdidPorts = 1, .NoBlink = True,
            .Ports = {New DeviceXml.Port With {.Id = 1, .Name = "RS232"}, New DeviceXml.Port With {.Id = 2, .Name = "Ethernet"}, New DeviceXml.Port With {.Id = 3, .Name = "RS232"}}}
        Dim front As New DeviceXml.Panel With {.PanelType = "FrontPanel", .PanelSize = "320,240"}
        front.Buttons = {New DeviceXml.Panel.Button With {.Id = 1, .Configurable = True, .Switcher = True, .RGBEn = DeviceRGBType.FullRGB, .Size = "40,20"},
                         New DeviceXml.Panel.Button With {.Id = 2, .Configurable = False}}
        front.Knobs = {New DeviceXml.Panel.Knob With {.Id = 1, .MinVal = 0, .MaxVal = 100, .Name = "Volume"}}
        ' LED 2 names a parent type but no parent id. It still counts, because LedsCount reads
        ' back as 2.
        front.Leds = {New DeviceXml.Panel.Led With {.Id = 1, .ParentType = "Knob", .ParentId = 1}, New DeviceXml.Panel.Led With {.Id = 2, .ParentType = "Knob"}}
        xml.Panels = {New DeviceXml.Panel With {.PanelType = "PowerAmp"}, front}
        Dim file = Path.Combine(dir, "SL-240.xml")
        ControlDevice.CreateXml(file, xml)

        Dim device As New ControlDevice(dir & "\SL-240.xml")
        ' Worked numbers: ports 1 and 3 are RS232, which gives 2. Ethernet gives 1, and with
        ' NumEDID 1 the sum 1+1-1 is 1. The keypad has 2 buttons and there are 2 LEDs.
        Assert.Equal("SL-240|SL-240.xml|2|1|2|2", String.Join("|", device.Model, device.FileName, device.PortCountByType(PortsInfo.PortType.RS232),
            device.PortCountByType(PortsInfo.PortType.Ethernet) + device.NumEDID - 1, device.KeypadButtonsCount, device.LedsCount))
        Assert.Equal({True, True, True, True, True, True, False}, {device.HasEthernet, device.HasIRIn, device.KeypadActive, device.KeypadLightActive, device.HasSwitcher, device.HasLeds, device.HasADIO})
        ' Reads the private-style _panelSize field, so a rename of that field breaks this test.
        Assert.Equal(New Size(320, 240), device.FrontPanel._panelSize)
        Assert.Equal(1, device.VolumeKnobsCount)
        Assert.True(device.HasPowerAmp)
        Assert.True(device.NoBlink)

        Dim bad = Path.Combine(dir, "bad.xml")
        ' Well-formed XML with the wrong root element must fail with InvalidOperationException,
        ' and a missing file must fail with FileNotFoundException.
        System.IO.File.WriteAllText(bad, "<Driver/>")
        Assert.Throws(Of InvalidOperationException)(Function() New ControlDevice(bad))
        Assert.Throws(Of FileNotFoundException)(Function() New ControlDevice(Path.Combine(dir, "none.xml")))
    End Sub

    Private Shared Function Texts(panel As IEditorPanelModel) As String
        ' Joins the panel's item texts with commas, so one string shows both the order and the
        ' contents. A panel with no items gives an empty string and not an error.
        Return If(panel.Items Is Nothing, "", String.Join(",", panel.Items.Select(Function(i) i.Text)))
    End Function

    <Fact>
    Public Sub CommandTreeEditorChangesAndSavesTheTree()
        Dim file = NewCatalogue()
        Dim xml = Drivers.GetInstance().GetCommandsTreeXml()
        Dim answers As New Queue(Of String)
        ' Each input-box prompt takes the next queued answer. Enqueue exactly one answer before
        ' each action that prompts, or Dequeue throws on an empty queue.
        DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) answers.Dequeue()
        ' Every yes/no confirmation is answered yes.
        DriversGlobals.GetDialogMessageResult = Function(title, text) True
        Dim editor As New DriverCommandsTreeEditorManager(xml)
        Assert.Equal({"SerialIR", "Tables", "Queries"}, editor.TypeList)
        Assert.True(editor.IsSerialIrVisible)
        ' The tree starts with these three device types, and every group is ticked for the first
        ' one.
        Assert.Equal("Generic,Projector,Audio", Texts(editor.DeviceEditorPanelModel))
        Assert.Equal({True, True, True}, editor.GroupEditorPanelModel.Items.Select(Function(i) i.IsChecked))

        ' A device type, a group in it and a command in the group; a name that exists is refused.
        answers.Enqueue("Display") : editor.DeviceAction(CommandTreeActionType.Add)
        Assert.Equal("Display", editor.DeviceEditorPanelModel.SelectedItem.Text)
        answers.Enqueue("Picture") : editor.GroupAction(CommandTreeActionType.Add)
        answers.Enqueue("Brightness_Up") : editor.CommandsAction(CommandTreeActionType.Add)
        answers.Enqueue("Power_On") : editor.CommandsAction(CommandTreeActionType.Add)
        Assert.Equal({"Command Name Error Illegal Command Name."}, Messages)
        answers.Enqueue("Contrast_Up") : editor.CommandsAction(CommandTreeActionType.Add)
        Assert.Equal("Brightness_Up,Contrast_Up", Texts(editor.CommandsEditorPanelModel))
        ' Rename works on the selected command. That is Contrast_Up, the command just added, so it
        ' becomes Contrast_Plus; then Brightness_Up is selected and deleted.
        answers.Enqueue("Contrast_Plus") : editor.CommandsAction(CommandTreeActionType.Rename)
        editor.CommandsEditorPanelModel.SelectedItem = editor.CommandsEditorPanelModel.Items(0)
        editor.CommandsAction(CommandTreeActionType.Delete)
        answers.Enqueue("Volume") : editor.GroupAction(CommandTreeActionType.Rename)
        ' A reserved group name is refused and not added.
        answers.Enqueue("device-specific") : editor.GroupAction(CommandTreeActionType.Add)
        Assert.Equal({"Command Name Error Illegal Command Name.", "Command Group Error Illegal Command Group name.",
                      "Command Group Error 'device-specific' is illegal Command Group name."}, Messages)
        ' Unticking a group takes it out of the device type.
        editor.DeviceEditorPanelModel.SelectedItem = editor.DeviceEditorPanelModel.Items(1)
        editor.GroupEditorPanelModel.Items.First(Function(i) i.Text = "Volume").IsChecked = False
        ' The shared table names.
        editor.SelectedType = "Tables"
        Assert.True(editor.IsTablesVisible)
        ' A new table name goes after the existing Volume_Level.
        answers.Enqueue("Bass_Level") : editor.TableAction(CommandTreeActionType.Add)
        Assert.Equal("Volume_Level,Bass_Level", Texts(editor.TableEditorPanelModel))
        editor.Save()

        Dim saved As New CommandsTreeXml()
        ' Save writes the tree under Drivers.DRIVERS_TREE, in the catalogue's folder, and the
        ' reload reads that file back.
        CommandsTreeXml.LoadXml(Path.Combine(Path.GetDirectoryName(file), Drivers.DRIVERS_TREE), saved)
        Assert.Equal({"Contrast_Plus"}, saved.GetGroupByName("Picture").Commands.Select(Function(c) c.Name))
        ' The new Display type holds the three groups Power, Volume and Input, and ends with the
        ' Picture group added above.
        Assert.Equal({"Power", "Volume", "Input", "Picture"}, saved.GetDeviceTypeByName("Display").Groups)
        Assert.Equal({"Power", "Input"}, saved.GetDeviceTypeByName("Projector").Groups)
        Assert.Equal({"Volume_Level", "Bass_Level"}, saved.TableCommands(0).Commands.Select(Function(c) c.Name))

        ' A tree with groups but no device types and no table group: a group can be ticked and a query added.
        Dim bare As New CommandsTreeXml With {.CommandGroups = {New CommandsTreeXml.CommandGroup With {.Name = "Power"}}.ToList,
            .DeviceTypes = New List(Of CommandsTreeXml.DeviceType), .TableCommands = New List(Of CommandsTreeXml.CommandGroup),
            .QueryCommands = {New CommandsTreeXml.CommandGroup With {.Name = "Queries"}}.ToList}
        ' A new editor over a tree with no device types and no table group must still let groups
        ' be ticked and entries be added.
        editor = New DriverCommandsTreeEditorManager(bare)
        editor.GroupEditorPanelModel.Items(0).IsChecked = True
        editor.SelectedType = "Queries"
        ' With SelectedType "Queries", TableAction and TableEditorPanelModel work on the query
        ' group.
        answers.Enqueue("Power_State") : editor.TableAction(CommandTreeActionType.Add)
        Assert.Equal("Power_State", Texts(editor.TableEditorPanelModel))
    End Sub
End Class
