''' <summary>
''' Builds and maintains a driver tree in a WinForms TreeView and edits the shared Drivers catalogue
''' behind it. The tree is either root, vendor, device, revision and command, or root, device type,
''' device and so on. It is mirrored into DriverDataList for a separate UI. Callers either prepare
''' their own TreeView with SetTreeView, or call ShowDialog, which rebuilds the internal tree and
''' raises ShowDialogEvent for a listener that ends with a SetDialogResult method. Every rebuild
''' goes through RefreshDriversTree. Renames archive files until SaveChanges discards the archive or
''' CancelChanges restores it.
''' </summary>
Public Class DriversTreeDlg

#Region "Events"

    ''' <summary>
    ''' Shared, so handlers attached through any instance receive it when any instance's
    ''' SortDriversByType setter runs; the sender identifies which instance changed.
    ''' </summary>
    Public Shared Event SortTypeChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised last in ShowDialog, once the tree and SelectedDriverData are ready; ShowDialog
    ''' returns whatever DialogResult holds after the handlers return, so a handler must call a
    ''' SetDialogResult method for anything but Cancel.
    ''' </summary>
    Public Event ShowDialogEvent(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised by PopulateDriverDataList after every rebuild, when DriverDataList has been replaced
    ''' by a new list object.
    ''' </summary>
    Public Event DriverDataListChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised only after an import or server download has been refreshed into the tree and
    ''' SelectedDriverData has been re-matched to the new selection.
    ''' </summary>
    Public Event SelectedDriverDataChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DriverFilterEvent(ByVal sender As Object, ByVal e As EventArgs)
    Public Event IsShowServerDriversEnabledChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Driver that SetTreeView selects after building; also stored by ShowDialog.
    ''' </summary>
    Private _defaultDriver As DriverTreeNode
    ''' <summary>
    ''' Vendor/device/revision picked in the tree. The tree builders read it as the retrace target
    ''' before clearing the tree, so every edit action sets it before refreshing. SetTreeView and
    ''' SetDialogResultCancel clear it.
    ''' </summary>
    Private _selectedDriver As DriverTreeNode
    ''' <summary>
    ''' When False, revisions are built without command child nodes.
    ''' </summary>
    Private _doShowCommands As Boolean
    ''' <summary>
    ''' Compared with node Level to work out whether a selection is deep enough.
    ''' </summary>
    Private _minSelectableLevel As KConfigData.DriverLevels
    ''' <summary>
    ''' Only consulted when _showAllNodes is False; keeps vendors, devices, revisions and commands
    ''' that have IR commands.
    ''' </summary>
    Private _showIRNodes As Boolean
    ''' <summary>
    ''' Same role as _showIRNodes for non-IR (serial) commands; both flags can be True together.
    ''' </summary>
    Private _showSerialNodes As Boolean
    ''' <summary>
    ''' Set True by ShowDialog for the full editing tree; SetTreeView sets it False so the builders
    ''' prune by the IR/serial flags.
    ''' </summary>
    Private _showAllNodes As Boolean ' if false shows only those with minSelectableLevel
    ''' <summary>
    ''' Read by RefreshDriversTree to choose between SortTreeByType and SortTreeByVendor.
    ''' </summary>
    Private _sortDriversByType As Boolean  ' if false sort by vendor
    ''' <summary>
    ''' Set by every item action and import; SaveChanges and CancelChanges act only while it is True
    ''' and reset it afterwards.
    ''' </summary>
    Private _wasChanged As Boolean
    ''' <summary>
    ''' When True, no revision nodes are built: each device node directly holds the commands of its
    ''' latest revision, so commands sit one level higher.
    ''' </summary>
    Private _isLatestRevisions As Boolean
    ''' <summary>
    ''' Mirrors whether the shared web loader reports a successful download.
    ''' </summary>
    Private _isShowServerDriversEnabled As Boolean
    ''' <summary>
    ''' Options string of the last tree SetTreeView built; RefreshDriversTree resets it to Nothing,
    ''' so a rebuild from anywhere else forces SetTreeView to rebuild next time.
    ''' </summary>
    Private _driverFilter As String
    Private _treeViewOptionsKey As String

    ''' <summary>
    ''' Mirror of treeDrivers as DriverData entries. Its only top entry is the "Drivers" root, so
    ''' levels sit one step above the tree's meaning: Manufacturer is the root, Model a vendor or
    ''' type, Revision a device, Command a revision or a latest-only command.
    ''' </summary>
    Public Property DriverDataList As List(Of KConfigData.DriverData)
    ''' <summary>
    ''' Entry of DriverDataList matching the selection. It is set by the presenting UI or by
    ''' UpdateSelectedDriverData, and is read by UpdateTreeDriversSelectedNode and
    ''' PerformDriverItemAction.
    ''' </summary>
    Public Property SelectedDriverData As KConfigData.DriverData
    ''' <summary>
    ''' Labels for choosing the sort, filled once in the constructor.
    ''' </summary>
    Public Property SortTypeList As List(Of String)
    ''' <summary>
    ''' Each assignment, even of the same value, saves the choice in user settings at once. It then
    ''' rebuilds treeDrivers in the new layout, retracing the selected driver, and raises the shared
    ''' SortTypeChanged.
    ''' </summary>
    Public Property SortDriversByType As Boolean
        Get
            Return _sortDriversByType
        End Get
        Set(ByVal value As Boolean)
            _sortDriversByType = value
            My.Settings.SortDriversByType = _sortDriversByType
            My.Settings.Save()
            RefreshDriversTree(treeDrivers)
            RaiseEvent SortTypeChanged(Me, New EventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Setting it rebuilds the tree keeping only devices whose names contain the trimmed text,
    ''' ignoring case. It then selects a matching device as described in FilterByDriver. Blank text
    ''' shows every device.
    ''' </summary>
    Public Property DriverFilter As String
        Get
            Return _driverFilter
        End Get
        Set(ByVal Value As String)
            _driverFilter = Value
            FilterByDriver(_driverFilter)
            RaiseEvent DriverFilterEvent(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The dialog's own TreeView, created in the constructor. PopulateDriverDataList,
    ''' UpdateTreeDriversSelectedNode, the edit actions and NodeBounds work on it, while SetTreeView
    ''' and FocusOnDriver accept a caller's tree.
    ''' </summary>
    Private treeDrivers As TreeView
    ''' <summary>
    ''' Change records from renames since the last save or cancel; each record's file has already
    ''' been moved to the archive.
    ''' </summary>
    Private _driverFileChangeDataList As List(Of DriverFileChangeData)

#Region "Properties to Be Used by the Driver Editor"

    ''' <summary>
    ''' Full path of the internal selection including the root text, e.g. "Drivers\VendorA\DeviceB";
    ''' Nothing when the tree or selection is missing.
    ''' </summary>
    Public ReadOnly Property SelectedDriverNodeFullPath As String
        Get
            Return If(treeDrivers IsNot Nothing AndAlso treeDrivers.SelectedNode IsNot Nothing, _
                       treeDrivers.SelectedNode.FullPath, _
                       Nothing)
        End Get
    End Property
    ''' <summary>
    ''' The setter first re-selects the node for SelectedDriverData so _selectedDriver matches it.
    ''' It then rebuilds in the new layout, which retraces to that driver.
    ''' </summary>
    Public Property IsLatestRevisions As Boolean
        Get
            Return _isLatestRevisions
        End Get
        Set(ByVal value As Boolean)
            _isLatestRevisions = value
            UpdateTreeDriversSelectedNode()
            RefreshDriversTree(treeDrivers)
        End Set
    End Property
    ''' <summary>
    ''' True from the first item action or import until SaveChanges or CancelChanges runs.
    ''' </summary>
    Public ReadOnly Property IsChanged As Boolean
        Get
            Return _wasChanged
        End Get
    End Property
    ''' <summary>
    ''' Listeners get IsShowServerDriversEnabledChanged on every assignment, including ones that
    ''' leave the value unchanged.
    ''' </summary>
    Public Property IsShowServerDriversEnabled As Boolean
        Get
            Return _isShowServerDriversEnabled
        End Get
        Set(ByVal value As Boolean)
            _isShowServerDriversEnabled = value
            RaiseEvent IsShowServerDriversEnabledChanged(Me, New EventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Filled from ShowDialog's editbtn argument for the presenting UI.
    ''' </summary>
    Public Property IsEditButtonVisible As Boolean
    ''' <summary>
    ''' Reset to Cancel at the start of each ShowDialog and changed by the SetDialogResult methods.
    ''' </summary>
    Public Property DialogResult As DialogResult

#End Region

#End Region

#Region "Constructor"

    ''' <summary>
    ''' _showAllNodes starts True, the same full-tree mode ShowDialog uses; the init steps create
    ''' the tree control, load the sort choice, subscribe to shared events and prepare the rename
    ''' list.
    ''' </summary>
    Public Sub New()
        _showAllNodes = True

        InitTreeDrivers()
        InitComboSortDriverTree()
        InitDriversWebLoadUtlEvents()
        InitDriversEventHandling()
        InitDriverFileChangeDataList()
    End Sub

#Region "Constructor Private Methods"

    Private Sub InitTreeDrivers()
        treeDrivers = New TreeView
        treeDrivers.DrawMode = TreeViewDrawMode.OwnerDrawText
        ' Keeps the selection highlighted while another control has focus, so the picked driver
        ' stays visible.
        treeDrivers.HideSelection = False
        treeDrivers.Location = New Point(0, 0)
        treeDrivers.Name = "treeDrivers"
        treeDrivers.Size = New Size(466, 380)
        treeDrivers.TabIndex = 0
    End Sub
    Private Sub InitComboSortDriverTree()
        ' Writes the field rather than the property, so construction does not save settings,
        ' rebuild the tree or raise SortTypeChanged.
        _sortDriversByType = My.Settings.SortDriversByType
        SortTypeList = New List(Of String)({"Vendor", "Type"})
    End Sub
    Private Sub InitDriversWebLoadUtlEvents()
        ' These are shared events of the loader type, so this instance reacts to downloads started
        ' from anywhere.
        AddHandler Drivers.DriversWebLoadUtl.DownloadStatusChanged, AddressOf DriversWebLoadUtl_DownloadStatusChanged
        ' Read at once because a download may already have finished before this instance
        ' subscribed.
        Me.IsShowServerDriversEnabled = Drivers.DriversWebLoadUtl.DownloadStatus = DownloadStatus.DowloadingSuccess
    End Sub
    Private Sub InitDriversEventHandling()
        ' A finished server driver download is handled like a manual import: rebuild, focus the
        ' new driver and mark the session changed.
        AddHandler Drivers.DriverFilesDownload, AddressOf Drivers_DriverFilesDownload
    End Sub
    Private Sub InitDriverFileChangeDataList()
        _driverFileChangeDataList = New List(Of DriverFileChangeData)
    End Sub

#End Region

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Holds whatever the last selection update, edit action or cancel left; after
    ''' SetDialogResultCancel it is Nothing.
    ''' </summary>
    Public Function GetSelectedDriver() As DriverTreeNode
        Return _selectedDriver
    End Function
    ''' <summary>
    ''' Prepares a caller's TreeView for picking a driver with pruned nodes. The tree is rebuilt
    ''' only when it is empty or an option differs from the last build; otherwise only the focus
    ''' moves. Example: two calls with the same flags and no other rebuild in between build once,
    ''' while toggling the sort in between forces a second build.
    ''' </summary>
    Public Sub SetTreeView(ByRef currentTreeView As TreeView, ByVal defaultDriver As DriverTreeNode, ByVal doShowCommands As Boolean, _
                           ByVal minSelectableLevel As KConfigData.DriverLevels, ByVal showIRNodes As Boolean, ByVal showSerialNodes As Boolean)
        Dim selectedDriverPathsChanged As Boolean

        ' Don't refresh the trees if unnecessary
        Dim optionsKey As String = String.Join("|", doShowCommands, minSelectableLevel, showIRNodes, showSerialNodes, _sortDriversByType, IsLatestRevisions)
        ' The key also carries the sort mode and latest-revisions flag, which have no field
        ' comparison here, so changing either forces a rebuild.
        If currentTreeView.Nodes.Count <> 0 _
        AndAlso _doShowCommands = doShowCommands _
        AndAlso _minSelectableLevel = minSelectableLevel _
        AndAlso _showIRNodes = showIRNodes _
        AndAlso _showSerialNodes = showSerialNodes _
        AndAlso _treeViewOptionsKey = optionsKey Then
            selectedDriverPathsChanged = False
        Else
            selectedDriverPathsChanged = True
        End If

        Me._defaultDriver = defaultDriver
        Me._doShowCommands = doShowCommands
        Me._minSelectableLevel = minSelectableLevel
        Me._showIRNodes = showIRNodes
        Me._showSerialNodes = showSerialNodes

        Me._showAllNodes = False
        ' Cleared before a possible rebuild so the builders' retrace selects nothing;
        ' FocusOnDriver below then selects the default driver instead.
        Me._selectedDriver = Nothing

        If selectedDriverPathsChanged Then
            RefreshDriversTree(currentTreeView)
            ' Stored after the rebuild because RefreshDriversTree itself resets the key to
            ' Nothing.
            _treeViewOptionsKey = optionsKey
        End If

        FocusOnDriver(currentTreeView, Me._defaultDriver)

        ' Nodes(0) is the "Drivers" root. A rebuild leaves one even after a failure, because
        ' RefreshDriversTree adds an empty root in its catch.
        If Not currentTreeView.Nodes(0).IsExpanded Then
            currentTreeView.Nodes(0).Expand()
        End If
    End Sub
    ''' <summary>
    ''' Shows no window itself: it resets result, change flag and server option and stores the
    ''' options. It builds the full editable tree with latest revisions only, syncs
    ''' SelectedDriverData to the retraced selection and raises ShowDialogEvent. The outcome comes
    ''' from the listener through the SetDialogResult methods.
    ''' </summary>
    Public Function ShowDialog(ByVal defaultDriver As DriverTreeNode, ByVal doShowCommands As Boolean, _
                               ByVal minSelectableLevel As KConfigData.DriverLevels, ByVal showIRNodes As Boolean, _
                               ByVal showSerialNodes As Boolean, ByVal editbtn As Boolean) As DialogResult
        Me.DialogResult = DialogResult.Cancel
        Me.IsShowServerDriversEnabled = Drivers.DriversWebLoadUtl.DownloadStatus = DownloadStatus.DowloadingSuccess
        _wasChanged = False

        Me._defaultDriver = defaultDriver
        Me._doShowCommands = doShowCommands
        Me._minSelectableLevel = minSelectableLevel
        Me._showIRNodes = showIRNodes
        Me._showSerialNodes = showSerialNodes

        Me._showAllNodes = True
        Me.IsEditButtonVisible = editbtn
        ' Forces the latest-only layout; the setter already re-selects SelectedDriverData's node
        ' and rebuilds before the explicit rebuild below.
        Me.IsLatestRevisions = True

        RefreshDriversTree(treeDrivers)
        If treeDrivers.Nodes IsNot Nothing AndAlso treeDrivers.Nodes.Count > 0 Then treeDrivers.Nodes(0).Expand()

        ' Matches the retraced tree selection to its DriverDataList entry so the listener starts
        ' with a consistent SelectedDriverData.
        UpdateSelectedDriverData()
        RaiseEvent ShowDialogEvent(Me, New EventArgs)

        Return Me.DialogResult
    End Function
    ''' <summary>
    ''' Walks down from the root by node Name keys: vendor, or the device's type when sorted by
    ''' type, then device, then revision. It descends only when exactly one child matches, and each
    ''' later step searches under whatever node was reached. The deepest reached node is selected,
    ''' so in latest-only trees a driver ends on its device. With d Nothing, or when the type lookup
    ''' throws, the selection is cleared.
    ''' </summary>
    Public Sub FocusOnDriver(ByVal currentTreeView As TreeView, ByVal d As DriverTreeNode)
        Dim treeDrivers As TreeView = currentTreeView
        Dim treeNode As TreeNode = Nothing

        If d IsNot Nothing Then
            ' Guards a tree without nodes; the root is where every search starts.
            Try : treeNode = treeDrivers.Nodes(0) : Catch ex As Exception : End Try
        End If

        If treeNode IsNot Nothing Then
            If _sortDriversByType Then
                Try
                    ' Type-sorted trees have no vendor level, so the device's type is derived the
                    ' way SortTreeByType derives it. An unknown vendor or device leaves v or dev
                    ' Nothing, the next call throws, and the catch clears the selection.
                    Dim v As Vendor = Drivers.GetInstance().GetSortedVendors().FirstOrDefault(Function(x) x.ToString() = d.strVendor)
                    Dim dev As Device = v.GetDevices().FirstOrDefault(Function(x) x.ToString() = d.strDevice)
                    Dim revisions As List(Of Revision) = If(Not IsLatestRevisions, dev.GetRevisions(), New List(Of Revision) From {dev.GetLatestRevision()})
                    Dim type As String = Nothing

                    For Each rev In revisions
                        ' Keeps the first non-blank type and stops; e.g. revisions typed "",
                        ' "Projector", "Display" give "Projector".
                        If String.IsNullOrWhiteSpace(type) Then type = rev.DeviceType Else Exit For
                    Next

                    ' Type nodes use the raw type text as Name, while vendor and device Names are
                    ' upper-cased; Nodes.Find compares keys without regard to case, so both forms
                    ' match the names passed here.
                    Dim tempTreeNode() As TreeNode = treeNode.Nodes.Find(type, False)

                    If tempTreeNode IsNot Nothing AndAlso tempTreeNode.Length = 1 Then
                        treeNode = tempTreeNode(0)
                    End If
                Catch ex As Exception
                    treeNode = Nothing
                End Try
            Else
                Dim tempTreeNode() As TreeNode = treeNode.Nodes.Find(d.strVendor, False)

                If tempTreeNode IsNot Nothing AndAlso tempTreeNode.Length = 1 Then
                    treeNode = tempTreeNode(0)
                End If
            End If
        End If

        If treeNode IsNot Nothing Then
            Dim tempTreeNode() As TreeNode = treeNode.Nodes.Find(d.strDevice, False)

            If tempTreeNode IsNot Nothing AndAlso tempTreeNode.Length = 1 Then
                treeNode = tempTreeNode(0)
            End If
        End If

        If treeNode IsNot Nothing Then
            Dim tempTreeNode() As TreeNode = treeNode.Nodes.Find(d.strRevision, False)

            If tempTreeNode IsNot Nothing AndAlso tempTreeNode.Length = 1 Then
                treeNode = tempTreeNode(0)
            End If
        End If

        ' Assigning Nothing clears any previous selection.
        treeDrivers.SelectedNode = treeNode

        If Not treeDrivers.SelectedNode Is Nothing Then
            treeDrivers.SelectedNode.EnsureVisible()
        End If

        ' Focus is given even when no node could be selected.
        treeDrivers.Focus()
    End Sub
    ''' <summary>
    ''' Uses the tree's current selection and the node's own FullPath.
    ''' </summary>
    Public Function GetSelectedDriverTreeNode(ByVal currentTreeView As TreeView) As DriverTreeNode
        Return GetSelectedDriverTreeNode(currentTreeView.SelectedNode)
    End Function
    ''' <summary>
    ''' Builds _selectedDriver from the node's level and returns it. Levels 1 and 3 use the path
    ''' alone; level 2, a device, also takes the latest revision's name. The root and deeper nodes
    ''' give Nothing. A Nothing node leaves _selectedDriver as it was and returns it. A non-empty
    ''' fullPath replaces the node's FullPath as the source of names.
    ''' </summary>
    Public Function GetSelectedDriverTreeNode(ByVal selectedNode As TreeNode, Optional ByVal fullPath As String = Nothing) As DriverTreeNode
        Dim isDriverSelectable As Boolean = False

        If Not selectedNode Is Nothing Then ' Update the selected driver
            If selectedNode.Level = 1 Then : _selectedDriver = GetDriverTreeNodeByFullPath(selectedNode, fullPath)
            ElseIf selectedNode.Level = 2 Then
                _selectedDriver = GetDriverTreeNodeByFullPath(selectedNode, fullPath)
                ' A device path carries no revision, so the latest one is filled in to name a
                ' complete driver.
                Dim rev As Revision = _selectedDriver.GetLatestRevision()

                If rev IsNot Nothing Then
                    _selectedDriver.strRevision = rev.GetName()
                End If
            ElseIf selectedNode.Level = 3 Then : _selectedDriver = GetDriverTreeNodeByFullPath(selectedNode, fullPath)
            Else : _selectedDriver = Nothing
            End If

            ' check whether driver is selectable
            If selectedNode.Level >= _minSelectableLevel Then isDriverSelectable = True
        End If

        Return _selectedDriver
    End Function
    ''' <summary>
    ''' Re-selects the node described by SelectedDriverData, then dispatches on its data level,
    ''' which sits one step above the tree's meaning. Add on Manufacturer (root) adds a vendor, on
    ''' Model (vendor) a device, on Revision (device) a revision. Delete, Edit and Duplicate act on
    ''' the vendor at Model, the device at Revision and the revision at Command.
    ''' </summary>
    Public Sub PerformDriverItemAction(ByVal actionType As ItemActionType)
        UpdateTreeDriversSelectedNode()

        ' Each case reads SelectedDriverData.DriverLevel, so SelectedDriverData must be set
        ' whenever a node is selected.
        If Not treeDrivers.SelectedNode Is Nothing Then
            ' Set before the action runs, so a cancelled input box or declined confirmation still
            ' leaves IsChanged True and makes SaveChanges or CancelChanges do their work.
            Me._wasChanged = True

            Select Case actionType
                Case ItemActionType.Add
                    ' Manufacturer is the "Drivers" root entry, the only place a new vendor can
                    ' go.
                    If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Manufacturer Then
                        Me.AddVendor()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Model Then
                        Me.AddDevice()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Revision Then
                        Me.AddRevision()
                    End If
                Case ItemActionType.Delete
                    ' Model entries describe vendor nodes, so the vendor is deleted.
                    If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Model Then
                        Me.DeleteVendor()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Revision Then
                        Me.DeleteDevice()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Command Then
                        Me.DeleteRevision()
                    End If
                Case ItemActionType.Edit
                    If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Model Then
                        Me.EditVendor()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Revision Then
                        Me.EditDevice()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Command Then
                        Me.EditRevision()
                    End If
                Case ItemActionType.Duplicate
                    If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Model Then
                        Me.DuplicateVendor()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Revision Then
                        Me.DuplicateDevice()
                    ElseIf SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Command Then
                        Me.DuplicateRevision()
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Yes tells the presenting UI to open the driver editor; changes are saved first, then the
    ''' tree selection is re-synced, which also rebuilds _selectedDriver.
    ''' </summary>
    Public Sub SetDialogResultOpenDriverEditor()
        Me.DialogResult = DialogResult.Yes
        Me.SaveChanges()
        UpdateTreeDriversSelectedNode()
    End Sub
    ''' <summary>
    ''' Same sequence as opening the editor, but reports OK.
    ''' </summary>
    Public Sub SetDialogResultOK()
        Me.DialogResult = DialogResult.OK
        Me.SaveChanges()
        UpdateTreeDriversSelectedNode()
    End Sub
    ''' <summary>
    ''' Rolls back the session and clears _selectedDriver, so GetSelectedDriver returns Nothing
    ''' after a cancel.
    ''' </summary>
    Public Sub SetDialogResultCancel()
        Me.CancelChanges()
        Me._selectedDriver = Nothing
        Me.DialogResult = DialogResult.Cancel
    End Sub
    Public Sub ImportDrivers()
        Dim driversList As Drivers = Drivers.GetInstance()

        ' When browsing reports no import, the tree and change flag are left untouched.
        If Not driversList.BrowseFiles() Then Exit Sub
        RefreshDriverTreeAfterImportingDriver()
    End Sub
    Public Sub ImportKTouchDrivers()
        Dim driversImporter As New KTouchDriverImporter()
        ' Item1 and Item2 are used as vendor and device names for focusing the imported driver.
        Dim response As Tuple(Of String, String) = driversImporter.ImportDriver()

        ' Nothing means no import happened; no rebuild and no change mark.
        If response Is Nothing Then Exit Sub

        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, New DriverTreeNode(response.Item1, response.Item2, ""))
        Me._wasChanged = True
    End Sub
    Public Sub ShowServerDrivers()
        ' Only starts the download; this method does not touch the tree, which
        ' Drivers_DriverFilesDownload rebuilds when that shared event is raised.
        Drivers.DriversWebLoadUtl.DownloadConfigDrivers()
    End Sub
    ''' <summary>
    ''' Finds the tree node for SelectedDriverData by walking down to the entry's data level and
    ''' comparing node texts. It selects the first hit and rebuilds _selectedDriver from it. Nothing
    ''' happens when SelectedDriverData is Nothing or the tree is empty, and without a match the
    ''' selection stays as it was.
    ''' </summary>
    Public Sub UpdateTreeDriversSelectedNode()
        If Not SelectedDriverData Is Nothing AndAlso treeDrivers.Nodes IsNot Nothing AndAlso treeDrivers.Nodes.Count > 0 Then

            For Each vendor As TreeNode In treeDrivers.Nodes
                ' The top level holds only the "Drivers" root, which Manufacturer entries
                ' describe.
                If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Manufacturer Then
                    If vendor.Text = SelectedDriverData.Name Then
                        treeDrivers.SelectedNode = vendor
                        Me.UpdateSelectedDriver()
                        Return
                    End If
                ElseIf vendor.Nodes IsNot Nothing AndAlso vendor.Nodes.Count > 0 Then
                    For Each device As TreeNode In vendor.Nodes

                        ' Model entries describe vendor or type nodes, which are compared by name
                        ' only.
                        If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Model Then
                            If device.Text = SelectedDriverData.Name Then
                                treeDrivers.SelectedNode = device
                                Me.UpdateSelectedDriver()
                                Return
                            End If
                        ElseIf device.Nodes IsNot Nothing AndAlso device.Nodes.Count > 0 Then
                            For Each rev As TreeNode In device.Nodes
                                If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Revision Then
                                    ' The same revision name can appear under many devices, so the
                                    ' parent device's name must match too.
                                    If rev.Text = SelectedDriverData.Name AndAlso _
                                        Not SelectedDriverData.Parent Is Nothing AndAlso _
                                        device.Text = SelectedDriverData.Parent.Name Then
                                        treeDrivers.SelectedNode = rev
                                        Me.UpdateSelectedDriver()
                                        Return
                                    End If
                                ElseIf rev.Nodes IsNot Nothing AndAlso rev.Nodes.Count > 0 Then
                                    For Each cmd As TreeNode In rev.Nodes
                                        If SelectedDriverData.DriverLevel = KConfigData.DriverLevels.Command Then
                                            ' Command entries also check the revision and device
                                            ' names above them, because command names repeat
                                            ' across revisions and devices.
                                            If cmd.Text = SelectedDriverData.Name AndAlso _
                                                Not SelectedDriverData.Parent Is Nothing AndAlso _
                                                rev.Text = SelectedDriverData.Parent.Name AndAlso _
                                                Not SelectedDriverData.Parent.Parent Is Nothing AndAlso _
                                                device.Text = SelectedDriverData.Parent.Parent.Name Then
                                                treeDrivers.SelectedNode = cmd
                                                Me.UpdateSelectedDriver()
                                                Return
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    Next
                End If
            Next

        End If
    End Sub
    Public Sub InitStyle()
        KMain.KStyle.SetStyle(KMain.KStyle.K_STYLES.MediumGray, KMain.KStyle.K_CATEGORY.General)
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Single entry point for rebuilding: the builder is chosen by _sortDriversByType. On any
    ''' exception at least an empty "Drivers" root remains and the message is shown. withRetrace
    ''' False, used by filtering, skips reselecting _selectedDriver.
    ''' </summary>
    Private Sub RefreshDriversTree(ByVal currentTreeView As TreeView, Optional ByVal withRetrace As Boolean = True, Optional ByVal filterVendorOrType As String = Nothing, Optional ByVal filterDriver As String = Nothing)
        ' Invalidates SetTreeView's cache, since this rebuild may use options other than the
        ' cached ones.
        _treeViewOptionsKey = Nothing
        Try
            If _sortDriversByType Then
                SortTreeByType(currentTreeView, withRetrace, filterVendorOrType, filterDriver)
            Else
                SortTreeByVendor(currentTreeView, withRetrace, filterVendorOrType, filterDriver)
            End If
        Catch ex As Exception
            ' Only added when the failure left no nodes, so callers indexing Nodes(0) keep
            ' working.
            If currentTreeView.Nodes.Count = 0 Then
                currentTreeView.Nodes.Add(New TreeNode("Drivers") With {.Tag = "Drivers"})
            End If
            KMain.MessageDialog.ShowDialog("Failed to build the drivers tree: " + ex.Message, False)
        End Try
        ' Runs even after a failure, and always reads treeDrivers, whichever TreeView was rebuilt.
        PopulateDriverDataList()
    End Sub
    ''' <summary>
    ''' Builds root, vendor, device, revision, command; in latest-only mode the revision level is
    ''' skipped. With _showAllNodes False, vendors, devices and revisions lacking commands of the
    ''' chosen IR/serial kinds are left out and commands are filtered the same way. Vendors are
    ''' sorted by text; devices keep catalogue order.
    ''' </summary>
    Private Sub SortTreeByVendor(ByVal currentTreeView As TreeView, ByVal withRetrace As Boolean, ByVal filterVendor As String, ByVal filterDriver As String)
        Dim patchTreeList As New List(Of TreeNode)
        Dim patchDeviceTreeList As New List(Of TreeNode)
        Dim patchRevisionTreeList As New List(Of TreeNode)
        Dim patchCommandTreeList As New List(Of TreeNode)
        Dim revisions As List(Of Revision)
        Dim pathRevisionTree As TreeNode
        ' Captured before Nodes.Clear so the retrace at the end targets the driver selected before
        ' the rebuild.
        Dim candidateNode As DriverTreeNode = _selectedDriver ' keep the selected driver to use for retrace

        currentTreeView.Nodes.Clear()

        For Each vendor As Vendor In Drivers.GetInstance().GetSortedVendors()
            ' Case-insensitive substring match on the trimmed filter: " ven " keeps "VendorA" and
            ' "Sevendor". While any filter is set, vendors with a Nothing name are dropped.
            If Not String.IsNullOrWhiteSpace(filterVendor) AndAlso (vendor.GetName() Is Nothing OrElse vendor.GetName().ToString() Is Nothing OrElse Not vendor.GetName().ToString().ToLower().Contains(filterVendor.Trim().ToLower())) Then Continue For

            If Me._showAllNodes Then
                ' Initialize the vendor's treenode
                patchDeviceTreeList.Clear()

                For Each device As Device In vendor.GetDevices()
                    ' Any exception while building one device drops only that device; the rest of
                    ' the vendor still appears.
                    Try
                        If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso (device.GetName() Is Nothing OrElse device.GetName().ToString() Is Nothing OrElse Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim().ToLower())) Then Continue For

                        ' Initialize the device's tree node
                        patchRevisionTreeList.Clear()

                        ' Get the revisions of the device
                        revisions = If(Not IsLatestRevisions, device.GetRevisions(), New List(Of Revision) From {device.GetLatestRevision()})

                        ' In latest-only mode the list holds just the latest revision, so this
                        ' loop still fills patchCommandTreeList with its commands for the device
                        ' node.
                        For Each revision As Revision In revisions
                            ' Initialize the revision's treenode
                            patchCommandTreeList.Clear()

                            If Me._doShowCommands Then
                                For Each command As Command In revision.GetCommands()
                                    patchCommandTreeList.Add(New TreeNode(command.GetName()) _
                                                             With {.Name = command.GetName.ToUpper(), _
                                                                   .Tag = command})
                                Next
                            End If

                            ' just to avoid instantiating the treenode unnecessarily
                            If Not IsLatestRevisions Then
                                ' With all revisions shown, each revision node takes a snapshot of
                                ' its commands; the shared list is cleared for the next revision.
                                patchRevisionTreeList.Add(New TreeNode(revision.GetName(), patchCommandTreeList.ToArray()) _
                                                          With {.Name = revision.GetName().ToString().ToUpper(), _
                                                                .Tag = revision})
                            End If
                        Next

                        ' this is done to avoid instantiating the treenode unnecessarily
                        pathRevisionTree = If(IsLatestRevisions, New TreeNode(device.GetName(), patchCommandTreeList.ToArray()), New TreeNode(device.GetName(), patchRevisionTreeList.ToArray()))
                        ' Upper-cased Names serve as lookup keys for Nodes.Find; Text keeps the
                        ' original spelling for display and for FullPath-based DriverTreeNode
                        ' building.
                        pathRevisionTree.Name = device.GetName().ToString().ToUpper()
                        pathRevisionTree.Tag = device

                        patchDeviceTreeList.Add(pathRevisionTree)
                    Catch ex As Exception
                    End Try
                Next

                ' ToArray copies the reused list, so clearing it for the next vendor leaves this
                ' node's children intact.
                patchTreeList.Add(New TreeNode(vendor.GetName(), patchDeviceTreeList.ToArray()) _
                                  With {.Name = vendor.GetName().ToString().ToUpper(), _
                                        .Tag = vendor})
            Else
                ' Whole vendors are pruned first, then devices and revisions, before any node is
                ' built.
                If vendor.HasCommandsOfType(Me._showIRNodes, Me._showSerialNodes) Then
                    ' Initialize the vendor's treenode
                    patchDeviceTreeList.Clear()

                    For Each device As Device In vendor.GetDevices()
                        Try
                            If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso (device.GetName() Is Nothing OrElse device.GetName().ToString() Is Nothing OrElse Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim().ToLower())) Then Continue For

                            If device.HasCommandsOfType(Me._showIRNodes, Me._showSerialNodes) Then
                                ' Initialize the device's tree node
                                patchRevisionTreeList.Clear()

                                ' Get the revisions of the device
                                revisions = If(Not IsLatestRevisions, device.GetRevisions(), New List(Of Revision) From {device.GetRevisions()(device.GetRevisions().Count - 1)})

                                ' Here the latest revision is the last element of GetRevisions; a
                                ' device with no revisions throws on that index and is skipped by
                                ' the catch.
                                For Each revision As Revision In revisions
                                    If revision.HasCommandsOfType(Me._showIRNodes, Me._showSerialNodes) Then
                                        ' Initialize the revision's treenode
                                        patchCommandTreeList.Clear()

                                        If Me._doShowCommands Then
                                            For Each command As Command In revision.GetCommands()
                                                ' Keeps IR commands when IR is requested and non-IR
                                                ' commands when serial is requested; with both flags
                                                ' True every command stays, with both False none.
                                                If (Me._showIRNodes And command.GetIR()) Or (Me._showSerialNodes And (Not command.GetIR)) Then
                                                    patchCommandTreeList.Add(New TreeNode(command.GetName()) _
                                                                             With {.Name = command.GetName.ToUpper(), _
                                                                                   .Tag = command})
                                                End If
                                            Next
                                        End If

                                        ' this is done to avoid instantiating the treenode unnecessarily
                                        If Not IsLatestRevisions Then
                                            patchRevisionTreeList.Add(New TreeNode(revision.GetName(), patchCommandTreeList.ToArray()) _
                                                                      With {.Name = revision.GetName().ToString().ToUpper(), _
                                                                            .Tag = revision})
                                        End If
                                    End If
                                Next

                                ' this is done to avoid instantiating the treenode unnecessarily
                                pathRevisionTree = If(IsLatestRevisions, New TreeNode(device.GetName(), patchCommandTreeList.ToArray()), New TreeNode(device.GetName(), patchRevisionTreeList.ToArray()))
                                pathRevisionTree.Name = device.GetName().ToString().ToUpper()
                                pathRevisionTree.Tag = device

                                patchDeviceTreeList.Add(pathRevisionTree)
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    patchTreeList.Add(New TreeNode(vendor.GetName(), patchDeviceTreeList.ToArray()) _
                                      With {.Name = vendor.GetName().ToString().ToUpper(), _
                                            .Tag = vendor})
                End If
            End If
        Next

        ' The root is added even with no vendors, so Nodes(0) always exists after a successful
        ' build.
        currentTreeView.Nodes.Add(New TreeNode("Drivers", If(patchTreeList.Count > 0, patchTreeList.OrderBy(Function(x) x.Text).ToArray(), New TreeNode() {})) _
                                  With {.Tag = "Drivers"})

        ' FilterByDriver passes False because it picks its own selection.
        If withRetrace Then
            ' has changed that returns to the selected driver with the new
            ' structure of drivers (based upon any change the user did in
            ' the driver editor); pass the selected node as default
            FocusOnDriver(currentTreeView, candidateNode)
        End If
    End Sub
    ''' <summary>
    ''' Same pruning, filtering and revision handling as SortTreeByVendor, but devices of all
    ''' vendors are grouped under one node per device type, with no vendor level. A device's type is
    ''' the first non-blank DeviceType among its shown revisions; devices without one are left out.
    ''' filterType keeps types by case-insensitive substring, and type nodes are sorted by text.
    ''' </summary>
    Private Sub SortTreeByType(ByVal currentTreeView As TreeView, ByVal withRetrace As Boolean, ByVal filterType As String, ByVal filterDriver As String)
        Dim patchTreeList As New List(Of TreeNode)
        Dim patchRevisionTreeList As New List(Of TreeNode)
        Dim patchCommandTreeList As New List(Of TreeNode)
        Dim revisions As List(Of Revision)
        Dim pathRevisionTree As TreeNode
        Dim candidateNode As DriverTreeNode = _selectedDriver ' keep the selected driver to use for retrace

        currentTreeView.Nodes.Clear()

        For Each vendor As Vendor In Drivers.GetInstance().GetSortedVendors()
            If Me._showAllNodes Then
                For Each device As Device In vendor.GetDevices()
                    Try
                        If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso (device.GetName() Is Nothing OrElse device.GetName().ToString() Is Nothing OrElse Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim().ToLower())) Then Continue For

                        ' Initialize the device's tree node
                        patchRevisionTreeList.Clear()

                        ' Get the revisions of the device
                        revisions = If(Not IsLatestRevisions, device.GetRevisions(), New List(Of Revision) From {device.GetLatestRevision()})

                        ' Stays Nothing when no shown revision carries a type, which excludes the
                        ' device below.
                        Dim tempDeviceType As String = Nothing

                        For Each revision As Revision In revisions
                            ' Initialize the revision's treenode
                            patchCommandTreeList.Clear()

                            If Me._doShowCommands Then
                                For Each command As Command In revision.GetCommands()
                                    patchCommandTreeList.Add(New TreeNode(command.GetName()) _
                                                             With {.Name = command.GetName.ToUpper(), _
                                                                   .Tag = command})
                                Next
                            End If

                            ' just to avoid instantiating the treenode unnecessarily
                            If Not IsLatestRevisions Then
                                patchRevisionTreeList.Add(New TreeNode(revision.GetName(), patchCommandTreeList.ToArray()) _
                                                          With {.Name = revision.GetName().ToString().ToUpper(), _
                                                                .Tag = revision})
                            End If

                            If String.IsNullOrWhiteSpace(tempDeviceType) Then
                                tempDeviceType = revision.DeviceType
                            End If
                        Next

                        ' The type filter is checked only after the revisions were scanned,
                        ' because the type comes from them.
                        If Not String.IsNullOrWhiteSpace(tempDeviceType) AndAlso (String.IsNullOrWhiteSpace(filterType) OrElse tempDeviceType.ToString().ToLower().Contains(filterType.Trim().ToLower())) Then
                            ' this is done to avoid instantiating the treenode unnecessarily
                            Dim deviceTypeTree As TreeNode
                            pathRevisionTree = If(IsLatestRevisions, New TreeNode(device.GetName(), patchCommandTreeList.ToArray()), New TreeNode(device.GetName(), patchRevisionTreeList.ToArray()))
                            pathRevisionTree.Name = device.GetName().ToString().ToUpper()
                            pathRevisionTree.Tag = device

                            ' Type nodes are created on first use; later devices of that type,
                            ' from any vendor, join the existing node in encounter order.
                            If patchTreeList.Any(Function(x) x.Text = tempDeviceType) Then
                                deviceTypeTree = patchTreeList.FirstOrDefault(Function(x) x.Text = tempDeviceType)
                            Else
                                deviceTypeTree = New TreeNode(tempDeviceType) With {.Name = tempDeviceType, .Tag = tempDeviceType}
                                patchTreeList.Add(deviceTypeTree)
                            End If

                            deviceTypeTree.Nodes.Add(pathRevisionTree)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Else
                If vendor.HasCommandsOfType(Me._showIRNodes, Me._showSerialNodes) Then
                    For Each device As Device In vendor.GetDevices()
                        Try
                            If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso (device.GetName() Is Nothing OrElse device.GetName().ToString() Is Nothing OrElse Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim().ToLower())) Then Continue For

                            If device.HasCommandsOfType(Me._showIRNodes, Me._showSerialNodes) Then
                                ' Initialize the device's tree node
                                patchRevisionTreeList.Clear()

                                ' Get the revisions of the device
                                revisions = If(Not IsLatestRevisions, device.GetRevisions(), New List(Of Revision) From {device.GetRevisions()(device.GetRevisions().Count - 1)})

                                Dim tempDeviceType As String = Nothing

                                For Each revision As Revision In revisions
                                    ' In the pruned build only revisions with commands of the
                                    ' chosen kinds contribute commands or a type.
                                    If revision.HasCommandsOfType(Me._showIRNodes, Me._showSerialNodes) Then
                                        ' Initialize the revision's treenode
                                        patchCommandTreeList.Clear()

                                        If Me._doShowCommands Then
                                            For Each command As Command In revision.GetCommands()
                                                If (Me._showIRNodes And command.GetIR()) Or (Me._showSerialNodes And (Not command.GetIR)) Then
                                                    patchCommandTreeList.Add(New TreeNode(command.GetName()) _
                                                                             With {.Name = command.GetName.ToUpper(), _
                                                                                   .Tag = command})
                                                End If
                                            Next
                                        End If

                                        ' this is done to avoid instantiating the treenode unnecessarily
                                        If Not IsLatestRevisions Then
                                            patchRevisionTreeList.Add(New TreeNode(revision.GetName(), patchCommandTreeList.ToArray()) _
                                                                      With {.Name = revision.GetName().ToString().ToUpper(), _
                                                                            .Tag = revision})
                                        End If

                                        If String.IsNullOrWhiteSpace(tempDeviceType) Then
                                            tempDeviceType = revision.DeviceType
                                        End If
                                    End If
                                Next

                                If Not String.IsNullOrWhiteSpace(tempDeviceType) AndAlso (String.IsNullOrWhiteSpace(filterType) OrElse tempDeviceType.ToString().ToLower().Contains(filterType.Trim().ToLower())) Then
                                    ' this is done to avoid instantiating the treenode unnecessarily
                                    Dim deviceTypeTree As TreeNode
                                    pathRevisionTree = If(IsLatestRevisions, New TreeNode(device.GetName(), patchCommandTreeList.ToArray()), New TreeNode(device.GetName(), patchRevisionTreeList.ToArray()))
                                    pathRevisionTree.Name = device.GetName().ToString().ToUpper()
                                    pathRevisionTree.Tag = device

                                    If patchTreeList.Any(Function(x) x.Text = tempDeviceType) Then
                                        deviceTypeTree = patchTreeList.FirstOrDefault(Function(x) x.Text = tempDeviceType)
                                    Else
                                        deviceTypeTree = New TreeNode(tempDeviceType) With {.Name = tempDeviceType, .Tag = tempDeviceType}
                                        patchTreeList.Add(deviceTypeTree)
                                    End If

                                    deviceTypeTree.Nodes.Add(pathRevisionTree)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        Next

        currentTreeView.Nodes.Add(New TreeNode("Drivers", If(patchTreeList.Count > 0, patchTreeList.OrderBy(Function(x) x.Text).ToArray(), New TreeNode() {})) _
                                  With {.Tag = "Drivers"})

        If withRetrace Then
            ' has changed that returns to the selected driver with the new
            ' structure of drivers (based upon any change the user did in
            ' the driver editor); pass the selected node as default
            FocusOnDriver(currentTreeView, candidateNode)
        End If
    End Sub
    ''' <summary>
    ''' Drops the first path segment, the "Drivers" root: "Drivers\VendorA\DevB" becomes
    ''' "VendorA\DevB". A path without a backslash is used whole, since IndexOf gives -1 and the
    ''' substring starts at 0.
    ''' </summary>
    Private Function GetDriverTreeNodeByFullPath(ByVal selectedNode As TreeNode, ByVal fullPath As String) As DriverTreeNode
        Return If(String.IsNullOrEmpty(fullPath), _
                      New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)), _
                      New DriverTreeNode(fullPath.Substring(fullPath.IndexOf("\") + 1)))
    End Function
    ''' <summary>
    ''' Returns the node's bounds with the width replaced by the label width in 8.25-point bold sans
    ''' serif plus 5 pixels. Nodes without a Tag keep their own bounds; font and Graphics are
    ''' disposed before returning.
    ''' </summary>
    Private Function NodeBounds(ByVal node As TreeNode) As Rectangle
        Dim aFont As Font = New Font(FontFamily.GenericSansSerif, 8.25!, FontStyle.Bold)
        Dim nodeRect As Rectangle = node.Bounds

        If Not node.Tag Is Nothing Then
            Dim g As Graphics = treeDrivers.CreateGraphics
            Dim labelWidth As Integer = CInt(g.MeasureString(node.Text, aFont).Width)

            ' Define the node bounds with the label width as NodeFont
            nodeRect = New Rectangle(nodeRect.X, nodeRect.Y, (labelWidth + 5), nodeRect.Height)
            g.Dispose()
        End If

        aFont.Dispose()
        Return nodeRect
    End Function

#Region "Actions on Drivers (Add, Delete, Edit, Duplicate)"

    Private Function CreateInputBoxDialog(ByVal title As String, ByVal text As String) As KMain.InputBoxDialog
        Dim inputBox As New KMain.InputBoxDialog(title, text, 1, True, 30)
        ' Blocks underscore and the characters Windows forbids in file names.
        inputBox.AvoidSymbols = "_/\" & ":*?" & """" & "<>|"

        Return inputBox
    End Function
    ''' <summary>
    ''' Asks for a name and rejects, with a message, empty names, backslashes and exact duplicates.
    ''' It adds a DriverFile carrying only the vendor name, rebuilds and focuses the new vendor.
    ''' </summary>
    Private Sub AddVendor()
        ' Display an input box
        Dim inputBox As KMain.InputBoxDialog = CreateInputBoxDialog("Add Vendor", String.Empty)

        If inputBox.ShowDialog() <> DialogResult.OK Then Exit Sub
        If String.IsNullOrEmpty(inputBox.inputText) Then KMain.MessageDialog.ShowDialog("Illegal Vendor name.", False) : Exit Sub
        ' Tree paths use backslash as separator, both in FullPath and in
        ' GetDriverTreeNodeByFullPath, so a backslash inside a name would read as an extra level.
        If inputBox.inputText.Contains("\") Then KMain.MessageDialog.ShowDialog("Vendor name cannot contain backslash.", False) : Exit Sub

        ' Check that vendor doesn't already exist
        For Each vendor As Vendor In Drivers.GetInstance().GetSortedVendors()
            ' Equals is case-sensitive, so "vendora" is accepted beside "VendorA".
            If vendor.GetName().Equals(inputBox.inputText) Then : KMain.MessageDialog.ShowDialog("Vendor already exists!", False) : Exit Sub : End If
        Next

        ' Insert the new vendor
        Dim df As DriverFile = New DriverFile()
        df.Vendor = inputBox.inputText
        Drivers.GetInstance().AddVendor(df)

        ' Refresh the tree
        RefreshDriversTree(treeDrivers)

        ' Lead the selection to the new vendor
        FocusOnDriver(treeDrivers, New DriverTreeNode(inputBox.inputText, "", ""))
    End Sub
    ''' <summary>
    ''' Runs with a vendor node selected; _selectedDriver is built from its path so GetVendor
    ''' resolves that vendor. A path that resolves to no vendor is refused before any input is
    ''' asked.
    ''' </summary>
    Private Sub AddDevice()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards
        If _selectedDriver.GetVendor() Is Nothing Then KMain.MessageDialog.ShowDialog("Devices can be added only under a vendor.", False) : Exit Sub

        ' Display an input box
        Dim inputBox As KMain.InputBoxDialog = CreateInputBoxDialog("Add Device", String.Empty)

        If inputBox.ShowDialog() <> DialogResult.OK Then Exit Sub
        If String.IsNullOrEmpty(inputBox.inputText) Then KMain.MessageDialog.ShowDialog("Illegal Device name.", False) : Exit Sub
        If inputBox.inputText.Contains("\") Then KMain.MessageDialog.ShowDialog("Device name cannot contain backslash.", False) : Exit Sub

        ' Check that device doesn't already exist
        For Each device As Device In _selectedDriver.GetVendor().GetDevices()
            If device.GetName().Equals(inputBox.inputText) Then
                KMain.MessageDialog.ShowDialog("Device already exists!", False)
                Exit Sub
            End If
        Next

        ' Insert the new device
        Dim dfTmp As New DriverFile() : dfTmp.Device = inputBox.inputText : dfTmp.DeviceType = "Generic"
        ' New devices start with the type "Generic", so they appear under a type node when sorting
        ' by type.
        _selectedDriver.GetVendor().AddDevice(dfTmp)

        ' Pointing _selectedDriver at the new device makes GetDevice below return it.
        _selectedDriver.strDevice = inputBox.inputText

        Dim df As New DriverFile()
        ' A first revision "A" dated today is added before the vendor is written, so the device is
        ' stored together with a revision.
        df.Revision = "A"
        df.RevisionDate = Today
        _selectedDriver.GetDevice().AddRevision(df)
        DriverUtl.WriteVendorInDriverDir(_selectedDriver.GetVendor(), DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree
        RefreshDriversTree(treeDrivers)

        ' Lead the selection to the new device
        FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, inputBox.inputText, ""))
    End Sub
    ''' <summary>
    ''' Runs with a device node selected. A name equal (case-sensitive) to an existing revision of
    ''' that device is refused; otherwise the revision is added dated today, the vendor is written
    ''' and the new revision is focused. In latest-only trees there are no revision nodes, so focus
    ''' stops at the device.
    ''' </summary>
    Private Sub AddRevision()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        ' Display an input box

        Dim inputBox As KMain.InputBoxDialog = CreateInputBoxDialog("Add Revision", String.Empty)

        If inputBox.ShowDialog() <> DialogResult.OK Then Exit Sub
        If String.IsNullOrEmpty(inputBox.inputText) Then KMain.MessageDialog.ShowDialog("Illegal Revision name.", False) : Exit Sub
        If inputBox.inputText.Contains("\") Then KMain.MessageDialog.ShowDialog("Revision name cannot contain backslash.", False) : Exit Sub

        ' Built only after the name passes validation, so a cancelled box leaves _selectedDriver
        ' untouched.
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards

        ' Check that revision doesn't already exist
        For Each revi As Revision In _selectedDriver.GetDevice().GetRevisions()
            If revi.GetName().Equals(inputBox.inputText) Then
                KMain.MessageDialog.ShowDialog("Revision already exists!", False)
                Exit Sub
            End If
        Next

        ' Insert the new revision
        Dim df As New DriverFile : df.Revision = inputBox.inputText : df.RevisionDate = Today
        _selectedDriver.GetDevice().AddRevision(df)
        DriverUtl.WriteVendorInDriverDir(_selectedDriver.GetVendor(), DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree
        RefreshDriversTree(treeDrivers)

        ' Lead the selection to the new device
        FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, _selectedDriver.strDevice, inputBox.inputText))
    End Sub
    ''' <summary>
    ''' Runs with a vendor node selected. After confirmation it removes the vendor from the list
    ''' GetSortedVendors returns and from the drivers directory, then rebuilds. No explicit focus
    ''' follows, so the retrace searches for the removed vendor.
    ''' </summary>
    Private Sub DeleteVendor()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' keep this.selectedDriver

        If KMain.MessageDialog.ShowDialog("You are about to delete the following vendor: " + _selectedDriver.strVendor + vbCrLf + _
                                          "All the related devices will be deleted as well." + vbCrLf + _
                                          "Are you sure?", True) <> DialogResult.OK Then Exit Sub

        ' Locate the vendor and delete it
        Dim vendor As Vendor = _selectedDriver.GetVendor()
        If Not vendor Is Nothing Then
            ' The in-memory removal comes first so the rebuild below no longer shows the vendor.
            Drivers.GetInstance().GetSortedVendors().Remove(vendor)
            DriverUtl.DeleteVendorFromDriverDir(vendor, DriverUtl.GetConfigDriversDrvDir())

            ' Refresh the tree
            RefreshDriversTree(treeDrivers)
        End If
    End Sub
    ''' <summary>
    ''' Runs with a device node selected. After confirmation it removes the device from its vendor
    ''' and from the drivers directory, rebuilds and focuses the vendor. A path without a device
    ''' exits silently.
    ''' </summary>
    Private Sub DeleteDevice()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' keep this.selectedDriver

        If KMain.MessageDialog.ShowDialog("You are about to delete the following device: " + _selectedDriver.strDevice + vbCrLf + _
                                          "All the related revisions will be deleted as well." + vbCrLf + _
                                          "Are you sure?", True) <> DialogResult.OK Then Exit Sub

        ' Locate the device and delete it
        Dim device As Device = _selectedDriver.GetDevice()
        If device Is Nothing Then Exit Sub

        _selectedDriver.GetVendor().GetDevices().Remove(device)
        DriverUtl.DeleteDeviceFromDriverDir(_selectedDriver.GetVendor(), device, DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree
        RefreshDriversTree(treeDrivers)

        ' Lead the selection to the vendor
        If Not _selectedDriver Is Nothing Then FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, "", ""))
    End Sub
    ''' <summary>
    ''' Runs with a revision node selected. After confirmation it removes the revision from its
    ''' device and from the drivers directory, rebuilds and focuses the device. A declined
    ''' confirmation removes nothing but leaves _selectedDriver pointing at the revision.
    ''' </summary>
    Private Sub DeleteRevision()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode, revision As Revision
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' keep this.selectedDriver

        If KMain.MessageDialog.ShowDialog("You are about to delete the following revision: " + _selectedDriver.strRevision + vbCrLf + _
                                          "Are you sure?", True) <> DialogResult.OK Then Exit Sub

        ' Locate the revision and delete it
        revision = _selectedDriver.GetRevision()
        If revision Is Nothing Then Exit Sub

        _selectedDriver.GetDevice().GetRevisions().Remove(revision)
        DriverUtl.DeleteRevisionFromDriverDir(_selectedDriver.GetVendor(), _selectedDriver.GetDevice(), revision, DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree and lead the focus on the device
        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, _selectedDriver.strDevice, ""))
    End Sub
    ''' <summary>
    ''' Renames the selected vendor in memory and in the drivers directory, then rebuilds and
    ''' focuses it under the new name. The returned change records are archived so CancelChanges can
    ''' put the files back.
    ''' </summary>
    Private Sub EditVendor()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        Dim driversList As Drivers = Drivers.GetInstance()
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' keep this.selectedDriver
        Dim inputBox As KMain.InputBoxDialog = CreateInputBoxDialog("Rename Vendor", _selectedDriver.strVendor)

        If inputBox.ShowDialog() = DialogResult.OK Then
            If String.IsNullOrEmpty(inputBox.inputText) Then KMain.MessageDialog.ShowDialog("Illegal Vendor name.", False) : Exit Sub
            If inputBox.inputText.Contains("\") Then KMain.MessageDialog.ShowDialog("Vendor name cannot contain backslash.", False) : Exit Sub

            ' A case-only rename such as "vendora" to "VendorA" skips the duplicate scan; any
            ' other name must not equal an existing vendor exactly.
            If Not _selectedDriver.strVendor.ToString().ToUpper().Equals(inputBox.inputText.ToUpper()) Then
                ' Check that vendor doesn't already exist
                For Each vlist As Vendor In driversList.GetSortedVendors()
                    If vlist.GetName().Equals(inputBox.inputText) Then
                        KMain.MessageDialog.ShowDialog("Vendor name already exists!", False)
                        Exit Sub
                    End If
                Next
            End If

            Dim vendor As Vendor = _selectedDriver.GetVendor()
            ' Rename the vendor
            If Not vendor Is Nothing AndAlso vendor.Name <> inputBox.inputText Then
                ' The clone keeps the old name so DriverUtl can locate the existing files after
                ' SetName changes the live vendor.
                Dim oldVendor As Vendor = vendor.Clone()
                vendor.SetName(inputBox.inputText)

                Dim driverFileChangeDataList As List(Of DriverFileChangeData) = DriverUtl.RenameVendorInDriverDir(oldVendor, vendor, DriverUtl.GetConfigDriversDrvDir())
                ' Moves the affected files to the archive and remembers them until save or cancel.
                Me.UpdateDriverFileChangeDataList(driverFileChangeDataList)

                ' Refresh the tree
                RefreshDriversTree(treeDrivers)

                ' Lead the selection to the new vendor
                FocusOnDriver(treeDrivers, New DriverTreeNode(inputBox.inputText, "", ""))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same rules as EditVendor at device level: case-only renames skip the scan of the vendor's
    ''' devices, and renaming requires vendor and device to resolve.
    ''' </summary>
    Private Sub EditDevice()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards
        Dim inputBox As KMain.InputBoxDialog = CreateInputBoxDialog("Rename Device", _selectedDriver.strDevice)

        If inputBox.ShowDialog() = DialogResult.OK Then
            If String.IsNullOrEmpty(inputBox.inputText) Then KMain.MessageDialog.ShowDialog("Illegal Device name.", False) : Exit Sub
            If inputBox.inputText.Contains("\") Then KMain.MessageDialog.ShowDialog("Device name cannot contain backslash.", False) : Exit Sub

            If Not _selectedDriver.strDevice.ToString().ToUpper().Equals(inputBox.inputText.ToUpper()) Then
                ' Check that device doesn't already exist
                For Each dlist As Device In _selectedDriver.GetVendor().GetDevices()
                    If dlist.GetName().Equals(inputBox.inputText) Then
                        KMain.MessageDialog.ShowDialog("Device name already exists!", False)
                        Exit Sub
                    End If
                Next
            End If

            ' Rename the device
            Dim device As Device = _selectedDriver.GetDevice(), vendor As Vendor = _selectedDriver.GetVendor()
            If Not vendor Is Nothing AndAlso Not device Is Nothing AndAlso device.Name <> inputBox.inputText Then
                Dim oldDevice As Device = device.Clone()
                device.SetName(inputBox.inputText)

                Dim driverFileChangeDataList As List(Of DriverFileChangeData) = DriverUtl.RenameDeviceInDriverDir(vendor, oldDevice, device, DriverUtl.GetConfigDriversDrvDir())
                Me.UpdateDriverFileChangeDataList(driverFileChangeDataList)

                ' Refresh the tree and lead the focus on the device
                RefreshDriversTree(treeDrivers)
                FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, inputBox.inputText, ""))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same rules at revision level; RenameRevisionInDriverDir returns one record, wrapped in a
    ''' list for the shared archiving path.
    ''' </summary>
    Private Sub EditRevision()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards
        Dim inputBox As KMain.InputBoxDialog = CreateInputBoxDialog("Rename Revision", _selectedDriver.strRevision)

        If inputBox.ShowDialog() = DialogResult.OK Then
            If String.IsNullOrEmpty(inputBox.inputText) Then KMain.MessageDialog.ShowDialog("Illegal Revision name.", False) : Exit Sub
            If inputBox.inputText.Contains("\") Then KMain.MessageDialog.ShowDialog("Revision name cannot contain backslash.", False) : Exit Sub

            If Not _selectedDriver.strRevision.ToString().ToUpper().Equals(inputBox.inputText.ToUpper()) Then
                ' Check that revision doesn't already exist
                For Each rlist As Revision In _selectedDriver.GetDevice().GetRevisions()
                    If rlist.GetName().Equals(inputBox.inputText) Then
                        KMain.MessageDialog.ShowDialog("Revision name already exists!", False)
                        Exit Sub
                    End If
                Next
            End If

            ' Rename the revision
            Dim vendor As Vendor = _selectedDriver.GetVendor(), device As Device = _selectedDriver.GetDevice(), revision As Revision = _selectedDriver.GetRevision()
            If Not revision Is Nothing AndAlso revision.Name <> inputBox.inputText Then
                Dim oldRevision As Revision = revision.Clone()
                revision.SetName(inputBox.inputText)

                Dim driverFileChangeData As DriverFileChangeData = DriverUtl.RenameRevisionInDriverDir(vendor, device, oldRevision, revision, DriverUtl.GetConfigDriversDrvDir())
                Me.UpdateDriverFileChangeDataList(New List(Of DriverFileChangeData) From {driverFileChangeData})

                ' Refresh the tree and lead the focus on the revision
                RefreshDriversTree(treeDrivers)
                FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, _selectedDriver.strDevice, inputBox.inputText))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clones the selected vendor and names the copy by appending "-Copy", then "1" for each clash:
    ''' with "V-Copy" and "V-Copy1" taken, the copy becomes "V-Copy11". The clone is appended to the
    ''' catalogue list, written to the drivers directory and focused.
    ''' </summary>
    Private Sub DuplicateVendor()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards
        ' Refuses a selection whose path resolves to no vendor.
        If _selectedDriver.GetVendor() Is Nothing Then KMain.MessageDialog.ShowDialog("Only a vendor can be duplicated.", False) : Exit Sub
        Dim v As Vendor = _selectedDriver.GetVendor().Clone()
        Dim strVendorTmp As String = _selectedDriver.strVendor + "-Copy", finishedLoop As Boolean = False, repeatLoop As Boolean

        ' Find a good name for the copy
        Do
            repeatLoop = False

            For Each vlist As Vendor In Drivers.GetInstance().GetSortedVendors()
                If vlist.GetName().Equals(strVendorTmp) Then repeatLoop = True
            Next

            If repeatLoop Then
                strVendorTmp += "1"
            Else
                finishedLoop = True
            End If
        Loop While Not finishedLoop

        v.Name = strVendorTmp
        ' Updated so the final FocusOnDriver lands on the copy rather than the original.
        _selectedDriver.strVendor = strVendorTmp

        ' Duplicate the vendor
        Drivers.GetInstance().GetSortedVendors().Add(v)
        DriverUtl.WriteVendorInDriverDir(v, DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree and lead the focus on the vendor
        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, _selectedDriver)
    End Sub
    ''' <summary>
    ''' Same naming rule within the selected device's vendor; the clone joins that vendor's device
    ''' list, is written and focused.
    ''' </summary>
    Private Sub DuplicateDevice()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards
        Dim d As Device = _selectedDriver.GetDevice().Clone()
        Dim strDeviceTmp As String = _selectedDriver.strDevice + "-Copy", finishedLoop As Boolean = False, repeatLoop As Boolean

        ' Find a good name for the copy
        Do
            repeatLoop = False

            For Each dlist As Device In _selectedDriver.GetVendor().GetDevices()
                ' Exact, case-sensitive comparison, the same as in the add and rename checks.
                If dlist.GetName().Equals(strDeviceTmp) Then repeatLoop = True
            Next

            If repeatLoop Then
                strDeviceTmp += "1"
            Else
                finishedLoop = True
            End If
        Loop While Not finishedLoop

        ' Duplicate the device
        d.Name = strDeviceTmp
        _selectedDriver.GetVendor().GetDevices().Add(d)
        ' Updated so the final FocusOnDriver lands on the copy.
        _selectedDriver.strDevice = strDeviceTmp

        DriverUtl.WriteDeviceInDriverDir(_selectedDriver.GetVendor(), d, DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree and lead the focus on the device
        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, _selectedDriver)
    End Sub
    ''' <summary>
    ''' Same naming rule among the selected device's revisions; the cloned revision is added,
    ''' written and focused.
    ''' </summary>
    Private Sub DuplicateRevision()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1)) ' update this.selectedDriver to be used afterwards
        Dim r As Revision = _selectedDriver.GetRevision().Clone()
        Dim strRevisionTmp As String = _selectedDriver.strRevision + "-Copy", finishedLoop As Boolean = False, repeatLoop As Boolean

        ' Find a good name for the copy
        Do
            repeatLoop = False

            For Each rlist As Revision In _selectedDriver.GetDevice().GetRevisions()
                If rlist.GetName().Equals(strRevisionTmp) Then repeatLoop = True
            Next

            If repeatLoop Then
                strRevisionTmp += "1"
            Else
                finishedLoop = True
            End If
        Loop While Not finishedLoop

        r.Name = strRevisionTmp
        _selectedDriver.GetDevice().GetRevisions().Add(r)
        _selectedDriver.strRevision = strRevisionTmp
        DriverUtl.WriteRevisionInDriverDir(_selectedDriver.GetVendor(), _selectedDriver.GetDevice(), r, DriverUtl.GetConfigDriversDrvDir())

        ' Refresh the tree and lead the focus on the revision
        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, _selectedDriver)
    End Sub
    ''' <summary>
    ''' Shared by file import and server download: it marks changes and rebuilds. It then focuses
    ''' the driver GetTmpDriver reports, and any failure there keeps the retraced selection. Finally
    ''' it re-matches SelectedDriverData and notifies listeners.
    ''' </summary>
    Private Sub RefreshDriverTreeAfterImportingDriver()
        Me._wasChanged = True

        ' refresh the tree
        RefreshDriversTree(treeDrivers)

        ' focus on the first of the newly added driver; necessary
        ' for merge all and merge new
        Try
            ' Focusing the reported driver is needed for merge-all and merge-new imports.
            Dim df As DriverFile = Drivers.GetInstance().GetTmpDriver()
            FocusOnDriver(treeDrivers, New DriverTreeNode(df.Vendor, df.Device, df.Revision))
        Catch ex As Exception
        End Try

        UpdateSelectedDriverData()

        RaiseEvent SelectedDriverDataChanged(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Rebuilds DriverDataList from treeDrivers four levels deep, with parent links and expansion
    ''' state. Deeper nodes, such as commands under revisions, get no entry. The list is a new
    ''' object each time.
    ''' </summary>
    Private Sub PopulateDriverDataList()
        DriverDataList = New List(Of KConfigData.DriverData)

        If treeDrivers.Nodes IsNot Nothing AndAlso treeDrivers.Nodes.Count > 0 Then
            For Each vendor As TreeNode In treeDrivers.Nodes
                ' With a successful build the only top node is the "Drivers" root, so the list has
                ' one top entry whose children are vendors or types.
                Dim vendorData As KConfigData.DriverData = New KConfigData.DriverData(vendor.Text) With {.DriverLevel = KConfigData.DriverLevels.Manufacturer}
                vendorData.IsExpanded = vendor.IsExpanded
                DriverDataList.Add(vendorData)

                If vendor.Nodes IsNot Nothing AndAlso vendor.Nodes.Count > 0 Then
                    For Each device As TreeNode In vendor.Nodes
                        Dim deviceData As KConfigData.DriverData = New KConfigData.DriverData(device.Text) With {.DriverLevel = KConfigData.DriverLevels.Model, _
                                                                                                                  .Parent = vendorData}
                        deviceData.IsExpanded = device.IsExpanded
                        vendorData.Children.Add(deviceData)

                        If device.Nodes IsNot Nothing AndAlso device.Nodes.Count > 0 Then
                            For Each revision As TreeNode In device.Nodes
                                Dim revisionData As KConfigData.DriverData = New KConfigData.DriverData(revision.Text) With {.DriverLevel = KConfigData.DriverLevels.Revision, _
                                                                                                                           .Parent = deviceData}
                                revisionData.IsExpanded = revision.IsExpanded
                                deviceData.Children.Add(revisionData)

                                If revision.Nodes IsNot Nothing AndAlso revision.Nodes.Count > 0 Then
                                    For Each command As TreeNode In revision.Nodes
                                        Dim commandData As KConfigData.DriverData = New KConfigData.DriverData(command.Text) With {.DriverLevel = KConfigData.DriverLevels.Command, _
                                                                                                                                   .Parent = revisionData}
                                        commandData.IsExpanded = command.IsExpanded
                                        revisionData.Children.Add(commandData)
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If

        If Not DriverDataList Is Nothing AndAlso DriverDataList.Count > 0 Then
            ' The first entry is forced expanded whatever the tree shows.
            DriverDataList.FirstOrDefault().IsExpanded = True
        End If

        RaiseEvent DriverDataListChanged(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Rebuilds with device-name filtering and no retrace, then selects the first device, one level
    ''' below the root, that passes extra rules. A leading space requires the name to start with the
    ''' trimmed text, a trailing space to end with it. Example: " pro" selects "Pro 200" but not
    ''' "XPro", while "pro " selects "XPro". With no match or an empty filter nothing is selected.
    ''' </summary>
    Private Sub FilterByDriver(ByVal filterDriver As String)
        RefreshDriversTree(treeDrivers, withRetrace:=False, filterDriver:=filterDriver)

        If treeDrivers.Nodes IsNot Nothing AndAlso treeDrivers.Nodes.Count > 0 Then
            ' Children of the root are vendors or types; their children are devices in either
            ' sort.
            Dim treeNodeCollection As TreeNodeCollection = treeDrivers.Nodes(0).Nodes

            If treeNodeCollection IsNot Nothing AndAlso treeNodeCollection.Count > 0 Then
                If Not String.IsNullOrWhiteSpace(filterDriver) Then
                    For Each treeNode As TreeNode In treeNodeCollection
                        If treeNode.Nodes IsNot Nothing AndAlso treeNode.Nodes.Count > 0 Then
                            For Each childNode As TreeNode In treeNode.Nodes
                                If Not String.IsNullOrWhiteSpace(childNode.Text) Then
                                    Dim foundSelected As Boolean = True

                                    ' Both rules apply when the filter has spaces at both ends.
                                    If filterDriver.StartsWith(" ") Then foundSelected = childNode.Text.ToLower().StartsWith(filterDriver.Trim().ToLower())
                                    If foundSelected AndAlso filterDriver.EndsWith(" ") Then foundSelected = childNode.Text.ToLower().EndsWith(filterDriver.Trim().ToLower())
                                    If foundSelected AndAlso childNode.Text.ToLower().Contains(filterDriver.Trim().ToLower()) Then
                                        treeDrivers.SelectedNode = childNode
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds _selectedDriver from treeDrivers' selection. A device node also takes the latest
    ''' revision's name; the root and nodes deeper than level 3 clear it, and no selection leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateSelectedDriver()
        Dim selectedNode As TreeNode = treeDrivers.SelectedNode
        Dim isDriverSelectable As Boolean = False

        If Not selectedNode Is Nothing Then ' Update the selected driver
            If selectedNode.Level = 1 Then
                _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1))
            ElseIf selectedNode.Level = 2 Then
                _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1))

                If _sortDriversByType Then
                    ' In type-sorted trees the first path segment is a type. The real vendor is
                    ' found as the first catalogue vendor that owns the node's device, which is
                    ' taken from the node's Tag or its parent's.
                    If Not selectedNode.Tag Is Nothing AndAlso TypeOf selectedNode.Tag Is Device Then
                        Dim v As Vendor = Drivers.GetInstance().GetSortedVendors().FirstOrDefault(Function(x) x.HasDevice(TryCast(selectedNode.Tag, Device)))

                        If Not v Is Nothing Then _selectedDriver.strVendor = v.ToString()
                    End If
                End If

                Dim rev As Revision = _selectedDriver.GetLatestRevision()

                If rev IsNot Nothing Then
                    _selectedDriver.strRevision = rev.GetName()
                End If
            ElseIf selectedNode.Level = 3 Then
                _selectedDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1))

                If _sortDriversByType Then
                    ' Level 3 is a revision, or a command in latest-only trees; in both cases the
                    ' parent node carries the device.
                    If Not selectedNode.Parent Is Nothing AndAlso Not selectedNode.Parent.Tag Is Nothing AndAlso TypeOf selectedNode.Parent.Tag Is Device Then
                        Dim v As Vendor = Drivers.GetInstance().GetSortedVendors().FirstOrDefault(Function(x) x.HasDevice(TryCast(selectedNode.Parent.Tag, Device)))

                        If Not v Is Nothing Then _selectedDriver.strVendor = v.ToString()
                    End If
                End If
            Else : _selectedDriver = Nothing
            End If

            ' check whether driver is selectable
            If selectedNode.Level >= _minSelectableLevel Then isDriverSelectable = True
        End If
    End Sub
    ''' <summary>
    ''' Finds the DriverDataList entry whose name equals the selected node's text and whose parent
    ''' entry name equals the node's parent text, searching depth-first from the root. The root
    ''' match also requires the node to have no parent. Without a match SelectedDriverData keeps its
    ''' old value.
    ''' </summary>
    Private Sub UpdateSelectedDriverData()
        If Not Me.DriverDataList Is Nothing AndAlso Me.DriverDataList.Count > 0 AndAlso Not treeDrivers.SelectedNode Is Nothing Then
            For Each vendor As KConfigData.DriverData In Me.DriverDataList
                If vendor.Name = treeDrivers.SelectedNode.Text AndAlso treeDrivers.SelectedNode.Parent Is Nothing Then
                    Me.SelectedDriverData = vendor
                    Exit Sub
                Else
                    If Not vendor.Children Is Nothing Then
                        For Each device As KConfigData.DriverData In vendor.Children
                            If device.Name = treeDrivers.SelectedNode.Text AndAlso Not treeDrivers.SelectedNode.Parent Is Nothing AndAlso treeDrivers.SelectedNode.Parent.Text = vendor.Name Then
                                Me.SelectedDriverData = device
                                Exit Sub
                            Else
                                If Not device.Children Is Nothing Then
                                    For Each rev As KConfigData.DriverData In device.Children
                                        If rev.Name = treeDrivers.SelectedNode.Text AndAlso Not treeDrivers.SelectedNode.Parent Is Nothing AndAlso treeDrivers.SelectedNode.Parent.Text = device.Name Then
                                            Me.SelectedDriverData = rev
                                            Exit Sub
                                        Else
                                            If Not rev.Children Is Nothing Then
                                                For Each cmd As KConfigData.DriverData In rev.Children
                                                    If cmd.Name = treeDrivers.SelectedNode.Text AndAlso Not treeDrivers.SelectedNode.Parent Is Nothing AndAlso treeDrivers.SelectedNode.Parent.Text = rev.Name Then
                                                        Me.SelectedDriverData = cmd
                                                        Exit Sub
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs only when something changed: discards the rename archive, forgets the records,
    ''' serializes the catalogue and clears the flag.
    ''' </summary>
    Private Sub SaveChanges()
        If Me._wasChanged Then
            If Not _driverFileChangeDataList Is Nothing AndAlso _driverFileChangeDataList.Count > 0 Then
                ' A single DeleteArchive call is made through the first record for the whole list.
                _driverFileChangeDataList.FirstOrDefault().DeleteArchive()
                _driverFileChangeDataList.Clear()
            End If

            DriverUtl.SerializeConfigDrivers()
            Me._wasChanged = False
        End If
    End Sub
    ''' <summary>
    ''' Runs only when something changed: every archived file is returned, the archive is discarded,
    ''' and the catalogue is reloaded. The drivers directory is then passed to
    ''' RemoveNotExistingFilesFromDriverDir. Adds, deletes and duplicates were written at once and
    ''' have no archive record.
    ''' </summary>
    Private Sub CancelChanges()
        If Me._wasChanged Then
            If Not _driverFileChangeDataList Is Nothing AndAlso _driverFileChangeDataList.Count > 0 Then
                For Each item As DriverFileChangeData In _driverFileChangeDataList
                    item.ReturnFileFromArchive()
                Next

                _driverFileChangeDataList.FirstOrDefault().DeleteArchive()
                _driverFileChangeDataList.Clear()
            End If

            ' Reloading replaces the in-memory catalogue, dropping the session's edits.
            Drivers.LoadDefault()
            DriverUtl.RemoveNotExistingFilesFromDriverDir()
            Me._wasChanged = False
        End If
    End Sub
    ''' <summary>
    ''' Moves each non-Nothing record's file into the archive at once and remembers the record for
    ''' save or cancel; Nothing lists and entries are skipped.
    ''' </summary>
    Private Sub UpdateDriverFileChangeDataList(ByVal driverFileChangeDataList As List(Of DriverFileChangeData))
        If Not driverFileChangeDataList Is Nothing AndAlso driverFileChangeDataList.Count > 0 Then
            For Each driverFileChangeData As DriverFileChangeData In driverFileChangeDataList
                If Not driverFileChangeData Is Nothing Then
                    driverFileChangeData.MoveFileToArchive()

                    If Not _driverFileChangeDataList Is Nothing Then
                        _driverFileChangeDataList.Add(driverFileChangeData)
                    End If
                End If
            Next
        End If
    End Sub

#End Region

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Keeps the server-drivers option in step with the loader's status as it changes.
    ''' </summary>
    Private Sub DriversWebLoadUtl_DownloadStatusChanged(o As Object, e As System.EventArgs)
        Me.IsShowServerDriversEnabled = Drivers.DriversWebLoadUtl.DownloadStatus = DownloadStatus.DowloadingSuccess
    End Sub
    ''' <summary>
    ''' Handled exactly like a manual import.
    ''' </summary>
    Private Sub Drivers_DriverFilesDownload(o As Object, e As System.EventArgs)
        RefreshDriverTreeAfterImportingDriver()
    End Sub

#End Region

#Region "Enums"

    ''' <summary>
    ''' Action requested through PerformDriverItemAction; the level it touches depends on
    ''' SelectedDriverData's level.
    ''' </summary>
    Public Enum ItemActionType
        Add
        Delete
        Edit
        Duplicate
    End Enum

#End Region

End Class
