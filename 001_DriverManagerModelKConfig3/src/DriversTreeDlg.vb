' Builds and edits a tree view of the driver catalogue held by Drivers. The tree has a root
' "Drivers" node over vendors (or device types), then devices, revisions and commands, and
' RefreshDriversTree rebuilds it from scratch whenever a setting, filter or edit changes. Each
' rebuild also regenerates DriverDataList, a parallel DriverData tree announced through
' DriverDataListChanged. Selection is kept in step between the TreeView, SelectedDriverData and
' _selectedDriver. Add, rename, delete and duplicate requests arrive through
' PerformDriverItemAction, which writes to the driver directory at once, archives renamed files
' and sets _wasChanged. SetDialogResultOK or SetDialogResultOpenDriverEditor then commits by
' serializing the configuration, while SetDialogResultCancel restores archived files and reloads
' drivers from disk.
Imports KConfigData
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The DriversTreeDlg class is responsible to load drivers in the tree view,
''' and create drivers list.
''' </summary>
Public Class DriversTreeDlg
    ''' <summary>
    ''' Passed to PerformDriverItemAction, where the DriverLevel of SelectedDriverData picks the
    ''' vendor, device or revision variant. Add at a level creates a child of the selected node,
    ''' while Delete, Edit and Duplicate act on the selected node itself.
    ''' </summary>
    Public Enum ItemActionType
        ''' <summary>
        ''' Add selected item
        ''' </summary>
        Add
        ''' <summary>
        ''' Delete selected item
        ''' </summary>
        Delete
        ''' <summary>
        ''' Edit selected item (e.g. change name ...)
        ''' </summary>
        Edit
        ''' <summary>
        ''' Duplicates selected item
        ''' </summary>
        Duplicate
    End Enum

#Region " Private "
    ''' <summary>
    ''' Isolated-storage key under which the vendor/type sort choice persists between sessions.
    ''' InitComboSortDriverTree reads it and the SortDriversByType setter writes it.
    ''' </summary>
    Private Const SORT_DRIVERS_BY_TYPE_PATH As String = "DriversTreeDlg.SortDriversByType"
    ''' <summary>
    ''' Characters handed to the input box for vendor and device names. Revision prompts pass an
    ''' empty set instead, so only the separate backslash check limits revision names.
    ''' </summary>
    Private Const AVOID_SYMBOLS As String = "+/\:*?" & Chr(34) & "<>|.,~#!@$%^&()`~="

    ''' <summary>
    ''' Last default driver passed to SetTreeView or ShowDialog. SetTreeView focuses it after every
    ''' call, whether or not the tree was rebuilt.
    ''' </summary>
    Private _defaultDriver As DriverTreeNode

    ''' <summary>
    ''' Vendor/device/revision triple for the current selection, parsed from a node's path by the
    ''' selection helpers and the edit actions. Both Sort methods capture it before clearing the
    ''' view, so the rebuild can re-select the same driver.
    ''' </summary>
    Private _selectedDriver As DriverTreeNode

    'tree settings
    Private _doShowCommands As Boolean
    ''' <summary>
    ''' Lowest TreeNode level counted as a valid selection. GetSelectedDriverTreeNode and
    ''' UpdateSelectedDriver compare each node's Level against it.
    ''' </summary>
    Private _minSelectableLevel As DriverLevels
    ''' <summary>
    ''' With _showAllNodes False, these two flags choose which command kinds survive the build: IR
    ''' commands, non-IR (serial) commands, or both. They are checked at vendor, device, revision
    ''' and command level.
    ''' </summary>
    Private _showIRNodes As Boolean
    Private _showSerialNodes As Boolean
    ''' <summary>
    ''' True lists every vendor and device. False, as SetTreeView sets it, keeps only entries whose
    ''' commands match the IR/serial flags.
    ''' </summary>
    Private _showAllNodes As Boolean = True
    ''' <summary>
    ''' Snapshot of the settings used by the last SetTreeView build. RefreshDriversTree clears it,
    ''' so any rebuild made elsewhere forces the next SetTreeView call to rebuild too.
    ''' </summary>
    Private _treeViewOptionsKey As String

    ''' <summary>
    ''' Read by every rebuild and by FocusOnDriver to choose between the vendor layout and the type
    ''' layout.
    ''' </summary>
    Private _sortDriversByType As Boolean

    ''' <summary>
    ''' Set by every edit action and import. It gates SaveChanges and CancelChanges, and both of
    ''' them reset it.
    ''' </summary>
    Private _wasChanged As Boolean

    ''' <summary>
    ''' When True, each device shows a single revision, and that revision's commands hang directly
    ''' under the device node, so the tree is one level shallower.
    ''' </summary>
    Private _isLatestRevisions As Boolean

    Private _isShowServerDriversEnabled As Boolean

    Private _driverFilter As String

    ''' <summary>
    ''' Internal view created in InitTreeDrivers. PerformDriverItemAction, the
    ''' Add/Edit/Delete/Duplicate helpers, the filter and PopulateDriverDataList always work on this
    ''' view, whatever view SetTreeView was given.
    ''' </summary>
    Private treeDrivers As TreeView
#End Region

