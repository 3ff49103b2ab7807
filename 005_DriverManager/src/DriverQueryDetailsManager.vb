' Holds the editable state of one Query for a query-details view: command text, reply text,
' reply-parsing options, answer format, response units, timing rule and a table of expected-result
' rows (20 when freshly built), with most setters raising a matching change event.
' QueryDetails_Init stores the test-command manager and revision, then LoadQuery resets everything
' through RefreshData and copies the query into the properties. Apply and Clear write the
' properties back through UpdateQuery and raise TreeChanged. Command, reply, stop-value and row
' texts pass through ProcessCommandData, which re-renders them in the active hex/decimal/ASCII
' display and records a syntax state; flipping a display flag re-renders all of them through
' FormatChanged. Answer-format changes rebuild the operator list and, after confirmation, may wipe
' the result rows, while each command-text change also pushes the command bytes and connection
' settings into the test-command manager.
Imports KConfigData
Imports DriverManagerModel.KConfig3
Imports WpfKConfigControls.DriverQueryDetails.Model

Public Class DriverQueryDetailsManager
    Implements IDriverQueryDetailsModel

#Region "Private comstants..."

    ''' <summary>
    ''' Default for MustComeInTime, used by RefreshData and by LoadQuery when the query has no
    ''' positive MaxAllowedTimeInterval. UpdateQuery stores it in the query only while
    ''' IsMustComeInTime is True and stores 0 otherwise.
    ''' </summary>
    Private Const NUDMUSTCOMEINTIME_VALUE = 500

    ''' <summary>
    ''' Tells ProcessCommandData which backing field and which state property receive the
    ''' re-rendered text. StopValue is limited to one byte. CommandData must also be numeric for
    ''' non-Text answer formats, and its text goes to _cmdDataTest with no state property.
    ''' </summary>
    Private Enum TextSource
        QueryCommand
        StopValue
        QueryReply
        CommandData
    End Enum
#End Region

#Region "Fields..."

    ''' <summary>
    ''' Receives command bytes, connection settings and the query on every CommandSyntax change.
    ''' CommandTextChanged uses it without a null check, so QueryDetails_Init must have stored it
    ''' before CommandSyntax is first assigned.
    ''' </summary>
    Private _driverTestCommandManager As DriverTestCommandManager
    ''' <summary>
    ''' Revision used for query-name lookups, for adding and removing the query, and as the source
    ''' of the Ethernet and serial settings handed to the test-command manager.
    ''' </summary>
    Private currentRevision As Revision

    Private _isQueryNameVisible As Boolean
    ''' <summary>
    ''' FormatCommandData checks _isHex first, then _isDecimal, then _isAscii, so when more than one
    ''' flag is True hex wins; with all three False, texts are left as typed.
    ''' </summary>
    Private _isHex As Boolean
    Private _isDecimal As Boolean
    Private _isAscii As Boolean

    Private _isMaxLampHourVisible As Boolean
    Private _isParseReply As Boolean
    Private _isStopValueEnabled As Boolean
    Private _isResponseUnitsEnable As Boolean
    Private _isBeginInByteEnabled As Boolean
    Private _isMustComeInTime As Boolean
    Private _isMustComeInTimeEnabled As Boolean
    Private _isMustContain As Boolean
    Private _isMustContainEnabled As Boolean
    Private _isDeletingEnabled As Boolean
    Private _isDuplicateEnabled As Boolean
    Private _isUpEnabled As Boolean
    Private _isDownEnabled As Boolean
    Private _isEndByEnabled As Boolean
    Private _isVisible As Boolean

    Private _titleText As String
    Private _queryNameText As String
    Private _commandSyntax As String
    Private _queryReply As String
    Private _stopValue As String
    Private _selectedStopField As String
    ''' <summary>
    ''' Last text re-rendered by ProcessCommandData for TextSource.CommandData;
    ''' CommandDataTextChanged compares a row's text against it to decide whether to write the
    ''' normalized form back.
    ''' </summary>
    Private _cmdDataTest As String

    Private _maxLampHour As Integer
    Private _beginValue As Integer
    Private _mustComeInTime As Integer

    Private _validationFunc As Func(Of String, Boolean)

    ''' <summary>
    ''' The row list that holds the data. Its positions match QueryExceptedResult indexes, since
    ''' LoadQuery and UpdateQuery copy row i to and from result i.
    ''' </summary>
    Private _driverQueryItemManagerList As List(Of DriverQueryItemManager)
    ''' <summary>
    ''' Buffer returned by the DriverQueryItemList getter, cleared and refilled on every read, so a
    ''' reference obtained earlier sees the contents of the latest read.
    ''' </summary>
    Private _driverQueryItemList As List(Of IDriverQueryItem)
    Private _selectedDriverQueryItem As DriverQueryItemManager
    Private _stopFieldList As List(Of String)
    Private _operatorList As List(Of String)
    Private _selectedOperator As String
    Private _answFormatList As List(Of String)
    Private _selectedAnswFormat As String
    Private _responseUnitList As List(Of String)
    Private _selectedResponseUnit As String
    ''' <summary>
    ''' ResultOperators objects whose ToString values become OperatorList.
    ''' </summary>
    Private _resultOperatorList As List(Of ResultOperators)

    ''' <summary>
    ''' Syntax state of each text box, set only through ProcessCommandData.
    ''' </summary>
    Private _commandSyntaxCurrentState As CommandSyntaxState
    Private _queryReplyCurrentState As CommandSyntaxState
    Private _stopValueCurrentState As CommandSyntaxState

#End Region

#Region "Events..."

    ''' <summary>
    ''' Raised with (True, 0, False) after a successful Apply or a non-shared Clear, and with
    ''' initTreeFromXml True after a shared query has been removed from the revision.
    ''' </summary>
    Public Event TreeChanged(maintainSelection As Boolean, moveBy As Integer, initTreeFromXml As Boolean)
    Public Event IsHexChanged As EventHandler Implements IDriverQueryDetailsModel.IsHexChanged
    Public Event IsDecimalChanged As EventHandler Implements IDriverQueryDetailsModel.IsDecimalChanged
    Public Event IsAsciiChanged As EventHandler Implements IDriverQueryDetailsModel.IsAsciiChanged
    Public Event QueryNameTextChanged As EventHandler Implements IDriverQueryDetailsModel.QueryNameTextChanged
    Public Event ValidationFuncChanged As EventHandler Implements IDriverQueryDetailsModel.ValidationFuncChanged
    Public Event IsQueryNameVisibleChanged As EventHandler Implements IDriverQueryDetailsModel.IsQueryNameVisibleChanged
    Public Event TitleTextChanged As EventHandler Implements IDriverQueryDetailsModel.TitleTextChanged
    Public Event IsMaxLampHourVisibleChanged As EventHandler Implements IDriverQueryDetailsModel.IsMaxLampHourVisibleChanged
    Public Event MaxLampHourChanged As EventHandler Implements IDriverQueryDetailsModel.MaxLampHourChanged
    Public Event DriverQueryItemListChanged As EventHandler Implements IDriverQueryDetailsModel.DriverQueryItemListChanged
    Public Event CommandSyntaxChanged As EventHandler Implements IDriverQueryDetailsModel.CommandSyntaxChanged
    Public Event QueryReplyChanged As EventHandler Implements IDriverQueryDetailsModel.QueryReplyChanged
    Public Event IsParseReplyChanged As EventHandler Implements IDriverQueryDetailsModel.IsParseReplyChanged
    Public Event IsBeginInByteEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsBeginInByteEnabledChanged
    Public Event IsEndByEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsEndByEnabledChanged
    Public Event IsStopValueEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsStopValueEnabledChanged
    Public Event StopValueChanged As EventHandler Implements IDriverQueryDetailsModel.StopValueChanged
    Public Event BeginValueChanged As EventHandler Implements IDriverQueryDetailsModel.BeginValueChanged
    Public Event SelectedStopFieldChanged As EventHandler Implements IDriverQueryDetailsModel.SelectedStopFieldChanged
    Public Event OperatorListChanged As EventHandler Implements IDriverQueryDetailsModel.OperatorListChanged
    Public Event SelectedOperatorChanged As EventHandler Implements IDriverQueryDetailsModel.SelectedOperatorChanged
    Public Event IsResponseUnitsEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsResponseUnitsEnabledChanged
    Public Event SelectedAnswFormatChanged As EventHandler Implements IDriverQueryDetailsModel.SelectedAnswFormatChanged
    Public Event SelectedResponseUnitChanged As EventHandler Implements IDriverQueryDetailsModel.SelectedResponseUnitChanged
    Public Event MustComeInTimeChanged As EventHandler Implements IDriverQueryDetailsModel.MustComeInTimeChanged
    Public Event IsMustComeInTimeChanged As EventHandler Implements IDriverQueryDetailsModel.IsMustComeInTimeChanged
    Public Event IsMustContainChanged As EventHandler Implements IDriverQueryDetailsModel.IsMustContainChanged
    Public Event CommandSyntaxCurrentStateChanged As EventHandler Implements IDriverQueryDetailsModel.CommandSyntaxCurrentStateChanged
    Public Event SelectedDriverQueryItemChanged As EventHandler Implements IDriverQueryDetailsModel.SelectedDriverQueryItemChanged
    Public Event IsDeletingEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsDeletingEnabledChanged
    Public Event IsDuplicateEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsDuplicateEnabledChanged
    Public Event IsUpEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsUpEnabledChanged
    Public Event IsDownEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsDownEnabledChanged
    Public Event IsMustComeInTimeEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsMustComeInTimeEnabledChanged
    Public Event IsMustContainEnabledChanged As EventHandler Implements IDriverQueryDetailsModel.IsMustContainEnabledChanged
    Public Event QueryReplyCurrentStateChanged As EventHandler Implements IDriverQueryDetailsModel.QueryReplyCurrentStateChanged
    Public Event StopValueCurrentStateChanged As EventHandler Implements IDriverQueryDetailsModel.StopValueCurrentStateChanged
    Public Event IsVisibleChanged As EventHandler Implements IDriverQueryDetailsModel.IsVisibleChanged

