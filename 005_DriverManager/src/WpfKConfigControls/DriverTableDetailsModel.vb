' The model interfaces of the editor's control library for the table editor; its WPF view is not
' part of this code base.
Namespace Global.WpfKConfigControls.DriverTableDetails.Model

    ''' <summary>
    ''' The table command editor: the table's rows, its index range and level mode, and the row actions.
    ''' </summary>
    Public Interface IDriverTableDetailsModel
        ''' <summary>
        ''' Every event here is a plain EventHandler named after a property plus "Changed", but the
        ''' events are not in the same order as the properties. TableName, TableNameEditable,
        ''' CurrentRevision and TableList have no matching event.
        ''' </summary>
        Event TableNameTextChanged As EventHandler
        Event IsTableNameVisibleChanged As EventHandler
        Event TitleTextChanged As EventHandler
        Event DriverTableItemListChanged As EventHandler
        Event SelectedDriverTableItemChanged As EventHandler
        Event RowsNumberChanged As EventHandler
        Event MinIndexChanged As EventHandler
        Event MaxIndexChanged As EventHandler
        Event SelectEveryChanged As EventHandler
        ''' <summary>
        ''' The limits of the range inputs (MinIndexMaximum, MaxIndexMinimum, MaxIndexMaximum,
        ''' SelectEveryMaximum) have their own events, separate from the events of the values they
        ''' bound.
        ''' </summary>
        Event MinIndexMaximumChanged As EventHandler
        Event MaxIndexMaximumChanged As EventHandler
        Event SelectEveryMaximumChanged As EventHandler
        Event IsHexChanged As EventHandler
        Event IsDecimalChanged As EventHandler
        Event IsAsciiChanged As EventHandler
        Event NudLinearTextChanged As EventHandler
        Event IsLinearChanged As EventHandler
        Event IsLogarithmicChanged As EventHandler
        Event MaxIndexMinimumChanged As EventHandler
        Event IsKeepSelectionChanged As EventHandler
        Event IsDeletingEnabledChanged As EventHandler
        Event IsDownEnabledChanged As EventHandler
        Event IsDuplicateEnabledChanged As EventHandler
        Event IsUpEnabledChanged As EventHandler
        Event ValidationFuncChanged As EventHandler
        Event MaxCommandNameLengthChanged As EventHandler
        Event IsVisibleChanged As EventHandler
        ''' <summary>
        ''' These four properties declare no change event, so a consumer of this interface gets no
        ''' notice when they change.
        ''' </summary>
        Property TableName As String
        Property TableNameEditable As Boolean
        Property CurrentRevision As Revision
        Property TableList As List(Of String)
        Property TableNameText As String
        Property IsTableNameVisible As Boolean
        Property TitleText As String
        ''' <summary>
        ''' A plain List raises no notice when rows are added or removed, so a consumer hears of a
        ''' change only through DriverTableItemListChanged.
        ''' </summary>
        Property DriverTableItemList As List(Of IDriverTableItem)
        Property SelectedDriverTableItem As IDriverTableItem
        Property RowsNumber As Integer
        Property MinIndex As Integer
        ''' <summary>
        ''' Nothing in the interface keeps MinIndex, MaxIndex and SelectEvery within these limits;
        ''' that is left to the implementation.
        ''' </summary>
        Property MinIndexMaximum As Integer
        Property MaxIndex As Integer
        Property MaxIndexMinimum As Integer
        Property MaxIndexMaximum As Integer
        Property SelectEvery As Integer
        Property SelectEveryMaximum As Integer
        ''' <summary>
        ''' IsHex, IsDecimal and IsAscii are three independent Booleans, and the interface does not
        ''' force exactly one of them to be true.
        ''' </summary>
        Property IsHex As Boolean
        Property IsDecimal As Boolean
        Property IsAscii As Boolean
        Property NudLinearText As String
        ''' <summary>
        ''' IsLinear and IsLogarithmic are likewise two separate flags, each with its own event.
        ''' </summary>
        Property IsLinear As Boolean
        Property IsLogarithmic As Boolean
        Property IsKeepSelection As Boolean
        Property IsDeletingEnabled As Boolean
        Property IsDownEnabled As Boolean
        Property IsUpEnabled As Boolean
        Property IsDuplicateEnabled As Boolean
        ''' <summary>
        ''' The function receives a string and answers whether it is accepted. Nothing here rules
        ''' out Nothing as its value.
        ''' </summary>
        Property ValidationFunc As Func(Of String, Boolean)
        Property MaxCommandNameLength As Integer
        Property IsVisible As Boolean
        ''' <summary>
        ''' The only method takes a DriverTestCommandManager from the DriverManager namespace. The
        ''' interface does not fix when it must be called relative to setting the properties.
        ''' </summary>
        Sub DriverTable_Init(ByVal driverTestCommandManager As Global.DriverManager.DriverTestCommandManager)
    End Interface

    ''' <summary>
    ''' One row of a table command: its index, level and command data with its syntax state.
    ''' </summary>
    Public Interface IDriverTableItem
        Event IsCheckedChanged As EventHandler
        Event IndexChanged As EventHandler
        Event CommandDataChanged As EventHandler
        Event LevelChanged As EventHandler
        Event LevelMinimumChanged As EventHandler
        Event CommandSyntaxCurrentStateChanged As EventHandler
        Property IsChecked As Boolean
        Property Index As Integer
        Property CommandData As String
        ''' <summary>
        ''' The syntax state uses KConfigData's CommandSyntaxState type, so a row carries its check
        ''' result along with its CommandData text.
        ''' </summary>
        Property CommandSyntaxCurrentState As KConfigData.CommandSyntaxState
        Property Level As Integer
        ''' <summary>
        ''' LevelMinimum is separate from Level, and nothing in this interface keeps Level at or
        ''' above it.
        ''' </summary>
        Property LevelMinimum As Integer
        ''' <summary>
        ''' Clone returns the interface type. Whether nested data is shared or copied is not fixed
        ''' here.
        ''' </summary>
        Function Clone() As IDriverTableItem
    End Interface
End Namespace