#Region " Events "
    ''' <summary>
    ''' Shared, so handlers registered through any instance hear a sort change made on any other
    ''' instance; the sender tells which dialog made the change.
    ''' </summary>
    Public Shared Event SortTypeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ShowDialogEvent(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised at the end of PopulateDriverDataList, which runs after every RefreshDriversTree.
    ''' </summary>
    Public Event DriverDataListChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SelectedDriverDataChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DriverFilterEvent(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event IsShowServerDriversEnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs)
#End Region

#Region " Properties "
    ''' <summary>
    ''' Rename records whose original files have been moved to the archive. CancelChanges puts them
    ''' back, and SaveChanges discards the archive.
    ''' </summary>
    Private _driverFileChangeDataList As List(Of DriverFileChangeData)
    Private _duplicateCommandData As DuplicateCommandData
    ''' <summary>
    ''' DriverData tree mirroring treeDrivers, replaced by a new list on each rebuild. Its levels
    ''' are shifted by one: the root "Drivers" node is VENDOR, vendor or type nodes are DEVICE,
    ''' devices are REVISION and the level below is COMMAND.
    ''' </summary>
    Public Property DriverDataList As List(Of DriverData)

    ''' <summary>
    ''' PerformDriverItemAction reads the shifted DriverLevel of this entry to choose an action, and
    ''' UpdateTreeDriversSelectedNode maps it back onto a tree node.
    ''' </summary>
    Public Property SelectedDriverData As DriverData

    ''' <summary>
    ''' Display names for the two sort modes, in the order Vendor then Type.
    ''' </summary>
    Public Property SortTypeList As List(Of String)

    Public Property SortDriversByType() As Boolean
        Get
            Return _sortDriversByType
        End Get
        Set(ByVal value As Boolean)
            ' The field must be set before RefreshDriversTree, because the rebuild branches on it;
            ' the choice is persisted, the internal tree is rebuilt in the new layout, and only
            ' then are listeners notified.
            _sortDriversByType = value

            Utl.IsolatedStorageSet(SORT_DRIVERS_BY_TYPE_PATH, _sortDriversByType)

            RefreshDriversTree(treeDrivers)

            RaiseEvent SortTypeChanged(Me, New EventArgs)

        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the driver filter.
    ''' </summary>
    ''' <value>
    ''' The driver filter.
    ''' </value>
    Public Property DriverFilter() As String
        Get
            Return _driverFilter
        End Get
        Set(ByVal value As String)
            ' FilterByDriver rebuilds the tree with this text as a case-insensitive device-name
            ' filter and selects the first match; only after that is DriverFilterEvent raised.
            _driverFilter = value
            FilterByDriver(_driverFilter)
            RaiseEvent DriverFilterEvent(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets the selected driver node full path.
    ''' </summary>
    ''' <value>
    ''' The selected driver node full path.
    ''' </value>
    Public ReadOnly Property SelectedDriverNodeFullPath() As String
        Get
            ' Returns Nothing when there is no view or no selection. Otherwise it returns the path
            ' joined with the TreeView separator, which starts with the root "Drivers" segment.
            If treeDrivers Is Nothing OrElse treeDrivers.SelectedNode Is Nothing Then
                Return Nothing
            End If
            Return treeDrivers.SelectedNode.FullPath
        End Get
    End Property

    Public Property IsLatestRevisions() As Boolean
        Get
            Return _isLatestRevisions
        End Get
        Set(ByVal value As Boolean)
            ' UpdateTreeDriversSelectedNode runs before the rebuild so that _selectedDriver
            ' reflects the current SelectedDriverData. The rebuild then captures that triple and
            ' re-focuses it in the new layout.
            _isLatestRevisions = value
            UpdateTreeDriversSelectedNode()

            RefreshDriversTree(treeDrivers)

        End Set
    End Property


    Public ReadOnly Property IsChanged() As Boolean
        Get
            ' True after any edit or import that SaveChanges has not yet committed or
            ' CancelChanges rolled back.
            Return _wasChanged
        End Get
    End Property

    Public Property IsShowServerDriversEnabled() As Boolean
        Get
            Return _isShowServerDriversEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Raised on every assignment, even when the value is the same; the download handler,
            ' the constructor and ShowDialog all assign it.
            _isShowServerDriversEnabled = value
            RaiseEvent IsShowServerDriversEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; ShowDialog sets it from its editbtn argument.
    ''' </summary>
    Public Property IsEditButtonVisible() As Boolean

    ''' <summary>
    ''' Value that ShowDialog returns. It starts as Cancel in ShowDialog, and the SetDialogResult
    ''' methods overwrite it.
    ''' </summary>
    Public Property DialogResult As System.Windows.Forms.DialogResult

#End Region

#Region " Init "
    ''' <summary>
    ''' Creates the internal view, loads the persisted sort mode, subscribes to download and import
    ''' notifications and creates the empty rename list. No nodes are built until ShowDialog,
    ''' SetTreeView or a notification triggers a rebuild.
    ''' </summary>
    Public Sub New()
        InitTreeDrivers()
        InitComboSortDriverTree()
        InitDriversWebLoadUtlEvents()
        InitDriversEventHandling()

        InitDriverFileChangeDataList()
    End Sub

    Private Sub InitTreeDrivers()
        treeDrivers = New TreeView()
        treeDrivers.DrawMode = TreeViewDrawMode.OwnerDrawText
        ' HideSelection is off so the selected node stays highlighted when the view loses focus,
        ' since that selection drives SelectedDriverData and the edit actions.
        treeDrivers.HideSelection = False
        treeDrivers.Location = New Point(0, 0)
        treeDrivers.Name = "treeDrivers"
        treeDrivers.Size = New Size(466, 380)
        treeDrivers.TabIndex = 0
    End Sub

    Private Sub InitComboSortDriverTree()
        'sort type
        Try
            ' Assigns the field rather than the property, so construction neither writes storage,
            ' rebuilds nor raises SortTypeChanged. Any failure to read or convert the stored value
            ' leaves the default False, which is the vendor layout.
            _sortDriversByType = CBool(Utl.IsolatedStorageGet(SORT_DRIVERS_BY_TYPE_PATH))
        Catch ex As Exception
        End Try


        SortTypeList = New List(Of String)(New String() {"Vendor", "Type"})
    End Sub

    Private Sub InitDriversWebLoadUtlEvents()
        ' Keeps IsShowServerDriversEnabled in step with the shared download status: it is True
        ' only while that status is DowloadingSuccess.
        AddHandler Drivers.DriversWebLoadUtl.DownloadStatusChanged,
            Sub(ByVal o As Object, ByVal e As EventArgs)
                IsShowServerDriversEnabled = Drivers.DriversWebLoadUtl.DownloadStatus = DownloadStatus.DowloadingSuccess
            End Sub

        'set initial state
        IsShowServerDriversEnabled = Drivers.DriversWebLoadUtl.DownloadStatus = DownloadStatus.DowloadingSuccess
    End Sub

    Private Sub InitDriversEventHandling()

        ' When driver files are downloaded, the tree gets the same refresh, focus and
        ' SelectedDriverData update that a manual import performs.
        AddHandler Drivers.DriverFilesDownload,
            Sub(ByVal o As Object, ByVal e As EventArgs)

                'update drivers tree view
                RefreshDriverTreeAfterImportingDriver()

            End Sub
    End Sub

    Private Sub InitDriverFileChangeDataList()
        _driverFileChangeDataList = New List(Of DriverFileChangeData)
    End Sub

#End Region

#Region " Public "
    ''' <summary>
    ''' Gets the selected driver.
    ''' </summary>
    ''' <returns>
    ''' The selected driver.
    ''' </returns>
    Public Function GetSelectedDriver() As DriverTreeNode
        ' Returns the cached triple without reading the view. It is Nothing after SetTreeView,
        ' after SetDialogResultCancel, and after a root selection is processed.
        Return _selectedDriver
    End Function

    ''' <summary>
    ''' Sets the driver tree view.
    ''' </summary>
    ''' <param name="currentTreeView">The current tree view.</param>
    ''' <param name="defaultDriver">The default driver.</param>
    ''' <param name="doShowCommands">if set to <c>true</c> [do show commands].</param>
    ''' <param name="minSelectableLevel">The min selectable level.</param>
    ''' <param name="showIRNodes">if set to <c>true</c> [show ir nodes].</param>
    ''' <param name="showSerialNodes">if set to <c>true</c> [show serial nodes].</param>
    Public Sub SetTreeView(ByRef currentTreeView As TreeView,
                           ByVal defaultDriver As DriverTreeNode,
                           ByVal doShowCommands As Boolean,
                           ByVal minSelectableLevel As DriverLevels,
                           ByVal showIRNodes As Boolean,
                           ByVal showSerialNodes As Boolean)

        ' Any failure during setup, rebuild or focus is swallowed, leaving the view as far as it
        ' got.
        Try

            ' This is computed before the fields below are overwritten, because it compares the
            ' new arguments with the previous settings. An empty tree always forces a first build,
            ' and so does any rebuild since the last one made here (ShowDialog, a sort change).
            Dim optionsKey As String = String.Join("|", doShowCommands, minSelectableLevel, showIRNodes, showSerialNodes, _sortDriversByType, IsLatestRevisions)
            ' Example: the first call on an empty view rebuilds. A second call with the same
            ' arguments, and no rebuild in between, finds every comparison equal and only
            ' re-focuses. Toggling showIRNodes alone forces a rebuild.
            Dim shouldRefreshDrivers =
                (currentTreeView.Nodes.Count = 0 OrElse
                _doShowCommands <> doShowCommands OrElse
                _minSelectableLevel <> minSelectableLevel OrElse
                _showIRNodes <> showIRNodes) OrElse
                _showSerialNodes <> showSerialNodes OrElse
                _treeViewOptionsKey <> optionsKey

            _defaultDriver = defaultDriver

            _doShowCommands = doShowCommands
            _minSelectableLevel = minSelectableLevel
            _showIRNodes = showIRNodes
            _showSerialNodes = showSerialNodes
            ' Embedded views always filter by the IR/serial flags, unlike ShowDialog, which lists
            ' everything.
            _showAllNodes = False

            ' Clearing the cached triple before the rebuild stops the Sort methods from
            ' re-selecting an old driver; the default driver is focused explicitly below instead.
            _selectedDriver = Nothing

            If shouldRefreshDrivers Then
                RefreshDriversTree(currentTreeView)
                ' Assigned after the rebuild because RefreshDriversTree resets the key to Nothing
                ' on entry.
                _treeViewOptionsKey = optionsKey
            End If

            ' Runs on every call, rebuilt or not, so the view lands on the default driver; when
            ' defaultDriver is Nothing, the selection is cleared.
            FocusOnDriver(currentTreeView, _defaultDriver)

            ' Expands the root so vendors or types are visible even when the focus step matched
            ' nothing.
            If currentTreeView.Nodes IsNot Nothing AndAlso
                currentTreeView.Nodes.Count > 0 AndAlso
                Not currentTreeView.Nodes(0).IsExpanded Then

                currentTreeView.Nodes(0).Expand()

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows form dialog.
    ''' </summary>
    ''' <param name="defaultDriver">The default driver.</param>
    ''' <param name="doShowCommands">if set to <c>true</c> [do show commands].</param>
    ''' <param name="minSelectableLevel">The min selectable level.</param>
    ''' <param name="showIRNodes">if set to <c>true</c> [show ir nodes].</param>
    ''' <param name="showSerialNodes">if set to <c>true</c> [show serial nodes].</param>
    ''' <param name="editbtn">if set to <c>true</c> [editbtn].</param>
    ''' <returns>Dialog result</returns>
    Public Function ShowDialog(ByVal defaultDriver As DriverTreeNode,
                               ByVal doShowCommands As Boolean,
                               ByVal minSelectableLevel As DriverLevels,
                               ByVal showIRNodes As Boolean,
                               ByVal showSerialNodes As Boolean,
                               ByVal editbtn As Boolean) As System.Windows.Forms.DialogResult

        ' Cancel is the answer unless a SetDialogResult method runs before this function returns.
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        IsShowServerDriversEnabled = Drivers.DriversWebLoadUtl.DownloadStatus = DownloadStatus.DowloadingSuccess

        'initialize variables
        _wasChanged = False

        _defaultDriver = defaultDriver

        _doShowCommands = doShowCommands
        _minSelectableLevel = minSelectableLevel
        _showIRNodes = showIRNodes
        _showSerialNodes = showSerialNodes
        ' The standalone dialog lists every vendor and device, regardless of the IR/serial flags.
        _showAllNodes = True
        IsEditButtonVisible = editbtn
        ' The property setter already re-syncs the selection and rebuilds using the fields set
        ' above; the explicit call below then rebuilds once more.
        IsLatestRevisions = True

        RefreshDriversTree(treeDrivers)
        If treeDrivers.Nodes IsNot Nothing AndAlso treeDrivers.Nodes.Count > 0 Then
            treeDrivers.Nodes(0).Expand()
        End If
        ' Maps the current tree selection onto the new DriverDataList so that SelectedDriverData
        ' matches the view before the event handlers see it.
        UpdateSelectedDriverData()

        ' Handlers run synchronously, so whatever DialogResult the SetDialogResult methods leave
        ' during them is what this function returns.
        RaiseEvent ShowDialogEvent(Me, New EventArgs)

        Return DialogResult
    End Function

    ''' <summary>
    ''' Focuses on driver.
    ''' </summary>
    ''' <param name="currentTreeView">The current tree view.</param>
    ''' <param name="d">The driver.</param>
    Public Sub FocusOnDriver(ByVal currentTreeView As TreeView, ByVal d As DriverTreeNode)
        ' Walks down from the root one level per part of d, keeping the deepest node whose key
        ' matched exactly once; a part that matches none or several nodes leaves the walk at its
        ' parent. Example in the vendor layout, d = Acme/TV/B: the walk goes root, Acme, TV, B. If
        ' B is not found, as when only latest revisions are shown and commands sit under TV, then
        ' TV is selected.
        Dim fNode As TreeNode = Nothing

        If d IsNot Nothing Then
            Try
                ' If d is Nothing or the view is empty, fNode stays Nothing and the selection is
                ' cleared at the end.
                fNode = currentTreeView.Nodes(0)
            Catch ex As Exception
            End Try
        End If

        If fNode IsNot Nothing Then
            ' In the type layout the first level is a device type, so the vendor and device
            ' objects are looked up to learn which type node holds the device.
            If _sortDriversByType Then
                Try
                    ' If the vendor or device name is not found, the next dereference throws, and
                    ' the catch clears fNode, so nothing is selected.
                    Dim fVendor As Vendor = (From x In Drivers.GetInstance().GetSortedVendors() Where x.ToString() = d.strVendor).FirstOrDefault()
                    Dim fDevice As Device = (From x In fVendor.GetDevices() Where x.ToString() = d.strDevice).FirstOrDefault()

                    ' The revision list is chosen the same way SortTreeByType chooses it, so the
                    ' type found here is the one the device was filed under.
                    Dim fRevisionList As List(Of Revision)
                    If IsLatestRevisions = False Then
                        fRevisionList = fDevice.GetRevisions()
                    Else
                        fRevisionList = New List(Of Revision)
                        fRevisionList.Add(fDevice.GetLatestRevision())
                    End If

                    Dim fDeviceType As String = Nothing

                    ' Takes the first non-blank DeviceType in list order, matching how
                    ' SortTreeByType names the type node.
                    For Each fRevision As Revision In fRevisionList
                        If String.IsNullOrWhiteSpace(fDeviceType) Then
                            fDeviceType = fRevision.DeviceType
                        Else
                            Exit For
                        End If
                    Next

                    ' Type nodes are keyed by the type text as it is, while vendor, device and
                    ' revision nodes are keyed by their upper-cased names.
                    Dim fDeviceType_TNArr = fNode.Nodes.Find(fDeviceType, False)

                    If fDeviceType_TNArr IsNot Nothing AndAlso
                        fDeviceType_TNArr.Length = 1 Then

                        fNode = fDeviceType_TNArr(0)
                    End If

                Catch ex As Exception
                    fNode = Nothing

                End Try

            Else
                ' Exactly one vendor node must match; otherwise the walk continues from the root.
                Dim fVendorArr = fNode.Nodes.Find(d.strVendor, False)
                If fVendorArr IsNot Nothing AndAlso
                    fVendorArr.Length = 1 Then

                    fNode = fVendorArr(0)
                End If

            End If
        End If

        If fNode IsNot Nothing Then
            ' The device step runs in both layouts, because devices sit under vendor nodes and
            ' type nodes alike.
            Dim fDeviceArr = fNode.Nodes.Find(d.strDevice, False)
            If fDeviceArr IsNot Nothing AndAlso
                fDeviceArr.Length = 1 Then

                fNode = fDeviceArr(0)
            End If
        End If

        If fNode IsNot Nothing Then
            ' Revision nodes exist only when all revisions are shown; in latest-revision mode the
            ' device's children are command nodes.
            Dim fRevisionArr = fNode.Nodes.Find(d.strRevision, False)
            If fRevisionArr IsNot Nothing AndAlso
                fRevisionArr.Length = 1 Then

                fNode = fRevisionArr(0)
            End If
        End If

        ' Assigns the node, or Nothing. EnsureVisible expands the ancestors and scrolls the node
        ' into view before the view takes focus.
        currentTreeView.SelectedNode = fNode
        If currentTreeView.SelectedNode IsNot Nothing Then
            currentTreeView.SelectedNode.EnsureVisible()
        End If
        currentTreeView.Focus()
    End Sub

    ''' <summary>
    ''' Gets the selected driver name. The dialog box must be visible.
    ''' </summary>
    ''' <param name="currentTreeView">The current tree view.</param>
    ''' <returns>
    ''' Driver or nothing.
    ''' </returns>
    Public Function GetSelectedDriverTreeNode(ByVal currentTreeView As TreeView) As DriverTreeNode
        ' Passes no explicit path, so the selected node's own FullPath is parsed.
        Return GetSelectedDriverTreeNode(currentTreeView.SelectedNode, Nothing)
    End Function

    ''' <summary>
    ''' Level 0 is the root, 1 a vendor or type node, 2 a device, and 3 a revision (or a command in
    ''' latest-revision mode). Level 4 (commands in the full layout) clears the triple. When
    ''' selectedNode is Nothing, the cached _selectedDriver is returned unchanged. A supplied
    ''' fullPath replaces the node's path, but the level still comes from the node.
    ''' </summary>
    Public Function GetSelectedDriverTreeNode(ByVal selectedNode As TreeNode, Optional ByVal fullPath As String = Nothing) As DriverTreeNode

        Dim isValidDriver As Boolean = False

        If selectedNode IsNot Nothing Then
            If selectedNode.Level = 1 Then
                'selected node is device
                _selectedDriver = GetDriverTreeNodeByFullPath(selectedNode, fullPath)
            ElseIf selectedNode.Level = 2 Then
                'selected node is revision
                _selectedDriver = GetDriverTreeNodeByFullPath(selectedNode, fullPath)

                ' When sorting by type, the first path segment is the device type, so the vendor
                ' is found from the Device stored in the node's Tag.
                If _sortDriversByType AndAlso
                    TypeOf selectedNode.Tag Is Device Then
                    Dim fVendor As Vendor = (From x In Drivers.GetInstance().GetSortedVendors() Where x.HasDevice(TryCast(selectedNode.Tag, Device))).FirstOrDefault()
                    If fVendor IsNot Nothing Then
                        _selectedDriver.strVendor = fVendor.ToString()
                    End If
                End If

                ' A device path carries no revision, so the name of the device's latest revision
                ' is filled in. Example: for device TV with revisions A and B, where B is the
                ' latest, the result is Acme/TV/B.
                Dim fLatestRevision As Revision = _selectedDriver.GetLatestRevision()
                If fLatestRevision IsNot Nothing Then
                    _selectedDriver.strRevision = fLatestRevision.GetName()
                End If
            ElseIf selectedNode.Level = 3 Then
                _selectedDriver = GetDriverTreeNodeByFullPath(selectedNode, fullPath)
            Else
                _selectedDriver = Nothing
            End If

            If selectedNode.Level >= _minSelectableLevel Then
                isValidDriver = True
            End If
        End If

        Return _selectedDriver
    End Function

    ''' <summary>
    ''' Re-selects the node that matches SelectedDriverData first, because the helpers read
    ''' treeDrivers.SelectedNode; with no selection nothing happens. DriverLevel is one step above
    ''' the real node: VENDOR means the root, so Add there creates a vendor, while DEVICE marks a
    ''' vendor node itself.
    ''' </summary>
    Public Sub PerformDriverItemAction(ByVal actionType As ItemActionType)
        UpdateTreeDriversSelectedNode()

        If treeDrivers.SelectedNode IsNot Nothing Then
            ' Marked as changed before the action runs, so even a prompt that is dismissed leads
            ' SaveChanges to serialize and CancelChanges to reload.
            _wasChanged = True
            Select Case actionType
                Case DriversTreeDlg.ItemActionType.Add
                    If SelectedDriverData.DriverLevel = DriverLevels.VENDOR Then
                        AddVendor()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.DEVICE Then
                        AddDevice()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.REVISION Then
                        AddRevision()
                    End If

                ' Each delete targets the selected node itself. None of these cases has a VENDOR
                ' (root) branch, so Delete, Edit and Duplicate on the root do nothing.
                Case DriversTreeDlg.ItemActionType.Delete
                    If SelectedDriverData.DriverLevel = DriverLevels.DEVICE Then
                        DeleteVendor()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.REVISION Then
                        DeleteDevice()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.COMMAND Then
                        DeleteRevision()
                    End If

                Case DriversTreeDlg.ItemActionType.Edit
                    If SelectedDriverData.DriverLevel = DriverLevels.DEVICE Then
                        EditVendor()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.REVISION Then
                        EditDevice()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.COMMAND Then
                        EditRevision()
                    End If

                ' The Duplicate helpers have no Try of their own, so an exception from them
                ' reaches the caller of this method.
                Case DriversTreeDlg.ItemActionType.Duplicate
                    If SelectedDriverData.DriverLevel = DriverLevels.DEVICE Then
                        DuplicateVendor()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.REVISION Then
                        DuplicateDevice()
                    ElseIf SelectedDriverData.DriverLevel = DriverLevels.COMMAND Then
                        DuplicateRevision()
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Commits like SetDialogResultOK, but with the result Yes. The re-selection is only queued
    ''' when this is called from a thread other than the view's; on the owning thread no
    ''' re-selection happens here.
    ''' </summary>
    Public Sub SetDialogResultOpenDriverEditor()
        DialogResult = System.Windows.Forms.DialogResult.Yes
        SaveChanges()

        'updates selected node
        Try
            If treeDrivers.InvokeRequired Then
                ' BeginInvoke posts the update to the view's thread and returns at once; any
                ' failure to post is swallowed.
                treeDrivers.BeginInvoke(CType(Sub()
                                                  UpdateTreeDriversSelectedNode()
                                              End Sub, Action))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Commits pending changes first. If this runs while ShowDialogEvent handlers are active,
    ''' ShowDialog returns OK.
    ''' </summary>
    Public Sub SetDialogResultOK()
        DialogResult = System.Windows.Forms.DialogResult.OK
        SaveChanges()

        'updates selected node
        Try
            If treeDrivers.InvokeRequired Then
                treeDrivers.BeginInvoke(CType(Sub()
                                                  UpdateTreeDriversSelectedNode()
                                              End Sub, Action))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetDialogResultCancel()
        ' Restores archived renames and reloads drivers before dropping the cached triple and
        ' setting Cancel.
        CancelChanges()
        _selectedDriver = Nothing
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Refreshes only when the browse step reports success. The refresh also sets _wasChanged and
    ''' focuses the driver that Drivers holds as its temporary one.
    ''' </summary>
    Public Sub ImportDrivers()
        If Drivers.GetInstance().BrowseFiles() Then
            RefreshDriverTreeAfterImportingDriver()
        End If
    End Sub

    Public Sub ImportKTouchDrivers()
        Try
            If DriversGlobals.ShowOpenFileDialog IsNot Nothing Then
                ' Needs the shared file-dialog delegate; without one, nothing happens. A
                ' non-Nothing result is read as a vendor/device pair, and the empty revision makes
                ' FocusOnDriver stop at the device node.
                Dim fKTouchDriverImporter = New KTouchDriverImporter()

                fKTouchDriverImporter.ShowOpenFileDialog = DriversGlobals.ShowOpenFileDialog

                Dim importedDriver = fKTouchDriverImporter.ImportDriver()
                If importedDriver IsNot Nothing Then
                    RefreshDriversTree(treeDrivers)
                    FocusOnDriver(treeDrivers, New DriverTreeNode(importedDriver.Item1, importedDriver.Item2, ""))
                    ' Set only after a successful import, so Cancel has something to reload.
                    _wasChanged = True
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ShowServerDrivers()
        ' Only starts the download. The status handler registered in the constructor updates
        ' IsShowServerDriversEnabled when the status changes.
        Drivers.DriversWebLoadUtl.DownloadConfigDrivers()
    End Sub

    ''' <summary>
    ''' Updates the driver selected node.
    ''' </summary>
    Public Sub UpdateTreeDriversSelectedNode()
        ' Searches treeDrivers for the node matching SelectedDriverData, descending only as deep
        ' as its shifted DriverLevel requires, then selects the first match and rebuilds
        ' _selectedDriver. Revision and command levels also compare parent names, so a revision B
        ' matches only under the device named by its parent. Root and vendor-level matches use
        ' text alone, so with duplicate names the first in tree order wins.
        If SelectedDriverData IsNot Nothing AndAlso
            treeDrivers.Nodes IsNot Nothing AndAlso
            treeDrivers.Nodes.Count > 0 Then

            ' treeDrivers.Nodes holds only the root, so the VENDOR level can match only the
            ' "Drivers" node.
            For Each fVendorTN As TreeNode In treeDrivers.Nodes
                If SelectedDriverData.DriverLevel = DriverLevels.VENDOR Then
                    If fVendorTN.Text = SelectedDriverData.Name Then
                        treeDrivers.SelectedNode = fVendorTN
                        UpdateSelectedDriver()
                        Exit Sub
                    End If
                Else
                    'check if child node exists. not first driver
                    If fVendorTN.Nodes IsNot Nothing AndAlso
                        fVendorTN.Nodes.Count > 0 Then

                        'loop through childs
                        For Each fDeviceTN As TreeNode In fVendorTN.Nodes

                            If SelectedDriverData.DriverLevel = DriverLevels.DEVICE Then
                                If fDeviceTN.Text = SelectedDriverData.Name Then
                                    treeDrivers.SelectedNode = fDeviceTN
                                    UpdateSelectedDriver()
                                    Exit Sub
                                End If
                            Else
                                'check if child node exists. not first driver
                                If fDeviceTN.Nodes IsNot Nothing AndAlso
                                    fDeviceTN.Nodes.Count > 0 Then

                                    'loop through childs
                                    For Each fRevisionTN As TreeNode In fDeviceTN.Nodes

                                        If SelectedDriverData.DriverLevel = DriverLevels.REVISION Then
                                            If fRevisionTN.Text = SelectedDriverData.Name AndAlso
                                                SelectedDriverData.Parent IsNot Nothing AndAlso
                                                fDeviceTN.Text = SelectedDriverData.Parent.Name Then

                                                treeDrivers.SelectedNode = fRevisionTN
                                                UpdateSelectedDriver()
                                                Exit Sub
                                            End If
                                        Else
                                            'check if child node exists. not first driver
                                            If fRevisionTN.Nodes IsNot Nothing AndAlso
                                                fRevisionTN.Nodes.Count > 0 Then

                                                'loop through childs
                                                For Each fCommandTN As TreeNode In fRevisionTN.Nodes
                                                    If SelectedDriverData.DriverLevel = DriverLevels.COMMAND Then
                                                        If fCommandTN.Text = SelectedDriverData.Name AndAlso
                                                            SelectedDriverData.Parent IsNot Nothing AndAlso
                                                            fRevisionTN.Text = SelectedDriverData.Parent.Name AndAlso
                                                            SelectedDriverData.Parent.Parent IsNot Nothing AndAlso
                                                            fDeviceTN.Text = SelectedDriverData.Parent.Parent.Name Then

                                                            treeDrivers.SelectedNode = fCommandTN
                                                            UpdateSelectedDriver()
                                                            Exit Sub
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
                End If
            Next
        End If
    End Sub

#End Region

#Region " Private "

    ''' <summary>
    ''' Refreshes the drivers tree.
    ''' </summary>
    ''' <param name="withRetrace">if set to <c>true</c> [with retrace].</param>
    ''' <param name="filterVendorOrType">The filter vendor or type.</param>
    ''' <param name="filterDriver">The filter driver.</param>
    Private Sub RefreshDriversTree(ByVal currentTreeView As TreeView,
                                   Optional ByVal withRetrace As Boolean = True,
                                   Optional ByVal filterVendorOrType As String = Nothing,
                                   Optional ByVal filterDriver As String = Nothing)

        ' Cleared first so SetTreeView treats any rebuild made elsewhere as a settings change and
        ' rebuilds its own view next time.
        _treeViewOptionsKey = Nothing
        ' Build errors are swallowed; DriverDataList is still regenerated afterwards, even from a
        ' partly built view.
        Try
            If _sortDriversByType Then
                SortTreeByType(currentTreeView, withRetrace, filterVendorOrType, filterDriver)
            Else
                SortTreeByVendor(currentTreeView, withRetrace, filterVendorOrType, filterDriver)
            End If
        Catch ex As Exception
        End Try

        ' Always mirrors treeDrivers, even when currentTreeView is another view.
        PopulateDriverDataList()
    End Sub

    ''' <summary>
    ''' Sorts the tree by vendor.
    ''' </summary>
    ''' <param name="currentTreeView">The current tree view.</param>
    ''' <param name="withRetrace">if set to <c>true</c> [with retrace].</param>
    ''' <param name="filterVendor">The filter vendor.</param>
    ''' <param name="filterDriver">The filter driver.</param>
    Private Sub SortTreeByVendor(ByVal currentTreeView As TreeView,
                                 ByVal withRetrace As Boolean,
                                 ByVal filterVendor As String, ByVal filterDriver As String)
        ' Captured before the nodes are cleared, for the retrace at the end.
        Dim selectedDriver = _selectedDriver

        currentTreeView.Nodes.Clear()

        ' Sort drivers by root level,sub level and item name
        Dim vendorItemModels = New List(Of TreeNode)() ' list of root level drivers
        ' These lists are reused and cleared for each parent. Children are copied out with ToArray
        ' before each Clear, so nodes built earlier keep their children.
        Dim deviceItemModels = New List(Of TreeNode)() ' list of sub level drivers
        Dim revisionItemModels = New List(Of TreeNode)()
        Dim commandItemModels = New List(Of TreeNode)()
        For Each vendor In Drivers.GetInstance().GetSortedVendors()

            ' A non-blank vendor filter keeps only vendors whose name contains it, ignoring case
            ' and surrounding spaces; a vendor without a name is dropped. Example: the filter " ac
            ' " keeps "Acme".
            If Not String.IsNullOrWhiteSpace(filterVendor) AndAlso
                (vendor.GetName() Is Nothing OrElse
                vendor.GetName().ToString() Is Nothing OrElse
                Not vendor.GetName().ToString().ToLower().Contains(filterVendor.Trim.ToLower())) Then
                'filter does not contain vendor name
            Else
                ' Unfiltered branch: every device is listed, whatever kind of commands it has.
                If _showAllNodes Then
                    deviceItemModels.Clear()

                    For Each device In vendor.GetDevices()

                        Try

                            ' The same contains test is applied to device names. A device that
                            ' throws while being built is skipped by the per-device catch instead
                            ' of stopping the vendor.
                            If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso
                                (device.GetName() Is Nothing OrElse
                                device.GetName().ToString() Is Nothing OrElse
                                Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim.ToLower())) Then
                                'filter does not contain device name
                            Else
                                revisionItemModels.Clear()

                                Dim fRevisionList As List(Of Revision)
                                ' With latest revisions only, GetLatestRevision supplies the
                                ' single revision; otherwise all of the device's revisions are
                                ' listed.
                                If IsLatestRevisions = False Then
                                    fRevisionList = device.GetRevisions()
                                Else
                                    fRevisionList = New List(Of Revision)
                                    fRevisionList.Add(device.GetLatestRevision())
                                End If

                                For Each revisionDriver In fRevisionList
                                    commandItemModels.Clear()

                                    If _doShowCommands Then
                                        For Each commandDriver In revisionDriver.GetCommands()
                                            ' Node keys are the upper-cased names, which
                                            ' FocusOnDriver's Find looks up, while the visible
                                            ' text keeps the original case.
                                            commandItemModels.Add(New TreeNode(commandDriver.GetName()) With {.Name = commandDriver.GetName().ToUpper(), .Tag = commandDriver})
                                        Next
                                    End If

                                    ' In latest mode no revision node is made; the commands
                                    ' collected for the single revision become the device's
                                    ' children directly.
                                    If IsLatestRevisions = False Then
                                        revisionItemModels.Add(New TreeNode(revisionDriver.GetName(), commandItemModels.ToArray()) With {.Name = revisionDriver.GetName().ToString().ToUpper(), .Tag = revisionDriver})
                                    End If
                                Next

                                ' Picks the device's children. Example: a device with two
                                ' revisions of three commands each gets two revision children in
                                ' full mode, and three command children in latest mode.
                                Dim fCommandItemModels As TreeNode() = If(IsLatestRevisions, commandItemModels.ToArray(), revisionItemModels.ToArray())

                                deviceItemModels.Add(New TreeNode(device.GetName(), fCommandItemModels) With {.Name = device.GetName().ToString().ToUpper(), .Tag = device})
                            End If

                        Catch ex As Exception
                        End Try

                    Next
                    ' The vendor is added even when every device was filtered out, in both
                    ' branches, so a device filter can leave empty vendor nodes in this layout.
                    vendorItemModels.Add(New TreeNode(vendor.GetName(), deviceItemModels.ToArray()) With {.Name = vendor.GetName().ToString().ToUpper(), .Tag = vendor})

                ElseIf vendor.HasCommandsOfType(_showIRNodes, _showSerialNodes) Then
                    deviceItemModels.Clear()

                    For Each device In vendor.GetDevices()

                        Try

                            If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso
                                (device.GetName() Is Nothing OrElse
                                device.GetName().ToString() Is Nothing OrElse
                                Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim.ToLower())) Then
                                'filter does not contain driver

                            ElseIf Not device.HasCommandsOfType(_showIRNodes, _showSerialNodes) Then

                            Else
                                revisionItemModels.Clear()

                                Dim fRevisionList As List(Of Revision)
                                If IsLatestRevisions = False Then
                                    fRevisionList = device.GetRevisions()
                                Else
                                    fRevisionList = New List(Of Revision)
                                    ' Here the last entry of the revision list is taken instead of
                                    ' GetLatestRevision; an empty list throws, and the catch skips
                                    ' the device.
                                    fRevisionList.Add(device.GetRevisions()(device.GetRevisions().Count - 1))
                                End If

                                For Each revisionDriver In fRevisionList
                                    If revisionDriver.HasCommandsOfType(_showIRNodes, _showSerialNodes) Then
                                        commandItemModels.Clear()

                                        If _doShowCommands Then
                                            For Each commandDriver In revisionDriver.GetCommands()
                                                ' Keeps a command when IR display is on and the
                                                ' command is IR, or when serial display is on and it
                                                ' is not IR; with both flags off, no command passes.
                                                If (_showIRNodes And commandDriver.GetIR() Or _showSerialNodes And Not commandDriver.GetIR()) Then
                                                    commandItemModels.Add(New TreeNode(commandDriver.GetName()) With {.Name = commandDriver.GetName().ToUpper(), .Tag = commandDriver})
                                                End If
                                            Next
                                        End If

                                        If IsLatestRevisions = False Then
                                            revisionItemModels.Add(New TreeNode(revisionDriver.GetName(), commandItemModels.ToArray()) With {.Name = revisionDriver.GetName().ToString().ToUpper(), .Tag = revisionDriver})
                                        End If
                                    End If
                                Next

                                Dim fCommandItemModels As TreeNode() = If(IsLatestRevisions, commandItemModels.ToArray(), revisionItemModels.ToArray())

                                deviceItemModels.Add(New TreeNode(device.GetName(), fCommandItemModels) With {.Name = device.GetName().ToString().ToUpper(), .Tag = device})
                            End If

                        Catch ex As Exception
                        End Try

                    Next

                    vendorItemModels.Add(New TreeNode(vendor.GetName(), deviceItemModels.ToArray()) With {.Name = vendor.GetName().ToString().ToUpper(), .Tag = vendor})
                End If

            End If
        Next

        ' The single root "Drivers" holds the vendor nodes sorted by display text; with none, an
        ' empty array gives an empty root. The root has no Name key, so lookups start from
        ' Nodes(0).
        currentTreeView.Nodes.Add(New TreeNode("Drivers", CType(If(vendorItemModels.Count > 0, vendorItemModels.OrderBy(Function(x) x.Text).ToArray(), New TreeNode(-1) {}), TreeNode())) With {.Tag = "Drivers"})

        ' FilterByDriver turns this off and chooses its own selection.
        If withRetrace Then FocusOnDriver(currentTreeView, selectedDriver)
    End Sub

    ''' <summary>
    ''' Sorts the tree by type.
    ''' </summary>
    ''' <param name="currentTreeView">The current tree view.</param>
    ''' <param name="withRetrace">if set to <c>true</c> [with retrace].</param>
    ''' <param name="filterType">The filter type.</param>
    ''' <param name="filterDriver">The filter driver.</param>
    Private Sub SortTreeByType(ByVal currentTreeView As TreeView,
                               ByVal withRetrace As Boolean,
                               ByVal filterType As String, ByVal filterDriver As String)
        ' Same capture as in SortTreeByVendor; here vendors only supply devices, and the top level
        ' is built from device types.
        Dim selectedDriver = _selectedDriver

        currentTreeView.Nodes.Clear()

        ' Sort drivers by root level (type of vendor), sub level (vendor name) and item name(driver name)
        Dim vendorItemModels = New List(Of TreeNode)() ' list of root level drivers
        Dim deviceItemModels = New List(Of TreeNode)() ' list of sub rootLevel drivers
        Dim revisionItemModels = New List(Of TreeNode)() ' list of items
        ' filterType is matched against each device's type; vendor names are not filtered in this
        ' layout.
        For Each vendor In Drivers.GetInstance().GetSortedVendors()
            If _showAllNodes Then
                For Each device In vendor.GetDevices()

                    Try

                        If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso
                            (device.GetName() Is Nothing OrElse
                            device.GetName().ToString() Is Nothing OrElse
                            Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim.ToLower())) Then
                            'filter does not contain device name
                        Else

                            Dim deviceType As String

                            deviceItemModels.Clear()

                            Dim fRevisionList As List(Of Revision)
                            If IsLatestRevisions = False Then
                                fRevisionList = device.GetRevisions()
                            Else
                                fRevisionList = New List(Of Revision)
                                fRevisionList.Add(device.GetLatestRevision())
                            End If

                            deviceType = Nothing

                            For Each revisionDriver In fRevisionList

                                revisionItemModels.Clear()

                                If _doShowCommands Then
                                    For Each commandDriver In revisionDriver.GetCommands()
                                        revisionItemModels.Add(New TreeNode(commandDriver.GetName()) With {.Name = commandDriver.GetName().ToUpper(), .Tag = commandDriver})
                                    Next
                                End If

                                If IsLatestRevisions = False Then
                                    deviceItemModels.Add(New TreeNode(revisionDriver.GetName(), revisionItemModels.ToArray()) With {.Name = revisionDriver.GetName().ToString().ToUpper(), .Tag = revisionDriver})
                                End If

                                ' The device is filed under the first non-blank DeviceType among
                                ' the listed revisions, the same rule FocusOnDriver uses to find
                                ' it.
                                If String.IsNullOrWhiteSpace(deviceType) Then
                                    deviceType = revisionDriver.DeviceType
                                End If
                            Next

                            ' Devices with no type at all are left out of this layout.
                            If Not String.IsNullOrWhiteSpace(deviceType) Then

                                ' The type filter is a case-insensitive contains test on the
                                ' trimmed filter text.
                                If String.IsNullOrWhiteSpace(filterType) OrElse
                                    deviceType.ToString().ToLower().Contains(filterType.Trim().ToLower()) Then

                                    ' revisionItemModels holds the commands of the last revision
                                    ' processed; in latest mode that is the single revision.
                                    Dim fCommandItemModels As TreeNode() = If(IsLatestRevisions, revisionItemModels.ToArray(), deviceItemModels.ToArray())

                                    Dim fNode As TreeNode
                                    ' Type nodes are created on first use and reused by later
                                    ' devices of the same type from any vendor. Example: two
                                    ' vendors each with a Projector-type device end up under one
                                    ' Projector node. Matching compares display text exactly.
                                    If vendorItemModels.Any(Function(x) x.Text = deviceType) Then
                                        fNode = vendorItemModels.FirstOrDefault(Function(x) x.Text = deviceType)

                                    Else
                                        fNode = New TreeNode(deviceType) With {.Name = deviceType, .Tag = deviceType}
                                        vendorItemModels.Add(fNode)
                                    End If

                                    ' The Tag holds the Device, which the selection helpers use to
                                    ' recover the vendor, since the path in this layout does not
                                    ' contain it.
                                    fNode.Nodes.Add(New TreeNode(device.GetName(), fCommandItemModels) With {.Name = device.GetName().ToString().ToUpper(), .Tag = device})

                                End If
                            End If
                        End If

                    Catch ex As Exception
                    End Try

                Next
            ElseIf vendor.HasCommandsOfType(_showIRNodes, _showSerialNodes) Then
                For Each device In vendor.GetDevices()

                    Try

                        If Not String.IsNullOrWhiteSpace(filterDriver) AndAlso
                            (device.GetName() Is Nothing OrElse
                            device.GetName().ToString() Is Nothing OrElse
                            Not device.GetName().ToString().ToLower().Contains(filterDriver.Trim.ToLower())) Then
                            'filter does not contain driver

                        ElseIf Not device.HasCommandsOfType(_showIRNodes, _showSerialNodes) Then

                        Else
                            deviceItemModels.Clear()

                            Dim fRevisionList As List(Of Revision)
                            If IsLatestRevisions = False Then
                                fRevisionList = device.GetRevisions()
                            Else
                                fRevisionList = New List(Of Revision)
                                ' As in the vendor layout, the last listed revision is taken here;
                                ' an empty list throws and the device is skipped.
                                fRevisionList.Add(device.GetRevisions()(device.GetRevisions().Count - 1))
                            End If

                            Dim deviceType As String = Nothing

                            For Each revisionDriver In fRevisionList
                                ' Revisions without an enabled command kind contribute neither
                                ' nodes nor a type.
                                If revisionDriver.HasCommandsOfType(_showIRNodes, _showSerialNodes) Then

                                    revisionItemModels.Clear()

                                    If _doShowCommands Then
                                        For Each commandDriver In revisionDriver.GetCommands()
                                            If (_showIRNodes And commandDriver.GetIR() Or _showSerialNodes And Not commandDriver.GetIR()) Then
                                                revisionItemModels.Add(New TreeNode(commandDriver.GetName()) With {.Name = commandDriver.GetName().ToUpper(), .Tag = commandDriver})
                                            End If
                                        Next
                                    End If

                                    If IsLatestRevisions = False Then
                                        deviceItemModels.Add(New TreeNode(revisionDriver.GetName(), revisionItemModels.ToArray()) With {.Name = revisionDriver.GetName().ToString().ToUpper(), .Tag = revisionDriver})
                                    End If

                                    If String.IsNullOrWhiteSpace(deviceType) Then
                                        deviceType = revisionDriver.DeviceType
                                    End If
                                End If
                            Next

                            If Not String.IsNullOrWhiteSpace(deviceType) Then

                                If String.IsNullOrWhiteSpace(filterType) OrElse
                                    deviceType.ToString().ToLower().Contains(filterType.Trim().ToLower()) Then

                                    Dim fCommandItemModels As TreeNode() = If(IsLatestRevisions, revisionItemModels.ToArray(), deviceItemModels.ToArray())

                                    Dim fNode As TreeNode
                                    If vendorItemModels.Any(Function(x) x.Text = deviceType) Then
                                        fNode = vendorItemModels.FirstOrDefault(Function(x) x.Text = deviceType)

                                    Else
                                        fNode = New TreeNode(deviceType) With {.Name = deviceType, .Tag = deviceType}
                                        vendorItemModels.Add(fNode)
                                    End If

                                    fNode.Nodes.Add(New TreeNode(device.GetName(), fCommandItemModels) With {.Name = device.GetName().ToString().ToUpper(), .Tag = device})

                                End If
                            End If
                        End If

                    Catch ex As Exception
                    End Try

                Next
            End If
        Next

        ' Type nodes are sorted by text under the root; their devices stay in the order they were
        ' met.
        currentTreeView.Nodes.Add(New TreeNode("Drivers", CType(If(vendorItemModels.Count > 0, vendorItemModels.OrderBy(Function(x) x.Text).ToArray(), New TreeNode(-1) {}), TreeNode())) With {.Tag = "Drivers"})

        If withRetrace Then FocusOnDriver(currentTreeView, selectedDriver)

    End Sub

    ''' <summary>
    ''' Gets the driver tree node by full path.
    ''' </summary>
    ''' <param name="selectedNode">The selected node.</param>
    ''' <param name="fullPath">The full path.</param>
    ''' <returns>
    ''' Driver tree node.
    ''' </returns>
    Private Function GetDriverTreeNodeByFullPath(ByVal selectedNode As TreeNode,
                                                 ByVal fullPath As String) As DriverTreeNode
        ' Drops everything up to and including the first backslash, which is the root segment.
        ' Example: "Drivers\Acme\TV" becomes "Acme\TV". A path with no backslash is kept whole,
        ' because IndexOf returns -1.
        Dim fDriver As DriverTreeNode

        ' A non-empty fullPath takes precedence over the node's own path.
        If String.IsNullOrEmpty(fullPath) Then
            'get path from the selected node
            fDriver = New DriverTreeNode(selectedNode.FullPath.Substring(selectedNode.FullPath.IndexOf("\") + 1))
        Else
            'get path from the function arguments (fullpath)
            fDriver = New DriverTreeNode(fullPath.Substring(fullPath.IndexOf("\") + 1))
        End If

        Return fDriver
    End Function

    ''' <summary>
    ''' Runs with the root selected. It prompts for a name and rejects empty input, backslashes and
    ''' names that duplicate an existing one ignoring case, each with a message; a Nothing answer
    ''' ends silently. On success the vendor is registered, the tree rebuilt and the new vendor
    ''' focused.
    ''' </summary>
    Private Sub AddVendor()
        Try
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim fVendorName As String = DriversGlobals.ShowInputBoxDialog("Add Vendor", String.Empty, AVOID_SYMBOLS)

                If fVendorName IsNot Nothing Then

                    If String.IsNullOrEmpty(fVendorName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Illegal Vendor name.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    ' A backslash would become an extra path segment when node paths are split at
                    ' the separator.
                    If fVendorName.Contains("\") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Vendor name cannot contain backslash.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    For Each fVendor In Drivers.GetInstance().GetSortedVendors()
                        ' Blank-named vendors are skipped before comparing; "acme" clashes with an
                        ' existing "Acme".
                        If Not String.IsNullOrWhiteSpace(fVendor.GetName()) AndAlso
                            fVendor.GetName().ToUpper().Equals(fVendorName.ToUpper()) Then

                            If DriversGlobals.ShowMessage IsNot Nothing Then
                                DriversGlobals.ShowMessage.Invoke("Vendor already exists!", String.Empty)
                            End If
                            Exit Sub
                        End If
                    Next

                    Dim fDriverFile As New DriverFile()
                    fDriverFile.Vendor = fVendorName

                    ' No DriverUtl write follows here, unlike AddDevice and AddRevision.
                    Drivers.GetInstance().AddVendor(fDriverFile)

                    RefreshDriversTree(treeDrivers)
                    ' In the vendor layout, the empty device and revision parts leave the focus on
                    ' the new vendor node.
                    FocusOnDriver(treeDrivers, New DriverTreeNode(fVendorName, "", ""))

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs with a vendor node selected. The new device gets type Generic and an initial revision A
    ''' dated today, so it has a type and a revision to show in either layout; the whole vendor is
    ''' then written to the driver directory.
    ''' </summary>
    Private Sub AddDevice()
        Try
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim fDeviceName As String = DriversGlobals.ShowInputBoxDialog("Add Device", String.Empty, AVOID_SYMBOLS)

                If fDeviceName IsNot Nothing Then

                    If String.IsNullOrEmpty(fDeviceName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Illegal Device name.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    If fDeviceName.Contains("\") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Device name cannot contain backslash.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    Dim fSelectedTreeNode = treeDrivers.SelectedNode
                    ' The triple is parsed from the selected node's path, so its vendor part is
                    ' the text of the selected node.
                    _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

                    For Each fDevice In _selectedDriver.GetVendor().GetDevices()
                        ' Device names are compared ignoring case, as vendor names are in AddVendor.
                        If fDevice.GetName().ToUpper().Equals(fDeviceName.ToUpper()) Then
                            If DriversGlobals.ShowMessage IsNot Nothing Then
                                DriversGlobals.ShowMessage.Invoke("Device already exists!", String.Empty)
                            End If
                            Exit Sub
                        End If
                    Next

                    Dim fDriverFile As New DriverFile()
                    fDriverFile.Device = fDeviceName
                    fDriverFile.DeviceType = "Generic"
                    _selectedDriver.GetVendor().AddDevice(fDriverFile)

                    ' From here the triple names the new device, and GetDevice below is called on
                    ' that updated triple.
                    _selectedDriver.strDevice = fDeviceName

                    fDriverFile = New DriverFile()

                    fDriverFile.DeviceType = "Generic"
                    fDriverFile.Revision = "A"
                    fDriverFile.RevisionDate = Today()
                    _selectedDriver.GetDevice().AddRevision(fDriverFile)

                    ' Persists the whole vendor after both the device and its first revision have
                    ' been added.
                    DriverUtl.WriteVendorInDriverDir(_selectedDriver.GetVendor(), DriverUtl.GetConfigDriversDrvDir())

                    RefreshDriversTree(treeDrivers)
                    FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, fDeviceName, ""))

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs with a device node selected. Revision names get no symbol set from the prompt, only the
    ''' empty and backslash checks, and clashes are found ignoring case.
    ''' </summary>
    Private Sub AddRevision()
        Try
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim fRevisionName As String = DriversGlobals.ShowInputBoxDialog("Add Revision", String.Empty, String.Empty)

                If fRevisionName IsNot Nothing Then

                    If String.IsNullOrEmpty(fRevisionName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Illegal Revision name.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    If fRevisionName.Contains("\") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Revision name cannot contain backslash.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    Dim fSelectedTreeNode = treeDrivers.SelectedNode
                    _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

                    For Each fRevision In _selectedDriver.GetDevice().GetRevisions()
                        ' Revision names are compared ignoring case, as AddRevision matches them.
                        If fRevision.GetName().ToUpper().Equals(fRevisionName.ToUpper()) Then
                            If DriversGlobals.ShowMessage IsNot Nothing Then
                                DriversGlobals.ShowMessage.Invoke("Revision already exists!", String.Empty)
                            End If
                            Exit Sub
                        End If
                    Next

                    Dim fDriverFile As New DriverFile()
                    fDriverFile.Revision = fRevisionName
                    fDriverFile.RevisionDate = Today()
                    ' A new revision keeps the type of the device's latest revision.
                    fDriverFile.DeviceType = _selectedDriver.GetDevice().GetLatestRevision()?.DeviceType
                    _selectedDriver.GetDevice().AddRevision(fDriverFile)

                    DriverUtl.WriteVendorInDriverDir(_selectedDriver.GetVendor(), DriverUtl.GetConfigDriversDrvDir())

                    RefreshDriversTree(treeDrivers)
                    ' Focus reaches the new revision node only when all revisions are shown;
                    ' otherwise it stops at the device.
                    FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, _selectedDriver.strDevice, fRevisionName))

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs with a vendor node selected. A negative answer leaves everything unchanged. On
    ''' confirmation the vendor is removed from the sorted vendor list and from the driver
    ''' directory; the removal is not added to the rename records.
    ''' </summary>
    Private Sub DeleteVendor()
        Try
            Dim fSelectedTreeNode = treeDrivers.SelectedNode
            _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

            If DriversGlobals.ShowMessageDialog("You are about to delete the following vendor: " & _selectedDriver.strVendor & vbCrLf &
                              "All the related devices will be deleted as well." & vbCrLf &
                              "Are you sure?") Then

                Dim fVendor = _selectedDriver.GetVendor()
                If fVendor IsNot Nothing Then

                    Drivers.GetInstance().GetSortedVendors().Remove(fVendor)
                    DriverUtl.DeleteVendorFromDriverDir(fVendor, DriverUtl.GetConfigDriversDrvDir())

                    ' No focus call follows, so the selection comes from the retrace of the
                    ' deleted vendor; in the vendor layout no vendor node matches and the root
                    ' stays selected.
                    RefreshDriversTree(treeDrivers)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs with a device node selected; after the rebuild, focus returns to the owning vendor.
    ''' </summary>
    Private Sub DeleteDevice()
        Try
            Dim fSelectedTreeNode = treeDrivers.SelectedNode
            _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

            If DriversGlobals.ShowMessageDialog("You are about to delete the following device: " & _selectedDriver.strDevice & vbCrLf &
                              "All the related revisions will be deleted as well." & vbCrLf &
                              "Are you sure?") Then

                Dim fDevice = _selectedDriver.GetDevice()
                If fDevice IsNot Nothing Then

                    _selectedDriver.GetVendor().GetDevices().Remove(fDevice)
                    DriverUtl.DeleteDeviceFromDriverDir(_selectedDriver.GetVendor(), fDevice, DriverUtl.GetConfigDriversDrvDir())

                    RefreshDriversTree(treeDrivers)

                    If _selectedDriver IsNot Nothing Then
                        FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, String.Empty, String.Empty))
                    End If

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs at the COMMAND level, which in the full layout is a revision node. The revision is
    ''' removed from its device's list and from the driver directory, and focus returns to the
    ''' device.
    ''' </summary>
    Private Sub DeleteRevision()
        Try
            Dim fSelectedTreeNode = treeDrivers.SelectedNode
            _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

            If DriversGlobals.ShowMessageDialog("You are about to delete the following revision: " & _selectedDriver.strRevision & vbCrLf &
                              "Are you sure?") Then

                Dim fRevision = _selectedDriver.GetRevision()
                If fRevision IsNot Nothing Then

                    _selectedDriver.GetDevice().GetRevisions().Remove(fRevision)
                    DriverUtl.DeleteRevisionFromDriverDir(_selectedDriver.GetVendor(), _selectedDriver.GetDevice(), fRevision, DriverUtl.GetConfigDriversDrvDir())

                    RefreshDriversTree(treeDrivers)
                    FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor,
                                             _selectedDriver.strDevice,
                                             String.Empty))

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renames the selected vendor. It validates like AddVendor, checks for a clash only when the
    ''' name changes beyond letter case, then renames the vendor in memory and in every revision,
    ''' lets DriverUtl rename the files, and archives the returned change records for Cancel.
    ''' </summary>
    Private Sub EditVendor()
        Try
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim fSelectedTreeNode = treeDrivers.SelectedNode
                _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

                Dim fVendorName As String = DriversGlobals.ShowInputBoxDialog("Rename Vendor", _selectedDriver.strVendor, AVOID_SYMBOLS)

                If fVendorName IsNot Nothing Then
                    If String.IsNullOrEmpty(fVendorName) Then

                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Illegal Vendor name.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    If fVendorName.Contains("\") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Vendor name cannot contain backslash.", String.Empty)
                        End If

                        Exit Sub
                    End If

                    ' Example: Acme to ACME skips the clash check, while Acme to Sony checks every
                    ' vendor for an exact "Sony".
                    If Not _selectedDriver.strVendor.ToString().ToUpper().Equals(fVendorName.ToUpper()) Then
                        For Each vendor In Drivers.GetInstance().GetSortedVendors()
                            If vendor.GetName().Equals(fVendorName) Then

                                If DriversGlobals.ShowMessage IsNot Nothing Then
                                    DriversGlobals.ShowMessage.Invoke("Vendor name already exists!", String.Empty)
                                End If

                                Exit Sub
                            End If
                        Next
                    End If

                    Dim fVendor = _selectedDriver.GetVendor()
                    If fVendor IsNot Nothing AndAlso
                        fVendor.Name <> fVendorName Then

                        ' The clone keeps the old names, so the directory rename has both the
                        ' source and the target.
                        Dim fVendorOld = fVendor.Clone()

                        fVendor.SetName(fVendorName)
                        ' Each revision stores its vendor and device names, so all of them are
                        ' updated to carry the new vendor name.
                        fVendor.Devices.ForEach(Sub(d) d.Revisions.ForEach(Sub(r) r.SetVendorAndDeviceName(fVendorName, d.Name)))

                        Dim fDriverFileChangeDataList = DriverUtl.RenameVendorInDriverDir(fVendorOld, fVendor, DriverUtl.GetConfigDriversDrvDir())

                        ' Moves each affected file into the archive and records it, so
                        ' SetDialogResultCancel can put it back.
                        UpdateDriverFileChangeDataList(fDriverFileChangeDataList)

                        RefreshDriversTree(treeDrivers)
                        FocusOnDriver(treeDrivers, New DriverTreeNode(fVendorName, "", ""))

                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renames a device with the same steps as EditVendor, with the clash check limited to the
    ''' devices of the selected device's vendor.
    ''' </summary>
    Private Sub EditDevice()
        Try
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim fSelectedTreeNode = treeDrivers.SelectedNode
                _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

                Dim fDeviceName As String = DriversGlobals.ShowInputBoxDialog("Rename Device", _selectedDriver.strDevice, AVOID_SYMBOLS)

                If fDeviceName IsNot Nothing Then
                    If String.IsNullOrEmpty(fDeviceName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Illegal Device name.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    If fDeviceName.Contains("\") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Device name cannot contain backslash.", String.Empty)
                        End If
                        Exit Sub
                    End If

                    If Not _selectedDriver.strDevice.ToString().ToUpper().Equals(fDeviceName.ToUpper()) Then
                        For Each fVendorDevice In _selectedDriver.GetVendor().GetDevices()
                            ' An exact comparison, as in EditVendor.
                            If fVendorDevice.GetName().Equals(fDeviceName) Then
                                If DriversGlobals.ShowMessage IsNot Nothing Then
                                    DriversGlobals.ShowMessage.Invoke("Device name already exists!", String.Empty)
                                End If
                                Exit Sub
                            End If
                        Next
                    End If

                    Dim fDevice = _selectedDriver.GetDevice()
                    Dim fVendor = _selectedDriver.GetVendor()
                    If fVendor IsNot Nothing AndAlso
                        fDevice IsNot Nothing AndAlso
                        fDevice.Name <> fDeviceName Then

                        Dim fDeviceOld = fDevice.Clone()

                        fDevice.SetName(fDeviceName)
                        ' Only this device's revisions receive the new device name; the vendor
                        ' name passed is the current one.
                        fDevice.Revisions.ForEach(Sub(r) r.SetVendorAndDeviceName(fVendor.Name, fDeviceName))

                        Dim fDriverFileChangeDataList = DriverUtl.RenameDeviceInDriverDir(fVendor, fDeviceOld, fDevice, DriverUtl.GetConfigDriversDrvDir())

                        UpdateDriverFileChangeDataList(fDriverFileChangeDataList)

                        RefreshDriversTree(treeDrivers)
                        FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, fDeviceName, ""))

                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renames a revision. Vendor and device names stay the same, so no revision is re-tagged, and
    ''' the single change record is wrapped in a list for archiving.
    ''' </summary>
    Private Sub EditRevision()
        Try
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim fSelectedTreeNode = treeDrivers.SelectedNode
                _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))

                Dim fRevisionName As String = DriversGlobals.ShowInputBoxDialog("Rename Revision", _selectedDriver.strRevision, String.Empty)

                If fRevisionName IsNot Nothing Then

                    If String.IsNullOrEmpty(fRevisionName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Illegal Revision name.", String.Empty)
                        End If

                        Exit Sub
                    End If

                    If fRevisionName.Contains("\") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then
                            DriversGlobals.ShowMessage.Invoke("Revision name cannot contain backslash.", String.Empty)
                        End If

                        Exit Sub
                    End If

                    If Not _selectedDriver.strRevision.ToString().ToUpper().Equals(fRevisionName.ToUpper()) Then
                        For Each fRev In _selectedDriver.GetDevice().GetRevisions()
                            ' An exact comparison, as in the other renames.
                            If fRev.GetName().Equals(fRevisionName) Then

                                If DriversGlobals.ShowMessage IsNot Nothing Then
                                    DriversGlobals.ShowMessage.Invoke("Revision name already exists!", String.Empty)
                                End If

                                Exit Sub
                            End If
                        Next
                    End If

                    Dim fVendor = _selectedDriver.GetVendor()
                    Dim fDevice = _selectedDriver.GetDevice()
                    Dim fRevision = _selectedDriver.GetRevision()
                    If fRevision IsNot Nothing AndAlso
                        fRevision.Name <> fRevisionName Then

                        Dim fRevisionOld = fRevision.Clone()

                        fRevision.SetName(fRevisionName)

                        Dim fDriverFileChangeData = DriverUtl.RenameRevisionInDriverDir(fVendor, fDevice, fRevisionOld, fRevision, DriverUtl.GetConfigDriversDrvDir())

                        UpdateDriverFileChangeDataList(New List(Of DriverFileChangeData) From {fDriverFileChangeData})

                        RefreshDriversTree(treeDrivers)
                        FocusOnDriver(treeDrivers, New DriverTreeNode(_selectedDriver.strVendor, _selectedDriver.strDevice, fRevisionName))

                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected vendor under a new name, adds the copy to the sorted vendor list, writes
    ''' it to the driver directory and focuses it.
    ''' </summary>
    Private Sub DuplicateVendor()
        Dim fSelectedTreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))
        If _selectedDriver.GetVendor() Is Nothing Then
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Only a vendor can be duplicated.", String.Empty)
            Exit Sub
        End If
        Dim fVendor = _selectedDriver.GetVendor().Clone()
        ' The name search appends "1" until no vendor has that exact name. Example: with Acme-Copy
        ' and Acme-Copy1 taken, Acme becomes Acme-Copy11.
        Dim fVendorName As String = _selectedDriver.strVendor & "-Copy"
        Dim fSignalDeviceNameAvailable As Boolean = False
        Dim fFoundSignalDevice As Boolean = False
        While Not fSignalDeviceNameAvailable
            fFoundSignalDevice = False
            For Each vendor In Drivers.GetInstance().GetSortedVendors()
                If vendor.GetName().Equals(fVendorName) Then
                    fFoundSignalDevice = True
                End If
            Next

            If fFoundSignalDevice Then
                fVendorName = fVendorName & "1"
            Else
                fSignalDeviceNameAvailable = True
            End If
        End While
        fVendor.Name = fVendorName
        ' Updating the triple lets the final focus land on the copy.
        _selectedDriver.strVendor = fVendorName
        Drivers.GetInstance().GetSortedVendors().Add(fVendor)
        DriverUtl.WriteVendorInDriverDir(fVendor, DriverUtl.GetConfigDriversDrvDir())
        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, _selectedDriver)
    End Sub

    ''' <summary>
    ''' Copies the selected device within its vendor, using the same "-Copy" name with trailing 1s,
    ''' and writes only the new device to the driver directory.
    ''' </summary>
    Private Sub DuplicateDevice()
        Dim fSelectedTreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))
        Dim fDevice = _selectedDriver.GetDevice().Clone()
        Dim fDeviceName As String = _selectedDriver.strDevice & "-Copy"
        Dim fSignalDeviceNameAvailable As Boolean = False
        Dim fFoundSignalDevice As Boolean = False
        While Not fSignalDeviceNameAvailable
            fFoundSignalDevice = False
            For Each fVendorDevice In _selectedDriver.GetVendor().GetDevices()
                ' An exact, case-sensitive comparison: TV-Copy clashes with TV-Copy but not with
                ' tv-copy.
                If fVendorDevice.GetName().Equals(fDeviceName) Then
                    fFoundSignalDevice = True
                End If
            Next

            If fFoundSignalDevice Then
                fDeviceName = fDeviceName & "1"
            Else
                fSignalDeviceNameAvailable = True
            End If
        End While
        fDevice.Name = fDeviceName
        _selectedDriver.GetVendor().GetDevices().Add(fDevice)
        _selectedDriver.strDevice = fDeviceName

        DriverUtl.WriteDeviceInDriverDir(_selectedDriver.GetVendor(), fDevice, DriverUtl.GetConfigDriversDrvDir())
        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, _selectedDriver)
    End Sub

    ''' <summary>
    ''' Runs on a revision node. It copies the revision into the same device under a "-Copy" name
    ''' and writes only that revision to the driver directory.
    ''' </summary>
    Private Sub DuplicateRevision()
        Dim fSelectedTreeNode = treeDrivers.SelectedNode
        _selectedDriver = New DriverTreeNode(fSelectedTreeNode.FullPath.Substring(fSelectedTreeNode.FullPath.IndexOf("\") + 1))
        Dim fRevision = _selectedDriver.GetRevision().Clone()
        Dim fRevisionName As String = _selectedDriver.strRevision & "-Copy"
        Dim fSignalRevisionNameAvailable As Boolean = False
        Dim fFoundSignalDevice As Boolean = False
        While Not fSignalRevisionNameAvailable
            fFoundSignalDevice = False
            For Each fDeviceRevision In _selectedDriver.GetDevice().GetRevisions()
                If fDeviceRevision.GetName().Equals(fRevisionName) Then
                    fFoundSignalDevice = True
                End If
            Next

            If fFoundSignalDevice Then
                fRevisionName = fRevisionName & "1"
            Else
                fSignalRevisionNameAvailable = True
            End If
        End While
        fRevision.Name = fRevisionName
        _selectedDriver.GetDevice().GetRevisions().Add(fRevision)
        _selectedDriver.strRevision = fRevisionName

        DriverUtl.WriteRevisionInDriverDir(_selectedDriver.GetVendor(),
                                           _selectedDriver.GetDevice(),
                                           fRevision,
                                           DriverUtl.GetConfigDriversDrvDir())

        RefreshDriversTree(treeDrivers)
        FocusOnDriver(treeDrivers, _selectedDriver)
    End Sub

    ''' <summary>
    ''' Used by manual imports and by the download notification. It marks a pending change,
    ''' rebuilds, focuses the driver that Drivers reports as its temporary one, then re-syncs
    ''' SelectedDriverData and notifies.
    ''' </summary>
    Private Sub RefreshDriverTreeAfterImportingDriver()
        _wasChanged = True

        'update drivers tree view
        RefreshDriversTree(treeDrivers)

        'select last imported driver
        Try
            ' Any failure getting or focusing that driver is swallowed, leaving the selection
            ' chosen by the retrace.
            Dim fLastDriver As DriverFile = Drivers.GetInstance().GetTmpDriver()
            FocusOnDriver(treeDrivers, New DriverTreeNode(fLastDriver.Vendor,
                                                   fLastDriver.Device,
                                                   fLastDriver.Revision))
        Catch ex As Exception
        End Try

        'update SelectedDriverData
        UpdateSelectedDriverData()

        'update selected driver data
        RaiseEvent SelectedDriverDataChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Mirrors treeDrivers into a new DriverData tree four levels deep, copying each node's text
    ''' and expanded state and linking parents, then raises DriverDataListChanged.
    ''' </summary>
    Private Sub PopulateDriverDataList()
        DriverDataList = New List(Of DriverData)

        If treeDrivers.Nodes IsNot Nothing AndAlso
        treeDrivers.Nodes.Count > 0 Then

            For Each fVendorTN As TreeNode In treeDrivers.Nodes
                ' The top level of treeDrivers is only the "Drivers" root, so VENDOR here labels
                ' the root and every real level below is labelled one step deeper.
                Dim fVendordata As New DriverData(fVendorTN.Text) With {.DriverLevel = DriverLevels.VENDOR, .IsExpanded = fVendorTN.IsExpanded}
                DriverDataList.Add(fVendordata)

                'check if child nodes exists
                If fVendorTN.Nodes IsNot Nothing AndAlso
                fVendorTN.Nodes.Count > 0 Then

                    For Each fDeviceTN As TreeNode In fVendorTN.Nodes
                        Dim deviceData As New DriverData(fDeviceTN.Text) With {.DriverLevel = DriverLevels.DEVICE, .Parent = fVendordata, .IsExpanded = fDeviceTN.IsExpanded}
                        fVendordata.Children.Add(deviceData)

                        'check if child nodes exists
                        If fDeviceTN.Nodes IsNot Nothing AndAlso
                            fDeviceTN.Nodes.Count > 0 Then

                            For Each fRevisionTN As TreeNode In fDeviceTN.Nodes
                                Dim fRevisionData As New DriverData(fRevisionTN.Text) With {.DriverLevel = DriverLevels.REVISION, .Parent = deviceData, .IsExpanded = fRevisionTN.IsExpanded}
                                deviceData.Children.Add(fRevisionData)

                                'check if child nodes exists
                                If fRevisionTN.Nodes IsNot Nothing AndAlso
                                    fRevisionTN.Nodes.Count > 0 Then

                                    For Each fCommandTN As TreeNode In fRevisionTN.Nodes
                                        Dim fCommandData As New DriverData(fCommandTN.Text) With {.DriverLevel = DriverLevels.COMMAND, .Parent = fRevisionData, .IsExpanded = fCommandTN.IsExpanded}
                                        fRevisionData.Children.Add(fCommandData)

                                    Next

                                End If

                            Next

                        End If

                    Next

                End If

            Next

        End If

        If DriverDataList IsNot Nothing AndAlso
            DriverDataList.Count > 0 Then

            ' Forces the root entry to expanded, whatever the state of the view.
            DriverDataList.FirstOrDefault().IsExpanded = True
        End If

        RaiseEvent DriverDataListChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds with the text as a device filter and no retrace, then selects the first node two
    ''' levels below the root (a device in either layout) whose text fits. With no fit, this method
    ''' selects nothing.
    ''' </summary>
    Private Sub FilterByDriver(ByVal filterDriver As String)
        RefreshDriversTree(treeDrivers, False, Nothing, filterDriver)

        Dim fDeviceItems As TreeNodeCollection
        If treeDrivers.Nodes IsNot Nothing AndAlso
            treeDrivers.Nodes.Count > 0 Then

            fDeviceItems = treeDrivers.Nodes(0).Nodes

            If fDeviceItems IsNot Nothing AndAlso
                fDeviceItems.Count > 0 Then

                'set default selected driver
                If Not String.IsNullOrWhiteSpace(filterDriver) Then

                    For Each fTNode As TreeNode In fDeviceItems

                        If fTNode.Nodes IsNot Nothing AndAlso
                            fTNode.Nodes.Count > 0 Then

                            For Each fRevision As TreeNode In fTNode.Nodes

                                If Not String.IsNullOrWhiteSpace(fRevision.Text) Then
                                    Dim fFilterOK = True

                                    ' Leading and trailing spaces act as anchors: " tv" requires
                                    ' text starting with tv, "tv " text ending with tv, and " tv "
                                    ' both; plain text only needs to contain it.
                                    If filterDriver.StartsWith(" ") Then
                                        fFilterOK = fRevision.Text.ToLower().StartsWith(filterDriver.Trim().ToLower())
                                    End If

                                    If fFilterOK AndAlso
                                       filterDriver.EndsWith(" ") Then
                                        fFilterOK = fRevision.Text.ToLower().EndsWith(filterDriver.Trim().ToLower())
                                    End If

                                    ' The final test still requires the trimmed text inside the
                                    ' node text, so the anchor checks alone never select a node.
                                    If fFilterOK AndAlso
                                       fRevision.Text.ToLower().Contains(filterDriver.Trim().ToLower()) Then

                                        ' The first fit in tree order wins and ends the search.
                                        treeDrivers.SelectedNode = fRevision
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
    ''' Rebuilds _selectedDriver from the current selection of treeDrivers with the same level rules
    ''' as GetSelectedDriverTreeNode. At level 3 the type layout also takes the vendor from the
    ''' Device in the parent node's Tag, since the parent of a revision or command node is a device
    ''' node.
    ''' </summary>
    Private Sub UpdateSelectedDriver()

        Dim fSelectedNode = treeDrivers.SelectedNode
        Dim ValidDriver As Boolean = False
        If fSelectedNode IsNot Nothing Then
            If fSelectedNode.Level = 1 Then
                'selected node is device
                _selectedDriver = New DriverTreeNode(fSelectedNode.FullPath.Substring(fSelectedNode.FullPath.IndexOf("\") + 1))
            ElseIf fSelectedNode.Level = 2 Then
                'selected node is revision
                _selectedDriver = New DriverTreeNode(fSelectedNode.FullPath.Substring(fSelectedNode.FullPath.IndexOf("\") + 1))

                If _sortDriversByType Then
                    'selected node+ Vendors list
                    If fSelectedNode.Tag IsNot Nothing AndAlso
                        TypeOf fSelectedNode.Tag Is Device Then
                        Dim fVendor As Vendor = (From x In Drivers.GetInstance().GetSortedVendors() Where x.HasDevice(TryCast(fSelectedNode.Tag, Device))).FirstOrDefault()
                        If fVendor IsNot Nothing Then
                            _selectedDriver.strVendor = fVendor.ToString()
                        End If
                    End If
                End If

                ' A device path has no revision, so the name of the latest revision is filled in.
                Dim fLatestRevision As Revision = _selectedDriver.GetLatestRevision()
                If fLatestRevision IsNot Nothing Then
                    _selectedDriver.strRevision = fLatestRevision.GetName()
                End If
            ElseIf fSelectedNode.Level = 3 Then
                'selected node is command
                _selectedDriver = New DriverTreeNode(fSelectedNode.FullPath.Substring(fSelectedNode.FullPath.IndexOf("\") + 1))
                If _sortDriversByType Then
                    'selected node+ Vendors list
                    If fSelectedNode.Parent IsNot Nothing AndAlso
                        fSelectedNode.Parent.Tag IsNot Nothing AndAlso
                        TypeOf fSelectedNode.Parent.Tag Is Device Then
                        Dim fVendor As Vendor = (From x In Drivers.GetInstance().GetSortedVendors() Where x.HasDevice(TryCast(fSelectedNode.Parent.Tag, Device))).FirstOrDefault()
                        If fVendor IsNot Nothing Then
                            _selectedDriver.strVendor = fVendor.ToString()
                        End If
                    End If
                End If
            Else
                ' The root (level 0) and the command nodes of the full layout (level 4) clear the
                ' cached triple.
                _selectedDriver = Nothing
            End If

            If fSelectedNode.Level >= _minSelectableLevel Then
                ValidDriver = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the DriverData entry matching the selection of treeDrivers by its text plus its
    ''' parent's text, scanning the root and then each child level. The first match wins, and
    ''' SelectedDriverData is left unchanged when nothing matches.
    ''' </summary>
    Private Sub UpdateSelectedDriverData()
        If DriverDataList IsNot Nothing AndAlso
            DriverDataList.Count > 0 AndAlso
            treeDrivers.SelectedNode IsNot Nothing Then

            For Each fVendordata In DriverDataList
                ' The root matches only when the selected node has no parent, which in this view
                ' is true only of the "Drivers" node.
                If fVendordata.Name = treeDrivers.SelectedNode.Text AndAlso
                    treeDrivers.SelectedNode.Parent Is Nothing Then

                    SelectedDriverData = fVendordata
                    Exit Sub
                Else
                    If fVendordata.Children IsNot Nothing Then
                        For Each fDeviceData In fVendordata.Children
                            If fDeviceData.Name = treeDrivers.SelectedNode.Text AndAlso
                                treeDrivers.SelectedNode.Parent IsNot Nothing AndAlso
                                treeDrivers.SelectedNode.Parent.Text = fVendordata.Name Then

                                SelectedDriverData = fDeviceData
                                Exit Sub
                            ElseIf fDeviceData.Children IsNot Nothing Then
                                For Each fRevisionData In fDeviceData.Children
                                    If fRevisionData.Name = treeDrivers.SelectedNode.Text AndAlso
                                        treeDrivers.SelectedNode.Parent IsNot Nothing AndAlso
                                        treeDrivers.SelectedNode.Parent.Text = fDeviceData.Name Then

                                        SelectedDriverData = fRevisionData
                                        Exit Sub
                                    ElseIf fRevisionData.Children IsNot Nothing Then
                                        For Each fCommandData In fRevisionData.Children
                                            If fCommandData.Name = treeDrivers.SelectedNode.Text AndAlso
                                                treeDrivers.SelectedNode.Parent IsNot Nothing AndAlso
                                                treeDrivers.SelectedNode.Parent.Text = fRevisionData.Name Then

                                                SelectedDriverData = fCommandData
                                                Exit Sub
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Commits only when something changed: it discards the archived originals, clears the rename
    ''' records and serializes the driver configuration.
    ''' </summary>
    Private Sub SaveChanges()
        If _wasChanged Then
            If _driverFileChangeDataList IsNot Nothing AndAlso
            _driverFileChangeDataList.Count > 0 Then

                ' DeleteArchive is called once, on the first record.
                _driverFileChangeDataList.FirstOrDefault().DeleteArchive()
                _driverFileChangeDataList.Clear()

            End If

            'update config drivers
            DriverUtl.SerializeConfigDrivers()

            _wasChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Rolls back only when something changed: every archived file is returned, the archive
    ''' deleted, drivers reloaded from disk and entries for files that no longer exist removed from
    ''' the driver directory.
    ''' </summary>
    Private Sub CancelChanges()
        If _wasChanged Then
            If _driverFileChangeDataList IsNot Nothing AndAlso
                _driverFileChangeDataList.Count > 0 Then

                For Each fDriverFileChangeData In _driverFileChangeDataList
                    ' The archive is deleted only after every file has been returned from it.
                    fDriverFileChangeData.ReturnFileFromArchive()
                Next

                _driverFileChangeDataList.FirstOrDefault().DeleteArchive()
                _driverFileChangeDataList.Clear()

            End If

            'reload drivers from the disk
            Drivers.LoadDefault()

            'remove not existing file from the driver directory
            DriverUtl.RemoveNotExistingFilesFromDriverDir()

            _wasChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Each non-Nothing record moves its file into the archive and is appended to the pending list;
    ''' Nothing records and an empty or Nothing list are ignored.
    ''' </summary>
    Private Sub UpdateDriverFileChangeDataList(ByVal driverFileChangeDataList As List(Of DriverFileChangeData))
        If driverFileChangeDataList IsNot Nothing AndAlso
            driverFileChangeDataList.Count > 0 Then

            For Each fDriverFileChangeData In driverFileChangeDataList

                If fDriverFileChangeData IsNot Nothing Then

                    'update drivers directory
                    fDriverFileChangeData.MoveFileToArchive()

                    If _driverFileChangeDataList IsNot Nothing Then

                        _driverFileChangeDataList.Add(fDriverFileChangeData)

                    End If

                End If

            Next

        End If
    End Sub

#End Region

End Class
