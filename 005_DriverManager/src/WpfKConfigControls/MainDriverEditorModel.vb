' The model interface of the editor's control library for the main driver editor; its WPF view is
' not part of this code base.
Imports WpfKConfigControls.DriverCommandInfo.Model
Imports WpfKConfigControls.DriverDetailsAndSettings.Model
Imports WpfKConfigControls.DriverQueryDetails.Model
Imports WpfKConfigControls.DriverReadIRCommand.Model
Imports WpfKConfigControls.DriverTableDetails.Model
Imports WpfKConfigControls.DriverTestCommand.Model

Namespace Global.WpfKConfigControls.DriverEditorDialogs.MainDriverEditor.Model

    ''' <summary>
    ''' The driver editor on one revision: its commands tree, the selected command's panels and the editor's actions.
    ''' </summary>
    Public Interface IMainDriverEditorModel
        ''' <summary>
        ''' These two child models are settable and typed as concrete classes. The four panels below
        ''' are read-only interface properties, each paired with a Changed event declared further
        ''' down.
        ''' </summary>
        Property DetailsAndSettingsModel As DriverDetailsAndSettingsModel
        Property CommandInfoModel As DriverCommandInfoModel
        ReadOnly Property ReadIRCommandModel As IDriverReadIRCommandModel
        ReadOnly Property TestCommandModel As IDriverTestCommandModel
        ReadOnly Property TableDetailsModel As IDriverTableDetailsModel
        ReadOnly Property QueryDetailsModel As IDriverQueryDetailsModel
        ''' <summary>
        ''' From here on, each property's Changed event sits directly before the property it belongs
        ''' to.
        ''' </summary>
        Event DriverDataListChanged As EventHandler
        Property DriverDataList As List(Of DriverData)
        Event SelectedDriverDataChanged As EventHandler
        Property SelectedDriverData As DriverData
        Event CommandCopyDataArrayChanged As EventHandler
        ''' <summary>
        ''' The copied commands are held as an array of DriverData, separate from DriverDataList and
        ''' SelectedDriverData.
        ''' </summary>
        Property CommandCopyDataArray As DriverData()
        Event IsAddCommandEnabledChanged As EventHandler
        Property IsAddCommandEnabled As Boolean
        Event IsDeleteCommandEnabledChanged As EventHandler
        Property IsDeleteCommandEnabled As Boolean
        Event IsDuplicateCommandEnabledChanged As EventHandler
        Property IsDuplicateCommandEnabled As Boolean
        Event IsDownCommandEnabledChanged As EventHandler
        Property IsDownCommandEnabled As Boolean
        Event IsUpCommandEnabledChanged As EventHandler
        ''' <summary>
        ''' Each list action below except EditCommand and ExportDriverCommand has an Is…Enabled flag
        ''' here for the view to bind to.
        ''' </summary>
        Property IsUpCommandEnabled As Boolean
        Event IsWaitingChanged As EventHandler
        Property IsWaiting As Boolean
        Event WaitingTextChanged As EventHandler
        Property WaitingText As String
        ''' <summary>
        ''' A ReadOnly property can still return a different object over time, so these events let a
        ''' view rebind to a new panel model.
        ''' </summary>
        Event ReadIRCommandModelChanged As EventHandler
        Event TestCommandModelChanged As EventHandler
        Event TableDetailsModelChanged As EventHandler
        Event QueryDetailsModelChanged As EventHandler
        ''' <summary>
        ''' This event has no matching property; it only signals the view to close with an OK
        ''' result.
        ''' </summary>
        Event SetDialogResultOK As EventHandler
        ''' <summary>
        ''' Save, Cancel and Close are declared separately; the interface does not say which of them
        ''' raises SetDialogResultOK.
        ''' </summary>
        Sub Save()
        Sub Cancel()
        Sub Close()
        Sub PDFSummaryCommand()
        Sub AddCommand()
        Sub DeleteCommand()
        Sub DuplicateCommand()
        Sub UpCommand()
        Sub DownCommand()
        Sub EditCommand()
        Sub ExportDriverCommand()
        ''' <summary>
        ''' These four Pronto-related properties declare no Changed events, unlike the rest of the
        ''' editor's properties.
        ''' </summary>
        Property ProntoCommand As String
        Property InitDescription As String
        Property ConvertIrCommandToPronto As Boolean
        Property NewConvertedProntoCommandName As String
    End Interface
End Namespace
