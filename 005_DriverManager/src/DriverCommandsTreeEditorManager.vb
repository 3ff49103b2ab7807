' Acts as the model behind a commands tree editor dialog, keeping four list panels in step with an
' in-memory CommandsTreeXml. The panels hold device types, the command groups checked for the
' selected device, the commands of the selected group, and one shared panel that lists either
' table or query commands. Each panel is rebuilt from _xml by an Init method, and the selection
' handlers cascade down the tree: picking a device rebuilds the groups, and picking a group
' rebuilds the commands. The four Action methods edit _xml through the dialogs in DriversGlobals,
' then rebuild the affected panel and restore the selection. SelectedType decides which view is
' visible and which list the shared panel shows, and Save writes _xml out.
Imports KConfigData

''' <summary>
''' Panel items and _xml entries are paired only by text. Every GetSelected method returns the first
''' _xml entry whose Name equals the selected item's Text, so when two entries share a name, the
''' first one is the one edited.
''' </summary>
Public Class DriverCommandsTreeEditorManager
    Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel

#Region " Properties "

    ''' <summary>
    ''' Each property setter below raises its Changed event on every assignment, even when the new
    ''' value equals the old one, so listeners refresh on each set.
    ''' </summary>
    Public Event TypeListChanged(sender As Object, e As EventArgs) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.TypeListChanged
    Public Event SelectedTypeChanged(sender As Object, e As EventArgs) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.SelectedTypeChanged
    Public Event IsSerialIrVisibleChanged(sender As Object, e As EventArgs) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.IsSerialIrVisibleChanged
    Public Event IsTablesVisibleChanged(sender As Object, e As EventArgs) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.IsTablesVisibleChanged

#Region " Members "

    ''' <summary>
    ''' The constructor replaces this instance with its argument. All actions edit that object
    ''' directly, and the edits leave memory only through Save.
    ''' </summary>
    Private _xml As New DriverManagerModel.KConfig3.CommandsTreeXml
    ''' <summary>
    ''' While this is True, GroupsItemCheckedChanged ignores check changes. InitGroups sets it
    ''' around rebuilding the group items, so that filling IsChecked from a device's Groups list is
    ''' not written back into that list.
    ''' </summary>
    Private ignoreCheckboxes As Boolean = False
    Private mBusy As Boolean
    ''' <summary>
    ''' Nothing for an enum is its zero value. UpadteBySelectedType overwrites this field from
    ''' SelectedType, and TableAction and TablesSelectedChanged read it to choose between the table
    ''' list and the query list.
    ''' </summary>
    Private currentType As DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes = Nothing

    Private _typeList As List(Of String)
    Private _selectedType As String
    Private _isSerialIrVisible As Boolean
    Private _isTablesVisible As Boolean

#End Region

#Region " Properties "

    Property TypeList As List(Of String) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.TypeList
        Get
            Return _typeList
        End Get
        Set(value As List(Of String))
            _typeList = value
            RaiseEvent TypeListChanged(Me, New EventArgs)
        End Set
    End Property

    Property SelectedType As String Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.SelectedType
        Get
            Return _selectedType
        End Get
        Set(value As String)
            ' The event is raised before UpadteBySelectedType runs. A listener to
            ' SelectedTypeChanged therefore sees the new name while the visibility flags and the
            ' shared panel still reflect the old type.
            _selectedType = value
            RaiseEvent SelectedTypeChanged(Me, New EventArgs)
            UpadteBySelectedType()
        End Set
    End Property

    Property IsSerialIrVisible As Boolean Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.IsSerialIrVisible
        Get
            Return _isSerialIrVisible
        End Get
        Set(value As Boolean)
            _isSerialIrVisible = value
            RaiseEvent IsSerialIrVisibleChanged(Me, New EventArgs)
        End Set
    End Property

    Property IsTablesVisible As Boolean Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.IsTablesVisible
        Get
            Return _isTablesVisible
        End Get
        Set(value As Boolean)
            _isTablesVisible = value
            RaiseEvent IsTablesVisibleChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The constructor creates all four panel models, each a DriverCommandsEditorPanelManager with
    ''' its own SelectedItemChanged handler. Every other method assumes they exist.
    ''' </summary>
    Property DeviceEditorPanelModel As WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IEditorPanelModel Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.DeviceEditorPanelModel
    Property GroupEditorPanelModel As WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IEditorPanelModel Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.GroupEditorPanelModel
    Property CommandsEditorPanelModel As WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IEditorPanelModel Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.CommandsEditorPanelModel
    Property TableEditorPanelModel As WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IEditorPanelModel Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.TableEditorPanelModel

#End Region

#End Region

#Region " Constructor "

    Public Sub New(xml As DriverManagerModel.KConfig3.CommandsTreeXml)
        ' TypeList holds the CommandGroupTypes names in the order Enum.GetValues returns them,
        ' which is ascending by underlying value. UpadteBySelectedType turns a name back into a
        ' type by its position in this list.
        _xml = xml
        'Add Types:
        TypeList = [Enum].GetValues(GetType(DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes)).Cast(Of DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes)().Select(Function(x) x.ToString).ToList

        'DeviceEditorPanelModel
        DeviceEditorPanelModel = New DriverCommandsEditorPanelManager
        ' Handlers are attached before Init runs. Any SelectedItemChanged raised while Init fills
        ' and selects the panels therefore reaches the cascade methods below.
        AddHandler DeviceEditorPanelModel.SelectedItemChanged, AddressOf DeviceTypesSelectedChanged
        'GroupEditorPanelModel
        GroupEditorPanelModel = New DriverCommandsEditorPanelManager
        AddHandler GroupEditorPanelModel.SelectedItemChanged, AddressOf GroupsSelectedChanged
        'Commands
        CommandsEditorPanelModel = New DriverCommandsEditorPanelManager
        AddHandler CommandsEditorPanelModel.SelectedItemChanged, AddressOf CommandsSelectedChanged
        'Tables
        TableEditorPanelModel = New DriverCommandsEditorPanelManager
        AddHandler TableEditorPanelModel.SelectedItemChanged, AddressOf TablesSelectedChanged

        ' Init must come last. It sets SelectedType, which may fill TableEditorPanelModel, and its
        ' Init methods set Items and SelectedItem on the other panels, so all four panel models
        ' must already exist.
        Init()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' SelectedType becomes the first type name, or Nothing when TypeList is empty. All three lists
    ''' are then loaded whatever view is visible, and the shared table panel is filled last by
    ''' InitQueries.
    ''' </summary>
    Private Sub Init()
        'Select default type:
        SelectedType = TypeList?.FirstOrDefault
        'Tree
        InitSerialIRTree()
        'Tables
        InitTables()
        'Queries
        InitQueries()
    End Sub

    ''' <summary>
    ''' Every action except Add needs a selected device type. i is that type's position in
    ''' _xml.DeviceTypes, or 0 when none is selected. The empty Catch ends the action without a
    ''' message on any exception, including an index out of range.
    ''' </summary>
    Public Sub DeviceAction(type As CommandTreeActionType) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.DeviceAction
        Try
            Dim selectedDevice = GetSelectedXmlDeviceType()
            If selectedDevice Is Nothing AndAlso type <> CommandTreeActionType.Add Then Exit Sub
            'RETRIEVE SELECTED INDEX
            Dim i = If((_xml.DeviceTypes IsNot Nothing) AndAlso (selectedDevice IsNot Nothing), _xml.DeviceTypes.IndexOf(selectedDevice), 0)

            Select Case type
                Case CommandTreeActionType.Add
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Add Device Type", String.Empty, String.Empty)
                    ' Nothing from the input box means no name was given, and the action stops
                    ' with _xml unchanged.
                    If name Is Nothing Then Exit Sub
                    ' AddDeviceType decides whether the name is legal. A False result shows the
                    ' error and leaves the panels as they were.
                    If Not _xml.AddDeviceType(name) Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke("Device Type Error", "Illegal Device Type name.")
                        Exit Sub
                    End If
                    ' InitDeviceTypes selects the first item, so the selection is then moved to
                    ' the last item. Groups and commands are rebuilt explicitly for that
                    ' selection.
                    InitDeviceTypes()
                    DeviceEditorPanelModel.SelectedItem = DeviceEditorPanelModel.Items.LastOrDefault
                    InitGroups(GetSelectedXmlDeviceType)
                    InitCommands(GetSelectedGroup)
                Case CommandTreeActionType.Delete
                    ' GetDialogMessageResult is invoked with ?. so that when it is not set, the
                    ' condition is Nothing. VB treats that as False, and nothing is deleted.
                    If DriverManagerModel.KConfig3.DriversGlobals.GetDialogMessageResult?.Invoke(String.Empty, "Are you sure you want to delete this Device Type?") Then
                        _xml.DeviceTypes.Remove(selectedDevice)
                        ' After a delete, the whole SerialIR tree is rebuilt. This reselects the
                        ' first device type, then its first group and that group's commands.
                        InitSerialIRTree()
                    End If
                Case CommandTreeActionType.Rename
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Rename Device Type", selectedDevice.Name, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' Renaming to the same name is accepted. Any other name that
                    ' GetDeviceTypeByName already finds is refused.
                    If Not name.Equals(selectedDevice.Name) AndAlso _xml.GetDeviceTypeByName(name) IsNot Nothing Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke("Illegal Device Type name.", String.Empty)
                        Exit Sub
                    End If
                    selectedDevice.Name = name
                    InitDeviceTypes()
                    ' The rebuilt panel starts on its first item. The renamed type kept its
                    ' position in _xml.DeviceTypes, so Items(i) selects it again.
                    DeviceEditorPanelModel.SelectedItem = DeviceEditorPanelModel.Items(i)
                    InitGroups(GetSelectedXmlDeviceType)
                Case CommandTreeActionType.Up
                    ' Example: with types A, B, C and B selected, i is 1. B is removed and
                    ' reinserted at 0, and Items(0) is selected, giving B, A, C.
                    ' DeviceTypesSelectedChanged turns Up off when the first item is selected.
                    _xml.DeviceTypes.RemoveAt(i)
                    If _xml.GetDeviceTypeByName(selectedDevice.Name) IsNot Nothing Then Exit Sub  'Item Already Exists
                    _xml.DeviceTypes.Insert(i - 1, selectedDevice)
                    InitDeviceTypes()
                    DeviceEditorPanelModel.SelectedItem = DeviceEditorPanelModel.Items(i - 1)
                    InitGroups(GetSelectedXmlDeviceType)
                Case CommandTreeActionType.Down
                    ' Example: with types A, B, C and B selected, i is 1. B is removed and
                    ' reinserted at 2, and Items(2) is selected, giving A, C, B.
                    ' DeviceTypesSelectedChanged turns Down off on the last item.
                    _xml.DeviceTypes.RemoveAt(i)
                    If _xml.GetDeviceTypeByName(selectedDevice.Name) IsNot Nothing Then Exit Sub  'Item Already Exists
                    _xml.DeviceTypes.Insert(i + 1, selectedDevice)
                    InitDeviceTypes()
                    DeviceEditorPanelModel.SelectedItem = DeviceEditorPanelModel.Items(i + 1)
                    InitGroups(GetSelectedXmlDeviceType)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' i is the group's position in _xml.CommandGroups. InitGroups lists every group in that same
    ''' order, so i is also its position in the group panel, which Rename, Up and Down rely on to
    ''' reselect Items(i).
    ''' </summary>
    Public Sub GroupAction(ByVal type As CommandTreeActionType) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.GroupAction
        Try
            Dim selectedGroup = GetSelectedGroup()
            If selectedGroup Is Nothing AndAlso type <> CommandTreeActionType.Add Then Exit Sub
            'RETRIEVE SELECTED INDEX
            Dim i = If((_xml.CommandGroups IsNot Nothing) AndAlso (selectedGroup IsNot Nothing), _xml.CommandGroups.IndexOf(selectedGroup), 0)

            Select Case type
                Case CommandTreeActionType.Add
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Add Command Group", String.Empty, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' The error is shown when no device type is selected, when the name equals
                    ' "non-shared" or Utl.DEVICE_SPECIFIC, ignoring case, or when AddGroup returns
                    ' False. AddGroup runs last, so a refused name is never added.
                    If Not (DeviceEditorPanelModel.SelectedItem IsNot Nothing AndAlso name.ToLower <> "non-shared" AndAlso
                        name.ToLower <> Utl.DEVICE_SPECIFIC.ToLower AndAlso _xml.AddGroup(name, DeviceEditorPanelModel.SelectedItem.Text)) Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke("Command Group Error", "'" & name & "' is illegal Command Group name.")
                        Exit Sub
                    End If
                    ' The group list is rebuilt for the current device so that the check marks
                    ' still match its Groups list. The new last group is then selected, and its
                    ' commands are loaded.
                    InitGroups(GetSelectedXmlDeviceType)
                    GroupEditorPanelModel.SelectedItem = GroupEditorPanelModel.Items.LastOrDefault
                    InitCommands(GetSelectedGroup)
                    GroupEditorPanelModel.SelectedItem = GroupEditorPanelModel.Items.LastOrDefault
                Case CommandTreeActionType.Delete
                    If DriverManagerModel.KConfig3.DriversGlobals.GetDialogMessageResult?.Invoke(String.Empty, "Are you sure you want to delete this Command Group from all Device Types?") Then
                        ' After removal, InitGroups selects the first remaining group and
                        ' InitCommands loads that group's commands. With no groups left, both
                        ' panels get Nothing as Items.
                        _xml.CommandGroups.Remove(selectedGroup)
                        InitGroups(GetSelectedXmlDeviceType)
                        InitCommands(GetSelectedGroup)
                    End If
                Case CommandTreeActionType.Rename
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Rename Command Group", selectedGroup.Name, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' Group names are checked for clashes under CommandGroupTypes.SerialIR, the same
                    ' type used to look groups up elsewhere in the tree editor.
                    If Not name.Equals(selectedGroup.Name) AndAlso _xml.GetGroupByName(name, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR) IsNot Nothing Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke("Command Group Error", "Illegal Command Group name.")
                        Exit Sub
                    End If
                    selectedGroup.Name = name
                    InitGroups(GetSelectedXmlDeviceType)
                    ' InitGroups reselects the first item, so Items(i) puts the selection back on
                    ' the renamed group, whose index did not change.
                    GroupEditorPanelModel.SelectedItem = GroupEditorPanelModel.Items(i)
                Case CommandTreeActionType.Up
                    ' Example: with groups G1, G2 and G2 selected, i is 1. G2 is reinserted at 0
                    ' and Items(0) is selected. GroupsSelectedChanged disables Up on the first
                    ' group.
                    _xml.CommandGroups.RemoveAt(i)
                    If _xml.GetGroupByName(selectedGroup.Name, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR) IsNot Nothing Then Exit Sub  'Item Already Exists
                    _xml.CommandGroups.Insert(i - 1, selectedGroup)
                    InitGroups(GetSelectedXmlDeviceType)
                    GroupEditorPanelModel.SelectedItem = GroupEditorPanelModel.Items(i - 1)
                Case CommandTreeActionType.Down
                    ' Example: with groups G1, G2, G3 and G1 selected, i is 0. G1 is reinserted at
                    ' 1 and Items(1) is selected, giving G2, G1, G3.
                    _xml.CommandGroups.RemoveAt(i)
                    If _xml.GetGroupByName(selectedGroup.Name, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR) IsNot Nothing Then Exit Sub  'Item Already Exists
                    _xml.CommandGroups.Insert(i + 1, selectedGroup)
                    InitGroups(GetSelectedXmlDeviceType)
                    GroupEditorPanelModel.SelectedItem = GroupEditorPanelModel.Items(i + 1)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the device and group actions, i comes from the commands panel itself: the index of
    ''' SelectedItem in CommandsEditorPanelModel.Items. InitCommands builds that list from the
    ''' group's Commands in order, so the same index addresses parentGroup.Commands.
    ''' </summary>
    Public Sub CommandsAction(type As CommandTreeActionType) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.CommandsAction
        Try
            Dim selectedCommand = GetSelectedCommand()
            If selectedCommand Is Nothing AndAlso type <> CommandTreeActionType.Add Then Exit Sub
            ' A selected group is needed even for Add, because AddCommand receives the group's
            ' displayed text to say where the command goes.
            If GroupEditorPanelModel.SelectedItem Is Nothing Then Exit Sub
            'RETRIEVE SELECTED INDEX
            Dim i = If((CommandsEditorPanelModel.Items IsNot Nothing) AndAlso (CommandsEditorPanelModel.SelectedItem IsNot Nothing), CommandsEditorPanelModel.Items.IndexOf(CommandsEditorPanelModel.SelectedItem), 0)

            Select Case type
                Case CommandTreeActionType.Add
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Add Command Name", String.Empty, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' AddCommand is called with the group's name here, while TableAction calls it
                    ' with a CommandGroupTypes value. A False result means the name was refused.
                    If Not _xml.AddCommand(name, GroupEditorPanelModel.SelectedItem.Text) Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke("Command Name Error", "Illegal Command Name.")
                        Exit Sub
                    End If
                    InitCommands(GetSelectedGroup)
                    CommandsEditorPanelModel.SelectedItem = CommandsEditorPanelModel.Items.LastOrDefault
                Case CommandTreeActionType.Delete
                    If DriverManagerModel.KConfig3.DriversGlobals.GetDialogMessageResult?.Invoke(String.Empty, "Are you sure you want to delete this Commad Name?") Then
                        ' The parent group is fetched again from the group panel's selection.
                        ' InitCommands receives that same object, so the panel shows the removal
                        ' at once.
                        Dim parentGroup = GetSelectedGroup()
                        parentGroup.Commands.Remove(selectedCommand)
                        InitCommands(parentGroup)
                    End If
                Case CommandTreeActionType.Rename
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Rename Command Name", selectedCommand.Name, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' The clash check goes through _xml.GetCommandByName with the SerialIR type
                    ' rather than searching the parent group's own list.
                    If Not name.Equals(selectedCommand.Name) AndAlso _xml.GetCommandByName(name, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR) IsNot Nothing Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke("Command Name Error", "Illegal Command Name.")
                        Exit Sub
                    End If
                    selectedCommand.Name = name
                    InitCommands(GetSelectedGroup)
                    ' Items(i) reselects the renamed command, which kept its index in the group.
                    CommandsEditorPanelModel.SelectedItem = CommandsEditorPanelModel.Items(i)
                Case CommandTreeActionType.Up
                    ' The parent group is looked up by the selected group's displayed name under
                    ' the SerialIR type.
                    Dim parentGroup = _xml.GetGroupByName(GroupEditorPanelModel.SelectedItem.Text, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR)
                    ' Example: with commands X, Y and Y selected, i is 1. Y is removed and
                    ' reinserted at 0, then Items(0) is selected, giving Y, X.
                    parentGroup.Commands.RemoveAt(i)
                    If _xml.GetCommandByName(selectedCommand.Name, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR) IsNot Nothing Then Exit Sub  'Item Already Exists
                    parentGroup.Commands.Insert(i - 1, selectedCommand)
                    InitCommands(parentGroup)
                    CommandsEditorPanelModel.SelectedItem = CommandsEditorPanelModel.Items(i - 1)
                Case CommandTreeActionType.Down
                    Dim parentGroup = _xml.GetGroupByName(GroupEditorPanelModel.SelectedItem.Text, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR)
                    ' Example: with commands X, Y, Z and X selected, i is 0. X is reinserted at 1
                    ' and Items(1) is selected, giving Y, X, Z.
                    parentGroup.Commands.RemoveAt(i)
                    If _xml.GetCommandByName(selectedCommand.Name, DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR) IsNot Nothing Then Exit Sub  'Item Already Exists
                    parentGroup.Commands.Insert(i + 1, selectedCommand)
                    InitCommands(parentGroup)
                    CommandsEditorPanelModel.SelectedItem = CommandsEditorPanelModel.Items(i + 1)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tables and queries share one panel, so currentType decides which list an action works on.
    ''' Tables reads GetSelectedTableCommand, and any other type reads GetSelectedQueryCommand. Like
    ''' the other actions, any exception ends it without a message.
    ''' </summary>
    Public Sub TableAction(type As CommandTreeActionType) Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.TableAction
        ' The guard compares against the enum's zero value. Whichever CommandGroupTypes member has
        ' value 0 makes this method do nothing.
        If currentType = Nothing Then Exit Sub
        Try