#End Region

#Region "Public Props..."

    Public Property IsShared As Boolean Implements IDriverQueryDetailsModel.IsShared

    Public Property CurrentQuery As Query Implements IDriverQueryDetailsModel.CurrentQuery

    Public Property QueryNameEditable As Boolean Implements IDriverQueryDetailsModel.QueryNameEditable

    Public Property QueryList As List(Of String) Implements IDriverQueryDetailsModel.QueryList


    Public Property TitleText As String Implements IDriverQueryDetailsModel.TitleText
        Get
            Return _titleText
        End Get
        Set(value As String)
            _titleText = value
            ' Like most setters here, this one raises its event even when the value is unchanged.
            RaiseEvent TitleTextChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property QueryNameText As String Implements IDriverQueryDetailsModel.QueryNameText
        Get
            Return _queryNameText
        End Get
        Set(value As String)
            _queryNameText = value
            RaiseEvent QueryNameTextChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property ValidationFunc As Func(Of String, Boolean) Implements IDriverQueryDetailsModel.ValidationFunc
        Get
            Return _validationFunc
        End Get
        Set(value As Func(Of String, Boolean))
            _validationFunc = value
            RaiseEvent ValidationFuncChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsQueryNameVisible As Boolean Implements IDriverQueryDetailsModel.IsQueryNameVisible
        Get
            Return _isQueryNameVisible
        End Get
        Set(value As Boolean)
            _isQueryNameVisible = value
            RaiseEvent IsQueryNameVisibleChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property CommandSyntax As String Implements IDriverQueryDetailsModel.CommandSyntax
        Get
            Return _commandSyntax
        End Get
        Set(value As String)
            ' The raw value is stored first because ProcessCommandData, reached through
            ' CommandTextChanged, overwrites _commandSyntax with the re-rendered text; the event
            ' fires afterwards, so listeners read the normalized text.
            _commandSyntax = value
            Me.CommandTextChanged(_commandSyntax, TextSource.QueryCommand)

            RaiseEvent CommandSyntaxChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property QueryReply As String Implements IDriverQueryDetailsModel.QueryReply
        Get
            Return _queryReply
        End Get
        Set(value As String)
            _queryReply = value
            ' Same normalization as CommandSyntax, but CommandTextChanged sends nothing to the
            ' test-command manager for reply text.
            CommandTextChanged(_queryReply, TextSource.QueryReply)

            RaiseEvent QueryReplyChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsHex As Boolean Implements IDriverQueryDetailsModel.IsHex
        Get
            Return _isHex
        End Get
        Set(value As Boolean)
            ' FormatChanged runs only on a real change. Switching from hex to decimal with two
            ' setter calls re-renders twice and passes through an intermediate state, and
            ' QueryDetails_Init clearing flags that are already False re-renders nothing.
            Dim isFormatChanged = _isHex <> value
            _isHex = value
            RaiseEvent IsHexChanged(Me, New EventArgs)

            If (isFormatChanged) Then
                Me.FormatChanged()
            End If
        End Set
    End Property

    Public Property IsDecimal As Boolean Implements IDriverQueryDetailsModel.IsDecimal
        Get
            Return _isDecimal
        End Get
        Set(value As Boolean)
            Dim isFormatChanged = _isDecimal <> value
            _isDecimal = value
            RaiseEvent IsDecimalChanged(Me, New EventArgs)

            If (isFormatChanged) Then
                Me.FormatChanged()
            End If
        End Set
    End Property

    Public Property IsAscii As Boolean Implements IDriverQueryDetailsModel.IsAscii
        Get
            Return _isAscii
        End Get
        Set(value As Boolean)
            Dim isFormatChanged = _isAscii <> value
            _isAscii = value
            RaiseEvent IsAsciiChanged(Me, New EventArgs)

            If (isFormatChanged) Then
                Me.FormatChanged()
            End If
        End Set
    End Property

    Public Property IsParseReply As Boolean Implements IDriverQueryDetailsModel.IsParseReply
        Get
            Return _isParseReply
        End Get
        Set(value As Boolean)
            _isParseReply = value
            RaiseEvent IsParseReplyChanged(Me, New EventArgs)
            ' The event goes out before UpdateByIsParseReply resets the enable flags and
            ' SelectedStopField, so listeners to IsParseReplyChanged still see the previous enable
            ' states.
            Me.UpdateByIsParseReply()
        End Set
    End Property

    Public Property IsBeginInByteEnabled As Boolean Implements IDriverQueryDetailsModel.IsBeginInByteEnabled
        Get
            Return _isBeginInByteEnabled
        End Get
        Set(value As Boolean)
            _isBeginInByteEnabled = value
            RaiseEvent IsBeginInByteEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsEndByEnabled As Boolean Implements IDriverQueryDetailsModel.IsEndByEnabled
        Get
            Return _isEndByEnabled
        End Get
        Set(value As Boolean)
            _isEndByEnabled = value
            RaiseEvent IsEndByEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsStopValueEnabled As Boolean Implements IDriverQueryDetailsModel.IsStopValueEnabled
        Get
            Return _isStopValueEnabled
        End Get
        Set(value As Boolean)
            _isStopValueEnabled = value
            RaiseEvent IsStopValueEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property BeginValue As Integer Implements IDriverQueryDetailsModel.BeginValue
        Get
            Return _beginValue
        End Get
        Set(value As Integer)
            _beginValue = value
            RaiseEvent BeginValueChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property StopValue As String Implements IDriverQueryDetailsModel.StopValue
        Get
            Return _stopValue
        End Get
        Set(value As String)
            _stopValue = value
            ' Goes through ProcessCommandData with TextSource.StopValue, which marks more than one
            ' parsed byte as SYNTAX_ERROR.
            Me.CommandTextChanged(_stopValue, TextSource.StopValue)

            RaiseEvent StopValueChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsMaxLampHourVisible As Boolean Implements IDriverQueryDetailsModel.IsMaxLampHourVisible
        Get
            Return _isMaxLampHourVisible
        End Get
        Set(value As Boolean)
            _isMaxLampHourVisible = value
            RaiseEvent IsMaxLampHourVisibleChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property MaxLampHour As Integer Implements IDriverQueryDetailsModel.MaxLampHour
        Get
            Return _maxLampHour
        End Get
        Set(value As Integer)
            _maxLampHour = value
            RaiseEvent MaxLampHourChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The setter does not keep the given list: it builds a new list by casting each element to
    ''' DriverQueryItemManager, and Cast throws if an element is another IDriverQueryItem type.
    ''' Nothing or an empty list leaves an empty row list.
    ''' </summary>
    Public Property DriverQueryItemList As List(Of IDriverQueryItem) Implements IDriverQueryDetailsModel.DriverQueryItemList
        Set(value As List(Of IDriverQueryItem))

            If (Not (value Is Nothing) AndAlso value.Count > 0) Then
                _driverQueryItemManagerList = value.Cast(Of DriverQueryItemManager).ToList
            Else
                _driverQueryItemManagerList = New List(Of DriverQueryItemManager)
            End If


            RaiseEvent DriverQueryItemListChanged(Me, New EventArgs)
        End Set
        Get
            ' The getter never returns Nothing; it rebuilds the shared buffer from the row list on
            ' each read.
            If (_driverQueryItemList Is Nothing) Then
                _driverQueryItemList = New List(Of IDriverQueryItem)
            End If

            _driverQueryItemList.Clear()


            If (Not (_driverQueryItemManagerList Is Nothing) AndAlso _driverQueryItemManagerList.Count > 0) Then
                _driverQueryItemManagerList.ForEach(Sub(x) _driverQueryItemList.Add(x))
            End If

            Return _driverQueryItemList
        End Get
    End Property

    Public Property SelectedDriverQueryItem As IDriverQueryItem Implements IDriverQueryDetailsModel.SelectedDriverQueryItem
        Set(value As IDriverQueryItem)

            ' Selection is compared by reference after TryCast, so a value that is not a
            ' DriverQueryItemManager clears the selection, and reselecting the same row does
            ' nothing.
            Dim isSelectionChanged = Not _selectedDriverQueryItem Is TryCast(value, DriverQueryItemManager)
            _selectedDriverQueryItem = TryCast(value, DriverQueryItemManager)
            If (isSelectionChanged) Then
                RaiseEvent SelectedDriverQueryItemChanged(Me, New EventArgs)

                ' Runs before the edit handler is attached, so the button enables follow the new
                ' selection even when it is Nothing.
                Me.UpdateBySelectedDriverQueryItem()

                If (Not Me._selectedDriverQueryItem Is Nothing) Then
                    ' Removing before adding keeps at most one subscription per row from this
                    ' instance when a row is selected again later.
                    RemoveHandler Me._selectedDriverQueryItem.EditCommandDataChanged, AddressOf EditCommandDataChanged
                    AddHandler Me._selectedDriverQueryItem.EditCommandDataChanged, AddressOf EditCommandDataChanged

                    ' Validates the row's in-progress text at once so its state matches the
                    ' current format. ASCII rendering is allowed only for the Text format; for
                    ' numeric formats an ASCII display shows the row as decimal.
                    Me._selectedDriverQueryItem.EditCommandDataState = Me.ProcessCommandData(Me._selectedDriverQueryItem.EditCommandData, TextSource.CommandData, Me.SelectedAnswFormat = Me.AnswFormatList(0))
                End If
            End If
        End Set
        Get
            Return _selectedDriverQueryItem
        End Get
    End Property

    Public ReadOnly Property StopFieldList As List(Of String) Implements IDriverQueryDetailsModel.StopFieldList
        Get
            If (_stopFieldList Is Nothing) Then
                ' List positions are stored as QueryFormat.StopF; position 0, "End of Reply", is
                ' the default and is the one choice that disables the stop value.
                _stopFieldList = New List(Of String) From {"End of Reply", "Specific Char", "Counting Bytes"}
            End If

            Return _stopFieldList
        End Get
    End Property

    Public Property SelectedStopField As String Implements IDriverQueryDetailsModel.SelectedStopField
        Get
            Return _selectedStopField
        End Get
        Set(value As String)
            _selectedStopField = value
            RaiseEvent SelectedStopFieldChanged(Me, New EventArgs)
            Me.UpdatedByChangedSelectedStopField()
        End Set
    End Property

    Public Property OperatorList As List(Of String) Implements IDriverQueryDetailsModel.OperatorList
        Get
            Return _operatorList
        End Get
        Set(value As List(Of String))
            _operatorList = value
            RaiseEvent OperatorListChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property SelectedOperator As String Implements IDriverQueryDetailsModel.SelectedOperator
        Get
            Return _selectedOperator
        End Get
        Set(value As String)
            _selectedOperator = value
            RaiseEvent SelectedOperatorChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property AnswFormatList As List(Of String) Implements IDriverQueryDetailsModel.AnswFormatList
        Get
            If (_answFormatList Is Nothing) Then
                ' Positions are stored as QueryFormat.AnswerFormat; position 0, "Text", is the
                ' case tested throughout by comparing with AnswFormatList(0).
                _answFormatList = New List(Of String) From {"Text", "Number as Text (""4567"")", "Hex number as Text (""11D7"")", "Number - Bytes value (Highest value in first byte - 0x11,0xD7)", "Number - Bytes value (Highest value in last byte – 0xD7,0x11)"}
            End If

            Return _answFormatList
        End Get
    End Property

    Public Property SelectedAnswFormat As String Implements IDriverQueryDetailsModel.SelectedAnswFormat
        Get
            Return _selectedAnswFormat
        End Get
        Set(value As String)
            _selectedAnswFormat = value
            RaiseEvent SelectedAnswFormatChanged(Me, New EventArgs)
            Me.UpdateBySelectedAnswFormat()
        End Set
    End Property

    Public ReadOnly Property ResponseUnitList As List(Of String) Implements IDriverQueryDetailsModel.ResponseUnitList
        Get
            If (_responseUnitList Is Nothing) Then
                ' Positions are stored as QueryFormat.ResponseUnits.
                _responseUnitList = New List(Of String) From {"Hours / None", "Minutes(divide by 60)", "Seconds(divide by 3600)"}
            End If

            Return _responseUnitList
        End Get
    End Property

    Public Property SelectedResponseUnit As String Implements IDriverQueryDetailsModel.SelectedResponseUnit
        Get
            Return _selectedResponseUnit
        End Get
        Set(value As String)
            _selectedResponseUnit = value
            RaiseEvent SelectedResponseUnitChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsResponseUnitsEnable As Boolean Implements IDriverQueryDetailsModel.IsResponseUnitsEnable
        Get
            Return _isResponseUnitsEnable
        End Get
        Set(value As Boolean)
            _isResponseUnitsEnable = value
            RaiseEvent IsResponseUnitsEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property MustComeInTime As Integer Implements IDriverQueryDetailsModel.MustComeInTime
        Get
            Return _mustComeInTime
        End Get
        Set(value As Integer)
            _mustComeInTime = value
            RaiseEvent MustComeInTimeChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsMustComeInTime As Boolean Implements IDriverQueryDetailsModel.IsMustComeInTime
        Get
            Return _isMustComeInTime
        End Get
        Set(value As Boolean)
            _isMustComeInTime = value
            RaiseEvent IsMustComeInTimeChanged(Me, New EventArgs)
            ' Keeps each enable flag equal to its checked state.
            Me.UpdateQueryReplyAndMustComeInTimeRadioButtons()
        End Set
    End Property

    Public Property IsMustContain As Boolean Implements IDriverQueryDetailsModel.IsMustContain
        Get
            Return _isMustContain
        End Get
        Set(value As Boolean)
            _isMustContain = value
            RaiseEvent IsMustContainChanged(Me, New EventArgs)
            Me.UpdateQueryReplyAndMustComeInTimeRadioButtons()
        End Set
    End Property

    Public Property CommandSyntaxCurrentState As CommandSyntaxState Implements IDriverQueryDetailsModel.CommandSyntaxCurrentState
        Get
            Return _commandSyntaxCurrentState
        End Get
        Set(value As CommandSyntaxState)
            _commandSyntaxCurrentState = value
            RaiseEvent CommandSyntaxCurrentStateChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property QueryReplyCurrentState As CommandSyntaxState Implements IDriverQueryDetailsModel.QueryReplyCurrentState
        Get
            Return _queryReplyCurrentState
        End Get
        Set(value As CommandSyntaxState)
            _queryReplyCurrentState = value
            RaiseEvent QueryReplyCurrentStateChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property StopValueCurrentState As CommandSyntaxState Implements IDriverQueryDetailsModel.StopValueCurrentState
        Get
            Return _stopValueCurrentState
        End Get
        Set(value As CommandSyntaxState)
            _stopValueCurrentState = value
            RaiseEvent StopValueCurrentStateChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDeletingEnabled As Boolean Implements IDriverQueryDetailsModel.IsDeletingEnabled
        Get
            Return _isDeletingEnabled
        End Get
        Set(value As Boolean)
            _isDeletingEnabled = value
            RaiseEvent IsDeletingEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDuplicateEnabled As Boolean Implements IDriverQueryDetailsModel.IsDuplicateEnabled
        Get
            Return _isDuplicateEnabled
        End Get
        Set(value As Boolean)
            _isDuplicateEnabled = value
            RaiseEvent IsDuplicateEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsUpEnabled As Boolean Implements IDriverQueryDetailsModel.IsUpEnabled
        Get
            Return _isUpEnabled
        End Get
        Set(value As Boolean)
            _isUpEnabled = value
            RaiseEvent IsUpEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDownEnabled As Boolean Implements IDriverQueryDetailsModel.IsDownEnabled
        Get
            Return _isDownEnabled
        End Get
        Set(value As Boolean)
            _isDownEnabled = value
            RaiseEvent IsDownEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsMustComeInTimeEnabled As Boolean Implements IDriverQueryDetailsModel.IsMustComeInTimeEnabled
        Get
            Return _isMustComeInTimeEnabled
        End Get
        Set(value As Boolean)
            _isMustComeInTimeEnabled = value
            RaiseEvent IsMustComeInTimeEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsMustContainEnabled As Boolean Implements IDriverQueryDetailsModel.IsMustContainEnabled
        Get
            Return _isMustContainEnabled
        End Get
        Set(value As Boolean)
            _isMustContainEnabled = value
            RaiseEvent IsMustContainEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsVisible As Boolean Implements IDriverQueryDetailsModel.IsVisible
        Get
            Return _isVisible
        End Get
        Set(value As Boolean)
            _isVisible = value
            RaiseEvent IsVisibleChanged(Me, New EventArgs)
        End Set
    End Property

#End Region

#Region "Construct..."

    ''' <summary>
    ''' QueryNameEditable starts False, so LoadQuery shows the name in the title instead of an
    ''' editable name field unless a caller changes it before QueryDetails_Init.
    ''' </summary>
    Public Sub New()
        Me.QueryNameEditable = False
        Me.ValidationFunc = DriverViewUtl.GetValidationFunc()
    End Sub

    ''' <summary>
    ''' CurrentQuery must be set before this call, because LoadQuery reads its QueryFormat first.
    ''' The manager and revision are stored before LoadQuery because setting CommandSyntax there
    ''' reaches both. The display flags are cleared so texts load unchanged until LoadQuery turns
    ''' IsAscii on.
    ''' </summary>
    Public Sub QueryDetails_Init(ByVal driverTestCommandManager As DriverTestCommandManager, ByVal curRev As Revision)
        Me._driverTestCommandManager = driverTestCommandManager
        Me.currentRevision = curRev
        Me.IsDecimal = False
        Me.IsHex = False
        Me.IsAscii = False
        Me.LoadQuery()
    End Sub

#End Region

#Region "Public Methods..."

    ''' <summary>
    ''' Builds "ExpectedResult;{;" followed by "key,operator,data;" for each result with both a
    ''' status key and command string, then "};" and vbNewLine. A result missing an operator gets a
    ''' new ResultOperators written into the passed array. For AnswerFormat 0 the data goes through
    ''' CommandDataStringInDec; other formats pass it as stored. Returns String.Empty when no result
    ''' qualifies.
    ''' </summary>
    Public Shared Function getExpectedResultDRVString(currentQ As Query, exResult() As ExceptedResult) As String
        Dim ExpectedResultCount As Integer = 0
        Dim ExpectedResultString As String = "ExpectedResult;{;"
        Dim ResultTest As String = ""


        For i = 0 To exResult.Length - 1
            Dim StatusKey = exResult(i)
            If exResult(i)._statusKey <> "" Then
                If exResult(i)._commandString <> "" Then
                    If exResult(i)._ResultOperator Is Nothing Then
                        exResult(i)._ResultOperator = New ResultOperators
                    End If
                    ' Example: a key "On" with data "1" under a numeric format contributes
                    ' "On,<operator text>,1;", where the operator text is
                    ' ResultOperators.ToString.
                    If currentQ.QueryFormat.AnswerFormat <> 0 Then
                        ResultTest &= exResult(i)._statusKey & "," & exResult(i)._ResultOperator.ToString & "," & exResult(i)._commandString & ";"
                    Else
                        ResultTest &= exResult(i)._statusKey & "," & exResult(i)._ResultOperator.ToString & "," & DriversGlobals.CommandDataStringInDec(exResult(i)._commandString, True) & ";"
                    End If
                End If
            End If
        Next

        If ResultTest <> "" Then
            ResultTest = ExpectedResultString & ResultTest & "};" & vbNewLine
        Else
            Return String.Empty
        End If

        Return ResultTest
    End Function

    ''' <summary>
    ''' A click in column 2 with ASCII display on and a non-Text answer format turns IsDecimal on.
    ''' IsAscii stays True, but decimal outranks ASCII in FormatCommandData, so the texts re-render
    ''' as decimal.
    ''' </summary>
    Public Sub QueryTableMouseClick(columnIndex As Integer)
        If (columnIndex = 2 AndAlso Not Me.SelectedAnswFormat = Me.AnswFormatList(0) AndAlso IsAscii) Then
            IsDecimal = True
        End If
    End Sub

    ''' <summary>
    ''' TreeChanged fires only when UpdateQuery returns True; on failure UpdateQuery has already
    ''' shown its message.
    ''' </summary>
    Public Sub Apply()
        If (UpdateQuery) Then
            RaiseEvent TreeChanged(True, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected row, then reassigns DriverQueryItemList, which rebuilds the row list as
    ''' a new instance and raises DriverQueryItemListChanged; the row count drops by one.
    ''' </summary>
    Public Sub Delete()
        If (Not _driverQueryItemManagerList Is Nothing AndAlso _driverQueryItemManagerList.Count > 0 AndAlso Not SelectedDriverQueryItem Is Nothing) Then
            _driverQueryItemManagerList.Remove(TryCast(SelectedDriverQueryItem, DriverQueryItemManager))
            DriverQueryItemList = If(_driverQueryItemManagerList.Count > 0, _driverQueryItemManagerList.Cast(Of IDriverQueryItem).ToList(), New List(Of IDriverQueryItem))

        End If
    End Sub

    ''' <summary>
    ''' The clone is inserted at the selected row's index, so it lands before the original, which
    ''' moves down one place and stays selected; the row count grows by one.
    ''' </summary>
    Public Sub Duplicate()
        If (Not _driverQueryItemManagerList Is Nothing AndAlso _driverQueryItemManagerList.Count > 0 AndAlso Not SelectedDriverQueryItem Is Nothing) Then
            Dim clonedDriverQueryItem = SelectedDriverQueryItem.Clone()

            Dim index = _driverQueryItemManagerList.IndexOf(TryCast(SelectedDriverQueryItem, DriverQueryItemManager))
            If (index >= 0) Then
                _driverQueryItemManagerList.Insert(index, TryCast(clonedDriverQueryItem, DriverQueryItemManager))
                DriverQueryItemList = _driverQueryItemManagerList.Cast(Of IDriverQueryItem).ToList
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs at least two rows and a selection other than the first. Example: rows A,B,C with B at
    ''' index 1: RemoveAt(1) gives A,C, Insert(0, B) gives B,A,C, and B stays selected.
    ''' </summary>
    Public Sub MoveUp()
        If (Not Me._driverQueryItemManagerList Is Nothing AndAlso Me._driverQueryItemManagerList.Count > 1 AndAlso Not Me.SelectedDriverQueryItem Is Nothing AndAlso Not Me.SelectedDriverQueryItem Is Me._driverQueryItemManagerList.FirstOrDefault) Then

            Dim index = Me._driverQueryItemManagerList.IndexOf(TryCast(Me.SelectedDriverQueryItem, DriverQueryItemManager))

            If (index > 0) Then
                Dim currentItem = Me.SelectedDriverQueryItem
                Dim previousDriverQueryItem = Me._driverQueryItemManagerList(index - 1)

                Me._driverQueryItemManagerList.RemoveAt(index)
                Me._driverQueryItemManagerList.Insert(index - 1, TryCast(currentItem, DriverQueryItemManager))

                Me.DriverQueryItemList = Me._driverQueryItemManagerList.Cast(Of IDriverQueryItem).ToList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveUp. Example: rows A,B,C with B at index 1: RemoveAt(1) gives A,C, Insert(2, B)
    ''' gives A,C,B.
    ''' </summary>
    Public Sub MoveDown()
        If (Not _driverQueryItemManagerList Is Nothing AndAlso _driverQueryItemManagerList.Count > 1 AndAlso Not SelectedDriverQueryItem Is Nothing AndAlso Not Me.SelectedDriverQueryItem Is Me._driverQueryItemManagerList.LastOrDefault) Then

            Dim index = Me._driverQueryItemManagerList.IndexOf(TryCast(SelectedDriverQueryItem, DriverQueryItemManager))
            If (index < Me._driverQueryItemManagerList.Count - 1) Then
                Dim currentItem = Me.SelectedDriverQueryItem
                Dim nextDriverQueryItem = Me._driverQueryItemManagerList(index + 1)

                Me._driverQueryItemManagerList.RemoveAt(index)
                Me._driverQueryItemManagerList.Insert(index + 1, TryCast(currentItem, DriverQueryItemManager))

                Me.DriverQueryItemList = Me._driverQueryItemManagerList.Cast(Of IDriverQueryItem).ToList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without a registered confirmation delegate, or when the user declines, nothing is cleared.
    ''' </summary>
    Public Sub Clear()
        If (DriversGlobals.GetDialogMessageResult Is Nothing OrElse Not DriversGlobals.GetDialogMessageResult(String.Empty, "Are you sure you want to clear this Query?")) Then
            Return
        End If

        ' A shared query is taken out of the revision entirely and the tree is rebuilt with
        ' initTreeFromXml True, and none of the local properties are reset.
        If (Me.IsShared) Then
            If (Not Me.currentRevision.GetQuery(Me.CurrentQuery.QueryName) Is Nothing) Then
                Me.currentRevision.RemoveQuery(Me.CurrentQuery.QueryName)
            End If

            RaiseEvent TreeChanged(True, 0, True)

            Return
        End If

        ' A non-shared query is reset field by field, and isClear lets UpdateQuery skip the name,
        ' command and reply checks so the blank values can be stored.
        Me.RefreshData()
        Me.UpdateQuery(True)
        RaiseEvent TreeChanged(True, 0, False)
    End Sub

