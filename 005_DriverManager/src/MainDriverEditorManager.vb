' Backs the main driver editor dialog: it loads one vendor, device and revision, shows their
' settings, and builds a three-level command tree (five fixed roots, their groups, then commands)
' that merges the shared command definitions from the commands tree XML with the revision's own
' commands, tables and queries. SetDrivers and SetSelectedDriver must run before Initialize, which
' fills the settings lists, wires the child panel managers and builds the tree. Selecting a tree
' node shows and fills the matching panel. Add, delete, duplicate, move, copy, set and clear all
' change the revision and then call InitCommandsTree to rebuild the whole list. Save writes the
' selected revision and then the driver set.
Imports WpfKConfigControls.DriverDetailsAndSettings.Model
Imports WpfKConfigControls.DriverCommandInfo.Model
Imports WpfKConfigControls.DriverTestCommand.Model
Imports WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model
Imports WpfKConfigControls.DriverReadIRCommand.Model
Imports WpfKConfigControls.DriverTableDetails.Model
Imports WpfKConfigControls.DriverQueryDetails.Model

Imports DriverManagerModel
Imports DriverManagerModel.KConfig3
Imports DriverManagerModel.KConfig3.Drivers
Imports KComm.Connections
Imports KConfigData
Imports System.Threading

''' <summary>
''' Exposes the editor state to the view through IMainDriverEditorModel; almost every property
''' setter raises its own changed event, so the view is refreshed by reassigning a property rather
''' than by mutating the objects it returns.
''' </summary>
Public Class MainDriverEditorManager

    Implements IMainDriverEditorModel

    ''' <summary>
    ''' Depth of a DriverData node as reported by its Level. Root, group and command levels decide
    ''' which buttons are enabled, how the group name is found and how the root type is derived.
    ''' </summary>
    Public Enum CommandsLevels
        LEVEL_ROOT = 0  'the root of a tree
        LEVEL_GROUPS = 1
        LEVEL_COMMANDS = 2
    End Enum

    ''' <summary>
    ''' Each value is also the position of that root in _commandList: InitDriverDataList adds the
    ''' roots in this order and the rest of the class indexes _commandList(root) and compares
    ''' Parent.Index against these values. SetHasCommands also tests the positions 0 to 4 directly,
    ''' so the order here cannot change on its own.
    ''' </summary>
    Public Enum TreeRoots
        Serial = 0
        IR = 1
        Serial_Replies = 2
        Tables = 3
        Queries = 4
    End Enum

    ''' <summary>
    ''' "Generic" shows every command group; any other name limits the Serial, IR and Serial_Replies
    ''' roots to the groups listed for that device type in the commands tree. The comparison with
    ''' "Generic" in InitCommandsTree uses String.Equals, so it is case-sensitive.
    ''' </summary>
    Private _currentDeviceType As String = "Generic"
    ''' <summary>
    ''' Placeholder objects so the Update methods have something to read before SetDrivers or
    ''' Initialize replaces them.
    ''' </summary>
    Private _currentVendor As New KConfig3.Vendor
    Private _currentDevice As New KConfig3.Device
    Private _currentRevision As New KConfig3.Revision
    ''' <summary>
    ''' Set through SetSelectedDriver. Initialize reads the vendor, device and revision from it, and
    ''' DoSave always writes the revision taken from it, even after ShowDriversTreeDlg has switched
    ''' the current revision.
    ''' </summary>
    Private _selectedDriver As KConfig3.DriverTreeNode 'the selected revision
    ''' <summary>
    ''' Source of the commands tree XML and of the path passed to the test and read-IR panels; it
    ''' must be set before Initialize.
    ''' </summary>
    Private _drivers As KConfig3.Drivers
    ''' <summary>
    ''' One connection is kept in sync with the test and read-IR managers by SetConnection, which
    ''' both managers reach through their ConnectionChanged events.
    ''' </summary>
    Private _currentConnection As Connection = Nothing
    ''' <summary>
    ''' Shared command groups, table groups and query groups. Its CommandId objects also receive the
    ''' revision's matching commands during each tree build.
    ''' </summary>
    Private _tree As New KConfig3.CommandsTreeXml 'the structure of the tree in the commands xml

    ''' <summary>
    ''' Set during a tree build when a revision command, table or query that matches no shared entry
    ''' has content (non-empty bytes or query text). They mark the device-specific groups and are
    ''' passed to the PDF summary.
    ''' </summary>
    Private _hasNonSharedCommandsSerial As Boolean = False
    Private _hasNonSharedCommandsSerialReply As Boolean = False
    Private _hasNonSharedCommandsIR As Boolean = False
    Private _hasNonSharedTables As Boolean = False
    Private _hasNonSharedQueries As Boolean = False

    ''' <summary>
    ''' Per-root flags saying that the root has any content at all, whether shared or
    ''' device-specific; SetHasCommands starts each root's HasCommandGroup from these.
    ''' </summary>
    Private _hasCommandsSerial As Boolean = False
    Private _hasCommandsSerialReply As Boolean = False
    Private _hasCommandsIR As Boolean = False
    Private _hasTables As Boolean = False
    Private _hasQueries As Boolean = False

    ''' <summary>
    ''' The five root nodes built by InitCommandsTree. A new list is created on each rebuild and
    ''' then published through DriverDataList.
    ''' </summary>
    Private _commandList As List(Of DriverData) 'the list of the data objects that correpond to the tree view

    Private _driverDataList As List(Of DriverData)
    Private _selectedDriverData As DriverData
    ''' <summary>
    ''' Source and destination nodes of a copy request; the setter starts the copy at once.
    ''' </summary>
    Private _commandCopyDataArray As DriverData()

    ''' <summary>
    ''' Backing fields for the toolbar button states; UpdateSelectedDriverData resets all five to
    ''' False on each selection and enables only those that fit the selected node.
    ''' </summary>
    Private _isAddCommandEnabled As Boolean
    Private _isDeleteCommandEnabled As Boolean
    Private _isDuplicateCommandEnabled As Boolean
    Private _isDownCommandEnabled As Boolean
    Private _isUpCommandEnabled As Boolean

    ''' <summary>
    ''' Backs IsWaiting; it is True while saving, reloading or running the Pronto conversion
    ''' sequence.
    ''' </summary>
    Private _isSavingVisible As Boolean
    Private _waitingText As String

    ''' <summary>
    ''' Quoted Pronto text waiting to be written into the next selected command whose syntax is
    ''' empty. CreateProntoCommand sets it and UpdateSelectedDriverData clears it when it starts the
    ''' delayed set-and-save.
    ''' </summary>
    Private _convrProntoCommand As String

    'min and max dates
    Private ReadOnly _maxDate As New DateTime(2999, 12, 31)
    ''' <summary>
    ''' Bounds given to the date picker; UpdateRevision clamps the revision's creation date into
    ''' this range before showing it, so an uninitialised or out-of-range date still displays.
    ''' </summary>
    Private ReadOnly _minDate As New DateTime(1900, 1, 1)

    ''' <summary>
    ''' Both view models are created with the manager, so the handlers added in the Init methods
    ''' stay attached for its whole lifetime.
    ''' </summary>
    Public Property DetailsAndSettingsModel As DriverDetailsAndSettingsModel = New DriverDetailsAndSettingsModel Implements IMainDriverEditorModel.DetailsAndSettingsModel
    Public Property CommandInfoModel As DriverCommandInfoModel = New DriverCommandInfoModel Implements IMainDriverEditorModel.CommandInfoModel

    ''' <summary>
    ''' The four panel managers are created once; the interface properties below return these same
    ''' instances, and the Init methods subscribe to their events.
    ''' </summary>
    Private _driverReadIRCommandManager As New DriverReadIRCommandManager
    Private _driverTestCommandManager As New DriverTestCommandManager
    Private _driverTableDetailsManager As New DriverTableDetailsManager
    Private _driverQueryDetailsManager As New DriverQueryDetailsManager

    ''' <summary>
    ''' The handler is raised synchronously and ConvertProntoCommand reads ProntoCommand right after
    ''' it returns, so any handler must set ProntoCommand before returning.
    ''' </summary>
    Public Event ConvertProntoCommandRequest(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' The same instance on every call; ReadIRCommandModelChanged is raised once in
    ''' InitDriverReadIRCommandManager so the view binds to it.
    ''' </summary>
    Public ReadOnly Property ReadIRCommandModel As IDriverReadIRCommandModel Implements IMainDriverEditorModel.ReadIRCommandModel
        Get
            Return _driverReadIRCommandManager
        End Get
    End Property
    Public ReadOnly Property TestCommandModel As IDriverTestCommandModel Implements IMainDriverEditorModel.TestCommandModel
        Get
            Return _driverTestCommandManager
        End Get
    End Property
    Public ReadOnly Property TableDetailsModel As IDriverTableDetailsModel Implements IMainDriverEditorModel.TableDetailsModel
        Get
            Return _driverTableDetailsManager
        End Get
    End Property
    Public ReadOnly Property QueryDetailsModel As IDriverQueryDetailsModel Implements IMainDriverEditorModel.QueryDetailsModel
        Get
            Return _driverQueryDetailsManager
        End Get
    End Property

    Public Event DriverDataListChanged As EventHandler Implements IMainDriverEditorModel.DriverDataListChanged

    ''' <summary>
    ''' The setter raises DriverDataListChanged without comparing values. InitCommandsTree assigns a
    ''' freshly built list each time, so every rebuild reaches the view.
    ''' </summary>
    Public Property DriverDataList As List(Of DriverData) Implements IMainDriverEditorModel.DriverDataList
        Get
            Return _driverDataList
        End Get
        Set(value As List(Of DriverData))
            _driverDataList = value
            RaiseEvent DriverDataListChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event SelectedDriverDataChanged As EventHandler Implements IMainDriverEditorModel.SelectedDriverDataChanged

    ''' <summary>
    ''' Reacts only to a different reference. After raising the event it calls
    ''' UpdateSelectedDriverData, which assigns the same value back to this property; that second
    ''' assignment fails the identity check and does nothing, so there is no recursion.
    ''' </summary>
    Public Property SelectedDriverData As DriverData Implements IMainDriverEditorModel.SelectedDriverData
        Get
            Return _selectedDriverData
        End Get
        Set(value As DriverData)
            Dim isChanged As Boolean = Not (_selectedDriverData Is value)
            If (isChanged) Then
                _selectedDriverData = value
                RaiseEvent SelectedDriverDataChanged(Me, New System.EventArgs)
                UpdateSelectedDriverData(_selectedDriverData)
            End If
        End Set
    End Property

    Public Event CommandCopyDataArrayChanged As EventHandler Implements IMainDriverEditorModel.CommandCopyDataArrayChanged

    ''' <summary>
    ''' Assigning the pair immediately runs RequestCopyCommand, which validates the pair, asks for
    ''' confirmation and rebuilds the tree.
    ''' </summary>
    Public Property CommandCopyDataArray As DriverData() Implements IMainDriverEditorModel.CommandCopyDataArray
        Get
            Return _commandCopyDataArray
        End Get
        Set(value As DriverData())
            _commandCopyDataArray = value
            RaiseEvent CommandCopyDataArrayChanged(Me, New System.EventArgs)

            RequestCopyCommand()
        End Set
    End Property

    Public Event IsAddCommandEnabledChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.IsAddCommandEnabledChanged

    ''' <summary>
    ''' Raises the changed event even when the value is the same, so resetting a flag to False still
    ''' refreshes the button.
    ''' </summary>
    Public Property IsAddCommandEnabled As Boolean Implements IMainDriverEditorModel.IsAddCommandEnabled
        Get
            Return _isAddCommandEnabled
        End Get
        Set(value As Boolean)
            _isAddCommandEnabled = value
            RaiseEvent IsAddCommandEnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event IsDeleteCommandEnabledChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.IsDeleteCommandEnabledChanged

    Public Property IsDeleteCommandEnabled As Boolean Implements IMainDriverEditorModel.IsDeleteCommandEnabled
        Get
            Return _isDeleteCommandEnabled
        End Get
        Set(value As Boolean)
            _isDeleteCommandEnabled = value
            RaiseEvent IsDeleteCommandEnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event IsDuplicateCommandEnabledChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.IsDuplicateCommandEnabledChanged

    Public Property IsDuplicateCommandEnabled As Boolean Implements IMainDriverEditorModel.IsDuplicateCommandEnabled
        Get
            Return _isDuplicateCommandEnabled
        End Get
        Set(value As Boolean)
            _isDuplicateCommandEnabled = value
            RaiseEvent IsDuplicateCommandEnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event IsDownCommandEnabledChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.IsDownCommandEnabledChanged

    Public Property IsDownCommandEnabled As Boolean Implements IMainDriverEditorModel.IsDownCommandEnabled
        Get
            Return _isDownCommandEnabled
        End Get
        Set(value As Boolean)
            _isDownCommandEnabled = value
            RaiseEvent IsDownCommandEnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event IsUpCommandEnabledChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.IsUpCommandEnabledChanged

    Public Property IsUpCommandEnabled As Boolean Implements IMainDriverEditorModel.IsUpCommandEnabled
        Get
            Return _isUpCommandEnabled
        End Get
        Set(value As Boolean)
            _isUpCommandEnabled = value
            RaiseEvent IsUpCommandEnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Raised by CreateProntoCommand just before it creates the new IR command, so a listener can
    ''' move the selection that CreateNewCommand will read.
    ''' </summary>
    Public Event SetIrDeviceSpecificSelected As EventHandler

    Public Event IsWaitingChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.IsWaitingChanged

    ''' <summary>
    ''' The getter and setter use _isSavingVisible; the view shows WaitingText while this is True.
    ''' </summary>
    Public Property IsWaiting As Boolean Implements IMainDriverEditorModel.IsWaiting
        Get
            Return _isSavingVisible
        End Get
        Set(value As Boolean)
            _isSavingVisible = value
            RaiseEvent IsWaitingChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event WaitingTextChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.WaitingTextChanged

    Public Property WaitingText As String Implements IMainDriverEditorModel.WaitingText
        Get
            Return _waitingText
        End Get
        Set(value As String)
            _waitingText = value
            RaiseEvent WaitingTextChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Event ReadIRCommandModelChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.ReadIRCommandModelChanged
    Public Event TestCommandModelChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.TestCommandModelChanged
    Public Event TableDetailsModelChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.TableDetailsModelChanged
    Public Event QueryDetailsModelChanged As EventHandler Implements WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model.IMainDriverEditorModel.QueryDetailsModelChanged

    ''' <summary>
    ''' Raised after the Pronto conversion sequence in IfNeedConvertIrCommandToPronto has finished,
    ''' so the dialog can close with an OK result.
    ''' </summary>
    Public Event SetDialogResultOK As EventHandler Implements IMainDriverEditorModel.SetDialogResultOK

    ''' <summary>
    ''' Entry point after SetDrivers and SetSelectedDriver. The selected node's revision, device and
    ''' vendor are read first because the Update methods and the tree build depend on them. The
    ''' settings view lists are filled before InitializeDriver because UpdateRevision chooses its
    ''' selections from those lists. The panel managers use _drivers.GetPath(), so SetDrivers must
    ''' have run.
    ''' </summary>
    Public Sub Initialize()
        _currentRevision = _selectedDriver.GetRevision()
        _currentDevice = _selectedDriver.GetDevice()
        _currentVendor = _selectedDriver.GetVendor()

        InitializeDriverDetailsAndSettingsView()
        InitDriverCommandInfoView()
        InitDriverReadIRCommandManager()
        InitDriverTestCommandManager()
        InitDriverTableDetailsManager()
        InitDriverQueryDetailsManager()

        ' Shows the vendor, device and revision and builds the command tree.
        InitializeDriver()

        ' Cleared before a possible Pronto conversion, which sets it again for its own duration.
        IsWaiting = False

        ' Runs only when ConvertIrCommandToPronto was set before Initialize; otherwise this does
        ' nothing.
        IfNeedConvertIrCommandToPronto()
        PopulateCommandInfoModelParamList()
    End Sub

    ''' <summary>
    ''' Called on start-up and again after another revision is picked in the drivers tree dialog.
    ''' The hierarchy is built last because it reads the revision's device type.
    ''' </summary>
    Private Sub InitializeDriver()
        UpdateVendor()
        UpdateDevice()
        UpdateRevision()

        InitializeHirarchy()
    End Sub

    ''' <summary>
    ''' Loads the commands tree from _drivers, offers every device type it defines plus "Generic",
    ''' selects the revision's own type and builds the tree. Any exception stops the remaining steps
    ''' and is not reported, leaving the earlier tree in place.
    ''' </summary>
    Private Sub InitializeHirarchy()
        Try
            _tree = _drivers.GetCommandsTreeXml()

            Dim devTypes As New List(Of String)
            For Each devType In _tree.DeviceTypes
                devTypes.Add(devType.Name)
            Next
            ' "Generic" is always available because InitCommandsTree treats it as showing every
            ' group.
            If Not devTypes.Contains("Generic") Then
                devTypes.Add("Generic")
            End If
            DetailsAndSettingsModel.DeviceTypes = devTypes

            ' The revision's type is matched case-insensitively: a stored "tv" selects "TV". A
            ' blank type selects the first name in the list, and a type not in the list selects
            ' Nothing.
            If Not String.IsNullOrWhiteSpace(_currentRevision.DeviceType) Then DetailsAndSettingsModel.SelectedDeviceType =
                devTypes.FirstOrDefault(Function(x) x.ToLower = _currentRevision.DeviceType.ToLower()) _
            Else DetailsAndSettingsModel.SelectedDeviceType =
                devTypes.FirstOrDefault()

            ' When the dialog was opened to convert an IR command, the tree is built with the
            ' command named InitDescription selected under the root named "IR". InitDescription is
            ' cleared at once so later rebuilds fall back to normal selection.
            If (Not String.IsNullOrWhiteSpace(InitDescription)) AndAlso ConvertIrCommandToPronto Then
                InitCommandsTree(False, 0, False, InitDescription, "IR")
                InitDescription = Nothing
            Else
                InitCommandsTree()
            End If
            ' The table and query panels offer only the names of shared tables and queries, taken
            ' from the freshly loaded tree.
            PopulateTableDetailsTableList()
            PopulateQueryDetailsQueryList()

        Catch ex As Exception
        End Try

    End Sub

#Region "View Initialize"

    ''' <summary>
    ''' Fills the choice lists of the details and settings view from the serial enums and attaches
    ''' handlers that write each edit back into the current revision. These lists must exist before
    ''' UpdateRevision runs, because it selects values from them.
    ''' </summary>
    Private Sub InitializeDriverDetailsAndSettingsView()
        ' The enum values themselves become the list, so the selectable baud rates are the numeric
        ' values defined in SerialBaudRates.
        DetailsAndSettingsModel.SerialBaudRates = [Enum].GetValues(GetType(SerialBaudRates)).Cast(Of Integer).ToList()
        Dim dataBits As New List(Of Integer)
        For Each dataBit As SerialDataBits In [Enum].GetValues(GetType(SerialDataBits))
            ' Every SerialDataBits value except FIVE_LEGACY is offered.
            If (dataBit <> SerialDataBits.FIVE_LEGACY) Then dataBits.Add(dataBit)
        Next
        DetailsAndSettingsModel.SerialDataBits = dataBits
        ' Parities are offered by enum name; UpdateRevision and SelectedSerialParitiesChanged
        ' translate between these strings and SerialParities using "None", "Odd" and "Even".
        DetailsAndSettingsModel.SerialParities = [Enum].GetValues(GetType(SerialParities)).Cast(Of SerialParities)().Select(Of String)(Function(x) x.ToString()).ToList()
        DetailsAndSettingsModel.SerialStopBits = [Enum].GetValues(GetType(SerialStopBits)).Cast(Of Integer).ToList()
        ' Only TCP and UDP are offered; EthernetProtocolChanged maps anything other than the TCP
        ' text to UDP.
        DetailsAndSettingsModel.EthernetProtocols = New List(Of String) From {KConfigData.EthernetProtocol.TCP.ToString(), KConfigData.EthernetProtocol.UDP.ToString()}

        DetailsAndSettingsModel.MaxDate = _maxDate
        DetailsAndSettingsModel.MinDate = _minDate

        ' Each handler below writes one field into _currentRevision; the device type handler also
        ' rebuilds the tree, and the param set handler refreshes the parameter list.
        AddHandler DetailsAndSettingsModel.DriversTreeCommandEvent, AddressOf ShowDriversTreeDlg
        AddHandler DetailsAndSettingsModel.SelectedDeviceTypeChangedEvent, AddressOf DeviceTypesSelectionChanged
        AddHandler DetailsAndSettingsModel.RevisionDateChangedEvent, AddressOf RevisionDateChanged
        AddHandler DetailsAndSettingsModel.SelectedSerialBaudRateChangedEvent, AddressOf SelectedSerialBaudRateChanged
        AddHandler DetailsAndSettingsModel.SelectedSerialDataBitChangedEvent, AddressOf SelectedSerialDataBitChanged
        AddHandler DetailsAndSettingsModel.SelectedSerialParitiesChangedEvent, AddressOf SelectedSerialParitiesChanged
        AddHandler DetailsAndSettingsModel.SelectedSerialStopBitChangedEvent, AddressOf SelectedSerialStopBitChanged
        AddHandler DetailsAndSettingsModel.EthernetIpAddressChangedEvent, AddressOf EthernetIpAddressChanged
        AddHandler DetailsAndSettingsModel.EthernetPortNumberChangedEvent, AddressOf EthernetPortNumberChanged
        AddHandler DetailsAndSettingsModel.SelectedEthernetProtocolChangedEvent, AddressOf EthernetProtocolChanged
        AddHandler DetailsAndSettingsModel.DriverParamSetEvent, AddressOf ShowDriverParamSetDlg
    End Sub

    ''' <summary>
    ''' Limits and validates command names and routes the format toggles, text edits and set/clear
    ''' buttons of the command info panel to this manager. Set and clear share SetAndClearCommand
    ''' and differ only in its flag.
    ''' </summary>
    Private Sub InitDriverCommandInfoView()
        CommandInfoModel.MaxCommandNameLength = DriversGlobals.MAX_COMMAND_NAME_LENGTH
        CommandInfoModel.ValidationFunc = DriverViewUtl.GetValidationFunc()

        ' Each format toggle re-renders the current syntax bytes in the chosen format.
        AddHandler CommandInfoModel.IsHexChangedEvent, Sub(o, e) UpdateCommandSyntaxFormat()
        AddHandler CommandInfoModel.IsDecimalChangedEvent, Sub(o, e) UpdateCommandSyntaxFormat()
        AddHandler CommandInfoModel.IsAsciiChangedEvent, Sub(o, e) UpdateCommandSyntaxFormat()
        AddHandler CommandInfoModel.CommandSyntaxChangedEvent, Sub(o, e) CommandSyntaxTextChanged()
        AddHandler CommandInfoModel.SetCommandChangedEvent, Sub(o, e) SetAndClearCommand(False)
        AddHandler CommandInfoModel.ClearCommandChangedEvent, Sub(o, e) SetAndClearCommand(True)
        AddHandler CommandInfoModel.DriverParamSetEvent, AddressOf ShowDriverParamSetDlg
    End Sub

    ''' <summary>
    ''' The changed event is raised first so the view binds the panel before it is initialised with
    ''' the driver path and the current connection. A TreeChanged from the panel rebuilds the tree,
    ''' optionally keeping the selection, and its Pronto requests are handled here.
    ''' </summary>
    Private Sub InitDriverReadIRCommandManager()
        RaiseEvent ReadIRCommandModelChanged(Me, New System.EventArgs())
        _driverReadIRCommandManager.InitTestPanel(_drivers.GetPath(), _currentConnection)
        AddHandler _driverReadIRCommandManager.TreeChanged, Sub(maintainSelection As Boolean) InitCommandsTree(maintainSelection)
        AddHandler _driverReadIRCommandManager.ConnectionChanged, AddressOf SetConnection
        AddHandler _driverReadIRCommandManager.ConvertProntoCommandRequest, AddressOf ConvertProntoCommand
        AddHandler _driverReadIRCommandManager.CreateProntoCommandRequest, AddressOf CreateProntoCommand
    End Sub

    ''' <summary>
    ''' Same wiring as the read-IR panel without the Pronto requests; both panels report connection
    ''' changes to SetConnection so they share one connection.
    ''' </summary>
    Private Sub InitDriverTestCommandManager()
        RaiseEvent TestCommandModelChanged(Me, New System.EventArgs())
        _driverTestCommandManager.InitTestPanel(_drivers.GetPath(), _currentConnection)
        AddHandler _driverTestCommandManager.TreeChanged, Sub(maintainSelection As Boolean) InitCommandsTree(maintainSelection)
        AddHandler _driverTestCommandManager.ConnectionChanged, AddressOf SetConnection
    End Sub

    ''' <summary>
    ''' Table edits can ask to move the selection and to reload the commands tree XML, so all three
    ''' TreeChanged arguments are passed through to InitCommandsTree.
    ''' </summary>
    Private Sub InitDriverTableDetailsManager()
        RaiseEvent TableDetailsModelChanged(Me, New System.EventArgs())
        AddHandler _driverTableDetailsManager.TreeChanged, Sub(maintainSelection As Boolean, moveBy As Integer, initTreeFromXml As Boolean) InitCommandsTree(maintainSelection, moveBy, initTreeFromXml)
    End Sub

    Private Sub InitDriverQueryDetailsManager()
        RaiseEvent QueryDetailsModelChanged(Me, New System.EventArgs())
        AddHandler _driverQueryDetailsManager.TreeChanged, Sub(maintainSelection As Boolean, moveBy As Integer, initTreeFromXml As Boolean) InitCommandsTree(maintainSelection, moveBy, initTreeFromXml)
    End Sub

#End Region

#Region "Updating DriverDetailsAndSettingsView"

    ''' <summary>
    ''' Shows the vendor name; the vendor must not be Nothing here, unlike the device and revision,
    ''' which are checked.
    ''' </summary>
    Private Sub UpdateVendor()
        DetailsAndSettingsModel.Vendor = _currentVendor.GetName()
    End Sub

    Private Sub UpdateDevice()
        If (_currentDevice IsNot Nothing) Then
            DetailsAndSettingsModel.DeviceModel = _currentDevice.GetName()
        End If
    End Sub

    ''' <summary>
    ''' Copies the revision's name, date, serial settings and Ethernet settings into the settings
    ''' view, then hands the revision to the test and read-IR panels. Nothing is changed when there
    ''' is no revision.
    ''' </summary>
    Private Sub UpdateRevision()
        If (_currentRevision Is Nothing) Then Return
        DetailsAndSettingsModel.Revision = _currentRevision.GetName()
        '3. the date
        Dim date_ = _currentRevision.CreationDate

        ' Keeps the date inside the picker's range; a default DateTime, for example, is raised to
        ' the minimum bound.
        If date_ < _minDate Then date_ = _minDate
        If date_ > _maxDate Then date_ = _maxDate

        DetailsAndSettingsModel.RevisionDate = date_
        '5. typical serail settings
        Dim paritiesStr As String = String.Empty
        ' Any other parity value leaves the string empty, no list entry matches it, and no parity
        ' is shown as selected.
        If (_currentRevision.SerialSettings.Parity = SerialParities.NONE) Then
            paritiesStr = "None"
        ElseIf (_currentRevision.SerialSettings.Parity = SerialParities.ODD) Then
            paritiesStr = "Odd"
        ElseIf (_currentRevision.SerialSettings.Parity = SerialParities.EVEN) Then
            paritiesStr = "Even"
        End If
        ' FirstOrDefault on the integer lists returns 0 when the stored value is not offered, so
        ' an unsupported baud rate shows as 0 rather than raising an error.
        DetailsAndSettingsModel.SelectedSerialBaudRate = DetailsAndSettingsModel.SerialBaudRates.FirstOrDefault(Function(x) x = _currentRevision.SerialSettings.BaudRate)
        DetailsAndSettingsModel.SelectedSerialDataBit = DetailsAndSettingsModel.SerialDataBits.FirstOrDefault(Function(x) x = _currentRevision.SerialSettings.DataBits)
        DetailsAndSettingsModel.SelectedSerialParities = DetailsAndSettingsModel.SerialParities.FirstOrDefault(Function(x) x = paritiesStr)
        DetailsAndSettingsModel.SelectedSerialStopBit = DetailsAndSettingsModel.SerialStopBits.FirstOrDefault(Function(x) x = _currentRevision.SerialSettings.StopBits)

        ' Ethernet settings may be missing or hold an unlisted protocol; an exception here is
        ' ignored and only this field keeps its previous value.
        Try
            DetailsAndSettingsModel.SelectedEthernetProtocol = DetailsAndSettingsModel.EthernetProtocols.FirstOrDefault(Function(x) x = _currentRevision.EthernetSettings.Protocol.ToString())
        Catch ex As Exception

        End Try
        Try
            ' The stored address is turned into text and parsed into a System.Net.IPAddress; text
            ' that does not parse throws, which is ignored, and the view keeps its previous
            ' address.
            DetailsAndSettingsModel.EthernetIpAddress = Net.IPAddress.Parse(_currentRevision.EthernetSettings.IpAddress.ToString())
        Catch ex As Exception

        End Try
        If (_currentRevision.EthernetSettings IsNot Nothing) Then DetailsAndSettingsModel.EthernetPortNumber = _currentRevision.EthernetSettings.PortNumber

        ' Both panels test and read commands against this revision's serial and Ethernet settings.
        _driverTestCommandManager.CurrentRevision = _currentRevision
        _driverReadIRCommandManager.CurrentRevision = _currentRevision
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the whole DriverData tree from the commands tree XML and the current revision, then
    ''' restores or sets the selection and publishes the list. The old selection is captured first
    ''' because a new list replaces _commandList. maintainselection and moveby keep or move the
    ''' previous position; inittreefromxml reloads _tree from _drivers; a non-blank description
    ''' selects a command by name instead, optionally under the root named by firstLevelDescription.
    ''' </summary>
    Public Sub InitCommandsTree(Optional ByVal maintainselection As Boolean = False, Optional ByVal moveby As Integer = 0, Optional ByVal inittreefromxml As Boolean = False, Optional ByVal description As String = "", Optional ByVal firstLevelDescription As String = Nothing)
        Dim selectedIndeces As Tuple(Of Integer, Integer, Integer) 'begin saving selected item indeces
        selectedIndeces = GetSelectedIndeces()
        If inittreefromxml Then
            _tree = _drivers.GetCommandsTreeXml()
        End If

        PopulateTableDetailsTableList()
        PopulateQueryDetailsQueryList()

        ' All flags are recomputed from scratch on each build, so a deleted or cleared command no
        ' longer counts once the tree is rebuilt.
        _hasNonSharedCommandsSerial = False
        _hasNonSharedCommandsSerialReply = False
        _hasNonSharedCommandsIR = False
        _hasNonSharedTables = False
        _hasNonSharedQueries = False

        _hasCommandsSerial = False
        _hasCommandsSerialReply = False
        _hasCommandsIR = False
        _hasTables = False
        _hasQueries = False

        ' Creates the five empty roots; group and command nodes are appended to them below in a
        ' fixed order.
        InitDriverDataList()


        Dim commandGroups_ As New List(Of KConfig3.CommandsTreeXml.CommandGroup) 'add all the command groups
        ' With a specific device type, only the groups named in that type's group list are shown;
        ' an unknown type name falls back to all groups. The resulting position of each group in
        ' commandGroups_ is also its child index under the Serial, IR and Serial_Replies roots.
        If _currentDeviceType.Equals("Generic") Then
            commandGroups_ = _tree.CommandGroups.ToList()
        Else
            Dim currentDevType As KConfig3.CommandsTreeXml.DeviceType = _tree.GetDeviceTypeByName(_currentDeviceType)
            If currentDevType IsNot Nothing Then
                For Each gr In _tree.CommandGroups
                    If currentDevType.Groups.Contains(gr.Name) Then
                        commandGroups_.Add(gr)
                    End If
                Next
            Else
                commandGroups_ = _tree.CommandGroups.ToList()
            End If
        End If
        ' Every shared group appears under all three command roots, each root having its own node
        ' that holds the same group object.
        For Each group In commandGroups_
            AddGroupsToDriverList(group, New List(Of TreeRoots) From {TreeRoots.Serial, TreeRoots.IR, TreeRoots.Serial_Replies})
        Next
        ' The device-specific group is appended after the shared groups, so its index under each
        ' command root equals commandGroups_.Count; with 4 shared groups it is child 4.
        AddDeviceSpecificGroupToDriverList(New List(Of TreeRoots) From {TreeRoots.Serial, TreeRoots.IR, TreeRoots.Serial_Replies})

        ' Shared table groups come first and the device-specific table group after them. The code
        ' below uses index 0 for the shared table group and index 1 for the device-specific one,
        ' which assumes exactly one shared table group; the same holds for queries.
        For Each group In _tree.TableCommands
            AddGroupsToDriverList(group, New List(Of TreeRoots) From {TreeRoots.Tables})
        Next
        AddDeviceSpecificGroupToDriverList(New List(Of TreeRoots) From {TreeRoots.Tables})
        For Each group In _tree.QueryCommands
            AddGroupsToDriverList(group, New List(Of TreeRoots) From {TreeRoots.Queries})
        Next
        AddDeviceSpecificGroupToDriverList(New List(Of TreeRoots) From {TreeRoots.Queries})

        Dim bIsAdded As Boolean = False
        If Not IsNothing(_currentRevision) Then
            'commands
            For Each cmnd In _currentRevision.GetCommands()
                ' A command with no CommandTable belongs to the Serial, IR or Serial_Replies
                ' roots; one with a CommandTable is a row of a table.
                If String.IsNullOrEmpty(cmnd.CommandTable) Then 'none-table command
                    Dim bIsFound As Boolean = False
                    Dim cCount = 0
                    For Each group In commandGroups_
                        For Each cmndSh In group.Commands
                            ' Matching is by trimmed name against every command of every shown
                            ' group with no early exit, so a name present in two groups is
                            ' attached to both. The command's kind decides which of the three info
                            ' slots it fills, and the group and root are marked as having content
                            ' of that kind.
                            If cmndSh.Name.Trim.Equals(cmnd.ToString().Trim()) Then
                                If (cmnd.IsSerialReply = True) Then
                                    cmndSh.CommandInfoSerialReply = cmnd
                                    group.HasSerialReply = True
                                    _hasCommandsSerialReply = True
                                ElseIf (cmnd.IsIR = True) Then
                                    cmndSh.CommandInfoIR = cmnd
                                    group.HasIR = True
                                    _hasCommandsIR = True
                                Else
                                    cmndSh.CommandInfoSerial = cmnd
                                    group.HasSerial = True
                                    _hasCommandsSerial = True
                                End If
                                bIsFound = True
                            End If
                        Next
                        cCount = cCount + 1
                    Next
                    ' A command that matches no shared entry is placed in the device-specific
                    ' group of its root, whose index is commandGroups_.Count. The non-shared flag
                    ' is set only when the command has bytes, so an empty command still appears as
                    ' a node but does not mark the root.
                    If Not bIsFound Then
                        If (cmnd.IsSerialReply = True) Then
                            If cmnd.Bytes IsNot Nothing AndAlso cmnd.Bytes.Length > 0 Then
                                _hasNonSharedCommandsSerialReply = True
                                _hasCommandsSerialReply = True
                            End If
                            AddCommandGroup(TreeRoots.Serial_Replies, commandGroups_.Count, cmnd.ToString(), cmnd)
                        ElseIf (cmnd.IsIR = True) Then
                            If cmnd.Bytes IsNot Nothing AndAlso cmnd.Bytes.Length > 0 Then
                                _hasNonSharedCommandsIR = True
                                _hasCommandsIR = True
                            End If
                            AddCommandGroup(TreeRoots.IR, commandGroups_.Count, cmnd.ToString(), cmnd)
                        Else
                            If cmnd.Bytes IsNot Nothing AndAlso cmnd.Bytes.Length > 0 Then
                                _hasNonSharedCommandsSerial = True
                                _hasCommandsSerial = True
                            End If
                            AddCommandGroup(TreeRoots.Serial, commandGroups_.Count, cmnd.ToString(), cmnd)
                        End If
                    End If
                Else 'table command
                    ' Table rows are matched on their table name. A shared table name receives the
                    ' row as its serial info; each matching row overwrites the previous one, so
                    ' the last row seen is the one attached.
                    Dim bIsFound As Boolean = False
                    bIsAdded = False
                    If Not IsNothing(cmnd) Then
                        If Not String.IsNullOrEmpty(cmnd.CommandTable) Then
                            For Each cmndSh In _tree.TableCommands(0).Commands
                                If cmndSh.Name.Equals(cmnd.CommandTable) Then
                                    cmndSh.CommandInfoSerial = cmnd
                                    bIsFound = True
                                End If
                            Next
                            If bIsFound Then
                                _tree.TableCommands(0).HasTable = True
                                _hasTables = True
                            Else
                                ' A table has several rows, so the device-specific node is added
                                ' only for the first row seen. With rows "Inputs_0" and "Inputs_1"
                                ' of table "Inputs", the first adds an "Inputs" node to group 1
                                ' and HasTableName makes the second skip.
                                If Not HasTableName(cmnd) Then
                                    If cmnd.Bytes IsNot Nothing AndAlso cmnd.Bytes.Length > 0 Then
                                        _hasNonSharedTables = True
                                        _hasTables = True
                                    End If
                                    AddCommandGroup(TreeRoots.Tables, 1, cmnd.CommandTable, cmnd)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Each shared command becomes a node under all three command roots in its group's
        ' position, all holding the same CommandId; SetHasCommands later decides per root whether
        ' that node has content. These nodes follow any device-specific ones only in the
        ' device-specific group, which has no shared commands.
        Dim gCount = 0
        For Each group In commandGroups_
            For Each cmndSh In group.Commands
                AddCommandGroup(TreeRoots.Serial, gCount, cmndSh.Name, cmndSh)
                AddCommandGroup(TreeRoots.IR, gCount, cmndSh.Name, cmndSh)
                AddCommandGroup(TreeRoots.Serial_Replies, gCount, cmndSh.Name, cmndSh)
            Next
            gCount = gCount + 1
        Next

        ' Shared table names go into the shared table group at index 0, after the revision's
        ' tables were sorted into group 1.
        For Each cmndSh In _tree.TableCommands(0).Commands
            AddCommandGroup(TreeRoots.Tables, 0, cmndSh.Name, cmndSh)
        Next

        'fill queries in tree
        For Each qr In _currentRevision.Queries
            Dim bIsFound As Boolean = False
            For Each cmndSh In _tree.QueryCommands(0).Commands
                If cmndSh.Name.Equals(qr.QueryName) Then
                    cmndSh.CommandInfoQuery = qr
                    bIsFound = True
                End If
            Next
            If bIsFound Then
                _tree.QueryCommands(0).HasQuery = True
                _hasQueries = True
            Else
                If Not IsNothing(qr.QueryCommand) AndAlso qr.QueryCommand.Length > 0 Then
                    _hasNonSharedQueries = True
                    _hasQueries = True
                End If
                AddCommandGroup(TreeRoots.Queries, 1, qr.QueryName, qr)
            End If
        Next
        For Each cmndSh In _tree.QueryCommands(0).Commands
            AddCommandGroup(TreeRoots.Queries, 0, cmndSh.Name, cmndSh)
        Next

        ' Selecting by name is used after duplicating or creating a command, whose new position is
        ' not known in advance; otherwise the previous indices, shifted by moveby, are used.
        If Not String.IsNullOrWhiteSpace(description) Then
            SetSelectedByDescription(description, firstLevelDescription)
        Else
            SetSelectedIndex(maintainselection, moveby, selectedIndeces)
        End If
        ' Content flags are computed before indices and sibling links are set; both must be
        ' complete before the list is published, because the view and the Up and Down commands
        ' read them.
        SetHasCommands()
        SetIndeces()

        DriverDataList = _commandList

        ' The revision's parameter set may have changed with the revision, so the command panel's
        ' parameter names are refreshed after every build.
        PopulateCommandInfoModelParamList()
    End Sub

    ''' <summary>
    ''' Applies the command panel's syntax to the selected command, or clears it, and rebuilds the
    ''' tree keeping the same node selected. A clear also reloads the commands tree from _drivers
    ''' through the third argument; a set does not. Any exception is ignored and the tree is not
    ''' rebuilt.
    ''' </summary>
    Private Sub SetOrClearCommandSyntax(ByVal isClear As Boolean)
        Try
            Dim moveBy As Integer = 0
            Dim allCleared As Boolean = False

            Dim currentRootType As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim currentNameType As String = GetNameType(currentRootType)
            Dim currentGroupName As String = GetCurrentGroupName()
            Dim selectedGroup As CommandsTreeXml.CommandGroup = _tree.GetGroupByName(currentGroupName, currentRootType)
            Dim selectedCommandNonShared As Command = GetSelectedCommandNonShared()
            Dim selectedCommandShared As CommandsTreeXml.CommandId = GetSelectedCommandShared()

            If isClear Then
                DoClear(selectedGroup, selectedCommandShared, selectedCommandNonShared)
                allCleared = True
            Else
                DoSetCommand(currentNameType, selectedGroup, selectedCommandShared, selectedCommandNonShared, False)
            End If

            InitCommandsTree(True, moveBy, allCleared)
        Catch ex As Exception
        End Try
    End Sub

#Region "DriverDataList"

    ''' <summary>
    ''' The roots are named by the TreeRoots names, so InitializeHirarchy's "IR" passed to
    ''' SetSelectedByDescription matches the IR root's Name. Index is set to the enum value so
    ''' Parent.Index comparisons work before SetIndeces runs.
    ''' </summary>
    Private Sub InitDriverDataList()
        _commandList = New List(Of DriverData)
        _commandList.Add(New DriverData([Enum].GetName(GetType(TreeRoots), TreeRoots.Serial)) With {.Index = TreeRoots.Serial})
        _commandList.Add(New DriverData([Enum].GetName(GetType(TreeRoots), TreeRoots.IR)) With {.Index = TreeRoots.IR})
        _commandList.Add(New DriverData([Enum].GetName(GetType(TreeRoots), TreeRoots.Serial_Replies)) With {.Index = TreeRoots.Serial_Replies})
        _commandList.Add(New DriverData([Enum].GetName(GetType(TreeRoots), TreeRoots.Tables)) With {.Index = TreeRoots.Tables})
        _commandList.Add(New DriverData([Enum].GetName(GetType(TreeRoots), TreeRoots.Queries)) With {.Index = TreeRoots.Queries})
    End Sub

    ''' <summary>
    ''' Adds one node per requested root for the same group object; each node's Parent is its own
    ''' root.
    ''' </summary>
    Private Sub AddGroupsToDriverList(ByVal group As CommandsTreeXml.CommandGroup, ByVal treeRootsList As List(Of TreeRoots))
        treeRootsList.ForEach(Sub(x)
                                  _commandList(x).Children.Add(New DriverData(group.Name) With {.TreeNodeObject = group, .Parent = _commandList(x)})
                              End Sub)
    End Sub

    ''' <summary>
    ''' Appends a device-specific group node to each requested root, recording the matching
    ''' non-shared flag as known at this point. The node holds no TreeNodeObject; SetHasCommands
    ''' marks it later when any of its commands has content.
    ''' </summary>
    Private Sub AddDeviceSpecificGroupToDriverList(ByVal treeRootsList As List(Of TreeRoots))
        For Each root In treeRootsList
            Dim hasDeviceSpecificCommand As Boolean
            Select Case root
                Case TreeRoots.Serial
                    hasDeviceSpecificCommand = _hasNonSharedCommandsSerial
                Case TreeRoots.IR
                    hasDeviceSpecificCommand = _hasNonSharedCommandsIR
                Case TreeRoots.Serial_Replies
                    hasDeviceSpecificCommand = _hasNonSharedCommandsSerialReply
                Case TreeRoots.Tables
                    hasDeviceSpecificCommand = _hasNonSharedTables
            End Select
            Dim driverDataChildList As List(Of DriverData) = _commandList(root).Children
            Dim newData As New DriverData(Utl.DEVICE_SPECIFIC)
            newData.HasDeviceSpecificCommands = hasDeviceSpecificCommand
            newData.Parent = _commandList(root)
            driverDataChildList.Add(newData)
        Next
    End Sub

    ''' <summary>
    ''' Adds a command node under the given group of the given root. The group index must already
    ''' exist, otherwise the indexer throws. currentCommand is a Command, a CommandId or a Query,
    ''' and later code branches on that type.
    ''' </summary>
    Private Sub AddCommandGroup(ByVal root As TreeRoots, ByVal groupIndex As Integer, ByVal commandName As String, currentCommand As Object)
        Dim driverDataChildList As List(Of DriverData) = _commandList(root).Children(groupIndex).Children
        Dim newData As New DriverData(commandName)
        newData.TreeNodeObject = currentCommand
        newData.Parent = _commandList(root).Children(groupIndex)
        driverDataChildList.Add(newData)
    End Sub

    ''' <summary>
    ''' Finds the first selected node in depth-first order and returns its root, group and command
    ''' positions, with -1 for the levels below it. A selected group returns, for example, (0, 2,
    ''' -1); nothing selected returns (-1, -1, -1).
    ''' </summary>
    Private Function GetSelectedIndeces() As Tuple(Of Integer, Integer, Integer)
        If (_commandList IsNot Nothing) Then
            For i = 0 To _commandList.Count - 1
                If (_commandList(i).IsSelected) Then
                    Return New Tuple(Of Integer, Integer, Integer)(i, -1, -1)
                End If
                For j = 0 To _commandList(i).Children.Count - 1
                    If (_commandList(i).Children(j).IsSelected) Then
                        Return New Tuple(Of Integer, Integer, Integer)(i, j, -1)
                    End If
                    For k = 0 To _commandList(i).Children(j).Children.Count - 1
                        If (_commandList(i).Children(j).Children(k).IsSelected) Then
                            Return New Tuple(Of Integer, Integer, Integer)(i, j, k)
                        End If
                    Next
                Next
            Next
        End If
        Return New Tuple(Of Integer, Integer, Integer)(-1, -1, -1)
    End Function

    ''' <summary>
    ''' Reselects the previous position shifted by moveBy. After moving the third command up, (0, 4,
    ''' 2) with moveBy -1 selects child 1, where the moved command now is. When the target does not
    ''' exist the fallback applies: a group selection (-1 command index) selects that group's last
    ''' command, which is where a newly added command lands, and otherwise the group itself is
    ''' selected.
    ''' </summary>
    Private Sub SetSelectedIndex(ByVal maintainselection As Boolean, ByVal moveBy As Integer, ByVal selectedIndeces As Tuple(Of Integer, Integer, Integer))
        If (maintainselection) Then
            Try
                _commandList(selectedIndeces.Item1).Children(selectedIndeces.Item2).Children(selectedIndeces.Item3 + moveBy).IsSelected = True
            Catch ex As Exception
                Try
                    If (selectedIndeces.Item3 = -1) Then
                        _commandList(selectedIndeces.Item1).Children(selectedIndeces.Item2).Children.Last.IsSelected = True
                    Else
                        _commandList(selectedIndeces.Item1).Children(selectedIndeces.Item2).IsSelected = True
                    End If
                Catch ex1 As Exception
                End Try
            End Try
        Else
            ' Without maintainselection the first group of the Serial root is selected.
            _commandList(0).Children(0).IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' Only command-level nodes are searched, in root order, and the first node whose Name equals
    ''' description is selected. A blank firstLevelDescription searches every root; otherwise only
    ''' the root with that name.
    ''' </summary>
    Private Sub SetSelectedByDescription(ByVal description As String, Optional ByVal firstLevelDescription As String = Nothing)
        Try
            For Each rootData In _commandList
                If (String.IsNullOrWhiteSpace(firstLevelDescription) OrElse rootData.Name = firstLevelDescription) Then
                    For Each driverDataChild In rootData.Children
                        For Each driverDataChildCommand In driverDataChild.Children
                            If (driverDataChildCommand.Name = description) Then
                                driverDataChildCommand.IsSelected = True
                                Return
                            End If
                        Next
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks which nodes have content, from commands up to roots. A command node's mark sets its
    ''' group's mark, and a group's mark sets its root's mark, so a single command with bytes lights
    ''' its whole path.
    ''' </summary>
    Private Sub SetHasCommands()
        If (_commandList IsNot Nothing) Then
            For i = 0 To _commandList.Count - 1
                ' Roots start from the per-root flags gathered during the build; positions 0 to 4
                ' follow the TreeRoots order.
                _commandList(i).HasCommandGroup = (i = 0 And _hasCommandsSerial) Or
                                                    (i = 1 And _hasCommandsIR) Or
                                                    (i = 2 And _hasCommandsSerialReply) Or
                                                    (i = 3 And _hasTables) Or
                                                    (i = 4 And _hasQueries)
                For j = 0 To _commandList(i).Children.Count - 1
                    ' Shared group nodes use the group's per-kind flag for the root they sit
                    ' under.
                    If (TypeOf (_commandList(i).Children(j).TreeNodeObject) Is CommandsTreeXml.CommandGroup) Then
                        Dim cmdGrp As CommandsTreeXml.CommandGroup = CType(_commandList(i).Children(j).TreeNodeObject, CommandsTreeXml.CommandGroup)
                        _commandList(i).Children(j).HasCommandGroup = (i = 0 And cmdGrp.HasSerial) Or
                                                                    (i = 1 And cmdGrp.HasIR) Or
                                                                    (i = 2 And cmdGrp.HasSerialReply) Or
                                                                    (i = 3 And cmdGrp.HasTable) Or
                                                                    (i = 4 And cmdGrp.HasQuery)
                    ElseIf (TypeOf (_commandList(i).Children(j).TreeNodeObject) Is Boolean) Then
                        _commandList(i).Children(j).HasCommandGroup = (i = 0 And _hasNonSharedCommandsSerial) Or
                                                                    (i = 1 And _hasNonSharedCommandsIR) Or
                                                                    (i = 2 And _hasNonSharedCommandsSerialReply) Or
                                                                    (i = 3 And _hasNonSharedTables) Or
                                                                    (i = 4 And _hasNonSharedQueries)
                    End If
                    For k = 0 To _commandList(i).Children(j).Children.Count - 1
                        Dim cmndInfo As Object = _commandList(i).Children(j).Children(k).TreeNodeObject
                        ' A shared command counts under Serial, IR or Serial_Replies only when the
                        ' info for that root has non-empty bytes. Under Tables any attached row
                        ' counts, and under Queries the attached query must have text.
                        ' HasCommandId marks the node as shared.
                        If (TypeOf (cmndInfo) Is CommandsTreeXml.CommandId) Then
                            Dim cmnd As CommandsTreeXml.CommandId = CType(cmndInfo, CommandsTreeXml.CommandId)
                            _commandList(i).Children(j).Children(k).HasCommandGroup = (i = 0 AndAlso cmnd.CommandInfoSerial IsNot Nothing AndAlso cmnd.CommandInfoSerial.Bytes IsNot Nothing AndAlso cmnd.CommandInfoSerial.Bytes.Length > 0) Or
                                                                                      (i = 1 AndAlso cmnd.CommandInfoIR IsNot Nothing AndAlso cmnd.CommandInfoIR.Bytes IsNot Nothing AndAlso cmnd.CommandInfoIR.Bytes.Length > 0) Or
                                                                                      (i = 2 AndAlso cmnd.CommandInfoSerialReply IsNot Nothing AndAlso cmnd.CommandInfoSerialReply.Bytes IsNot Nothing AndAlso cmnd.CommandInfoSerialReply.Bytes.Length > 0) Or
                                                                                      (i = 3 AndAlso cmnd.CommandInfoSerial IsNot Nothing) Or
                                                                                      (i = 4 AndAlso cmnd.CommandInfoQuery IsNot Nothing AndAlso Not String.IsNullOrEmpty(cmnd.CommandInfoQuery.QueryCommand))
                            ' Device-specific commands count when they have bytes and
                            ' device-specific queries when they have text; device-specific table
                            ' nodes hold the table's Command row.
                            _commandList(i).Children(j).Children(k).HasCommandId = True
                        ElseIf ((TypeOf (cmndInfo) Is Command AndAlso CType(cmndInfo, Command).Bytes IsNot Nothing AndAlso CType(cmndInfo, Command).Bytes.Length > 0) Or
                                (TypeOf (cmndInfo) Is Query AndAlso Not String.IsNullOrEmpty(CType(cmndInfo, Query).QueryCommand))) Then
                            _commandList(i).Children(j).Children(k).HasCommandGroup = True
                        End If
                        If (_commandList(i).Children(j).Children(k).HasCommandGroup) Then _commandList(i).Children(j).HasCommandGroup = True
                    Next
                    If (_commandList(i).Children(j).HasCommandGroup) Then _commandList(i).HasCommandGroup = True
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rewrites Index to the node's position among its siblings and links each node to its previous
    ''' and next sibling. The first sibling gets no PrevNode and the last gets no NextNode;
    ''' UpCommand and DownCommand follow these links.
    ''' </summary>
    Private Sub SetIndeces()
        If (_commandList IsNot Nothing) Then
            For i = 0 To _commandList.Count - 1
                _commandList(i).Index = i
                If (i > 0) Then _commandList(i).PrevNode = _commandList(i - 1)
                If (i < _commandList.Count - 1) Then _commandList(i).NextNode = _commandList(i + 1)
                For j = 0 To _commandList(i).Children.Count - 1
                    _commandList(i).Children(j).Index = j
                    If (j > 0) Then _commandList(i).Children(j).PrevNode = _commandList(i).Children(j - 1)
                    If (j < _commandList(i).Children.Count - 1) Then _commandList(i).Children(j).NextNode = _commandList(i).Children(j + 1)
                    For k = 0 To _commandList(i).Children(j).Children.Count - 1
                        _commandList(i).Children(j).Children(k).Index = k
                        If (k > 0) Then _commandList(i).Children(j).Children(k).PrevNode = _commandList(i).Children(j).Children(k - 1)
                        If (k < _commandList(i).Children(j).Children.Count - 1) Then _commandList(i).Children(j).Children(k).NextNode = _commandList(i).Children(j).Children(k + 1)
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Looks only in the Tables root's device-specific group (child 1) for a node named after the
    ''' command's table, to avoid adding one node per table row.
    ''' </summary>
    Private Function HasTableName(ByVal curCommand As Command) As Boolean
        If _commandList(3).Children.Count > 1 Then
            If (_commandList(3).Children(1).Children.Count > 0) Then
                Return _commandList(3).Children(1).Children.Any(Function(x) x.Name.Equals(curCommand.CommandTable))
            End If
        End If
        Return False
    End Function

#End Region

#Region "DriverCommandInfo"

    ''' <summary>
    ''' Rebuilds the panel state for the new selection: all panels are hidden and all buttons
    ''' disabled first, then the ones fitting the node's level, root and object type are turned on.
    ''' Group and root type come from the node's parents, and the group is looked up in the commands
    ''' tree; a Nothing result means a device-specific group.
    ''' </summary>
    Private Sub UpdateSelectedDriverData(ByVal slctDriverData As DriverData)
        SelectedDriverData = slctDriverData

        _driverTableDetailsManager.IsVisible = False
        _driverQueryDetailsManager.IsVisible = False
        CommandInfoModel.IsVisible = False
        _driverTestCommandManager.IsVisible = False
        ReadIRCommandModel.IsVisible = False

        IsAddCommandEnabled = False
        IsDeleteCommandEnabled = False
        IsDuplicateCommandEnabled = False
        IsDownCommandEnabled = False
        IsUpCommandEnabled = False

        If (SelectedDriverData IsNot Nothing) Then
            Dim groupName_ As String = String.Empty
            Dim selectedGroup As CommandsTreeXml.CommandGroup = Nothing
            Dim root_type As CommandsTreeXml.CommandGroupTypes = Nothing
            ' For a command node the group is its parent and the root its grandparent; for a group
            ' node the group is the node itself.
            If SelectedDriverData.Level = CommandsLevels.LEVEL_COMMANDS Then
                groupName_ = SelectedDriverData.Parent.Name
                root_type = If(SelectedDriverData.Parent.Parent.Index = TreeRoots.Tables, CommandsTreeXml.CommandGroupTypes.Tables, If(SelectedDriverData.Parent.Parent.Index = TreeRoots.Queries, CommandsTreeXml.CommandGroupTypes.Queries, CommandsTreeXml.CommandGroupTypes.SerialIR))
            ElseIf SelectedDriverData.Level = CommandsLevels.LEVEL_GROUPS Then
                groupName_ = SelectedDriverData.Name
                root_type = If(SelectedDriverData.Parent.Index = TreeRoots.Tables, CommandsTreeXml.CommandGroupTypes.Tables, If(SelectedDriverData.Parent.Index = TreeRoots.Queries, CommandsTreeXml.CommandGroupTypes.Queries, CommandsTreeXml.CommandGroupTypes.SerialIR))
            End If
            Dim nameType As String = "Command"
            If (root_type = CommandsTreeXml.CommandGroupTypes.Tables) Then nameType = "Table"
            If (root_type = CommandsTreeXml.CommandGroupTypes.Queries) Then nameType = "Query"

            selectedGroup = _tree.GetGroupByName(groupName_, root_type)

            If (SelectedDriverData.Level = CommandsLevels.LEVEL_ROOT) Then
                'enable Nothing
            ElseIf SelectedDriverData.Level = CommandsLevels.LEVEL_GROUPS Then
                ' Commands can be added only to the device-specific group of a root, because
                ' shared groups come from the commands tree.
                If selectedGroup Is Nothing Then
                    IsAddCommandEnabled = True
                End If
                'enable add
            Else
                ' Duplicate, Up and Down apply only to device-specific commands. Up is enabled
                ' unless the node is first and Down unless it is last: with three children, index
                ' 2 enables only Up.
                If (selectedGroup Is Nothing) Then
                    'not shared command
                    IsDuplicateCommandEnabled = True
                    If SelectedDriverData.Index > 0 Then IsUpCommandEnabled = True
                    If SelectedDriverData.Index < (SelectedDriverData.Parent.Children.Count - 1) Then IsDownCommandEnabled = True
                End If

                If (SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial Or
                    SelectedDriverData.Parent.Parent.Index = TreeRoots.IR Or
                    SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies) Then
                    ' The syntax is emptied first so a shared command with no info for this root
                    ' does not show the previous command's bytes.
                    CommandInfoModel.CommandSyntax = String.Empty
                    CommandInfoModel.IsVisible = True
                    ' A device-specific command can be renamed and deleted; its bytes are shown in
                    ' the mixed text format.
                    If (TypeOf SelectedDriverData.TreeNodeObject Is Command) Then
                        IsDeleteCommandEnabled = True
                        Dim currentCommand_ = CType(SelectedDriverData.TreeNodeObject, Command)
                        CommandInfoModel.CommandName = currentCommand_.Description
                        CommandInfoModel.IsCommandNameEditable = True
                        CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToMix(currentCommand_.Bytes, True)
                        ' A waiting Pronto conversion is written only into a command that has no
                        ' syntax yet, which is the case for the freshly created "_Pronto" command.
                        If Not String.IsNullOrWhiteSpace(_convrProntoCommand) AndAlso String.IsNullOrWhiteSpace(CommandInfoModel.CommandSyntax) Then
                            SetConvertProntoCommandSyntax()
                        End If

                        ' The test panel receives both the bytes and the command object, with the
                        ' shared slot cleared, together with the revision's connection settings.
                        _driverTestCommandManager.CurrentCommand = If(currentCommand_ IsNot Nothing, currentCommand_.Bytes, Nothing)
                        _driverTestCommandManager.CurrentCommandNonShared = currentCommand_
                        _driverTestCommandManager.CurrentCommandShared = Nothing
                        _driverTestCommandManager.CurrentRoot = SelectedDriverData.Parent.Parent.Index
                        _driverTestCommandManager.EthernetProps = _currentRevision.EthernetSettings
                        _driverTestCommandManager.SerialProps = _currentRevision.SerialSettings

                        ' Only IR commands show the read-IR panel; DriversCommandBytes is Nothing
                        ' when the shown syntax is blank.
                        If (SelectedDriverData.Parent.Parent.Index = TreeRoots.IR) Then
                            ReadIRCommandModel.IsVisible = True
                            _driverReadIRCommandManager.CurrentCommandNonShared = currentCommand_
                            _driverReadIRCommandManager.CurrentCommand = currentCommand_.Bytes
                            _driverReadIRCommandManager.CurrentCommandShared = Nothing
                            _driverReadIRCommandManager.DriversCommandBytes = If(String.IsNullOrWhiteSpace(CommandInfoModel.CommandSyntax), Nothing, _driverTestCommandManager.CurrentCommand)
                            _driverReadIRCommandManager.RefreshPanel()
                        End If
                    Else  'CommandsTreeXml.CommandId
                        ' A shared command keeps its commands tree name and cannot be renamed; its
                        ' syntax comes from the info slot matching the root it is shown under.
                        Dim currentCommandShared As CommandsTreeXml.CommandId = CType(SelectedDriverData.TreeNodeObject, CommandsTreeXml.CommandId)

                        CommandInfoModel.CommandName = currentCommandShared.Name
                        CommandInfoModel.IsCommandNameEditable = False

                        If (SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial) Then
                            If (currentCommandShared.CommandInfoSerial IsNot Nothing) Then
                                CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToMix(currentCommandShared.CommandInfoSerial.Bytes, True)
                                _driverTestCommandManager.CurrentCommand = currentCommandShared.CommandInfoSerial.Bytes
                            End If
                        ElseIf (SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies) Then
                            If (currentCommandShared.CommandInfoSerialReply IsNot Nothing) Then
                                CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToMix(currentCommandShared.CommandInfoSerialReply.Bytes, True)
                                _driverTestCommandManager.CurrentCommand = currentCommandShared.CommandInfoSerialReply.Bytes
                            End If
                        Else
                            If (currentCommandShared.CommandInfoIR IsNot Nothing) Then
                                CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToMix(currentCommandShared.CommandInfoIR.Bytes, True)
                                _driverTestCommandManager.CurrentCommand = currentCommandShared.CommandInfoIR.Bytes
                            Else
                                _driverTestCommandManager.CurrentCommand = Nothing
                            End If
                        End If

                        _driverTestCommandManager.CurrentCommandShared = currentCommandShared
                        _driverTestCommandManager.CurrentCommandNonShared = Nothing
                        _driverTestCommandManager.CurrentRoot = SelectedDriverData.Parent.Parent.Index
                        _driverTestCommandManager.EthernetProps = _currentRevision.EthernetSettings
                        _driverTestCommandManager.SerialProps = _currentRevision.SerialSettings

                        If (SelectedDriverData.Parent.Parent.Index = TreeRoots.IR) Then
                            ReadIRCommandModel.IsVisible = True
                            _driverReadIRCommandManager.CurrentCommandNonShared = Nothing
                            _driverReadIRCommandManager.CurrentCommandShared = currentCommandShared
                            _driverReadIRCommandManager.DriversCommandBytes = If(String.IsNullOrWhiteSpace(CommandInfoModel.CommandSyntax), Nothing, _driverTestCommandManager.CurrentCommand)
                            _driverReadIRCommandManager.RefreshPanel()
                        End If
                    End If
                    ' Serial replies use reply captions; the other command roots use command
                    ' captions.
                    If SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies Then
                        CommandInfoModel.CommandNameCaption = "Reply Name"
                        CommandInfoModel.CommandSyntaxCaption = "Reply Syntax"
                    Else
                        CommandInfoModel.CommandNameCaption = "Command Name"
                        CommandInfoModel.CommandSyntaxCaption = "Command Syntax"
                    End If
                ElseIf (SelectedDriverData.Parent.Parent.Index = TreeRoots.Tables) Then
                    ' Only device-specific tables can be deleted or renamed; shared table names
                    ' stay read-only.
                    If Not (TypeOf SelectedDriverData.TreeNodeObject Is CommandsTreeXml.CommandId) Then
                        IsDeleteCommandEnabled = True
                        _driverTableDetailsManager.TableNameEditable = True
                    Else
                        _driverTableDetailsManager.TableNameEditable = False
                    End If

                    _driverTableDetailsManager.CurrentRevision = _currentRevision
                    _driverTableDetailsManager.TableName = SelectedDriverData.Name
                    ' The test panel has no single command for a table, and DriverTable_Init
                    ' receives the test manager so the table panel can drive it.
                    _driverTestCommandManager.CurrentCommand = Nothing
                    _driverTestCommandManager.CurrentRoot = SelectedDriverData.Parent.Parent.Index
                    _driverTestCommandManager.EthernetProps = _currentRevision.EthernetSettings
                    _driverTestCommandManager.SerialProps = _currentRevision.SerialSettings

                    _driverTableDetailsManager.DriverTable_Init(_driverTestCommandManager)

                    _driverTableDetailsManager.IsVisible = True

                ElseIf (SelectedDriverData.Parent.Parent.Index = TreeRoots.Queries) Then
                    If Not (TypeOf SelectedDriverData.TreeNodeObject Is CommandsTreeXml.CommandId) Then
                        IsDeleteCommandEnabled = True
                        _driverQueryDetailsManager.QueryNameEditable = True
                    Else
                        _driverQueryDetailsManager.QueryNameEditable = False
                    End If

                    ' A device-specific node holds a Query; a shared node holds a CommandId whose
                    ' attached query may be Nothing.
                    If (TypeOf SelectedDriverData.TreeNodeObject Is Query) Then
                        _driverQueryDetailsManager.CurrentQuery = CType(SelectedDriverData.TreeNodeObject, Query)
                        _driverQueryDetailsManager.IsShared = False
                    ElseIf (TypeOf SelectedDriverData.TreeNodeObject Is CommandsTreeXml.CommandId) Then
                        Dim cmndId As CommandsTreeXml.CommandId = CType(SelectedDriverData.TreeNodeObject, CommandsTreeXml.CommandId)
                        _driverQueryDetailsManager.CurrentQuery = cmndId.CommandInfoQuery
                        _driverQueryDetailsManager.IsShared = True
                    End If
                    ' When there is no query yet, a new Query named after the node is shown; it is
                    ' not added to the revision here.
                    If (_driverQueryDetailsManager.CurrentQuery Is Nothing) Then _driverQueryDetailsManager.CurrentQuery = New Query(SelectedDriverData.Name)

                    _driverTestCommandManager.CurrentCommand = Nothing
                    _driverTestCommandManager.CurrentRoot = SelectedDriverData.Parent.Parent.Index
                    _driverTestCommandManager.EthernetProps = _currentRevision.EthernetSettings
                    _driverTestCommandManager.SerialProps = _currentRevision.SerialSettings

                    _driverQueryDetailsManager.QueryDetails_Init(_driverTestCommandManager, _currentRevision)

                    _driverQueryDetailsManager.IsVisible = True
                End If
            End If

            ' Re-renders the shown syntax in the format chosen in the command panel.
            UpdateCommandSyntaxFormat()

            ' Cleared before starting so the conversion runs only once. After a one-second wait
            ' the syntax is applied as a set on the UI synchronisation context, then DoSave runs
            ' in a further continuation.
            If Not String.IsNullOrWhiteSpace(_convrProntoCommand) Then
                _convrProntoCommand = Nothing
                Task.Factory.StartNew(Sub() Thread.Sleep(1000)).ContinueWith(Sub(t) SetOrClearCommandSyntax(False),
                                                                             TaskScheduler.FromCurrentSynchronizationContext).ContinueWith(Sub(t) DoSave())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies one command, table or query onto another after confirmation. Both nodes must be
    ''' exactly DriverData, at command level, in the same group type and under the same root, so IR
    ''' to Serial is refused even though both are SerialIR. Without a dialog callback the answer
    ''' counts as no.
    ''' </summary>
    Private Sub RequestCopyCommand()
        If CommandCopyDataArray IsNot Nothing AndAlso CommandCopyDataArray.Count = 2 AndAlso CommandCopyDataArray.All(Function(x) x.GetType() Is GetType(DriverData)) Then
            Dim src As DriverData = CommandCopyDataArray.FirstOrDefault()
            Dim dst As DriverData = CommandCopyDataArray.LastOrDefault()

            If src IsNot Nothing AndAlso dst IsNot Nothing Then
                If (src.Level = CommandsLevels.LEVEL_COMMANDS AndAlso dst.Level = CommandsLevels.LEVEL_COMMANDS) Then 'command level
                    Dim srcGroupType As CommandsTreeXml.CommandGroupTypes = GetRootType(src)
                    Dim dstGroupType As CommandsTreeXml.CommandGroupTypes = GetRootType(dst)
                    If (srcGroupType = dstGroupType) Then
                        Try
                            Dim srcCommandShared As CommandsTreeXml.CommandId = If(TypeOf src.TreeNodeObject Is CommandsTreeXml.CommandId, CType(src.TreeNodeObject, CommandsTreeXml.CommandId), Nothing)
                            Dim dstCommandShared As CommandsTreeXml.CommandId = If(TypeOf dst.TreeNodeObject Is CommandsTreeXml.CommandId, CType(dst.TreeNodeObject, CommandsTreeXml.CommandId), Nothing)
                            Dim srcCommandNonShared As Command = If(TypeOf src.TreeNodeObject Is Command, CType(src.TreeNodeObject, Command), Nothing)
                            Dim dstCommandNonShared As Command = If(TypeOf dst.TreeNodeObject Is Command, CType(dst.TreeNodeObject, Command), Nothing)

                            If (src.Parent.Parent.Index <> dst.Parent.Parent.Index) Then
                                If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("You can copy commands only to the same type", String.Empty)
                            ElseIf (src Is dst) Then
                                If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("You cannot copy commands to the same node", String.Empty)
                            Else
                                Dim msg_result = DriversGlobals.GetDialogMessageResult IsNot Nothing AndAlso DriversGlobals.GetDialogMessageResult.Invoke(String.Empty, "Do you want to copy " & src.Name & " Command to " & dst.Name & "?")
                                If msg_result Then
                                    If srcGroupType = CommandsTreeXml.CommandGroupTypes.SerialIR Then
                                        CopySerialIR(src, dst, srcCommandShared, dstCommandShared, srcCommandNonShared, dstCommandNonShared)
                                    ElseIf srcGroupType = CommandsTreeXml.CommandGroupTypes.Tables Then
                                        CopyTable(src, dst, srcCommandShared, dstCommandShared, srcCommandNonShared, dstCommandNonShared)
                                    ElseIf srcGroupType = CommandsTreeXml.CommandGroupTypes.Queries Then
                                        CopyQuery(src, dst, srcCommandShared, dstCommandShared)
                                    End If
                                    ' The tree is rebuilt keeping the selection, which the copy
                                    ' helpers may have moved to the destination.
                                    InitCommandsTree(True)
                                End If
                            End If

                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a command, table or query named newCommandName for the selected root and returns the
    ''' name used, or Nothing when it is refused or an exception occurs. With correctNewName, a name
    ''' already used gets "_New" appended until free, as in "Power" becoming "Power_New"; otherwise
    ''' the user is told and Nothing is returned.
    ''' </summary>
    Private Function CreateNewCommand(ByVal newCommandName As String, correctNewName As Boolean) As String
        Dim retValue As String = String.Empty
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim nameType As String = GetNameType(root_type)
            newCommandName = CheckNewCommandNameByCommandTree(newCommandName, correctNewName)
            If (newCommandName Is Nothing) Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(newCommandName) OrElse newCommandName = "QUERY" Then
                If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", "Illegal " & nameType & " name.")
                Return Nothing
            End If
            ' Serial, IR and reply commands must also be free in the revision. The new command's
            ' kind comes from the root above the selected node, and it is added through a
            ' DriverFile with overwrite mode set to all.
            If root_type = CommandsTreeXml.CommandGroupTypes.SerialIR Then
                newCommandName = CheckNewCommandNameByCurrentRevision(newCommandName, correctNewName)
                If (newCommandName Is Nothing) Then
                    Return Nothing
                End If
                'serial, IR or serial-reply
                Dim drvFile As DriverFile = New DriverFile
                drvFile.Vendor = _currentVendor.GetName()
                drvFile.Device = _currentDevice.GetName()
                drvFile.Revision = _currentRevision.GetName()

                Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_ALL)
                drvFile.Commands = New List(Of Command)
                Dim newCmd = New Command(newCommandName)
                newCmd.IsSerialReply = (SelectedDriverData.GetLastParent().Index = TreeRoots.Serial_Replies)
                newCmd.IsIR = (SelectedDriverData.GetLastParent().Index = TreeRoots.IR)
                drvFile.Commands.Add(newCmd)
                _currentRevision.AddCommands(drvFile)
            ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Tables Then
                ' A table name must be new within the selected group. The table starts with one
                ' row named with "_0", so table "Inputs" creates command "Inputs_0" with
                ' CommandTable "Inputs" and index 0.
                For Each child In SelectedDriverData.Children
                    If child.Name.Equals(newCommandName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", nameType & " name exists in the group '" & SelectedDriverData.Name & "'")
                        Return Nothing
                    End If
                Next
                Dim newCommandNameFirst As String = newCommandName & "_0"
                Dim newCmd = New Command(newCommandNameFirst)
                _currentRevision.Commands.Add(newCmd)
                newCmd.CommandTable = newCommandName
                newCmd.CommandTableIndex = 0
            ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Queries Then
                ' AddQuery returning False is treated as a name already in use, and the message
                ' names the shared group that holds it when there is one.
                If (Not _currentRevision.AddQuery(newCommandName.Trim())) Then
                    Dim groupname = _tree.GetCommandGroupByCommandName(newCommandName, root_type)
                    If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", nameType & " name exists" & If(Not String.IsNullOrEmpty(groupname), " in the group '" & groupname & "'", ""))
                    Return Nothing
                End If
            End If
            Return newCommandName
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#Region "Commands"

    ''' <summary>
    ''' Checks the name against the commands tree for the selected root type. With correctNewName it
    ''' recurses with "_New" appended, so "Power" may become "Power_New" and then "Power_New_New";
    ''' otherwise it reports the clash and returns Nothing.
    ''' </summary>
    Private Function CheckNewCommandNameByCommandTree(ByVal newCommandName As String, ByVal correctNewName As Boolean) As String
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim nameType As String = GetNameType(root_type)
            If Not _tree.GetCommandByName(newCommandName, root_type) Is Nothing Then
                If correctNewName Then
                    Return CheckNewCommandNameByCommandTree(newCommandName & "_New", correctNewName)
                End If
                Dim groupname = _tree.GetCommandGroupByCommandName(newCommandName, root_type)
                If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", nameType & " exists" & If(Not String.IsNullOrEmpty(groupname), " in the group '" & groupname & "'", ""))
                Return Nothing
            End If
            Return newCommandName
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the name against the revision's commands of the same kind. Parent.Index is read as
    ''' the root, which holds when a group node is selected, as it is when adding a command. The
    ''' "_New" recursion works as in the tree check.
    ''' </summary>
    Private Function CheckNewCommandNameByCurrentRevision(ByVal newCommandName As String, ByVal correctNewName As Boolean) As String
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim nameType As String = GetNameType(root_type)
            If Not _currentRevision.GetCommandByName(newCommandName, SelectedDriverData.Parent.Index = TreeRoots.IR, SelectedDriverData.Parent.Index = TreeRoots.Serial_Replies, True) Is Nothing Then
                If correctNewName Then
                    Return CheckNewCommandNameByCurrentRevision(newCommandName & "_New", correctNewName)
                End If
                Dim groupname = _tree.GetCommandGroupByCommandName(newCommandName, root_type)
                If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", nameType & " name exists" & If(Not String.IsNullOrEmpty(groupname), " in the group '" & groupname & "'", ""))
                Return Nothing
            End If
            Return newCommandName
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Root type of the selected node; SelectedDriverData must not be Nothing.
    ''' </summary>
    Private Function GetRootType() As CommandsTreeXml.CommandGroupTypes
        Return GetRootType(SelectedDriverData)
    End Function

    ''' <summary>
    ''' Tables and Queries roots map to their own types and the three command roots to SerialIR. For
    ''' a root-level node neither branch runs and the enum's default value is returned.
    ''' </summary>
    Private Function GetRootType(ByVal drvrData As DriverData) As CommandsTreeXml.CommandGroupTypes
        Dim root_type As CommandsTreeXml.CommandGroupTypes
        If drvrData.Level = CommandsLevels.LEVEL_COMMANDS Then
            root_type = If(drvrData.Parent.Parent.Index = TreeRoots.Tables, CommandsTreeXml.CommandGroupTypes.Tables, If(drvrData.Parent.Parent.Index = TreeRoots.Queries, CommandsTreeXml.CommandGroupTypes.Queries, CommandsTreeXml.CommandGroupTypes.SerialIR))
        ElseIf drvrData.Level = CommandsLevels.LEVEL_GROUPS Then
            root_type = If(drvrData.Parent.Index = TreeRoots.Tables, CommandsTreeXml.CommandGroupTypes.Tables, If(drvrData.Parent.Index = TreeRoots.Queries, CommandsTreeXml.CommandGroupTypes.Queries, CommandsTreeXml.CommandGroupTypes.SerialIR))
        End If
        Return root_type
    End Function

    ''' <summary>
    ''' Returns an empty string for a root-level node.
    ''' </summary>
    Private Function GetCurrentGroupName() As String
        Dim groupName_ As String = String.Empty
        If SelectedDriverData.Level = CommandsLevels.LEVEL_COMMANDS Then
            groupName_ = SelectedDriverData.Parent.Name
        ElseIf SelectedDriverData.Level = CommandsLevels.LEVEL_GROUPS Then
            groupName_ = SelectedDriverData.Name
        End If
        Return groupName_
    End Function

    ''' <summary>
    ''' The word used in dialog titles and messages for the selected root type.
    ''' </summary>
    Private Function GetNameType(ByVal root_type As CommandsTreeXml.CommandGroupTypes) As String
        Dim nameType As String = "Command"
        If (root_type = CommandsTreeXml.CommandGroupTypes.Tables) Then nameType = "Table"
        If (root_type = CommandsTreeXml.CommandGroupTypes.Queries) Then nameType = "Query"
        Return nameType
    End Function

    ''' <summary>
    ''' Nothing when the selected node is shared or a group; the caller decides per case.
    ''' </summary>
    Private Function GetSelectedCommandNonShared() As Command
        Return If(TypeOf SelectedDriverData.TreeNodeObject Is Command, CType(SelectedDriverData.TreeNodeObject, Command), Nothing)
    End Function

    Private Function GetSelectedCommandShared() As CommandsTreeXml.CommandId
        Return If(TypeOf SelectedDriverData.TreeNodeObject Is CommandsTreeXml.CommandId, CType(SelectedDriverData.TreeNodeObject, CommandsTreeXml.CommandId), Nothing)
    End Function

    ''' <summary>
    ''' Copies command bytes between two nodes of the same command root. The source is the
    ''' device-specific command or the shared command's info for that root. A device-specific
    ''' destination takes the content but keeps its own description; a shared destination gets the
    ''' content in the slot matching the source's kind, creating it when missing. The selection
    ''' moves to the destination when it asks for focus.
    ''' </summary>
    Private Sub CopySerialIR(ByVal src As DriverData, ByVal dst As DriverData, ByVal srcCommandShared As CommandsTreeXml.CommandId, ByVal dstCommandShared As CommandsTreeXml.CommandId, ByVal srcCommandNonShared As Command, ByVal dstCommandNonShared As Command)
        Dim srcCommand As Command = Nothing
        Dim dstCommand As Command = Nothing
        If srcCommandNonShared IsNot Nothing Then
            srcCommand = srcCommandNonShared
        ElseIf srcCommandShared IsNot Nothing Then
            If src.Parent.Parent.Index = TreeRoots.Serial AndAlso srcCommandShared.CommandInfoSerial IsNot Nothing Then
                srcCommand = srcCommandShared.CommandInfoSerial
            ElseIf src.Parent.Parent.Index = TreeRoots.IR AndAlso srcCommandShared.CommandInfoIR IsNot Nothing Then
                srcCommand = srcCommandShared.CommandInfoIR
            ElseIf src.Parent.Parent.Index = TreeRoots.Serial_Replies AndAlso srcCommandShared.CommandInfoSerialReply IsNot Nothing Then
                srcCommand = srcCommandShared.CommandInfoSerialReply
            End If
        End If
        If srcCommand IsNot Nothing Then
            If dstCommandNonShared IsNot Nothing Then
                Dim prevDescription As String = dstCommandNonShared.Description
                dstCommandNonShared.CopyFrom(srcCommand)
                dstCommandNonShared.Description = prevDescription
                dstCommand = dstCommandNonShared
            ElseIf dstCommandShared IsNot Nothing Then
                If srcCommand.IsIR Then
                    dstCommandShared.CommandInfoIR = DoCopyCommand(srcCommand, dstCommandShared.CommandInfoIR, dstCommandShared.Name)
                    dstCommand = dstCommandShared.CommandInfoIR
                ElseIf srcCommand.IsSerialReply Then
                    dstCommandShared.CommandInfoSerialReply = DoCopyCommand(srcCommand, dstCommandShared.CommandInfoSerialReply, dstCommandShared.Name)
                    dstCommand = dstCommandShared.CommandInfoSerialReply
                Else
                    dstCommandShared.CommandInfoSerial = DoCopyCommand(srcCommand, dstCommandShared.CommandInfoSerial, dstCommandShared.Name)
                    dstCommand = dstCommandShared.CommandInfoSerial
                End If
            End If
        End If
        If (srcCommand IsNot Nothing) AndAlso (dstCommand IsNot Nothing) AndAlso dst.IsFocusRequired Then
            src.IsSelected = False
            dst.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' An existing destination keeps its description after the copy. A missing one is created from
    ''' the source, takes the shared entry's name as its description and is added to the revision,
    ''' so the next build can attach it to that entry.
    ''' </summary>
    Private Function DoCopyCommand(ByVal srcCmd As Command, ByVal dstCommand As Command, ByVal dstName As String) As Command
        If dstCommand IsNot Nothing Then
            Dim prevDescription As String = dstCommand.Description
            dstCommand.CopyFrom(srcCmd)
            dstCommand.Description = prevDescription
        Else
            dstCommand = New Command(srcCmd)
            dstCommand.Description = dstName
            _currentRevision.Commands.Add(dstCommand)
        End If
        Return dstCommand
    End Function

    ''' <summary>
    ''' Copies a whole table. For a shared source the first non-empty info in IR, serial, reply
    ''' order provides the table name. A device-specific destination keeps its position in the
    ''' revision; a shared one gets its rows appended.
    ''' </summary>
    Private Sub CopyTable(ByVal src As DriverData, ByVal dst As DriverData, ByVal srcCommandShared As CommandsTreeXml.CommandId, ByVal dstCommandShared As CommandsTreeXml.CommandId, ByVal srcCommandNonShared As Command, ByVal dstCommandNonShared As Command)
        Dim srcCommand As Command = Nothing
        Dim dstCommand As Command = Nothing
        If srcCommandNonShared IsNot Nothing Then
            srcCommand = srcCommandNonShared
        ElseIf srcCommandShared IsNot Nothing Then
            If srcCommandShared.CommandInfoIR IsNot Nothing Then
                srcCommand = srcCommandShared.CommandInfoIR
            ElseIf srcCommandShared.CommandInfoSerial IsNot Nothing Then
                srcCommand = srcCommandShared.CommandInfoSerial
            ElseIf srcCommandShared.CommandInfoSerialReply IsNot Nothing Then
                srcCommand = srcCommandShared.CommandInfoSerialReply
            End If
        End If
        If srcCommand IsNot Nothing Then
            If (dstCommandNonShared IsNot Nothing) Then
                Call DoCopyTable(src, dst, srcCommand.CommandTable, dstCommandNonShared.CommandTable, True)
            ElseIf dstCommandShared IsNot Nothing Then
                Call DoCopyTable(src, dst, srcCommand.CommandTable, dstCommandShared.Name, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the destination table's rows with renamed copies of the source rows. The position
    ''' of the destination's "_0" row is taken before removal so the first copied row can return
    ''' there; later rows are appended. With source "A" and destination "B", "A_0" and "A_1" become
    ''' "B_0" and "B_1".
    ''' </summary>
    Private Sub DoCopyTable(ByVal src As DriverData, ByVal dst As DriverData, ByVal srcTableName As String, ByVal dstTableName As String, ByVal saveIndex As Boolean)
        Dim dstIndex As Integer = _currentRevision.GetCommands.IndexOf(_currentRevision.GetCommandByName(dstTableName & "_0", False, False, True))
        _currentRevision.RemoveTable(dstTableName)
        Dim srcCommands As List(Of Command) = _currentRevision.GetTableCommands(srcTableName, True)
        For i = 0 To srcCommands.Count - 1
            Dim currentcmnd As New Command(srcCommands(i))
            currentcmnd.Description = currentcmnd.Description.Replace(srcTableName, dstTableName)
            currentcmnd.CommandTable = dstTableName
            If (i = 0 AndAlso saveIndex) Then
                _currentRevision.Commands.Insert(dstIndex, currentcmnd)
            Else
                _currentRevision.Commands.Add(currentcmnd)
            End If
        Next
        If dst.IsFocusRequired Then
            src.IsSelected = False
            dst.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' Copies a query onto another, taking the source from a device-specific Query or from a shared
    ''' entry's attached query. A device-specific destination keeps its position; a shared one is
    ''' added through AddQuery.
    ''' </summary>
    Private Sub CopyQuery(ByVal src As DriverData, ByVal dst As DriverData, ByVal srcCommandShared As CommandsTreeXml.CommandId, ByVal dstCommandShared As CommandsTreeXml.CommandId)
        Dim srcQuery_ As Query = If(TypeOf src.TreeNodeObject Is Query, CType(src.TreeNodeObject, Query), Nothing)
        Dim dstQuery_ As Query = If(TypeOf dst.TreeNodeObject Is Query, CType(dst.TreeNodeObject, Query), Nothing)
        Dim srcQuery As Query = Nothing
        Dim srcCommand As Command = Nothing
        If srcQuery_ IsNot Nothing Then
            srcQuery = srcQuery_
        ElseIf srcCommandShared IsNot Nothing Then
            If srcCommandShared.CommandInfoQuery IsNot Nothing Then
                srcQuery = srcCommandShared.CommandInfoQuery
            End If
        End If
        If srcQuery IsNot Nothing Then
            If dstQuery_ IsNot Nothing Then
                DoCopyQuery(src, dst, srcQuery, dstQuery_.QueryName, True)
            ElseIf dstCommandShared IsNot Nothing Then
                DoCopyQuery(src, dst, srcQuery, dstCommandShared.Name, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The destination's position is read before RemoveQuery so the renamed copy can be inserted at
    ''' the same place when saveIndex is set.
    ''' </summary>
    Private Sub DoCopyQuery(ByVal src As DriverData, ByVal dst As DriverData, ByVal srcQuery As Query, ByVal dstQueryName As String, ByVal saveIndex As Boolean)
        Dim dstQuery As Query = _currentRevision.GetQuery(dstQueryName)
        Dim dstIndex As Integer = _currentRevision.Queries.IndexOf(dstQuery)
        _currentRevision.RemoveQuery(dstQueryName)
        Dim currentQuery_ As Query = New Query(srcQuery)
        currentQuery_.QueryName = dstQueryName
        If (saveIndex) Then
            _currentRevision.Queries.Insert(dstIndex, currentQuery_)
        Else
            _currentRevision.AddQuery(currentQuery_)
        End If
        If dst.IsFocusRequired Then
            src.IsSelected = False
            dst.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' For a shared command, the info for the selected root loses its bytes and is removed from the
    ''' revision, so the entry returns to having no content; nothing happens when there is no such
    ''' info. A device-specific command only loses its bytes and stays in the tree.
    ''' </summary>
    Private Sub DoClear(ByVal selgroup As KConfig3.CommandsTreeXml.CommandGroup, ByVal selectedCommandShared As KConfig3.CommandsTreeXml.CommandId, ByVal selectedCommandNonShared As KConfig3.Command)
        If selgroup IsNot Nothing Then
            Dim selCommand As Command = Nothing
            If selectedCommandShared IsNot Nothing Then
                If SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial Then
                    selCommand = selectedCommandShared.CommandInfoSerial
                ElseIf SelectedDriverData.Parent.Parent.Index = TreeRoots.IR Then
                    selCommand = selectedCommandShared.CommandInfoIR
                ElseIf SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies Then
                    selCommand = selectedCommandShared.CommandInfoSerialReply
                End If
            End If
            If selCommand Is Nothing Then Return

            selCommand.Bytes = Nothing
            Call _currentRevision.GetCommands.Remove(selCommand)
        ElseIf selectedCommandNonShared IsNot Nothing Then
            selectedCommandNonShared.Bytes = Nothing
        End If
    End Sub  'DoClear

    ''' <summary>
    ''' Validates the name and syntax, then writes the parsed syntax into the selected command. A
    ''' shared entry without info for the current root gets a new command of that kind named from
    ''' the panel and added through a DriverFile. A device-specific command can also be renamed, but
    ''' only to a name not used by a same-kind revision command or by the first shared group.
    ''' </summary>
    Private Sub DoSetCommand(ByVal nametype As String, ByVal selgroup As KConfig3.CommandsTreeXml.CommandGroup, ByVal selectedCommandShared As KConfig3.CommandsTreeXml.CommandId, ByVal selectedCommandNonShared As KConfig3.Command, ByVal limitLength As Boolean)
        If Not DriverViewUtl.ValidateCommandName(CommandInfoModel.CommandName, limitLength) Then
            Return
        End If
        If String.IsNullOrEmpty(CommandInfoModel.CommandName) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nametype & " Error", "Illegal " & nametype & " name.")
            Return
        End If
        If String.IsNullOrEmpty(CommandInfoModel.CommandSyntax) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Command Syntax Error", "Illegal Command Syntax.")
            Return
        End If
        If (selgroup IsNot Nothing) Then
            Dim selCommand As Command = Nothing
            If selectedCommandShared IsNot Nothing Then
                If SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial Then
                    selCommand = selectedCommandShared.CommandInfoSerial
                ElseIf SelectedDriverData.Parent.Parent.Index = TreeRoots.IR Then
                    selCommand = selectedCommandShared.CommandInfoIR
                ElseIf SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies Then
                    selCommand = selectedCommandShared.CommandInfoSerialReply
                End If
            End If
            If selCommand Is Nothing Then
                If Not String.IsNullOrEmpty(CommandInfoModel.CommandSyntax) Then
                    If Not _currentRevision.GetCommandByName(CommandInfoModel.CommandName, SelectedDriverData.Parent.Parent.Index = TreeRoots.IR, SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies, True) Is Nothing Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nametype & " Error", nametype & " name exists.")
                        Return
                    End If
                End If

                Dim drvFile As DriverFile = New DriverFile
                drvFile.Vendor = _currentVendor.GetName()
                drvFile.Device = _currentDevice.GetName()
                drvFile.Revision = _currentRevision.GetName()

                Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_ALL)
                drvFile.Commands = New List(Of Command)
                selCommand = New Command(CommandInfoModel.CommandName)
                selCommand.IsSerialReply = (SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies)
                selCommand.IsIR = (SelectedDriverData.Parent.Parent.Index = TreeRoots.IR)
                ' Parsed from the mixed text format in the panel into the byte array stored on the
                ' command.
                selCommand.Bytes = Drivers.MixList2Bytes(CommandInfoModel.CommandSyntax, False, True)
                drvFile.Commands.Add(selCommand)
                Call _currentRevision.AddCommands(drvFile)
            Else
                selCommand.Bytes = Drivers.MixList2Bytes(CommandInfoModel.CommandSyntax, False, True)
            End If
        ElseIf selectedCommandNonShared IsNot Nothing Then
            ' The rename check passes False as the last lookup argument, where the other revision
            ' lookups in this class pass True.
            If Not CommandInfoModel.CommandName.Equals(selectedCommandNonShared.GetName()) Then
                Dim isIR_ As Boolean = SelectedDriverData.Parent.Parent.Index = TreeRoots.IR
                Dim isSerialReply As Boolean = SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies
                If Not _currentRevision.GetCommandByName(CommandInfoModel.CommandName, isIR_, isSerialReply, False) Is Nothing OrElse IsCommandNameExists() Then
                    If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Command Name Error", "Command Name Exists.")
                    Return
                End If
                selectedCommandNonShared.SetName(CommandInfoModel.CommandName)
            End If
            selectedCommandNonShared.Bytes = Drivers.MixList2Bytes(CommandInfoModel.CommandSyntax, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Asks for a name and creates the item under the selected root. A cancelled dialog returns
    ''' Nothing and creates nothing, but the tree is still rebuilt. Keeping the selection of a group
    ''' falls back to its last command, which is the one just added.
    ''' </summary>
    Private Sub AddCommand() Implements IMainDriverEditorModel.AddCommand
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim nameType As String = GetNameType(root_type)
            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim newCommandName = DriversGlobals.ShowInputBoxDialog.Invoke("Add " & nameType, String.Empty, String.Empty)
                If (newCommandName IsNot Nothing) Then
                    CreateNewCommand(newCommandName, False)
                End If
            End If
            InitCommandsTree(True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, removes the selected item from the revision: only device-specific
    ''' commands under the command roots, every row of a table, or a query by name. Shared commands
    ''' are never removed here. The tree is rebuilt keeping the position.
    ''' </summary>
    Private Sub DeleteCommand() Implements IMainDriverEditorModel.DeleteCommand
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim nameType As String = GetNameType(root_type)
            Dim selectedCommandNonShared As Command = GetSelectedCommandNonShared()
            If DriversGlobals.GetDialogMessageResult IsNot Nothing AndAlso DriversGlobals.GetDialogMessageResult.Invoke(String.Empty, "Are you sure you want to delete this " & nameType & "?") Then
                If root_type = CommandsTreeXml.CommandGroupTypes.SerialIR Then
                    If (selectedCommandNonShared IsNot Nothing) Then
                        _currentRevision.GetCommands.Remove(selectedCommandNonShared)
                    End If
                ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Tables Then
                    _currentRevision.RemoveTable(SelectedDriverData.Name)
                ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Queries Then
                    _currentRevision.RemoveQuery(SelectedDriverData.Name)
                End If
            End If
            InitCommandsTree(True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected item under a new name. For a command, the device-specific command or
    ''' every existing info of the shared entry is copied and renamed, and the new description is
    ''' used to select it after the rebuild. Tables copy every row with the old name replaced;
    ''' queries copy the query. For tables and queries the name stays empty, so the old position is
    ''' kept.
    ''' </summary>
    Private Sub DuplicateCommand() Implements IMainDriverEditorModel.DuplicateCommand
        Try
            Dim nameStr As String = String.Empty
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim nameType As String = GetNameType(root_type)
            Dim groupName_ As String = GetCurrentGroupName()
            Dim selectedGroup As CommandsTreeXml.CommandGroup = _tree.GetGroupByName(groupName_, root_type)
            Dim selectedCommandNonShared As Command = GetSelectedCommandNonShared()
            Dim selectedCommandShared As CommandsTreeXml.CommandId = GetSelectedCommandShared()

            If DriversGlobals.ShowInputBoxDialog IsNot Nothing Then
                Dim newCommandName = DriversGlobals.ShowInputBoxDialog.Invoke("Duplicated " & nameType, String.Empty, String.Empty)
                If (newCommandName IsNot Nothing) Then
                    If String.IsNullOrEmpty(newCommandName) Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", "Illegal " & nameType & " name.")
                        Return
                    End If
                    ' The name must be free among the revision's commands of the same kind before
                    ' any copy is made.
                    If root_type = CommandsTreeXml.CommandGroupTypes.SerialIR Then
                        If Not _currentRevision.GetCommandByName(newCommandName, SelectedDriverData.Parent.Parent.Index = TreeRoots.IR, SelectedDriverData.Parent.Parent.Index = TreeRoots.Serial_Replies, True) Is Nothing Then
                            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(nameType & " Error", nameType & " Name Exists.")
                            Return
                        End If
                        Dim drvFile As DriverFile = New DriverFile
                        drvFile.Vendor = _currentVendor.GetName()
                        drvFile.Device = _currentDevice.GetName()
                        drvFile.Revision = _currentRevision.GetName()

                        Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_ALL)
                        drvFile.Commands = New List(Of Command)
                        Dim newCommand As Command = Nothing
                        If (selectedGroup Is Nothing) Then
                            newCommand = New Command(selectedCommandNonShared)
                            newCommand.Description = newCommandName
                            drvFile.Commands.Add(newCommand)
                        Else
                            If selectedCommandShared.CommandInfoSerial IsNot Nothing Then
                                newCommand = New Command(selectedCommandShared.CommandInfoSerial)
                                newCommand.Description = newCommandName
                                drvFile.Commands.Add(newCommand)
                            End If
                            If selectedCommandShared.CommandInfoIR IsNot Nothing Then
                                newCommand = New Command(selectedCommandShared.CommandInfoIR)
                                newCommand.Description = newCommandName
                                drvFile.Commands.Add(newCommand)
                            End If
                            If selectedCommandShared.CommandInfoSerialReply IsNot Nothing Then
                                newCommand = New Command(selectedCommandShared.CommandInfoSerialReply)
                                newCommand.Description = newCommandName
                                drvFile.Commands.Add(newCommand)
                            End If
                        End If
                        _currentRevision.AddCommands(drvFile)
                        nameStr = newCommand.Description
                    ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Tables Then
                        ' A table name is in use when the revision already has any row for it.
                        If _currentRevision.GetTableCommands(newCommandName, True).Count > 0 Then
                            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Table Name Error", "Table Name Exists.")
                            Return
                        End If

                        Dim oldName = SelectedDriverData.Name
                        Dim cmnds = _currentRevision.GetTableCommands(oldName, True)
                        For Each cmnd In cmnds
                            Dim newCmnd = New Command(cmnd)
                            newCmnd.Description = newCmnd.Description.Replace(oldName, newCommandName)
                            newCmnd.CommandTable = newCommandName
                            _currentRevision.Commands.Add(newCmnd)
                        Next
                    ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Queries Then
                        If Not _currentRevision.GetQuery(newCommandName) Is Nothing Then
                            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Query Name Error", "Query Name Exists.")
                            Return
                        End If
                        Dim newQuery As Query = New Query(newCommandName)
                        Dim currentQuery_ As Query = CType(SelectedDriverData.TreeNodeObject, Query)

                        If (currentQuery_ IsNot Nothing) Then newQuery = New Query(currentQuery_)
                        newQuery.QueryName = newCommandName
                        _currentRevision.AddQuery(newQuery)
                    End If
                End If
            End If
            InitCommandsTree(True, 0, False, nameStr)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected item one place up by reordering the revision, then rebuilds and selects
    ''' the position above. The previous sibling's index is read before removal; since it is above
    ''' the item, removal does not shift it. With [A, B, C] and C selected, B is at 1, removing C
    ''' gives [A, B], inserting at 1 gives [A, C, B].
    ''' </summary>
    Private Sub UpCommand() Implements IMainDriverEditorModel.UpCommand
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim moveBy As Integer = 0
            Dim selectedCommandNonShared As Command = GetSelectedCommandNonShared()
            If root_type = CommandsTreeXml.CommandGroupTypes.SerialIR Then
                Dim cmnd As Command = CType(SelectedDriverData.PrevNode.TreeNodeObject, Command)
                Dim index = _currentRevision.GetCommands().IndexOf(cmnd)
                _currentRevision.GetCommands().Remove(selectedCommandNonShared)
                _currentRevision.GetCommands().Insert(index, selectedCommandNonShared)
            ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Queries Then
                Dim cmnd As Query = CType(SelectedDriverData.TreeNodeObject, Query)
                Dim cmndPrev As Query = CType(SelectedDriverData.PrevNode.TreeNodeObject, Query)
                Dim index = _currentRevision.Queries.IndexOf(cmndPrev)
                _currentRevision.RemoveQuery(SelectedDriverData.Name)
                _currentRevision.Queries.Insert(index, cmnd)
            ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Tables Then
                ' Tables are moved by their "_0" row only, so other rows keep their places in the
                ' revision.
                Dim cmnd As Command = _currentRevision.GetCommandByName(String.Concat(SelectedDriverData.Name, "_0"), False, False, True)
                Dim cmndPrev As Command = _currentRevision.GetCommandByName(String.Concat(SelectedDriverData.PrevNode.Name, "_0"), False, False, True)
                Dim index = _currentRevision.GetCommands().IndexOf(cmndPrev)
                _currentRevision.GetCommands().Remove(cmnd)
                _currentRevision.GetCommands().Insert(index, cmnd)
            End If
            moveBy = -1
            InitCommandsTree(True, moveBy)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected item one place down. The next sibling's index is read before removal, and
    ''' removing the item shifts that sibling back by one, so inserting at the old index places the
    ''' item after it. With [A, B, C] and A selected, B is at 1, removing A gives [B, C], inserting
    ''' at 1 gives [B, A, C].
    ''' </summary>
    Private Sub DownCommand() Implements IMainDriverEditorModel.DownCommand
        Try
            Dim root_type As CommandsTreeXml.CommandGroupTypes = GetRootType()
            Dim moveBy As Integer = 0
            Dim selectedCommandNonShared As Command = GetSelectedCommandNonShared()
            If root_type = CommandsTreeXml.CommandGroupTypes.SerialIR Then
                Dim cmnd As Command = CType(SelectedDriverData.NextNode.TreeNodeObject, Command)
                Dim index = _currentRevision.GetCommands().IndexOf(cmnd)
                _currentRevision.GetCommands().Remove(selectedCommandNonShared)
                _currentRevision.GetCommands().Insert(index, selectedCommandNonShared)
            ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Queries Then
                Dim cmnd As Query = CType(SelectedDriverData.TreeNodeObject, Query)
                Dim cmndNext As Query = CType(SelectedDriverData.NextNode.TreeNodeObject, Query)
                Dim index = _currentRevision.Queries.IndexOf(cmndNext)
                _currentRevision.RemoveQuery(SelectedDriverData.Name)
                _currentRevision.Queries.Insert(index, cmnd)
            ElseIf root_type = CommandsTreeXml.CommandGroupTypes.Tables Then
                Dim cmnd As Command = _currentRevision.GetCommandByName(String.Concat(SelectedDriverData.Name, "_0"), False, False, True)
                Dim cmndNext As Command = _currentRevision.GetCommandByName(String.Concat(SelectedDriverData.NextNode.Name, "_0"), False, False, True)
                Dim index = _currentRevision.GetCommands().IndexOf(cmndNext)
                _currentRevision.GetCommands().Remove(cmnd)
                _currentRevision.GetCommands().Insert(index, cmnd)
            End If
            moveBy = 1
            InitCommandsTree(True, moveBy)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the commands tree editor on the current tree; on a positive result the hierarchy,
    ''' device types and tree are reloaded from _drivers.
    ''' </summary>
    Private Sub EditCommand() Implements IMainDriverEditorModel.EditCommand
        If DriverViewUtl.GetDriverCommandsTreeEditorDialogResult.Invoke(New DriverCommandsTreeEditorManager(_tree)) Then
            InitializeHirarchy()
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick another revision at revision level, starting from the current one. On Yes
    ''' the current vendor, device and revision are replaced and shown; _selectedDriver is left as
    ''' it was.
    ''' </summary>
    Private Sub ShowDriversTreeDlg()
        Dim dtDlg As KConfig3.DriversTreeDlg = KConfig3.Drivers.DriversTreeDlg
        Dim currVendorName As String = If(_currentVendor IsNot Nothing, _currentVendor.GetName(), String.Empty)
        Dim currDeviceName As String = If(_currentDevice IsNot Nothing, _currentDevice.GetName(), String.Empty)
        Dim currRevisionName As String = If(_currentRevision IsNot Nothing, _currentRevision.GetName(), String.Empty)

        Dim result_ = dtDlg.ShowDialog(New KConfig3.DriverTreeNode(currVendorName, currDeviceName, currRevisionName), False, KConfigData.DriverLevels.REVISION_LEVEL, True, True, True)
        If (result_ = Windows.Forms.DialogResult.Yes) Then
            If (dtDlg.GetSelectedDriver() IsNot Nothing) Then
                Dim driverTree As KConfig3.DriverTreeNode = dtDlg.GetSelectedDriver()
                _currentRevision = driverTree.GetRevision()
                _currentDevice = driverTree.GetDevice()
                _currentVendor = driverTree.GetVendor()
                InitializeDriver()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the chosen type in the revision, uses it as the group filter and rebuilds with the
    ''' default selection.
    ''' </summary>
    Private Sub DeviceTypesSelectionChanged()
        _currentRevision.DeviceType = DetailsAndSettingsModel.SelectedDeviceType
        _currentDeviceType = DetailsAndSettingsModel.SelectedDeviceType
        InitCommandsTree()
    End Sub

    Private Sub RevisionDateChanged()
        _currentRevision.CreationDate = DetailsAndSettingsModel.RevisionDate
    End Sub

    Private Sub SelectedSerialBaudRateChanged()
        _currentRevision.SerialSettings.BaudRate = DetailsAndSettingsModel.SelectedSerialBaudRate
    End Sub

    Private Sub SelectedSerialDataBitChanged()
        _currentRevision.SerialSettings.DataBits = DetailsAndSettingsModel.SelectedSerialDataBit
    End Sub

    ''' <summary>
    ''' Only "None", "Odd" and "Even" change the parity; other text and Nothing leave it unchanged.
    ''' </summary>
    Private Sub SelectedSerialParitiesChanged()
        Dim tmpParity As String = DetailsAndSettingsModel.SelectedSerialParities
        If (tmpParity IsNot Nothing) Then
            If (tmpParity = "None") Then
                _currentRevision.SerialSettings.Parity = SerialParities.NONE
            ElseIf tmpParity = "Odd" Then
                _currentRevision.SerialSettings.Parity = SerialParities.ODD
            ElseIf tmpParity = "Even" Then
                _currentRevision.SerialSettings.Parity = SerialParities.EVEN
            End If
        End If
    End Sub

    Private Sub SelectedSerialStopBitChanged()
        _currentRevision.SerialSettings.StopBits = DetailsAndSettingsModel.SelectedSerialStopBit
    End Sub

    ''' <summary>
    ''' The view's address is stored as text in the revision's own IPAddress type.
    ''' </summary>
    Private Sub EthernetIpAddressChanged()
        _currentRevision.EthernetSettings.IpAddress = New KConfig3.IPAddress(DetailsAndSettingsModel.EthernetIpAddress.ToString())
    End Sub

    Private Sub EthernetPortNumberChanged()
        _currentRevision.EthernetSettings.PortNumber = DetailsAndSettingsModel.EthernetPortNumber
    End Sub

    Private Sub EthernetProtocolChanged()
        ' Any value other than the TCP text, including Nothing, is stored as UDP.
        _currentRevision.EthernetSettings.Protocol = If(DetailsAndSettingsModel.SelectedEthernetProtocol = KConfigData.EthernetProtocol.TCP.ToString(), KConfigData.EthernetProtocol.TCP, KConfigData.EthernetProtocol.UDP)
    End Sub

    ''' <summary>
    ''' A Nothing result means the dialog was cancelled. Otherwise the revision keeps only the
    ''' parameters CopyValidParameters returns, and the command panel's list of parameter names is
    ''' refreshed.
    ''' </summary>
    Private Sub ShowDriverParamSetDlg()
        Dim driverParamSet = DriverViewUtl.GetDriverParamSetDialogResult.Invoke(_currentRevision.ParamSet)
        If driverParamSet IsNot Nothing Then
            _currentRevision.ParamSet = driverParamSet.CopyValidParameters()
            PopulateCommandInfoModelParamList()
        End If
    End Sub

    ''' <summary>
    ''' Gives the command panel the revision's parameter names, or Nothing rather than an empty list
    ''' when there are none.
    ''' </summary>
    Private Sub PopulateCommandInfoModelParamList()
        Dim cmdInfoModel = CommandInfoModel
        If cmdInfoModel IsNot Nothing Then
            cmdInfoModel.ParamList = If(_currentRevision.ParamSet IsNot Nothing AndAlso _currentRevision.ParamSet.DriverParamList IsNot Nothing AndAlso _currentRevision.ParamSet.DriverParamList.Count > 0, (_currentRevision.ParamSet.DriverParamList.Select(Function(x) x.Name).ToList()), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Parses the panel text into bytes and renders it again in the chosen format, checking hex,
    ''' then decimal, then ASCII. When the text does not parse, GetCurrentCommandSyntax returns
    ''' Nothing and the text is left as typed.
    ''' </summary>
    Private Sub UpdateCommandSyntaxFormat()
        Dim commandSyntax As Byte() = GetCurrentCommandSyntax()
        If (commandSyntax IsNot Nothing) Then
            If (CommandInfoModel.IsHex) Then
                CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToHex(commandSyntax)
            ElseIf (CommandInfoModel.IsDecimal) Then
                CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToDecimal(commandSyntax)
            ElseIf (CommandInfoModel.IsAscii) Then
                CommandInfoModel.CommandSyntax = DriversGlobals.BytesVectorToMix(commandSyntax, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parameters are stripped before parsing so they do not count as format errors. Empty text is
    ''' CLEARED; text that does not parse to bytes is FORMAT_ERROR; anything else is SUCCESS_FORMAT.
    ''' </summary>
    Private Sub CommandSyntaxTextChanged()
        Try
            Dim currentCommandSyntax As String = DriverViewUtl.GetCommandSyntaxWithoutParams(CommandInfoModel.CommandSyntax)
            Dim refMixString As Byte() = Drivers.MixList2Bytes(currentCommandSyntax, False, True)
            If (String.IsNullOrEmpty(CommandInfoModel.CommandSyntax)) Then
                CommandInfoModel.CommandSyntaxCurrentState = CommandSyntaxState.CLEARED
            ElseIf (refMixString Is Nothing) Then
                CommandInfoModel.CommandSyntaxCurrentState = CommandSyntaxState.FORMAT_ERROR
            Else
                CommandInfoModel.CommandSyntaxCurrentState = CommandSyntaxState.SUCCESS_FORMAT
            End If
            _driverReadIRCommandManager.IsCurrentCommandNotEmpty = Not String.IsNullOrEmpty(CommandInfoModel.CommandSyntax)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Text holding two consecutive double-quote characters triggers a note before both set and
    ''' clear; the operation continues either way.
    ''' </summary>
    Private Sub SetAndClearCommand(ByVal isClear As Boolean)
        If (CommandInfoModel.CommandSyntax.Contains("""""")) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "Note: Double quotation marks ("") in the middle of the command text will be translated to hexadecimal (0x22)")
        End If
        SetOrClearCommandSyntax(isClear)
    End Sub

#End Region

    ''' <summary>
    ''' Shows the waiting text around a synchronous DoSave, so IsWaiting is False again when Save
    ''' returns.
    ''' </summary>
    Public Sub Save() Implements IMainDriverEditorModel.Save
        WaitingText = "Saving..."
        IsWaiting = True
        DoSave()
        IsWaiting = False
    End Sub

    ''' <summary>
    ''' DoEvents lets the waiting state reach the screen before LoadDefault runs; IsWaiting is not
    ''' reset here.
    ''' </summary>
    Public Sub Cancel() Implements IMainDriverEditorModel.Cancel
        WaitingText = "Reloading..."
        IsWaiting = True
        Windows.Forms.Application.DoEvents()
        Drivers.LoadDefault()
    End Sub

    ''' <summary>
    ''' Disconnects each of the three connections whose type is not ct_none. SetConnection gives all
    ''' three the same object, in which case the same connection may be asked to disconnect more
    ''' than once.
    ''' </summary>
    Public Sub Close() Implements IMainDriverEditorModel.Close
        If _currentConnection IsNot Nothing AndAlso _currentConnection.getConnectionParams().connection_type <> Types.connection_type_e.ct_none Then
            _currentConnection.Disconnect()
        End If
        If _driverTestCommandManager.CurrentConnection IsNot Nothing AndAlso _driverTestCommandManager.CurrentConnection.getConnectionParams().connection_type <> Types.connection_type_e.ct_none Then
            _driverTestCommandManager.CurrentConnection.Disconnect()
        End If
        If _driverReadIRCommandManager.CurrentConnection IsNot Nothing AndAlso _driverReadIRCommandManager.CurrentConnection.getConnectionParams().connection_type <> Types.connection_type_e.ct_none Then
            _driverReadIRCommandManager.CurrentConnection.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Builds the PDF summary from the last tree built and the content flags from that build; it
    ''' does nothing before the first build.
    ''' </summary>
    Public Sub PDFSummaryCommand() Implements IMainDriverEditorModel.PDFSummaryCommand
        If (_commandList Is Nothing) Then
            Return
        End If
        Dim pdfDriver_ As PDFDriver = New PDFDriver()
        pdfDriver_.CreatePDFSummary(_commandList, _currentDeviceType, _currentVendor, _currentDevice, _currentRevision, _hasCommandsSerial, _hasCommandsSerialReply, _hasCommandsIR, _hasTables, _hasQueries, _hasNonSharedCommandsSerial, _hasNonSharedCommandsSerialReply, _hasNonSharedCommandsIR, _hasNonSharedTables, _hasNonSharedQueries)
    End Sub

    ''' <summary>
    ''' Exports the current revision to a driver file chosen by the user. Vendor, device and
    ''' revision must all be present and the revision must hold at least one command. Its date,
    ''' serial settings and queries are copied into a Driver object for the writer, and a failed
    ''' write is reported.
    ''' </summary>
    Public Sub ExportDriverCommand() Implements IMainDriverEditorModel.ExportDriverCommand
        Dim aVendor = _currentVendor
        Dim aDevice = _currentDevice
        Dim aRevision = _currentRevision

        If aVendor Is Nothing Or aDevice Is Nothing Or aRevision Is Nothing Then
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Cannot export file:", "Must select a vendor, device and revision")
            Return
        End If
        If aRevision.GetCommands().Count = 0 Then
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Cannot export file:" & vbCrLf & "No commands in revision", String.Empty)
            Return
        End If

        If DriversGlobals.ShowSaveFileDialog IsNot Nothing Then
            Dim currentDir As String = Environment.CurrentDirectory
            Dim title_ = DriverUtl.GetDriverFileName(aVendor, aDevice, aRevision)
            Dim filename As String = DriversGlobals.ShowSaveFileDialog.Invoke(currentDir, title_, "drv", "Driver Files (*.drv)|*.drv")
            If (filename Is Nothing) Then
                Return
            End If
            Dim aDriver = New Driver()
            aDriver.DriverDate = aRevision.CreationDate
            aDriver.Serial_BaudRate = aRevision.SerialSettings.BaudRate
            aDriver.Serial_DataBits = aRevision.SerialSettings.DataBits
            aDriver.Serial_Parity = aRevision.SerialSettings.Parity
            aDriver.Serial_StopBits = aRevision.SerialSettings.StopBits
            aDriver.Queries = aRevision.Queries
            If Not _drivers.WriteDriverFile(filename, aVendor, aDevice, aRevision, aDriver) Then
                If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Driver file creation failed", String.Empty)
            End If
        End If
    End Sub

#Region "Setters"

    ''' <summary>
    ''' Must be called before Initialize, which reads the revision, device and vendor from this
    ''' node.
    ''' </summary>
    Public Sub SetSelectedDriver(selectDrv As KConfig3.DriverTreeNode)
        _selectedDriver = selectDrv
    End Sub

    ''' <summary>
    ''' Stores the driver set and picks the first sorted vendor, its first device and that device's
    ''' first revision as defaults. With no vendors it returns after storing the set; Initialize
    ''' later replaces these choices with the selected driver's.
    ''' </summary>
    Public Sub SetDrivers(drivers As KConfig3.Drivers)
        Me._drivers = drivers
        If _drivers.Vendors.Count > 0 Then
            _currentVendor = (_drivers.GetSortedVendors()(0))
        Else : Return
        End If
        If (_currentVendor.Devices.Count > 0) Then
            _currentDevice = (_currentVendor.GetDevices()(0))
        End If
        If (_currentDevice.Revisions.Count > 0) Then
            _currentRevision = (_currentDevice.GetRevisions()(0))
        End If

    End Sub

    ''' <summary>
    ''' Keeps the manager and both test panels on the same connection object.
    ''' </summary>
    Public Sub SetConnection(connection As Connection)
        _currentConnection = connection
        _driverTestCommandManager.CurrentConnection = connection
        _driverReadIRCommandManager.CurrentConnection = connection
    End Sub

    Public Function GetConnection() As Connection
        Return _currentConnection
    End Function

#End Region

    Public Sub ConvertCommandToPronto()
    End Sub

    ''' <summary>
    ''' Returns the group name of the first command node with this name, searching roots in order,
    ''' or an empty string when none matches or no tree is built.
    ''' </summary>
    Public Function GetGroupNameByCommand(ByVal commandName As String) As String
        Dim groupName As String = String.Empty
        If _commandList IsNot Nothing AndAlso _commandList.Count > 0 Then
            For Each rootData In _commandList
                For Each groupData In rootData.Children
                    For Each commandData In groupData.Children
                        If commandName = commandData.Name Then
                            groupName = groupData.Name
                            Return groupName
                        End If
                    Next
                Next
            Next
        End If
        Return groupName
    End Function

    ''' <summary>
    ''' Only shared table names are offered; without any, the panel keeps its previous list.
    ''' </summary>
    Private Sub PopulateTableDetailsTableList()
        If _tree IsNot Nothing AndAlso _tree.TableCommands IsNot Nothing AndAlso _tree.TableCommands.Count > 0 AndAlso _tree.TableCommands(0).Commands IsNot Nothing AndAlso _tree.TableCommands(0).Commands.Count > 0 Then
            _driverTableDetailsManager.TableList = _tree.TableCommands(0).Commands.Select(Function(x) x.Name).ToList()
        End If
    End Sub

    Private Sub PopulateQueryDetailsQueryList()
        If _tree IsNot Nothing AndAlso _tree.QueryCommands IsNot Nothing AndAlso _tree.QueryCommands.Count > 0 AndAlso _tree.QueryCommands(0).Commands IsNot Nothing AndAlso _tree.QueryCommands(0).Commands.Count > 0 Then
            _driverQueryDetailsManager.QueryList = _tree.QueryCommands(0).Commands.Select(Function(x) x.Name).ToList()
        End If
    End Sub

    ''' <summary>
    ''' Checks only the first shared command group, comparing names case-insensitively.
    ''' </summary>
    Private Function IsCommandNameExists() As Boolean
        Return _tree.CommandGroups IsNot Nothing AndAlso _tree.CommandGroups.Count > 0 AndAlso _tree.CommandGroups(0).Commands IsNot Nothing AndAlso _tree.CommandGroups(0).Commands.Count > 0 AndAlso _tree.CommandGroups(0).Commands.Any(Function(x) x.Name.ToLower() = CommandInfoModel.CommandName.ToLower())
    End Function

    ''' <summary>
    ''' Nothing for empty text; otherwise the parse result, which is itself Nothing when the text
    ''' cannot be parsed.
    ''' </summary>
    Private Function GetCurrentCommandSyntax() As Byte()
        Return If(Not String.IsNullOrEmpty(CommandInfoModel.CommandSyntax), Drivers.MixList2Bytes(CommandInfoModel.CommandSyntax, False, True), Nothing)
    End Function

    ''' <summary>
    ''' Filled by the handler of ConvertProntoCommandRequest and read right after it returns.
    ''' </summary>
    Public Property ProntoCommand As String Implements IMainDriverEditorModel.ProntoCommand

    ''' <summary>
    ''' These three are set by the dialog's owner before Initialize to request a Pronto conversion
    ''' of the IR command named InitDescription, and report the created command's name afterwards.
    ''' </summary>
    Public Property InitDescription As String Implements IMainDriverEditorModel.InitDescription
    Public Property ConvertIrCommandToPronto As Boolean Implements IMainDriverEditorModel.ConvertIrCommandToPronto
    Public Property NewConvertedProntoCommandName As String Implements IMainDriverEditorModel.NewConvertedProntoCommandName

    ''' <summary>
    ''' Asks the owner for the Pronto text and, when given, shows it in the command panel in the
    ''' selected format; the command itself is changed only when the user sets it.
    ''' </summary>
    Private Sub ConvertProntoCommand()
        RaiseEvent ConvertProntoCommandRequest(Me, New EventArgs)
        If (Not String.IsNullOrEmpty(ProntoCommand)) Then
            CommandInfoModel.CommandSyntax = ProntoCommand
            UpdateCommandSyntaxFormat()
        End If
    End Sub

    ''' <summary>
    ''' Creates a device-specific IR command named after the current one with "_Pronto" appended,
    ''' made unique with "_New" suffixes, selects it, and stores the quoted Pronto form of the
    ''' current bytes for the next selection to apply. NewConvertedProntoCommandName ends as the new
    ''' name, or Nothing when the syntax was empty or creation failed.
    ''' </summary>
    Private Sub CreateProntoCommand()
        NewConvertedProntoCommandName = Nothing
        Dim currentCommandName As String = CommandInfoModel.CommandName
        Dim currentCommandBytes = GetCurrentCommandSyntax()
        If (currentCommandBytes Is Nothing) Then Return
        ' Raised before CreateNewCommand, which takes the root and name checks from the current
        ' selection.
        RaiseEvent SetIrDeviceSpecificSelected(Me, New EventArgs)
        Dim newNameStr As String = String.Concat(currentCommandName, "_Pronto")
        newNameStr = CreateNewCommand(newNameStr, True)
        If Not String.IsNullOrWhiteSpace(newNameStr) Then
            InitCommandsTree(True, 0, False, newNameStr)
            Dim ProntoCommandStr = DriversGlobals.ConvertFromRcToProntoString(currentCommandBytes)
            _convrProntoCommand = String.Concat("""", ProntoCommandStr, """")
        End If
        NewConvertedProntoCommandName = newNameStr
    End Sub

    ''' <summary>
    ''' ASCII mode is switched on first, so the format handler it may trigger works on the old text
    ''' and the quoted Pronto string assigned next stays as given.
    ''' </summary>
    Private Sub SetConvertProntoCommandSyntax()
        If Not String.IsNullOrWhiteSpace(_convrProntoCommand) Then
            CommandInfoModel.IsAscii = True
            CommandInfoModel.CommandSyntax = _convrProntoCommand
        End If
    End Sub

    ''' <summary>
    ''' Writes the selected revision, marked custom, to the drivers directory, then serializes the
    ''' whole set. Each step catches its own error, so the second runs even when the first failed,
    ''' and a failed revision write is reported to the user.
    ''' </summary>
    Private Sub DoSave()
        Try
            If (_selectedDriver IsNot Nothing) Then
                'Serialize the selected revision (if any)
                Dim selVendor As Vendor = _selectedDriver.GetVendor()
                Dim selDevice As Device = _selectedDriver.GetDevice()
                Dim selRevision As Revision = _selectedDriver.GetRevision()
                ' The revision is marked custom before it is written, so the written file carries
                ' the flag.
                selRevision.IsCustom = True
                DriverUtl.WriteRevisionInDriverDir(selVendor, selDevice, selRevision, (DriverUtl.GetConfigDriversDrvDir()))
            End If

        Catch ex As Exception
            If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke("Save Error", "The revision could not be saved." & vbCrLf & ex.Message)
        End Try

        ' Runs whether or not the revision write succeeded; its errors are not reported.
        Try
            'Serialize the rest of the set
            DriverUtl.SerializeConfigDrivers()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the Pronto conversion requested before Initialize. The flag is cleared first so it runs
    ''' once. After one second CreateProntoCommand runs on the UI context; one second later, again
    ''' on the UI context, the waiting state ends and SetDialogResultOK is raised so the dialog can
    ''' close.
    ''' </summary>
    Private Sub IfNeedConvertIrCommandToPronto()
        If (ConvertIrCommandToPronto) Then
            ConvertIrCommandToPronto = False
            IsWaiting = True
            Task.Factory.StartNew(Sub() Thread.Sleep(1000)).ContinueWith(Sub(t) CreateProntoCommand(), TaskScheduler.FromCurrentSynchronizationContext).ContinueWith(Sub(t) Thread.Sleep(1000)).ContinueWith(Sub(t)
                                                                                                                                                                                                          IsWaiting = False
                                                                                                                                                                                                          RaiseEvent SetDialogResultOK(Me, New EventArgs)
                                                                                                                                                                                                      End Sub, TaskScheduler.FromCurrentSynchronizationContext)
        End If
    End Sub

    ''' <summary>
    ''' True only for a non-blank name made solely of letters and digits; "Power_On" is false
    ''' because of the underscore.
    ''' </summary>
    Private Function IsValidName(ByVal name As String) As Boolean
        Dim result As Boolean = False
        If Not String.IsNullOrWhiteSpace(name) Then
            Return name.All(Function(x) Char.IsLetterOrDigit(x))
        End If
        Return result
    End Function

End Class