#Region " Get Selected Value "
            Dim selectedCommand = If(currentType = DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Tables, GetSelectedTableCommand(), GetSelectedQueryCommand())
            If selectedCommand Is Nothing AndAlso type <> CommandTreeActionType.Add Then Exit Sub
            'RETRIEVE SELECTED INDEX
            Dim i = If((TableEditorPanelModel.Items IsNot Nothing) AndAlso (TableEditorPanelModel.SelectedItem IsNot Nothing), TableEditorPanelModel.Items.IndexOf(TableEditorPanelModel.SelectedItem), 0)
#End Region

            ' The label goes into every dialog title and error text below, so the user sees either
            ' "Table name" or "Query name".
            Dim tableOrQuery = "Table name"
            ' Only the first table group and the first query group are edited. Other entries in
            ' TableCommands or QueryCommands are not touched. Only the current type's list is read.
            Dim parentGroup = If(currentType = DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Queries, _xml.QueryCommands(0), _xml.TableCommands(0))
            If currentType = DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Queries Then
                tableOrQuery = "Query name"
            End If
            Select Case type
                Case CommandTreeActionType.Add
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Add " & tableOrQuery, String.Empty, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' AddCommand is given the current type, not a group name. A False result shows
                    ' the error and stops.
                    If Not _xml.AddCommand(name, currentType) Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke(tableOrQuery & " Error", "Illegal " & tableOrQuery)
                        Exit Sub
                    End If
                    ' InitTablesAndQueries reloads only the current type's list and selects its
                    ' first item. The selection is then moved to the last item.
                    InitTablesAndQueries()
                    TableEditorPanelModel.SelectedItem = TableEditorPanelModel.Items.LastOrDefault

                Case CommandTreeActionType.Delete
                    If DriverManagerModel.KConfig3.DriversGlobals.GetDialogMessageResult?.Invoke(String.Empty, "Are you sure you want to delete this item?") Then
                        ' Delete, Up and Down reach the list through
                        ' GetCommandGroupsByType(currentType). Selection and display use the first
                        ' group of TableCommands or QueryCommands.
                        _xml.GetCommandGroupsByType(currentType).Commands.Remove(selectedCommand)
                        InitTablesAndQueries()
                    End If
                Case CommandTreeActionType.Rename
                    Dim name = DriverManagerModel.KConfig3.DriversGlobals.ShowInputBoxDialog("Rename " & tableOrQuery, selectedCommand.Name, String.Empty)
                    If name Is Nothing Then Exit Sub
                    ' As for the other lists, keeping the same name passes. Any name that
                    ' GetCommandByName finds under the current type is refused.
                    If Not name.Equals(selectedCommand.Name) AndAlso _xml.GetCommandByName(name, currentType) IsNot Nothing Then
                        DriverManagerModel.KConfig3.DriversGlobals.ShowMessage?.Invoke(tableOrQuery & " Error", "Illegal " & tableOrQuery)
                        Exit Sub
                    End If
                    selectedCommand.Name = name
                    InitTablesAndQueries()
                    TableEditorPanelModel.SelectedItem = TableEditorPanelModel.Items(i)
                Case CommandTreeActionType.Up
                    ' Example: with items T1, T2, T3 and T3 selected, i is 2. T3 is reinserted at
                    ' 1 and Items(1) is selected, giving T1, T3, T2.
                    _xml.GetCommandGroupsByType(currentType).Commands.RemoveAt(i)
                    If _xml.GetCommandByName(selectedCommand.Name, currentType) IsNot Nothing Then Exit Sub  'Item Already Exists
                    _xml.GetCommandGroupsByType(currentType).Commands.Insert(i - 1, selectedCommand)
                    InitTablesAndQueries()
                    TableEditorPanelModel.SelectedItem = TableEditorPanelModel.Items(i - 1)
                Case CommandTreeActionType.Down
                    ' Example: with T1, T2 and T1 selected, i is 0. T1 is reinserted at 1 and
                    ' Items(1) is selected. TablesSelectedChanged disables Down on the last item.
                    _xml.GetCommandGroupsByType(currentType).Commands.RemoveAt(i)
                    If _xml.GetCommandByName(selectedCommand.Name, currentType) IsNot Nothing Then Exit Sub  'Item Already Exists
                    _xml.GetCommandGroupsByType(currentType).Commands.Insert(i + 1, selectedCommand)
                    InitTablesAndQueries()
                    TableEditorPanelModel.SelectedItem = TableEditorPanelModel.Items(i + 1)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The whole in-memory model goes to CreateXml in one call. Until Save runs, every edit made by
    ''' the actions exists only in _xml.
    ''' </summary>
    Public Sub Save() Implements WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IDriverCommandsTreeEditorModel.Save
        DriverManagerModel.KConfig3.CommandsTreeXml.CreateXml("", _xml)
    End Sub

    ''' <summary>
    ''' Returns Nothing when _xml has no device type list, the panel model is missing, nothing is
    ''' selected, or no type has the selected text.
    ''' </summary>
    Private Function GetSelectedXmlDeviceType() As DriverManagerModel.KConfig3.CommandsTreeXml.DeviceType
        Dim selectedDevice As DriverManagerModel.KConfig3.CommandsTreeXml.DeviceType = Nothing

        If (_xml.DeviceTypes IsNot Nothing) AndAlso (DeviceEditorPanelModel IsNot Nothing) AndAlso (DeviceEditorPanelModel.SelectedItem IsNot Nothing) Then
            selectedDevice = _xml.DeviceTypes.FirstOrDefault(Function(x) x.Name = DeviceEditorPanelModel.SelectedItem.Text)
        End If

        Return selectedDevice
    End Function

    ''' <summary>
    ''' Searches every group in _xml, not only those checked for the selected device, since the
    ''' group panel lists all of them.
    ''' </summary>
    Private Function GetSelectedGroup() As DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroup
        Dim selectedGroup As DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroup = Nothing

        If (_xml.CommandGroups IsNot Nothing) AndAlso (GroupEditorPanelModel IsNot Nothing) AndAlso (GroupEditorPanelModel.SelectedItem IsNot Nothing) Then
            selectedGroup = _xml.CommandGroups.FirstOrDefault(Function(x) x.Name = GroupEditorPanelModel.SelectedItem.Text)
        End If

        Return selectedGroup
    End Function

    ''' <summary>
    ''' The command is searched only inside the currently selected group. The same name under
    ''' another group is never returned here.
    ''' </summary>
    Private Function GetSelectedCommand() As DriverManagerModel.KConfig3.CommandsTreeXml.CommandId
        Dim selectedCommand As DriverManagerModel.KConfig3.CommandsTreeXml.CommandId = Nothing
        Dim selectedGroup = GetSelectedGroup()
        If (selectedGroup IsNot Nothing) AndAlso selectedGroup.Commands IsNot Nothing AndAlso selectedGroup.Commands.Count > 0 AndAlso CommandsEditorPanelModel.SelectedItem IsNot Nothing Then
            selectedCommand = selectedGroup.Commands.FirstOrDefault(Function(x) x.Name = CommandsEditorPanelModel.SelectedItem.Text)
        End If
        Return selectedCommand
    End Function

    ''' <summary>
    ''' Only the first TableCommands group is searched, matching what InitTables displays. An empty
    ''' list or no selection gives Nothing.
    ''' </summary>
    Private Function GetSelectedTableCommand() As DriverManagerModel.KConfig3.CommandsTreeXml.CommandId
        Dim selectedCommand As DriverManagerModel.KConfig3.CommandsTreeXml.CommandId = Nothing
        If _xml.TableCommands IsNot Nothing AndAlso _xml.TableCommands.Count > 0 AndAlso _xml.TableCommands(0).Commands IsNot Nothing AndAlso _xml.TableCommands(0).Commands.Count > 0 AndAlso TableEditorPanelModel.SelectedItem IsNot Nothing Then
            selectedCommand = _xml.TableCommands(0).Commands.FirstOrDefault(Function(x) x.Name = TableEditorPanelModel.SelectedItem.Text)
        End If
        Return selectedCommand
    End Function

    ''' <summary>
    ''' Mirrors GetSelectedTableCommand for the first QueryCommands group, which InitQueries
    ''' displays.
    ''' </summary>
    Private Function GetSelectedQueryCommand() As DriverManagerModel.KConfig3.CommandsTreeXml.CommandId
        Dim selectedCommand As DriverManagerModel.KConfig3.CommandsTreeXml.CommandId = Nothing
        If _xml.QueryCommands IsNot Nothing AndAlso _xml.QueryCommands.Count > 0 AndAlso _xml.QueryCommands(0).Commands IsNot Nothing AndAlso _xml.QueryCommands(0).Commands.Count > 0 AndAlso TableEditorPanelModel.SelectedItem IsNot Nothing Then
            selectedCommand = _xml.QueryCommands(0).Commands.FirstOrDefault(Function(x) x.Name = TableEditorPanelModel.SelectedItem.Text)
        End If
        Return selectedCommand
    End Function

