''' <summary>
''' Tests for the driver catalogue dialog. Each test builds a catalogue of vendor, device and
''' revision entries, saves it and reloads it, then acts on the dialog. The actions run from the
''' dialog's ShowDialogEvent, so they happen while the dialog is shown. Input boxes and message
''' dialogs are replaced by callbacks, some of which take their answers from queues. Results are
''' checked three ways: in the dialog's data list, in the driver file folder, and in the catalogue
''' after Drivers.LoadDefault reloads it from disk. Import tests and a server download test follow
''' the same pattern through the file-dialog and getter callbacks.
''' </summary>
Public Class DriversTreeTests
    ''' <summary>A catalogue with its folder on disk, as the program has it after loading.</summary>
    Private Shared Function SavedCatalogue() As DriversTreeDlg
        ' Three revisions: Acme/P1/A and Acme/P1/B, each with "Power On", and Beta/S1/A with
        ' "Play".
        Dim file = NewCatalogue()
        Dim drv = Drivers.GetInstance()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On"))
        drv.AddVendor(Driver("Acme", "P1", "B", "Power On"))
        drv.AddVendor(Driver("Beta", "S1", "A", "Play"))
        SaveAndLoad(file)
        Return Drivers.DriversTreeDlg
    End Function

    ''' <summary>Shows the dialog as the program does, with the user's steps run while it is shown.</summary>
    Private Shared Function Show(dlg As DriversTreeDlg, steps As Action) As DialogResult
        ' The steps run inside ShowDialog, through its event. The Finally removes the handler, so
        ' a later Show on the same dialog object does not run these steps again.
        Dim handler As DriversTreeDlg.ShowDialogEventEventHandler = Sub(s, e) steps()
        AddHandler dlg.ShowDialogEvent, handler
        Try
            Return dlg.ShowDialog(Nothing, False, DriverLevels.LEVEL_REVISION, True, True, True)
        Finally
            RemoveHandler dlg.ShowDialogEvent, handler
        End Try
    End Function

    <Fact>
    Public Sub DialogActionsChangeTheCatalogueOnDisk()
        Dim dlg = SavedCatalogue()
        Dim answers As New Queue(Of String)({"Gamma", "", "Acme", "Zeta"})
        DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) answers.Dequeue()
        ' Every message dialog answers True, so the steps go on without a user.
        DriversGlobals.ShowMessageDialog = Function(text) True
        Dim result = Show(dlg,
            Sub()
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Beta")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Duplicate)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Beta")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Edit)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Acme")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Delete)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Zeta", "S1")
                dlg.SetDialogResultOK()
            End Sub)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal({"Illegal Vendor name.", "Vendor already exists!"}, Messages)
        Assert.Equal("Beta-Copy,Gamma,Zeta", ChildNames(Find(dlg.DriverDataList, "Drivers")))
        Dim drvDir = DriverUtl.GetConfigDriversDrvDir()
        ' Driver files are named Vendor_Device_Revision. Acme's files are removed by the delete,
        ' and Zeta's file follows the rename.
        Assert.Equal({"Beta-Copy_S1_A", "Zeta_S1_A"}, System.IO.Directory.GetFiles(drvDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Drivers.LoadDefault()
        Assert.Equal("Beta-Copy/S1/A:Play;Zeta/S1/A:Play", Names(Drivers.GetInstance()))
    End Sub

    <Fact>
    Public Sub NewCopiedAndRenamedRevisionsKeepTheirTypeAndCommands()
        Dim dlg = SavedCatalogue()
        ' "P2" adds a device to Acme. "p1" and "b" are refused as existing, so names are compared
        ' without case. "S2" renames Beta's S1, and "B" adds a revision under S2.
        Dim answers As New Queue(Of String)({"P2", "p1", "b", "S2", "B"})
        DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) answers.Dequeue()
        Show(dlg,
            Sub()
                ' All revisions must be shown before Acme/P1/B can be found and duplicated.
                dlg.IsLatestRevisions = False
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Acme")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Acme", "P1")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Acme", "P1", "B")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Duplicate)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Beta", "S1")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Edit)
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Beta", "S2")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Add)
                dlg.SetDialogResultOK()
            End Sub)
        Assert.Equal({"Device already exists!", "Revision already exists!"}, Messages)
        ' The new device P2 gets a revision A of type Generic with no commands. The copy B-Copy
        ' keeps Projector and its commands, and so does the new revision B added beside a
        ' Projector revision.
        Assert.Equal({"Projector", "Projector", "Generic", "Projector"},
                     {"P1\A", "P1\B-Copy", "P2\A", "P1\B"}.Select(Function(p) New DriverTreeNode("Acme\" & p).GetRevision().DeviceType))
        Assert.Equal("Projector", New DriverTreeNode("Beta", "S2", "B").GetRevision().DeviceType)
        Drivers.LoadDefault()
        Assert.Equal("Acme/P1/A:Power On;Acme/P1/B:Power On;Acme/P1/B-Copy:Power On;Acme/P2/A:;Beta/S2/A:Play;Beta/S2/B:", Names(Drivers.GetInstance()))
    End Sub

    <Fact>
    Public Sub CancelRestoresTheCatalogue()
        Dim dlg = SavedCatalogue()
        ' Each prompt answers "Omega", so Edit renames Acme before the cancel.
        DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) "Omega"
        Dim result = Show(dlg,
            Sub()
                dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Acme")
                dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Edit)
                dlg.SetDialogResultCancel()
            End Sub)
        Assert.Equal(DialogResult.Cancel, result)
        ' After Cancel the catalogue in memory and Acme's file on disk are as they were before the
        ' dialog.
        Assert.Equal("Acme/P1/A:Power On;Acme/P1/B:Power On;Beta/S1/A:Play", Names(Drivers.GetInstance()))
        Assert.True(System.IO.File.Exists(Path.Combine(DriverUtl.GetConfigDriversDrvDir(), "Acme_P1_A")))
    End Sub

    <Fact>
    Public Sub SortFilterAndRevisionsChangeWhatTheTreeHolds()
        Dim dlg = SavedCatalogue()
        Dim view As New TreeView()
        ' Fills a WinForms TreeView. The root's children are the vendors.
        dlg.SetTreeView(view, Nothing, False, DriverLevels.LEVEL_REVISION, True, True)
        Assert.Equal({"Acme", "Beta"}, view.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        dlg.IsLatestRevisions = False
        ' With all revisions listed, P1 shows B before A.
        Assert.Equal("B,A", ChildNames(Find(dlg.DriverDataList, "Drivers", "Acme", "P1")))
        dlg.DriverFilter = "S1"
        ' The filter keeps the Acme node but with no children, because none of its devices match
        ' "S1".
        Assert.Equal({"", "S1"}, Find(dlg.DriverDataList, "Drivers").Children.Select(Function(v) ChildNames(v)))
        dlg.DriverFilter = Nothing
        ' Sorting by type puts the device types at the top level. All three revisions here are
        ' Projector, so there is one node.
        dlg.SortDriversByType = True
        Assert.Equal("Projector", ChildNames(Find(dlg.DriverDataList, "Drivers")))
        ' The TreeView keeps its old nodes until SetTreeView is called again.
        dlg.SetTreeView(view, Nothing, False, DriverLevels.LEVEL_REVISION, True, True)
        Assert.Equal({"Projector"}, view.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        dlg.SelectedDriverData = Find(dlg.DriverDataList, "Drivers", "Projector")
        dlg.PerformDriverItemAction(DriversTreeDlg.ItemActionType.Duplicate)
        ' Duplicate on a type node is refused with a message.
        Assert.Equal({"Only a vendor can be duplicated."}, Messages)
        ' The sort choice carries over to a new dialog, so it is reset at the end to keep other
        ' tests on the default.
        Assert.True(New DriversTreeDlg().SortDriversByType)
        dlg.SortDriversByType = False
        Assert.False(New DriversTreeDlg().SortDriversByType)
    End Sub

    <Fact>
    Public Sub ImportThroughTheFileDialogCallbacks()
        Dim dir = Path.GetDirectoryName(NewCatalogue())
        Dim drv = Drivers.GetInstance()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On"))
        Dim drvFile = Path.Combine(dir, "acme.drv")
        ' Writes Acme/P1/A to a .drv file. Clearing the vendors afterwards means only the import
        ' can bring it back.
        drv.WriteDriverFile(drvFile, "Acme", "P1", New DriverTreeNode("Acme", "P1", "A").GetRevision(), Nothing)
        drv.Vendors.Clear()
        Dim xml = Path.Combine(dir, "tv.xml")
        ' A KTouch device file with vendor Beta, device TV and one code "Off". The import turns it
        ' into Beta/TV/A.
        System.IO.File.WriteAllText(xml, "<Device vendor=""Beta"" name=""TV""><Code name=""Off"">OFF\x0D</Code></Device>")
        ' The driver import reads an array of paths, while the KTouch import reads one path.
        DriversGlobals.GetOpenFileDialogResult = Function(folder, ext, filter) {drvFile}
        DriversGlobals.ShowOpenFileDialog = Function(ext, filter) xml
        Dim dlg = Drivers.DriversTreeDlg
        dlg.ImportDrivers()
        dlg.ImportKTouchDrivers()
        Assert.Equal("Acme/P1/A:Power On;Beta/TV/A:Off", Names(drv))
        Assert.True(dlg.IsChanged)
    End Sub

    <Fact>
    Public Sub ServerDriversAreListedAndDownloaded()
        ' The server's folder: a catalogue and its driver files, written by the model itself.
        Dim serverFile = NewCatalogue()
        Dim drv = Drivers.GetInstance()
        drv.AddVendor(Driver("Acme", "P1", "A", "Power On"))
        drv.AddVendor(Driver("Beta", "S1", "A", "Play"))
        drv.AddVendor(Driver("Beta", "S1", "B", "Play", "Stop"))
        SaveAndLoad(serverFile)
        Dim server = DriverUtl.GetConfigDriversDir()
        For Each f In System.IO.Directory.GetFiles(DriverUtl.GetConfigDriversDrvDir())
            System.IO.File.Copy(f, Path.Combine(server, Path.GetFileName(f)))
        Next

        ' A fresh local catalogue that already has only Beta/S1/A, so the server list can tell
        ' which entries exist here.
        NewCatalogue()
        Drivers.GetInstance().AddVendor(Driver("Beta", "S1", "A", "Play"))
        ' Two folder getters, the temp folder first and the server folder second.
        DriversWebLoadUtl.ConfigDriversGetterList = New List(Of IConfigDriversGetter) From {New DriversServer.FolderDriversGetter(Path.GetTempPath()), New DriversServer.FolderDriversGetter(server)}
        Dim loaded As New Threading.ManualResetEvent(False)
        Drivers.DriversWebLoadUtl = Nothing
        Drivers.GetInstance()
        Dim web = Drivers.DriversWebLoadUtl
        AddHandler web.DownloadStatusChanged, Sub(s, e) loaded.Set()
        Try
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal(DownloadStatus.DowloadingSuccess, web.DownloadStatus)
            Dim beta = web.DriverDataList(0).Children.Single(Function(d) d.Name = "Beta")
            Dim betaA = beta.Children(0).Children.Single(Function(d) d.Name = "A")
            Dim betaB = beta.Children(0).Children.Single(Function(d) d.Name = "B")
            ' Acme is not local. Beta/S1/A is local, Beta/S1/B is not, and the Beta vendor reads
            ' as not existing.
            Assert.Equal({False, True, False, False}, {web.DriverDataList(0).Children(0).IsExisting, betaA.IsExisting, betaB.IsExisting, beta.IsExisting})
            Dim downloaded = False
            Dim handler As Drivers.DriverFilesDownloadEventHandler = Sub(s, e) downloaded = True
            AddHandler Drivers.DriverFilesDownload, handler
            ' Downloads Acme/P1/A, which is reached through the device and revision levels, and
            ' Beta/S1/B. The DriverFilesDownload event must fire, and the catalogue then holds all
            ' three revisions.
            web.DownloadDriverFiles(New List(Of DriverData) From {web.DriverDataList(0).Children(0).Children(0).Children(0), betaB})
            RemoveHandler Drivers.DriverFilesDownload, handler
            Assert.True(downloaded)
            Assert.Equal("Acme/P1/A:Power On;Beta/S1/A:Play;Beta/S1/B:Play,Stop", Names(Drivers.GetInstance()))
        Finally
            ' Resets the shared getter list and loader so later tests do not read these folders.
            DriversWebLoadUtl.ConfigDriversGetterList = Nothing
            Drivers.DriversWebLoadUtl = Nothing
        End Try
    End Sub
End Class
