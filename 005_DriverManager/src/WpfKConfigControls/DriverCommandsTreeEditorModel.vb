' The model interfaces of the editor's control library (WpfKConfigControls) that the command tree
' editor implements; the WPF views that bind to them are not part of this code base.
Namespace Global.WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model

    ''' <summary>
    ''' One entry of an editor panel: a device type, command group or command name.
    ''' </summary>
    Public Interface IGroupItem
        Property Text As String
        Property IsChecked As Boolean
        Property IsErasable As Boolean
        Event TextChanged As EventHandler
        Event IsCheckedChanged As EventHandler
        Event IsErasableChanged As EventHandler
    End Interface

    ''' <summary>
    ''' A list panel with its selection and the states of its add, delete, rename, up and down buttons.
    ''' </summary>
    Public Interface IEditorPanelModel
        Property IsAddingEnabled As Boolean
        Property IsDeletingEnabled As Boolean
        Property IsEditingEnabled As Boolean
        Property IsDownEnabled As Boolean
        Property IsUpEnabled As Boolean
        Property Items As List(Of IGroupItem)
        Property SelectedItem As IGroupItem
        Event IsAddingEnabledChanged As EventHandler
        Event IsDeletingEnabledChanged As EventHandler
        Event IsEditingEnabledChanged As EventHandler
        Event IsDownEnabledChanged As EventHandler
        Event IsUpEnabledChanged As EventHandler
        Event ItemsChanged As EventHandler
        Event SelectedItemChanged As EventHandler
        Function IsFirstItemSelected() As Boolean
        Function IsLastItemSelected() As Boolean
    End Interface

    ''' <summary>
    ''' The command tree editor: device types, their command groups and commands, and the shared
    ''' table and query names, edited through the panels' actions and saved.
    ''' </summary>
    Public Interface IDriverCommandsTreeEditorModel
        Property TypeList As List(Of String)
        Property SelectedType As String
        Property IsSerialIrVisible As Boolean
        Property IsTablesVisible As Boolean
        Property DeviceEditorPanelModel As IEditorPanelModel
        Property GroupEditorPanelModel As IEditorPanelModel
        Property CommandsEditorPanelModel As IEditorPanelModel
        Property TableEditorPanelModel As IEditorPanelModel
        Event TypeListChanged As EventHandler
        Event SelectedTypeChanged As EventHandler
        Event IsSerialIrVisibleChanged As EventHandler
        Event IsTablesVisibleChanged As EventHandler
        Sub DeviceAction(type As CommandTreeActionType)
        Sub GroupAction(type As CommandTreeActionType)
        Sub CommandsAction(type As CommandTreeActionType)
        Sub TableAction(type As CommandTreeActionType)
        Sub Save()
    End Interface
End Namespace