#Region " Event Handlers "

    ''' <summary>
    ''' Any exception is swallowed by the empty Catch. The views may then stay hidden, since both
    ''' flags are cleared before the switch.
    ''' </summary>
    Private Sub UpadteBySelectedType()
        Try
            If Me.SelectedType IsNot Nothing Then
                ' Both views are hidden first so that only one ends up visible. SerialIR shows the
                ' command tree, while Tables and Queries share the table panel.
                IsSerialIrVisible = False
                IsTablesVisible = False
                ' The name's position in TypeList is cast to the enum. For example, position 1
                ' becomes the member whose value is 1, which names the right member only while the
                ' enum's values run 0, 1, 2 in order. A name not in the list gives -1, matches no
                ' case, and leaves both views hidden.
                currentType = TypeList.IndexOf(Me.SelectedType)
                Select Case currentType
                    Case DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.SerialIR
                        IsSerialIrVisible = True
                    Case DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Tables
                        InitTables()
                        IsTablesVisible = True
                    Case DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Queries
                        InitQueries()
                        IsTablesVisible = True
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each device selection rebuilds the groups, so the check marks follow that device's Groups
    ''' list. Delete and rename are both tied to Erasable, and Up and Down are turned off at the
    ''' ends of the list. When no _xml entry matches, the flags keep their previous values.
    ''' </summary>
    Private Sub DeviceTypesSelectedChanged()
        If DeviceEditorPanelModel.Items Is Nothing OrElse DeviceEditorPanelModel.Items.Count = 0 OrElse DeviceEditorPanelModel.SelectedItem Is Nothing Then Exit Sub
        Dim selectedDevice = GetSelectedXmlDeviceType()
        'Update Groups:
        InitGroups(selectedDevice)
        If selectedDevice IsNot Nothing Then
            DeviceEditorPanelModel.IsDeletingEnabled = selectedDevice.Erasable
            DeviceEditorPanelModel.IsEditingEnabled = selectedDevice.Erasable

            DeviceEditorPanelModel.IsUpEnabled = Not DeviceEditorPanelModel.IsFirstItemSelected
            DeviceEditorPanelModel.IsDownEnabled = Not DeviceEditorPanelModel.IsLastItemSelected
        End If
    End Sub

    ''' <summary>
    ''' Selecting a group reloads its commands, then sets the group panel's buttons the same way as
    ''' for device types: Erasable for delete and rename, and list position for Up and Down.
    ''' </summary>
    Private Sub GroupsSelectedChanged()
        If GroupEditorPanelModel.Items Is Nothing OrElse GroupEditorPanelModel.Items.Count = 0 OrElse GroupEditorPanelModel.SelectedItem Is Nothing Then Exit Sub
        Dim selectedGroup = GetSelectedGroup()
        'Update Commands:
        InitCommands(selectedGroup)
        If selectedGroup IsNot Nothing Then
            GroupEditorPanelModel.IsDeletingEnabled = selectedGroup.Erasable
            GroupEditorPanelModel.IsEditingEnabled = selectedGroup.Erasable

            GroupEditorPanelModel.IsUpEnabled = Not GroupEditorPanelModel.IsFirstItemSelected
            GroupEditorPanelModel.IsDownEnabled = Not GroupEditorPanelModel.IsLastItemSelected
        End If
    End Sub

    ''' <summary>
    ''' A check adds the group name to the selected device's Groups only if it is missing, so the
    ''' list holds no duplicates. An uncheck removes the name. The item is matched by its displayed
    ''' text.
    ''' </summary>
    Private Sub GroupsItemCheckedChanged(item As WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem)
        If ignoreCheckboxes Then Exit Sub
        Dim selectedDevice = GetSelectedXmlDeviceType()
        ' With no device type there is no list to write the group into.
        If selectedDevice Is Nothing Then Exit Sub
        If item.IsChecked Then
            If Not selectedDevice.Groups.Contains(item.Text) Then
                selectedDevice.Groups.Add(item.Text)
            End If
        Else
            selectedDevice.Groups.Remove(item.Text)
        End If
    End Sub

    ''' <summary>
    ''' Only the button flags change here. No other panel depends on the selected command.
    ''' </summary>
    Private Sub CommandsSelectedChanged()
        If CommandsEditorPanelModel.Items Is Nothing OrElse CommandsEditorPanelModel.Items.Count = 0 OrElse CommandsEditorPanelModel.SelectedItem Is Nothing Then Exit Sub
        Dim selectedCommand = GetSelectedCommand()
        If selectedCommand IsNot Nothing Then
            CommandsEditorPanelModel.IsDeletingEnabled = selectedCommand.Erasable
            CommandsEditorPanelModel.IsEditingEnabled = selectedCommand.Erasable

            CommandsEditorPanelModel.IsUpEnabled = Not CommandsEditorPanelModel.IsFirstItemSelected
            CommandsEditorPanelModel.IsDownEnabled = Not CommandsEditorPanelModel.IsLastItemSelected
        End If
    End Sub

    ''' <summary>
    ''' currentType picks the lookup because the same panel may show tables or queries. The flags
    ''' follow the same rules as the other panels.
    ''' </summary>
    Private Sub TablesSelectedChanged()
        If TableEditorPanelModel.Items Is Nothing OrElse TableEditorPanelModel.Items.Count = 0 OrElse TableEditorPanelModel.SelectedItem Is Nothing Then Exit Sub
        Dim selectedCommand = If(currentType = DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Tables, GetSelectedTableCommand(), GetSelectedQueryCommand())
        If selectedCommand IsNot Nothing Then
            TableEditorPanelModel.IsDeletingEnabled = selectedCommand.Erasable
            TableEditorPanelModel.IsEditingEnabled = selectedCommand.Erasable

            TableEditorPanelModel.IsUpEnabled = Not TableEditorPanelModel.IsFirstItemSelected
            TableEditorPanelModel.IsDownEnabled = Not TableEditorPanelModel.IsLastItemSelected
        End If
    End Sub

#End Region

#Region " Initialize Tree "

    ''' <summary>
    ''' The order matters. InitGroups reads the device that InitDeviceTypes has just selected, and
    ''' InitCommands reads the group that InitGroups has just selected.
    ''' </summary>
    Private Sub InitSerialIRTree()
        'DEVICES
        InitDeviceTypes()
        'GROUPS
        InitGroups(GetSelectedXmlDeviceType)
        'COMMANDS
        InitCommands(GetSelectedGroup)
    End Sub

    ''' <summary>
    ''' With no device types, Items becomes Nothing rather than an empty list, and this method
    ''' leaves SelectedItem untouched. Otherwise the first type is selected.
    ''' </summary>
    Private Sub InitDeviceTypes()
        DeviceEditorPanelModel.Items = If((_xml.DeviceTypes IsNot Nothing) AndAlso (_xml.DeviceTypes.Count > 0),
                                          _xml.DeviceTypes.Select(Function(x) New DriverCommandsGroupItemManager With {.Text = x.Name, .IsErasable = x.Erasable}).Cast(Of WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem).ToList,
                                          Nothing)
        If DeviceEditorPanelModel.Items IsNot Nothing AndAlso DeviceEditorPanelModel.Items.Count > 0 Then DeviceEditorPanelModel.SelectedItem = DeviceEditorPanelModel.Items.FirstOrDefault
    End Sub

    ''' <summary>
    ''' Every group in _xml is listed, and IsChecked marks those named in the device's Groups list.
    ''' With no device or no list, all items are unchecked. Check handlers are attached after the
    ''' items are built, on the new item objects, so each rebuild wires its own items once.
    ''' </summary>
    Private Sub InitGroups(selectedDevice As DriverManagerModel.KConfig3.CommandsTreeXml.DeviceType)
        ' Set for the whole rebuild and cleared at the end, so check changes raised while items
        ' are created or selected are not copied into the device.
        ignoreCheckboxes = True
        GroupEditorPanelModel.Items = If((_xml.CommandGroups IsNot Nothing) AndAlso (_xml.CommandGroups.Count > 0),
                                          _xml.CommandGroups.Select(Function(x) New DriverCommandsGroupItemManager With {.Text = x.Name, .IsErasable = x.Erasable, .IsChecked = ((selectedDevice IsNot Nothing) AndAlso (selectedDevice.Groups IsNot Nothing) AndAlso (selectedDevice.Groups.Contains(x.Name)))}).Cast(Of WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem).ToList,
                                          Nothing)
        If GroupEditorPanelModel.Items IsNot Nothing AndAlso GroupEditorPanelModel.Items.Count > 0 Then
            GroupEditorPanelModel.SelectedItem = GroupEditorPanelModel.Items.FirstOrDefault
            GroupEditorPanelModel.Items.ForEach(Sub(x) AddHandler x.IsCheckedChanged, Sub(o, e) GroupsItemCheckedChanged(DirectCast(o, WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem)))
        End If
        ignoreCheckboxes = False
    End Sub

    ''' <summary>
    ''' A Nothing group, or one with no commands, empties the panel by setting Items to Nothing.
    ''' Otherwise the first command is selected.
    ''' </summary>
    Private Sub InitCommands(selectedGroup As DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroup)
        CommandsEditorPanelModel.Items = If((selectedGroup IsNot Nothing) AndAlso (selectedGroup.Commands IsNot Nothing) AndAlso (selectedGroup.Commands.Count > 0),
                                          selectedGroup.Commands.Select(Function(x) New DriverCommandsGroupItemManager With {.Text = x.Name, .IsErasable = x.Erasable}).Cast(Of WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem).ToList,
                                          Nothing)
        If CommandsEditorPanelModel.Items IsNot Nothing AndAlso CommandsEditorPanelModel.Items.Count > 0 Then CommandsEditorPanelModel.SelectedItem = CommandsEditorPanelModel.Items.FirstOrDefault
    End Sub