#End Region

#Region "Private Methods..."

    ''' <summary>
    ''' Picks the operator list before RefreshData so the 20 fresh rows created there get operators
    ''' that match the query's answer format.
    ''' </summary>
    Private Sub LoadQuery()

        If (Me.CurrentQuery.QueryFormat.AnswerFormat = AnswerFormat.Text) Then
            PopulateOperatorList(False)
            Me.IsResponseUnitsEnable = False
        Else
            PopulateOperatorList(True)
            Me.IsResponseUnitsEnable = True
        End If

        Me.RefreshData()

        If (Me.CurrentQuery Is Nothing) Then
            Me.CurrentQuery = New Query
        End If


        If Me.QueryNameEditable Then
            Me.QueryNameText = Me.CurrentQuery.QueryName
            Me.TitleText = "Query Details"
            Me.IsQueryNameVisible = True
        Else
            Me.TitleText = "Query " & Me.CurrentQuery.QueryName & " Details"
            Me.IsQueryNameVisible = False
        End If


        ' Exact, case-sensitive name match; UpdateQuery uses the same test when writing
        ' _maxLampHour back.
        If Me.CurrentQuery.QueryName.Equals("LampHour") Then
            Me.IsMaxLampHourVisible = True

            ' On a failed conversion MaxLampHour keeps the 1 set by RefreshData.
            Try
                Me.MaxLampHour = Convert.ToInt32(CurrentQuery._maxLampHour)
            Catch ex As Exception

            End Try
        End If

        ' Builds 20 blank rows, then copies results 0 to 19 by index; a result with an empty
        ' status key leaves its row blank, so QueryExceptedResult must hold at least 20 entries.
        Me.InitDriverQueryItemList()

        For i As Integer = 0 To 19
            If (Me.CurrentQuery.QueryExceptedResult(i)._statusKey.Length > 0) Then

                Me._driverQueryItemManagerList(i).ResultName = Me.CurrentQuery.QueryExceptedResult(i)._statusKey

                If (Me.CurrentQuery.QueryExceptedResult(i)._ResultOperator Is Nothing) Then
                    Me.CurrentQuery.QueryExceptedResult(i)._ResultOperator = New ResultOperators
                End If
                Me._driverQueryItemManagerList(i).OperatorStatus = Me.CurrentQuery.QueryExceptedResult(i)._ResultOperator.ToString

                Me._driverQueryItemManagerList(i).CommandData = Me.CurrentQuery.QueryExceptedResult(i)._commandString
            End If
        Next

        RaiseEvent DriverQueryItemListChanged(Me, New EventArgs)

        ' QueryDetails_Init left all display flags False, so FormatCommandData returns these texts
        ' as stored; they are re-rendered once IsAscii turns True below.
        Me.CommandSyntax = Me.CurrentQuery.QueryCommand
        Me.QueryReply = Me.CurrentQuery.QueryReply

        ' Begin 1 with StopF 0 is what UpdateQuery writes when parsing is off, so that pair loads
        ' as parsing off. The IsParseReply setter resets enables and the stop field, the next
        ' lines set them again, and the SelectedStopField assignment below finally decides
        ' IsStopValueEnabled.
        If (Me.CurrentQuery.QueryFormat.Begin = 1 And Me.CurrentQuery.QueryFormat.StopF = 0) Then
            Me.IsParseReply = False
            Me.IsBeginInByteEnabled = False
            Me.IsEndByEnabled = False
            Me.IsStopValueEnabled = False
        Else
            Me.IsParseReply = True
            Me.IsBeginInByteEnabled = True
            Me.IsEndByEnabled = True
            Me.IsStopValueEnabled = True
        End If

        Me.StopValue = Me.CurrentQuery.QueryFormat.StopValue
        Me.BeginValue = CurrentQuery.QueryFormat.Begin
        ' StopF must be 0, 1 or 2; unlike the two lookups below, this one has no fallback.
        Me.SelectedStopField = Me.StopFieldList.Item(CInt(Me.CurrentQuery.QueryFormat.StopF))

        Try
            ' PopulateOperatorList already matched the list size to this format, so
            ' UpdateBySelectedAnswFormat shows no confirmation here. An index outside the list
            ' falls back to Nothing, and UpdateBySelectedAnswFormat returns early for Nothing.
            Me.SelectedAnswFormat = Me.AnswFormatList.Item(CInt(CurrentQuery.QueryFormat.AnswerFormat))

        Catch ex As Exception
            Me.SelectedAnswFormat = Nothing
        End Try

        Try
            Me.SelectedResponseUnit = Me.ResponseUnitList.Item(CInt(CurrentQuery.QueryFormat.ResponseUnits))
        Catch ex As Exception
            Me.SelectedResponseUnit = Nothing
        End Try

        ' IsAscii changes from False to True here, so FormatChanged re-renders the command, reply,
        ' stop value and every row in the ASCII display.
        Me.IsAscii = True

        ' A positive interval means the reply must arrive in time; otherwise the default 500 is
        ' shown and must-contain mode is used, and the next line keeps the two modes exclusive.
        If (Me.CurrentQuery.MaxAllowedTimeInterval > 0) Then
            Me.MustComeInTime = Me.CurrentQuery.MaxAllowedTimeInterval
            Me.IsMustComeInTime = True
        Else
            Me.MustComeInTime = NUDMUSTCOMEINTIME_VALUE
            Me.IsMustComeInTime = False
        End If
        Me.IsMustContain = Not Me.IsMustComeInTime
        Me.UpdateQueryReplyAndMustComeInTimeRadioButtons()
    End Sub

    ''' <summary>
    ''' Resets only this model's properties and rows and leaves CurrentQuery untouched. Clear relies
    ''' on the following UpdateQuery(True) to write the blanks back.
    ''' </summary>
    Private Sub RefreshData()
        Me.SelectedAnswFormat = Nothing
        Me.SelectedResponseUnit = Me.ResponseUnitList(0)
        Me.StopValue = String.Empty
        Me.BeginValue = 1
        ' Choosing "End of Reply" also disables the stop value through
        ' UpdatedByChangedSelectedStopField.
        Me.SelectedStopField = Me.StopFieldList.FirstOrDefault
        Me.CommandSyntax = String.Empty
        Me.QueryReply = String.Empty
        Me.IsMaxLampHourVisible = False
        Me.MaxLampHour = 1
        ' Replaces the rows with 20 blank ones built from the current OperatorList.
        Me.InitDriverQueryItemList()
        Me.MustComeInTime = NUDMUSTCOMEINTIME_VALUE
        Me.IsMustComeInTime = False
    End Sub

    ''' <summary>
    ''' Checks run in order (name empty, name taken, command empty, reply empty in must-contain
    ''' mode, each row), and each failure shows a message and returns False. Assignments to
    ''' CurrentQuery happen as it goes, so a failure after the name step leaves the earlier ones in
    ''' place.
    ''' </summary>
    Private Function UpdateQuery(Optional isClear As Boolean = False) As Boolean
        Try
            If (Not isClear AndAlso Me.QueryNameEditable AndAlso String.IsNullOrEmpty(Me.QueryNameText)) Then

                DriversGlobals.ShowMessage?.Invoke("Query Name Error", "Query Name cannot be Empty")
                Return False
            End If

            ' Uniqueness is checked only when the name changed: against the revision through
            ' GetQuery and case-insensitively against QueryList. Example: "Power" is rejected if
            ' QueryList holds "POWER".
            If (Not isClear AndAlso Me.QueryNameEditable AndAlso Not Me.CurrentQuery.QueryName.Equals(Me.QueryNameText)) Then

                If (Not Me.currentRevision.GetQuery(Me.QueryNameText) Is Nothing OrElse
                   (Not Me.QueryList Is Nothing AndAlso Me.QueryList.Count > 0 AndAlso Me.QueryList.Any(Function(x) x.ToLower = Me.QueryNameText.ToLower))) Then

                    DriversGlobals.ShowMessage?.Invoke("Query Name Error", "Query Name Exists.")

                    Return False
                End If
            End If

            If (Me.QueryNameEditable) Then
                Me.CurrentQuery.QueryName = Me.QueryNameText
            End If

            If (Not isClear AndAlso String.IsNullOrEmpty(Me.CommandSyntax)) Then
                DriversGlobals.ShowMessage?.Invoke(String.Empty, "Query Command Syntax cannot be Empty.")

                Return False
            End If

            ' The reply may be blank only when must-contain is off.
            If (Not isClear AndAlso String.IsNullOrWhiteSpace(Me.QueryReply) AndAlso Me.IsMustContain) Then
                DriversGlobals.ShowMessage?.Invoke(String.Empty, "Query Reply Syntax cannot be Empty.")

                Return False
            End If

            If Me.CurrentQuery.QueryName.Equals("LampHour") Then
                Me.CurrentQuery._maxLampHour = Me.MaxLampHour.ToString
            End If

            Me.CurrentQuery.QueryCommand = Me.CommandSyntax

            Me.CurrentQuery.QueryReply = Me.QueryReply
            ' 0 means no time rule, matching the > 0 test in LoadQuery.
            Me.CurrentQuery.MaxAllowedTimeInterval = If(Me.IsMustComeInTime, Me.MustComeInTime, 0)

            ' With parsing off, Begin 1, StopF 0 and an empty stop value are written, the exact
            ' combination LoadQuery reads as parsing off.
            If (Me.IsParseReply) Then
                Me.CurrentQuery.QueryFormat.Begin = Me.BeginValue

                ' A stop-field string not in StopFieldList gives -1 through IndexOf.
                Me.CurrentQuery.QueryFormat.StopF = If(Not Me.SelectedStopField Is Nothing, Me.StopFieldList.IndexOf(Me.SelectedStopField), 0)
                Me.CurrentQuery.QueryFormat.StopValue = Me.StopValue
            Else
                Me.CurrentQuery.QueryFormat.Begin = 1
                Me.CurrentQuery.QueryFormat.StopF = 0
                Me.CurrentQuery.QueryFormat.StopValue = String.Empty
            End If

            ' A SelectedAnswFormat of Nothing is stored as -1, which LoadQuery's Try turns back
            ' into Nothing.
            Me.CurrentQuery.QueryFormat.AnswerFormat = Me.AnswFormatList.IndexOf(Me.SelectedAnswFormat)
            Me.CurrentQuery.QueryFormat.ResponseUnits = Me.ResponseUnitList.IndexOf(Me.SelectedResponseUnit)

            ' IsValidField reads CurrentQuery.QueryFormat.AnswerFormat, which was just assigned,
            ' so rows are checked against the newly chosen format.
            For i = 0 To Me.CurrentQuery.QueryExceptedResult.Length - 1
                If (Not Me.IsValidField(i)) Then
                    Return False
                End If

                Me.CurrentQuery.QueryExceptedResult(i)._statusKey = Me._driverQueryItemManagerList(i).ResultName
                ' The operator is rebuilt from the row's string through the ResultOperators
                ' constructor.
                Me.CurrentQuery.QueryExceptedResult(i)._ResultOperator = New ResultOperators(Me._driverQueryItemManagerList(i).OperatorStatus)
                Me.CurrentQuery.QueryExceptedResult(i)._commandString = Me._driverQueryItemManagerList(i).CommandData
            Next

            ' A query is added to the revision only when no query with its name exists there yet.
            If (Me.currentRevision.GetQuery(Me.CurrentQuery.QueryName) Is Nothing) Then
                Me.currentRevision.AddQuery(Me.CurrentQuery)
            End If
        Catch ex As Exception
            DriversGlobals.ShowMessage?.Invoke(String.Empty, ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Turning parsing on enables begin and end-by but keeps the stop value disabled until a stop
    ''' field other than "End of Reply" is chosen; turning it off also resets BeginValue to 1. Both
    ''' paths reset the stop field to the first entry.
    ''' </summary>
    Private Sub UpdateByIsParseReply()

        If (Me.IsParseReply) Then
            Me.IsBeginInByteEnabled = True
            Me.IsEndByEnabled = True
            Me.IsStopValueEnabled = False

        Else
            Me.BeginValue = 1
            Me.IsBeginInByteEnabled = False
            Me.IsEndByEnabled = False
            Me.IsStopValueEnabled = False

        End If

        Me.SelectedStopField = Me.StopFieldList.FirstOrDefault
    End Sub

    ''' <summary>
    ''' The enable flags follow their checked states.
    ''' </summary>
    Private Sub UpdateQueryReplyAndMustComeInTimeRadioButtons()
        Me.IsMustComeInTimeEnabled = Me.IsMustComeInTime
        Me.IsMustContainEnabled = Me.IsMustContain
    End Sub

    ''' <summary>
    ''' Rows with no ResultName, and indexes past the end of the row list, always pass.
    ''' </summary>
    Private Function IsValidField(ByVal index As Integer) As Boolean

        If (Not Me._driverQueryItemManagerList Is Nothing AndAlso Me._driverQueryItemManagerList.Count() > index AndAlso Not String.IsNullOrEmpty(Me._driverQueryItemManagerList(index).ResultName)) Then
            ' Commas are rejected because getExpectedResultDRVString separates key, operator and
            ' data with commas.
            If (Me._driverQueryItemManagerList(index).ResultName.Contains(",")) Then

                DriversGlobals.ShowMessage?.Invoke("Error in Result " & Me._driverQueryItemManagerList(index).ResultName, "Please remove comma.")
                Return False
            End If

            ' The Text format gets no numeric check.
            If (Not Me.CurrentQuery.QueryFormat.AnswerFormat = AnswerFormat.Text) Then
                ' With numeric answer formats, every operator except BETWEEN needs a single integer.
                ' With hex display the data is decoded from bytes first.
                If (Not (New ResultOperators(Me._driverQueryItemManagerList(index).OperatorStatus))._operator = ResultOperator.BETWEEN) Then
                    ' Validity is decided by whether the conversion throws: in decimal display
                    ' "12" passes, while "12a" or a number beyond the Int32 range fails.
                    Try
                        If Me.IsHex Then
                            Dim temp = Convert.ToInt32(DriversGlobals.BytesVectorToDecimal(Drivers.MixList2Bytes(Me._driverQueryItemManagerList(index).CommandData, False, True)))
                        Else
                            Dim temp = Convert.ToInt32(Me._driverQueryItemManagerList(index).CommandData)
                        End If
                    Catch ex As Exception

                        DriversGlobals.ShowMessage?.Invoke("Error in Result " & Me._driverQueryItemManagerList(index).ResultName, "Please insert only Integer value.")
                        Return False
                    End Try
                Else
                    Try
                        ' BETWEEN needs two integers, such as "10,20". Their order does not matter
                        ' because min and max are taken. "10" alone fails on the missing second
                        ' value, while values after the second are not read.
                        Dim params = Me._driverQueryItemManagerList(index).CommandData.Split(CChar(","))

                        If Me.IsHex Then
                            Dim param1 = Convert.ToInt32(DriversGlobals.BytesVectorToDecimal(Drivers.MixList2Bytes(params(0), False, True)))
                            Dim param2 = Convert.ToInt32(DriversGlobals.BytesVectorToDecimal(Drivers.MixList2Bytes(params(1), False, True)))

                            Dim minParam = Math.Min(param1, param2)
                            Dim maxParam = Math.Max(param1, param2)

                        Else
                            Dim minParam = Math.Min(Convert.ToInt32(params(0)), Convert.ToInt32(params(1)))
                            Dim maxParam = Math.Max(Convert.ToInt32(params(0)), Convert.ToInt32(params(1)))
                        End If
                    Catch ex As Exception
                        DriversGlobals.ShowMessage?.Invoke("Error in Result " & Me._driverQueryItemManagerList(index).ResultName, "Please insert only two comma seperated Integer values.")
                        Return False
                    End Try
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Texts are reassigned through their setters, so each goes through ProcessCommandData again
    ''' and its syntax state is recomputed. Blank texts are skipped.
    ''' </summary>
    Private Sub FormatChanged()

        If (Not String.IsNullOrWhiteSpace(Me.CommandSyntax)) Then
            Me.CommandSyntax = Me.FormatCommandData(Me.CommandSyntax)
        End If

        If (Not String.IsNullOrWhiteSpace(Me.QueryReply)) Then
            Me.QueryReply = Me.FormatCommandData(Me.QueryReply)
        End If

        If (Not String.IsNullOrWhiteSpace(Me.StopValue)) Then
            Me.StopValue = Me.FormatCommandData(Me.StopValue)
        End If

        ' Rows are re-rendered directly from their bytes with the same flag priority. ASCII shows
        ' mixed text only for the Text format and decimal otherwise, matching the allowascii
        ' argument used for rows elsewhere.
        If (Not Me._driverQueryItemManagerList Is Nothing AndAlso Me._driverQueryItemManagerList.Count > 0) Then
            For Each driverQueryItemManager In Me._driverQueryItemManagerList
                Dim commandData As String = driverQueryItemManager.CommandData
                Dim bytes() As Byte = Nothing

                If (Not String.IsNullOrEmpty(commandData)) Then
                    bytes = Drivers.MixList2Bytes(commandData, False, True)
                    ' A row whose text does not parse stops the loop, so rows after it keep their
                    ' previous rendering.
                    If (bytes Is Nothing) Then
                        Return
                    End If

                    If (Me.IsHex) Then
                        driverQueryItemManager.CommandData = DriversGlobals.BytesVectorToHex(bytes)

                    ElseIf (Me.IsDecimal) Then
                        driverQueryItemManager.CommandData = DriversGlobals.BytesVectorToDecimal(bytes)

                    ElseIf (Me.IsAscii) Then
                        If (Me.SelectedAnswFormat = Me.AnswFormatList(0)) Then
                            driverQueryItemManager.CommandData = DriversGlobals.BytesVectorToMix(bytes, True)
                        Else
                            driverQueryItemManager.CommandData = DriversGlobals.BytesVectorToDecimal(bytes)
                        End If
                    End If
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Always builds exactly 20 rows, each given the current OperatorList, and raises
    ''' DriverQueryItemListChanged.
    ''' </summary>
    Private Sub InitDriverQueryItemList()
        _driverQueryItemManagerList = New List(Of DriverQueryItemManager)
        For i As Integer = 0 To 19
            _driverQueryItemManagerList.Add(New DriverQueryItemManager(Me.OperatorList))
        Next
        RaiseEvent DriverQueryItemListChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' The full list has one ResultOperators per ResultOperator value, in enum order; the short
    ''' list, used for the Text format, holds only EQUALT_TO.
    ''' </summary>
    Private Sub PopulateOperatorList(ByVal isFullList As Boolean)
        If (isFullList) Then
            Me._resultOperatorList = System.Enum.GetValues(GetType(ResultOperator)).Cast(Of ResultOperator).Select(Function(x) New ResultOperators(x)).ToList
        Else
            Me._resultOperatorList = New List(Of ResultOperators) From {New ResultOperators(ResultOperator.EQUALT_TO)}
        End If

        OperatorList = If(Me._resultOperatorList.Count <= 0, New List(Of String),
                          Me._resultOperatorList.Select(Function(x) x.ToString).ToList)

        If (Not Me._driverQueryItemManagerList Is Nothing) Then
            ' Each existing row gets its own copy of the list instead of the OperatorList
            ' instance.
            Me._driverQueryItemManagerList.ForEach(Sub(x) x.OperatorList = New List(Of String)(Me.OperatorList))
        End If
    End Sub

    ''' <summary>
    ''' Reacts to a new answer format by switching between the one-operator and full operator lists.
    ''' Nothing, as set by RefreshData or a failed lookup, changes nothing.
    ''' </summary>
    Private Sub UpdateBySelectedAnswFormat()

        If (Me.SelectedAnswFormat Is Nothing) Then
            Return
        End If

        If (Me.SelectedAnswFormat = Me.AnswFormatList(0)) Then
            ' Results are considered present only when the first row has a ResultName, and more
            ' than one operator means the list was built for a numeric format.
            If (Not Me.OperatorList Is Nothing AndAlso Me.OperatorList.Count > 1 AndAlso
                Not Me._driverQueryItemManagerList Is Nothing AndAlso Me._driverQueryItemManagerList.Count > 0 AndAlso Not String.IsNullOrEmpty(Me._driverQueryItemManagerList(0).ResultName)) Then

                ' A missing dialog delegate counts as a refusal. Reverting to position 1 re-enters
                ' this method through the setter; there OperatorList.Count is not 1, so no second
                ' prompt appears and the full list is rebuilt.
                If (DriversGlobals.GetDialogMessageResult Is Nothing OrElse Not DriversGlobals.GetDialogMessageResult(String.Empty, "This will delete exisiting results. Are you sure?")) Then
                    Me.SelectedAnswFormat = Me.AnswFormatList(1)
                    Return
                Else
                    ' On confirmation the rows are replaced by 20 blank ones before the short
                    ' operator list is applied.
                    Me.InitDriverQueryItemList()
                End If
            End If

            Me.PopulateOperatorList(False)
            Me.IsResponseUnitsEnable = False

        Else
            ' Mirror case: a one-operator list means the rows were built for Text, and declining
            ' reverts to Text, where Count is 1, not more than 1, so again no second prompt
            ' appears.
            If (Not Me.OperatorList Is Nothing AndAlso Me.OperatorList.Count = 1 AndAlso
                Not Me._driverQueryItemManagerList Is Nothing AndAlso Me._driverQueryItemManagerList.Count > 0 AndAlso Not String.IsNullOrEmpty(Me._driverQueryItemManagerList(0).ResultName)) Then
                If (DriversGlobals.GetDialogMessageResult Is Nothing OrElse Not DriversGlobals.GetDialogMessageResult(String.Empty, "This will delete exisiting results. Are you sure?")) Then
                    Me.SelectedAnswFormat = Me.AnswFormatList(0)
                    Return
                Else
                    Me.InitDriverQueryItemList()
                End If
            End If

            Me.PopulateOperatorList(True)
            Me.IsResponseUnitsEnable = True
        End If
    End Sub

    ''' <summary>
    ''' Every stop field except "End of Reply" needs a stop value.
    ''' </summary>
    Private Sub UpdatedByChangedSelectedStopField()
        Me.IsStopValueEnabled = Not Me.SelectedStopField = Me.StopFieldList.FirstOrDefault
    End Sub

    ''' <summary>
    ''' Normalizes the text and records its state through ProcessCommandData; only command text
    ''' refreshes the test-command manager.
    ''' </summary>
    Private Sub CommandTextChanged(commandStr As String, txtSource As TextSource)
        Dim res As CommandSyntaxState = Me.ProcessCommandData(commandStr, txtSource)


        If (txtSource = TextSource.QueryCommand) Then

            Me._driverTestCommandManager.IsVisible = True

            ' CommandSyntax already returns the text ProcessCommandData stored in _commandSyntax,
            ' so the bytes come from the normalized text.
            Me._driverTestCommandManager.CurrentCommand = Drivers.MixList2Bytes(Me.CommandSyntax, False, True)

            ' Each command change resets the shared and non-shared command slots and points the
            ' manager at the Queries root, the revision's connection settings and this query.
            Me._driverTestCommandManager.CurrentCommandShared = Nothing
            Me._driverTestCommandManager.CurrentCommandNonShared = Nothing
            Me._driverTestCommandManager.CurrentRoot = TreeRoots.Queries
            Me._driverTestCommandManager.EthernetProps = Me.currentRevision.EthernetSettings
            Me._driverTestCommandManager.SerialProps = Me.currentRevision.SerialSettings
            Me._driverTestCommandManager.Query = Me.CurrentQuery
        End If
    End Sub

    ''' <summary>
    ''' Parses the text to bytes, checks their length, re-renders the text in the display format,
    ''' derives a syntax state, then stores both for the given source and returns the state.
    ''' </summary>
    Private Function ProcessCommandData(ByVal commandStr As String, textSource As TextSource, Optional allowascii As Boolean = True) As CommandSyntaxState
        Dim res As CommandSyntaxState = CommandSyntaxState.SYNTAX_NONE

        Dim tempByteArray() As Byte = Nothing

        ' Parsing depends on whether the Text format is selected, not on allowascii.
        Dim isTxtDeci = Me.SelectedAnswFormat = Me.AnswFormatList(0)

        tempByteArray = DriversGlobals.CommandDataToBytes(commandStr, isTxtDeci)

        ' A stop value may be at most one byte; any other text may be at most MAX_COMMAND_LENGTH
        ' bytes. Anything longer counts as unparsed.
        If (Not tempByteArray Is Nothing) Then
            If (textSource = TextSource.StopValue) Then
                If (tempByteArray.Length > 1) Then
                    tempByteArray = Nothing
                End If
            ElseIf (tempByteArray.Length > DriversGlobals.MAX_COMMAND_LENGTH) Then
                tempByteArray = Nothing
            End If
        End If


        ' Rendering runs even for invalid text; FormatCommandData returns unparsable text as
        ' given, so the user's input is kept.
        commandStr = Me.FormatCommandData(commandStr, allowascii)

        If (String.IsNullOrEmpty(commandStr)) Then
            res = CommandSyntaxState.SYNTAX_NONE
        Else
            ' Empty gives SYNTAX_NONE, and unparsed or too long gives SYNTAX_ERROR. Row data under
            ' a numeric format must also be numeric once ",-" and "," are removed: "10,20" becomes
            ' "1020" and passes, "10,-5" becomes "105" and passes, "abc" fails.
            If (tempByteArray Is Nothing OrElse
           textSource = TextSource.CommandData AndAlso Not Me.SelectedAnswFormat = Me.AnswFormatList(0) AndAlso
           Not IsNumeric(commandStr.Replace(",-", "").Replace(",", ""))) Then
                res = CommandSyntaxState.SYNTAX_ERROR
            Else
                res = CommandSyntaxState.SYNTAX_OK
            End If
        End If


        ' Backing fields are written directly because the property setters call back into this
        ' method through CommandTextChanged.
        Select Case textSource
            Case TextSource.QueryCommand
                Me._commandSyntax = commandStr
                Me.CommandSyntaxCurrentState = res
            Case TextSource.QueryReply
                Me._queryReply = commandStr
                Me.QueryReplyCurrentState = res
            Case TextSource.StopValue
                Me._stopValue = commandStr
                Me.StopValueCurrentState = res
            Case TextSource.CommandData
                Me._cmdDataTest = commandStr
        End Select

        Return res
    End Function

    ''' <summary>
    ''' Priority is hex, then decimal, then ASCII, and allowascii False renders ASCII as decimal.
    ''' With no flag set, or for empty or unparsable text, the input comes back unchanged.
    ''' </summary>
    Private Function FormatCommandData(ByVal commandStr As String, Optional allowascii As Boolean = True) As String
        Dim ansFormat As String

        If (Me.IsHex) Then
            ansFormat = "HEX"

        ElseIf (Me.IsDecimal) Then
            ansFormat = "DECIMAL"

        ElseIf (Me.IsAscii) Then
            If (allowascii) Then
                ansFormat = "STRING"
            Else
                ansFormat = "DECIMAL"
            End If
        Else
            Return commandStr
        End If

        Dim bytes() As Byte = Nothing

        If (commandStr = "") Then
            Return commandStr
        Else
            bytes = Drivers.MixList2Bytes(commandStr, False, True)

            If (bytes Is Nothing) Then
                Return commandStr
            Else

                If (ansFormat = "HEX") Then
                    commandStr = DriversGlobals.BytesVectorToHex(bytes)

                ElseIf (ansFormat = "DECIMAL") Then
                    commandStr = DriversGlobals.BytesVectorToDecimal(bytes)

                ElseIf (ansFormat = "STRING") Then
                    commandStr = DriversGlobals.BytesVectorToMix(bytes, True)
                End If
            End If

            Return commandStr
        End If


    End Function

    ''' <summary>
    ''' Attaches the row-text handler to the new selection, then recomputes the list buttons from
    ''' scratch: all off, Delete on when rows exist, Down unless last, Up unless first.
    ''' </summary>
    Private Sub UpdateBySelectedDriverQueryItem()
        If (Not Me.SelectedDriverQueryItem Is Nothing) Then
            RemoveHandler Me.SelectedDriverQueryItem.CommandDataChanged, AddressOf CommandDataTextChanged
            AddHandler Me.SelectedDriverQueryItem.CommandDataChanged, AddressOf CommandDataTextChanged
        End If

        Me.IsDeletingEnabled = False
        Me.IsDownEnabled = False
        Me.IsDuplicateEnabled = False
        Me.IsUpEnabled = False

        If (Me.DriverQueryItemList Is Nothing OrElse Me.DriverQueryItemList.Count = 0) Then
            Return
        End If

        Me.IsDeletingEnabled = True

        ' The getter rebuilds its buffer from the same row objects, so reference comparison with
        ' its first and last entries identifies the selection's position.
        If (Not Me.SelectedDriverQueryItem Is Me.DriverQueryItemList.LastOrDefault) Then
            Me.IsDownEnabled = True
        End If

        ' Duplicate is enabled only while the last row's CommandData is empty.
        If (String.IsNullOrEmpty(Me.DriverQueryItemList.LastOrDefault.CommandData)) Then
            Me.IsDuplicateEnabled = True
        End If

        If (Not Me.SelectedDriverQueryItem Is Me.DriverQueryItemList.FirstOrDefault) Then
            Me.IsUpEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces a row's text with its normalized form when it is not a syntax error and differs. If
    ''' writing it back raises CommandDataChanged again, the second pass finds the text equal to
    ''' _cmdDataTest and writes nothing.
    ''' </summary>
    Private Sub CommandDataTextChanged(sender As Object, e As EventArgs)
        If (Me.DriverQueryItemList Is Nothing OrElse Me.DriverQueryItemList.Count = 0 OrElse TryCast(sender, DriverQueryItemManager) Is Nothing) Then
            Return
        End If

        Dim res = Me.ProcessCommandData(CType(sender, DriverQueryItemManager).CommandData, TextSource.CommandData, Me.SelectedAnswFormat = Me.AnswFormatList.Item(0))

        If (res <> CommandSyntaxState.SYNTAX_ERROR AndAlso CType(sender, DriverQueryItemManager).CommandData <> Me._cmdDataTest) Then
            CType(sender, DriverQueryItemManager).CommandData = Me._cmdDataTest
        End If
    End Sub

    ''' <summary>
    ''' Returns the first ResultOperator whose numeric value, used as an index into AnswFormatList,
    ''' names the selected format. With no match FirstOrDefault gives the enum's zero value, and
    ''' with no selection it returns EQUALT_TO.
    ''' </summary>
    Private Function GetSelectedResultOperator() As ResultOperator
        If (Not Me.SelectedAnswFormat Is Nothing AndAlso
                 Not Me.AnswFormatList Is Nothing AndAlso
                 Me.AnswFormatList.Count > 0) Then

            Return System.Enum.GetValues(GetType(ResultOperator)).Cast(Of ResultOperator).FirstOrDefault(Function(x) Me.SelectedAnswFormat = Me.AnswFormatList(CInt(x)))
        End If

        Return ResultOperator.EQUALT_TO
    End Function

    ''' <summary>
    ''' Validates the in-progress edit text and stores its state on the row, then commits the edit
    ''' to CommandData only when it is not a syntax error and differs. Calling ProcessCommandData
    ''' here also overwrites _cmdDataTest.
    ''' </summary>
    Private Sub EditCommandDataChanged(sender As Object, e As EventArgs)
        If (Not Me._selectedDriverQueryItem Is Nothing) Then

            Me._selectedDriverQueryItem.EditCommandDataState = Me.ProcessCommandData(Me._selectedDriverQueryItem.EditCommandData, TextSource.CommandData, Me.SelectedAnswFormat = Me.AnswFormatList(0))

            If (Me._selectedDriverQueryItem.EditCommandDataState <> CommandSyntaxState.SYNTAX_ERROR AndAlso Not Me._selectedDriverQueryItem.CommandData = Me._selectedDriverQueryItem.EditCommandData) Then
                Me._selectedDriverQueryItem.CommandData = Me._selectedDriverQueryItem.EditCommandData
            End If
        End If
    End Sub

#End Region

End Class
