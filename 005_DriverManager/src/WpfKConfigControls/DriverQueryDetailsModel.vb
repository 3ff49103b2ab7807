' The model interfaces of the editor's control library for the query editor; its WPF view is not
' part of this code base.
Namespace Global.WpfKConfigControls.DriverQueryDetails.Model

    ''' <summary>
    ''' The query editor: the command syntax, the answer format and the expected results with their operators.
    ''' </summary>
    Public Interface IDriverQueryDetailsModel
        ''' <summary>
        ''' Most events here pair with the property of the same name minus "Changed", and an
        ''' implementer is expected to raise them when that value changes.
        ''' IsResponseUnitsEnabledChanged pairs with IsResponseUnitsEnable, whose name differs.
        ''' </summary>
        Event IsHexChanged As EventHandler
        Event IsDecimalChanged As EventHandler
        Event IsAsciiChanged As EventHandler
        Event QueryNameTextChanged As EventHandler
        Event ValidationFuncChanged As EventHandler
        Event IsQueryNameVisibleChanged As EventHandler
        Event TitleTextChanged As EventHandler
        ''' <summary>
        ''' IsMaxLampHourVisible and MaxLampHour form their own pair, separate from the expected
        ''' results.
        ''' </summary>
        Event IsMaxLampHourVisibleChanged As EventHandler
        Event MaxLampHourChanged As EventHandler
        Event DriverQueryItemListChanged As EventHandler
        Event CommandSyntaxChanged As EventHandler
        Event QueryReplyChanged As EventHandler
        Event IsParseReplyChanged As EventHandler
        Event IsBeginInByteEnabledChanged As EventHandler
        Event IsEndByEnabledChanged As EventHandler
        Event IsStopValueEnabledChanged As EventHandler
        Event StopValueChanged As EventHandler
        Event BeginValueChanged As EventHandler
        Event SelectedStopFieldChanged As EventHandler
        Event OperatorListChanged As EventHandler
        Event SelectedOperatorChanged As EventHandler
        Event IsResponseUnitsEnabledChanged As EventHandler
        Event SelectedAnswFormatChanged As EventHandler
        Event SelectedResponseUnitChanged As EventHandler
        Event MustComeInTimeChanged As EventHandler
        Event IsMustComeInTimeChanged As EventHandler
        Event IsMustContainChanged As EventHandler
        Event CommandSyntaxCurrentStateChanged As EventHandler
        ''' <summary>
        ''' SelectedDriverQueryItemChanged fires when the selection in DriverQueryItemList changes.
        ''' The up, down, delete and duplicate enabled flags have their own events.
        ''' </summary>
        Event SelectedDriverQueryItemChanged As EventHandler
        Event IsDeletingEnabledChanged As EventHandler
        Event IsDuplicateEnabledChanged As EventHandler
        Event IsUpEnabledChanged As EventHandler
        Event IsDownEnabledChanged As EventHandler
        Event IsMustComeInTimeEnabledChanged As EventHandler
        Event IsMustContainEnabledChanged As EventHandler
        Event QueryReplyCurrentStateChanged As EventHandler
        Event StopValueCurrentStateChanged As EventHandler
        Event IsVisibleChanged As EventHandler
        ''' <summary>
        ''' IsShared, CurrentQuery, QueryNameEditable and QueryList have no change events, so views
        ''' learn of new values only through other notifications.
        ''' </summary>
        Property IsShared As Boolean
        Property CurrentQuery As Query
        Property QueryNameEditable As Boolean
        Property QueryList As List(Of String)
        Property TitleText As String
        Property QueryNameText As String
        ''' <summary>
        ''' This is a syntax check of the same shape that DriverViewUtl.GetValidationFunc returns:
        ''' True when the text is acceptable.
        ''' </summary>
        Property ValidationFunc As Func(Of String, Boolean)
        Property IsQueryNameVisible As Boolean
        Property CommandSyntax As String
        Property QueryReply As String
        Property IsHex As Boolean
        Property IsDecimal As Boolean
        Property IsAscii As Boolean
        Property IsParseReply As Boolean
        Property IsBeginInByteEnabled As Boolean
        Property IsEndByEnabled As Boolean
        Property IsStopValueEnabled As Boolean
        Property BeginValue As Integer
        Property StopValue As String
        Property IsMaxLampHourVisible As Boolean
        Property MaxLampHour As Integer
        ''' <summary>
        ''' The expected results are a list of item models, and the selected one is an element of
        ''' this list.
        ''' </summary>
        Property DriverQueryItemList As List(Of IDriverQueryItem)
        Property SelectedDriverQueryItem As IDriverQueryItem
        ''' <summary>
        ''' StopFieldList, AnswFormatList and ResponseUnitList are read-only and have no change
        ''' events, so their choices are fixed for an implementation.
        ''' </summary>
        ReadOnly Property StopFieldList As List(Of String)
        Property SelectedStopField As String
        Property OperatorList As List(Of String)
        Property SelectedOperator As String
        ReadOnly Property AnswFormatList As List(Of String)
        Property SelectedAnswFormat As String
        ReadOnly Property ResponseUnitList As List(Of String)
        Property SelectedResponseUnit As String
        Property IsResponseUnitsEnable As Boolean
        Property MustComeInTime As Integer
        Property IsMustComeInTime As Boolean
        Property IsMustContain As Boolean
        ''' <summary>
        ''' The syntax, the reply and the stop value each keep their own validation state and raise
        ''' their own event.
        ''' </summary>
        Property CommandSyntaxCurrentState As CommandSyntaxState
        Property QueryReplyCurrentState As CommandSyntaxState
        Property StopValueCurrentState As CommandSyntaxState
        Property IsDeletingEnabled As Boolean
        Property IsDuplicateEnabled As Boolean
        Property IsUpEnabled As Boolean
        Property IsDownEnabled As Boolean
        Property IsMustComeInTimeEnabled As Boolean
        Property IsMustContainEnabled As Boolean
        Property IsVisible As Boolean
    End Interface

    ''' <summary>
    ''' One expected result of a query: its name, operator and value.
    ''' </summary>
    Public Interface IDriverQueryItem
        Event ResultNameChanged As EventHandler
        Event OperatorListChanged As EventHandler
        Event OperatorStatusChanged As EventHandler
        Event CommandDataChanged As EventHandler
        Event EditCommandDataChanged As EventHandler
        Event EditCommandDataStateChanged As EventHandler
        Property ResultName As String
        Property OperatorList As List(Of String)
        Property OperatorStatus As String
        Property CommandData As String
        Property EditCommandData As String
        Property EditCommandDataState As CommandSyntaxState
        ''' <summary>
        ''' Clone returns another IDriverQueryItem built from this one.
        ''' </summary>
        Function Clone() As IDriverQueryItem
    End Interface
End Namespace