#End Region

#Region " Init Tables & Queries "

    ''' <summary>
    ''' For the SerialIR type this does nothing, because the table panel is hidden.
    ''' </summary>
    Private Sub InitTablesAndQueries()
        ' Called after each table action so the panel shows the edited list. A type that matches
        ' neither case leaves the panel unchanged.
        Select Case currentType
            Case DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Tables
                InitTables()
            Case DriverManagerModel.KConfig3.CommandsTreeXml.CommandGroupTypes.Queries
                InitQueries()
        End Select
    End Sub

    ''' <summary>
    ''' InitTables and InitQueries both write the same TableEditorPanelModel, so whichever runs last
    ''' decides what the panel shows. UpadteBySelectedType calls the one that matches the selected
    ''' type.
    ''' </summary>
    Private Sub InitTables()
        TableEditorPanelModel.Items = If((_xml.TableCommands IsNot Nothing) AndAlso (_xml.TableCommands.Count > 0) AndAlso (_xml.TableCommands(0).Commands IsNot Nothing) AndAlso (_xml.TableCommands(0).Commands.Count > 0),
                                         _xml.TableCommands(0).Commands.Select(Function(x) New DriverCommandsGroupItemManager With {.Text = x.Name, .IsErasable = x.Erasable}).Cast(Of WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem).ToList,
                                         Nothing)
        If TableEditorPanelModel.Items IsNot Nothing AndAlso TableEditorPanelModel.Items.Count > 0 Then TableEditorPanelModel.SelectedItem = TableEditorPanelModel.Items.FirstOrDefault
    End Sub

    ''' <summary>
    ''' Same as InitTables, but for the first QueryCommands group. A missing or empty list sets
    ''' Items to Nothing and leaves the selection alone.
    ''' </summary>
    Private Sub InitQueries()
        TableEditorPanelModel.Items = If((_xml.QueryCommands IsNot Nothing) AndAlso (_xml.QueryCommands.Count > 0) AndAlso (_xml.QueryCommands(0).Commands IsNot Nothing) AndAlso (_xml.QueryCommands(0).Commands.Count > 0),
                                         _xml.QueryCommands(0).Commands.Select(Function(x) New DriverCommandsGroupItemManager With {.Text = x.Name, .IsErasable = x.Erasable}).Cast(Of WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model.IGroupItem).ToList,
                                         Nothing)
        If TableEditorPanelModel.Items IsNot Nothing AndAlso TableEditorPanelModel.Items.Count > 0 Then TableEditorPanelModel.SelectedItem = TableEditorPanelModel.Items.FirstOrDefault
    End Sub

#End Region

#End Region

End Class
