' Backs a table-editing view: it loads the commands that belong to one table of the current
' revision into an ordered list of row items, lets the view add, remove, duplicate, reorder and
' bulk-check rows, and writes the rows back as commands. Every property setter stores its value
' and raises the matching Changed event, and several setters also cascade into other properties,
' so one assignment can update row counts, index ranges, button states or text formats.
' CurrentRevision, TableName and TableNameEditable must be set before DriverTable_Init runs.
' DriverTable_Init must run before any row is selected, because selection pushes the row's bytes
' into the test-command manager it supplies.
Imports System.Windows
Imports KConfigData
Imports DriverManagerModel.KConfig3
Imports WpfKConfigControls.DriverTableDetails.Model

Public Class DriverTableDetailsManager
    Implements IDriverTableDetailsModel

#Region "Body"

    ''' <summary>
    ''' Raised after the revision's commands for this table have been removed or rewritten; every
    ''' raise here passes True and 0, and the third argument is True only when a non-editable table
    ''' is cleared.
    ''' </summary>
    Public Event TreeChanged(ByVal maintainselection As Boolean, ByVal moveby As Integer, ByVal initTreeFromXml As Boolean)
    Public Event TableNameTextChanged As EventHandler Implements IDriverTableDetailsModel.TableNameTextChanged
    Public Event IsTableNameVisibleChanged As EventHandler Implements IDriverTableDetailsModel.IsTableNameVisibleChanged
    Public Event TitleTextChanged As EventHandler Implements IDriverTableDetailsModel.TitleTextChanged
    Public Event DriverTableItemListChanged As EventHandler Implements IDriverTableDetailsModel.DriverTableItemListChanged
    Public Event SelectedDriverTableItemChanged As EventHandler Implements IDriverTableDetailsModel.SelectedDriverTableItemChanged
    Public Event RowsNumberChanged As EventHandler Implements IDriverTableDetailsModel.RowsNumberChanged
    Public Event MinIndexChanged As EventHandler Implements IDriverTableDetailsModel.MinIndexChanged
    Public Event MaxIndexChanged As EventHandler Implements IDriverTableDetailsModel.MaxIndexChanged
    Public Event SelectEveryChanged As EventHandler Implements IDriverTableDetailsModel.SelectEveryChanged
    Public Event MinIndexMaximumChanged As EventHandler Implements IDriverTableDetailsModel.MinIndexMaximumChanged
    Public Event MaxIndexMaximumChanged As EventHandler Implements IDriverTableDetailsModel.MaxIndexMaximumChanged
    Public Event SelectEveryMaximumChanged As EventHandler Implements IDriverTableDetailsModel.SelectEveryMaximumChanged
    Public Event IsHexChanged As EventHandler Implements IDriverTableDetailsModel.IsHexChanged
    Public Event IsDecimalChanged As EventHandler Implements IDriverTableDetailsModel.IsDecimalChanged
    Public Event IsAsciiChanged As EventHandler Implements IDriverTableDetailsModel.IsAsciiChanged
    Public Event NudLinearTextChanged As EventHandler Implements IDriverTableDetailsModel.NudLinearTextChanged
    Public Event IsLinearChanged As EventHandler Implements IDriverTableDetailsModel.IsLinearChanged
    Public Event IsLogarithmicChanged As EventHandler Implements IDriverTableDetailsModel.IsLogarithmicChanged
    Public Event MaxIndexMinimumChanged As EventHandler Implements IDriverTableDetailsModel.MaxIndexMinimumChanged
    Public Event IsKeepSelectionChanged As EventHandler Implements IDriverTableDetailsModel.IsKeepSelectionChanged
    Public Event IsDeletingEnabledChanged As EventHandler Implements IDriverTableDetailsModel.IsDeletingEnabledChanged
    Public Event IsDownEnabledChanged As EventHandler Implements IDriverTableDetailsModel.IsDownEnabledChanged
    Public Event IsDuplicateEnabledChanged As EventHandler Implements IDriverTableDetailsModel.IsDuplicateEnabledChanged
    Public Event IsUpEnabledChanged As EventHandler Implements IDriverTableDetailsModel.IsUpEnabledChanged
    Public Event ValidationFuncChanged As EventHandler Implements IDriverTableDetailsModel.ValidationFuncChanged
    Public Event MaxCommandNameLengthChanged As EventHandler Implements IDriverTableDetailsModel.MaxCommandNameLengthChanged
    Public Event IsVisibleChanged As EventHandler Implements IDriverTableDetailsModel.IsVisibleChanged

    ''' <summary>
    ''' Name of the table whose commands are loaded and saved; ApplyCommand replaces it with
    ''' TableNameText when TableNameEditable is True.
    ''' </summary>
    Public Property TableName As String = String.Empty Implements IDriverTableDetailsModel.TableName
    Public Property TableNameEditable As Boolean = False Implements IDriverTableDetailsModel.TableNameEditable
    ''' <summary>
    ''' Source and destination of the table's commands; must be non-null before DriverTable_Init,
    ''' ClearCommand, ApplyCommand or any row selection.
    ''' </summary>
    Public Property CurrentRevision As Revision Implements IDriverTableDetailsModel.CurrentRevision
    ''' <summary>
    ''' Names checked case-insensitively by IsTableValid so that a renamed table cannot take an
    ''' existing name; may be Nothing.
    ''' </summary>
    Public Property TableList As List(Of String) Implements IDriverTableDetailsModel.TableList

    ''' <summary>
    ''' Commands loaded by DriverTable_Init, in the order GetTableCommands returns them;
    ''' GetCurrentCommand reads it by position.
    ''' </summary>
    Private commands As List(Of Command)
    Private commandToCopy As String = String.Empty
    Private selectall As Boolean = True
    Private _driverTestCommandManager As DriverTestCommandManager

#Region "Properties"

    Private _validationFunc As Func(Of String, Boolean)
    Private _tableNameText As String
    Private _titleText As String
    Private _nudLinearText As String
    Private _isTableNameVisible As Boolean
    Private _isHex As Boolean
    Private _isDecimal As Boolean
    Private _isAscii As Boolean
    Private _isLinear As Boolean
    Private _isLogarithmic As Boolean
    Private _isKeepSelection As Boolean
    Private _isDeletingEnabled As Boolean
    Private _isDownEnabled As Boolean
    Private _isUpEnabled As Boolean
    Private _isDuplicateEnabled As Boolean
    Private _isVisible As Boolean
    ''' <summary>
    ''' Backing store of the rows; every add, remove and reorder works on this list, and its
    ''' position order is what DriverTableItemList exposes.
    ''' </summary>
    Private _driverTableItemManagerList As List(Of DriverTableItemManager)
    ''' <summary>
    ''' Reused output list for the DriverTableItemList getter, refilled from the backing store on
    ''' every read.
    ''' </summary>
    Private _driverTableItemList As List(Of IDriverTableItem)
    Private _selectedDriverTableItem As DriverTableItemManager
    Private _rowsNumber As Integer
    Private _minIndex As Integer
    Private _minIndexMaximum As Integer
    Private _maxIndexMinimum As Integer
    Private _maxIndex As Integer
    Private _maxIndexMaximum As Integer
    Private _selectEvery As Integer
    Private _selectEveryMaximum As Integer
    Private _maxCommandNameLength As Integer

    Public Property TableNameText As String Implements IDriverTableDetailsModel.TableNameText
        Get
            Return _tableNameText
        End Get
        Set(value As String)
            _tableNameText = value
            RaiseEvent TableNameTextChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsTableNameVisible As Boolean Implements IDriverTableDetailsModel.IsTableNameVisible
        Get
            Return _isTableNameVisible
        End Get
        Set(value As Boolean)
            _isTableNameVisible = value
            RaiseEvent IsTableNameVisibleChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property TitleText As String Implements IDriverTableDetailsModel.TitleText
        Get
            Return _titleText
        End Get
        Set(value As String)
            _titleText = value
            RaiseEvent TitleTextChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property DriverTableItemList As List(Of IDriverTableItem) Implements IDriverTableDetailsModel.DriverTableItemList
        Get
            ' The same list instance is cleared and refilled on each read, so a reference taken
            ' earlier shows the current rows after the next read rather than a snapshot.
            If _driverTableItemList Is Nothing Then
                _driverTableItemList = New List(Of IDriverTableItem)
            End If
            _driverTableItemList.Clear()
            If _driverTableItemManagerList IsNot Nothing AndAlso _driverTableItemManagerList.Count > 0 Then
                _driverTableItemManagerList.ForEach(Sub(x) _driverTableItemList.Add(x))
            End If
            Return _driverTableItemList
        End Get
        Set(value As List(Of IDriverTableItem))
            ' Empty or null input gives an empty backing list; any other input is cast item by
            ' item, so every element must really be a DriverTableItemManager or the cast throws.
            Me._driverTableItemManagerList = If(value Is Nothing OrElse value.Count <= 0, New List(Of DriverTableItemManager), value.Cast(Of DriverTableItemManager).ToList)
            RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property SelectedDriverTableItem As IDriverTableItem Implements IDriverTableDetailsModel.SelectedDriverTableItem
        Get
            Return _selectedDriverTableItem
        End Get
        Set(value As IDriverTableItem)
            ' The selection is stored before the event is raised, so the button states and
            ' test-command values refreshed next are based on the new row.
            _selectedDriverTableItem = DirectCast(value, DriverTableItemManager)
            RaiseEvent SelectedDriverTableItemChanged(Me, New EventArgs)
            UpdateBySelectedDriverTableItem()
        End Set
    End Property

    Public Property RowsNumber As Integer Implements IDriverTableDetailsModel.RowsNumber
        Get
            Return _rowsNumber
        End Get
        Set(value As Integer)
            _rowsNumber = value
            RaiseEvent RowsNumberChanged(Me, New EventArgs)
            ' The Changed event fires before rows are added or removed, so listeners see the new
            ' count while the list still has the old length.
            RowsNumberValueChanged()
        End Set
    End Property

    Public Property MinIndex As Integer Implements IDriverTableDetailsModel.MinIndex
        Get
            Return _minIndex
        End Get
        Set(value As Integer)
            _minIndex = value
            RaiseEvent MinIndexChanged(Me, New EventArgs)
            ' Raising the lower bound of MaxIndex to the new MinIndex pushes MaxIndex up when it
            ' falls below; for example, MinIndex 7 with MaxIndex 5 moves MaxIndex to 7.
            MaxIndexMinimum = MinIndex
            UpdateSelectEveryMaximum()
        End Set
    End Property

    Public Property MinIndexMaximum As Integer Implements IDriverTableDetailsModel.MinIndexMaximum
        Get
            Return _minIndexMaximum
        End Get
        Set(value As Integer)
            _minIndexMaximum = value
            RaiseEvent MinIndexMaximumChanged(Me, New EventArgs)
            ' Clamps an out-of-range MinIndex down; the nested MinIndex set then cascades into
            ' MaxIndexMinimum and SelectEveryMaximum.
            If MinIndex > _minIndexMaximum Then
                MinIndex = _minIndexMaximum
            End If
        End Set
    End Property

    Public Property MaxIndex As Integer Implements IDriverTableDetailsModel.MaxIndex
        Get
            Return _maxIndex
        End Get
        Set(value As Integer)
            _maxIndex = value
            RaiseEvent MaxIndexChanged(Me, New EventArgs)
            ' Keeps the step limit at MaxIndex minus MinIndex, with 1 as the floor.
            UpdateSelectEveryMaximum()
        End Set
    End Property

    Public Property MaxIndexMinimum As Integer Implements IDriverTableDetailsModel.MaxIndexMinimum
        Get
            Return _maxIndexMinimum
        End Get
        Set(value As Integer)
            _maxIndexMinimum = value
            RaiseEvent MaxIndexMinimumChanged(Me, New EventArgs)
            If MaxIndex < _maxIndexMinimum Then
                MaxIndex = _maxIndexMinimum
            End If
        End Set
    End Property

    Public Property MaxIndexMaximum As Integer Implements IDriverTableDetailsModel.MaxIndexMaximum
        Get
            Return _maxIndexMaximum
        End Get
        Set(value As Integer)
            _maxIndexMaximum = value
            RaiseEvent MaxIndexMaximumChanged(Me, New EventArgs)
            ' Each new upper bound also moves MaxIndex to that bound, so a change in row count
            ' resets the end of the selection range to the last row.
            MaxIndex = _maxIndexMaximum
        End Set
    End Property

    Public Property SelectEvery As Integer Implements IDriverTableDetailsModel.SelectEvery
        Get
            Return _selectEvery
        End Get
        Set(value As Integer)
            _selectEvery = value
            RaiseEvent SelectEveryChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property SelectEveryMaximum As Integer Implements IDriverTableDetailsModel.SelectEveryMaximum
        Get
            Return _selectEveryMaximum
        End Get
        Set(value As Integer)
            _selectEveryMaximum = value
            RaiseEvent SelectEveryMaximumChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsHex As Boolean Implements IDriverTableDetailsModel.IsHex
        Get
            Return _isHex
        End Get
        Set(value As Boolean)
            _isHex = value
            RaiseEvent IsHexChanged(Me, New EventArgs)
            ' Each of the three format flags reformats every row on any assignment, including when
            ' it is set to False; FormatChanged gives hex priority over decimal, and decimal over
            ' ASCII.
            FormatChanged()
        End Set
    End Property

    Public Property IsDecimal As Boolean Implements IDriverTableDetailsModel.IsDecimal
        Get
            Return _isDecimal
        End Get
        Set(value As Boolean)
            _isDecimal = value
            RaiseEvent IsDecimalChanged(Me, New EventArgs)
            FormatChanged()
        End Set
    End Property

    Public Property IsAscii As Boolean Implements IDriverTableDetailsModel.IsAscii
        Get
            Return _isAscii
        End Get
        Set(value As Boolean)
            _isAscii = value
            RaiseEvent IsAsciiChanged(Me, New EventArgs)
            FormatChanged()
        End Set
    End Property

    Public Property NudLinearText As String Implements IDriverTableDetailsModel.NudLinearText
        Get
            Return _nudLinearText
        End Get
        Set(value As String)
            _nudLinearText = value
            RaiseEvent NudLinearTextChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsLinear As Boolean Implements IDriverTableDetailsModel.IsLinear
        Get
            Return _isLinear
        End Get
        Set(value As Boolean)
            _isLinear = value
            RaiseEvent IsLinearChanged(Me, New EventArgs)
            ' Both mode flags refresh the caption, which follows IsLinear alone.
            UpdateNudLinearText()
        End Set
    End Property

    Public Property IsLogarithmic As Boolean Implements IDriverTableDetailsModel.IsLogarithmic
        Get
            Return _isLogarithmic
        End Get
        Set(value As Boolean)
            _isLogarithmic = value
            RaiseEvent IsLogarithmicChanged(Me, New EventArgs)
            UpdateNudLinearText()
        End Set
    End Property

    Public Property IsKeepSelection As Boolean Implements IDriverTableDetailsModel.IsKeepSelection
        Get
            Return _isKeepSelection
        End Get
        Set(value As Boolean)
            _isKeepSelection = value
            RaiseEvent IsKeepSelectionChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDeletingEnabled As Boolean Implements IDriverTableDetailsModel.IsDeletingEnabled
        Get
            Return _isDeletingEnabled
        End Get
        Set(value As Boolean)
            _isDeletingEnabled = value
            RaiseEvent IsDeletingEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDownEnabled As Boolean Implements IDriverTableDetailsModel.IsDownEnabled
        Get
            Return _isDownEnabled
        End Get
        Set(value As Boolean)
            _isDownEnabled = value
            RaiseEvent IsDownEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsUpEnabled As Boolean Implements IDriverTableDetailsModel.IsUpEnabled
        Get
            Return _isUpEnabled
        End Get
        Set(value As Boolean)
            _isUpEnabled = value
            RaiseEvent IsUpEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDuplicateEnabled As Boolean Implements IDriverTableDetailsModel.IsDuplicateEnabled
        Get
            Return _isDuplicateEnabled
        End Get
        Set(value As Boolean)
            _isDuplicateEnabled = value
            RaiseEvent IsDuplicateEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property ValidationFunc As Func(Of String, Boolean) Implements IDriverTableDetailsModel.ValidationFunc
        Get
            Return _validationFunc
        End Get
        Set(value As Func(Of String, Boolean))
            _validationFunc = value
            RaiseEvent ValidationFuncChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property MaxCommandNameLength As Integer Implements IDriverTableDetailsModel.MaxCommandNameLength
        Get
            Return _maxCommandNameLength
        End Get
        Set(value As Integer)
            _maxCommandNameLength = value
            RaiseEvent MaxCommandNameLengthChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsVisible As Boolean Implements IDriverTableDetailsModel.IsVisible
        Get
            Return _isVisible
        End Get
        Set(value As Boolean)
            _isVisible = value
            RaiseEvent IsVisibleChanged(Me, New EventArgs)
        End Set
    End Property

#End Region

#End Region

#Region "Init"

    Public Sub New()
        ' Assigned to the field directly, so no MaxIndexChanged event fires and SelectEveryMaximum
        ' is not recomputed here.
        _maxIndex = 300
        SelectEveryMaximum = 300
        SelectEvery = 1
        IsLinear = True
        ' Sets up the name validator and the name length limit the view uses; both come from
        ' shared driver settings.
        ValidationFunc = DriverViewUtl.GetValidationFunc
        MaxCommandNameLength = DriversGlobals.MAX_COMMAND_NAME_LENGTH
        ' The backing list must exist before IsAscii is set on the next line, because that setter
        ' runs FormatChanged, which reads DriverTableItemList.
        _driverTableItemManagerList = New List(Of DriverTableItemManager)
        ' Makes ASCII the starting format, matching the mixed text DriverTable_Init writes into
        ' each row.
        IsAscii = True
    End Sub

    ''' <summary>
    ''' Loads the table: it sets the title and name controls, collects the table's commands, creates
    ''' one row per index from 0 to the highest CommandTableIndex, fills each row from its command,
    ''' then selects the first row. The command manager is stored before any row is selected,
    ''' because selection writes into it.
    ''' </summary>
    Public Sub DriverTable_Init(ByVal driverTestCommandManager As DriverTestCommandManager) Implements IDriverTableDetailsModel.DriverTable_Init
        If TableNameEditable Then
            TableNameText = TableName
            TitleText = "Table Details"
            IsTableNameVisible = True
        Else
            TitleText = "Table " + TableName + " Details"
            IsTableNameVisible = False
        End If

        _driverTestCommandManager = driverTestCommandManager
        Me.commands = CurrentRevision.GetTableCommands(TableName, True)

        'find max index
        Dim lasttableindex As Integer = -1
        ' Finds the highest table index so that index gaps still get rows; for example, commands
        ' at indexes 0, 1 and 4 give 5 rows, and rows 2 and 3 keep the defaults
        ' RowsNumberValueChanged gives them.
        For Each tempCommand As Command In Me.commands
            If tempCommand.CommandTableIndex > lasttableindex Then
                lasttableindex = tempCommand.CommandTableIndex
            End If
        Next
        selectall = True
        ' Emptying the backing list first makes RowsNumberValueChanged take the growth branch, so
        ' it builds every row fresh. An empty table has lasttableindex -1, which gives RowsNumber
        ' 0, no rows and no selection.
        _driverTableItemManagerList = New List(Of DriverTableItemManager)
        RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        RowsNumber = lasttableindex + 1
        'update rows in driver table item list
        For Each tempCommand As Command In Me.commands
            If tempCommand IsNot Nothing Then
                Dim commandData As Byte() = Nothing
                tempCommand.GetBytes(commandData)
                ' Rows hold the command bytes as mixed text, which matches IsAscii being True from
                ' the constructor.
                Dim commandstr As String = DriversGlobals.BytesVectorToMix(commandData, True)
                Dim tableindex As Integer = tempCommand.CommandTableIndex
                ' The command's table index is used as the row position; this works because rows 0
                ' through the highest index were just created.
                Dim tempDriverTableItemManager As DriverTableItemManager = DirectCast(DriverTableItemList(tableindex), DriverTableItemManager)
                tempDriverTableItemManager.IsChecked = tempCommand.CommandTableUse
                tempDriverTableItemManager.CommandData = commandstr
                ' The row's LevelChanged handler was attached on creation, so if setting Level
                ' raises that event, the new level spreads to the rows after it.
                tempDriverTableItemManager.Level = tempCommand.CommandTableLevel
            End If
        Next
        'select first
        SelectedDriverTableItem = DriverTableItemList.FirstOrDefault

    End Sub

#End Region

#Region "Command Functions"

    ''' <summary>
    ''' Finds the first checked row and returns the loaded command at the same position in the
    ''' commands list. It returns Nothing when no row is checked, or when the lookup throws, for
    ''' example when rows were added after loading and the position is past the end of commands.
    ''' </summary>
    Public Function GetCurrentCommand() As Command
        Try
            For tempIndex As Integer = 0 To DriverTableItemList.Count - 1
                If DriverTableItemList.Item(tempIndex).IsChecked Then
                    Return commands(tempIndex)
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Sub SetCommand()
        Dim tempMin As Integer = Me.MinIndex
        Dim tempMax As Integer = Me.MaxIndex
        Dim tempEvery As Integer = Me.SelectEvery
        ' Ranges are accepted only when MaxIndex is above MinIndex, the step is nonzero and less
        ' than MaxIndex minus MinIndex, and MaxIndex is a valid row. The step rule keeps l divided
        ' by the step above 1 in logarithmic mode, so its logarithm is positive and is never used
        ' as a zero divisor.
        If tempMax > tempMin AndAlso tempEvery < (tempMax - tempMin) AndAlso tempEvery <> 0 AndAlso Me.DriverTableItemList IsNot Nothing AndAlso tempMax < Me.DriverTableItemList.Count Then
            If Not Me.IsKeepSelection Then
                For Each tempItem As IDriverTableItem In Me.DriverTableItemList
                    tempItem.IsChecked = False
                Next
            End If
            ' Both ends of the range are always checked, whichever mode fills the points between
            ' them.
            DriverTableItemList.Item(tempMin).IsChecked = True
            DriverTableItemList.Item(tempMax).IsChecked = True
            If Me.IsLinear Then
                ' Linear mode checks every step-th row from MinIndex; for example, MinIndex 0,
                ' MaxIndex 10 and a step of 3 check rows 0, 3, 6 and 9, plus 10 from the line
                ' above.
                For tempIndex As Integer = tempMin To tempMax Step tempEvery
                    DriverTableItemList.Item(tempIndex).IsChecked = True
                Next
            Else

                ' In logarithmic mode SelectEvery is an approximate number of rows, and the points
                ' cluster toward the end of the range. Take MinIndex 0, MaxIndex 99 and
                ' SelectEvery 4: l is 100, r is 25, t is ln 25 (about 3.219) and w is about 7.767.
                ' The loop then gives about 35.8, 60.8, 81.7 and 100.0, which round to 36, 61 and
                ' 82, and 100 falls outside the range.
                Dim l = tempMax - tempMin + 1
                Dim r = l / tempEvery
                Dim t = Math.Log(r)
                Dim w = l / (tempEvery * t)
                For tempIndex As Integer = 1 To tempEvery
                    Dim lx = l / tempIndex
                    ' Assigning the Double result to an Integer rounds it to the nearest value.
                    ' When tempIndex equals tempEvery, the result is always MinIndex plus l, which
                    ' is one past MaxIndex, so the range check skips it.
                    Dim x As Integer = tempMin + w * (tempIndex * Math.Log(lx))
                    If x >= tempMin And x <= tempMax Then
                        DriverTableItemList.Item(x).IsChecked = True
                    End If
                Next

            End If
        Else
            If DriversGlobals.ShowMessage IsNot Nothing Then
                ' Any rejected range only shows a message; no row checks are changed.
                DriversGlobals.ShowMessage.Invoke(String.Empty, "Please recheck your selected values.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, removes all of the table's commands from the revision. An editable table
    ''' gets one empty command named TableName_0 at index 0, so the table still exists. The row list
    ''' here is left unchanged; the TreeChanged listener reacts to the new revision state.
    ''' </summary>
    Public Sub ClearCommand()
        If DriversGlobals.GetDialogMessageResult IsNot Nothing Then
            If DriversGlobals.GetDialogMessageResult(String.Empty, "Are you sure you want to clear this Table?") Then
                For Each tempCommand As Command In CurrentRevision.GetTableCommands(Me.TableName, True)
                    CurrentRevision.GetCommands.Remove(tempCommand)
                Next
                If TableNameEditable Then
                    Dim tempCommandName As String = TableName + "_0"
                    Dim tempCommand As New Command(tempCommandName)
                    tempCommand.CommandTable = TableName
                    tempCommand.CommandTableIndex = 0
                    CurrentRevision.Commands.Add(tempCommand)
                    RaiseEvent TreeChanged(True, 0, False)
                Else
                    RaiseEvent TreeChanged(True, 0, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the rows as commands, replacing the table's old commands. Nothing is changed unless
    ''' IsTableValid passes.
    ''' </summary>
    Public Sub ApplyCommand()
        If Not IsTableValid() Then
            Return
        End If
        ' The old commands are removed under the current TableName before any rename, so a renamed
        ' table leaves no commands under its old name.
        For Each tempCommand As Command In CurrentRevision.GetTableCommands(Me.TableName, True)
            CurrentRevision.GetCommands.Remove(tempCommand)
        Next
        If TableNameEditable Then
            TableName = TableNameText
        End If
        For Each tempDriverTableItem As IDriverTableItem In DriverTableItemList
            ' Each command is named TableName, an underscore and the row's Index, and that Index
            ' becomes its table index. Rows therefore need consecutive indexes matching their
            ' positions, which the delete, duplicate and move methods keep.
            Dim tempCommandName As String = Me.TableName & "_" & tempDriverTableItem.Index
            Dim tempCommand As New Command(tempCommandName)
            CurrentRevision.Commands.Add(tempCommand)
            tempCommand.CommandTable = Me.TableName
            tempCommand.CommandTableIndex = tempDriverTableItem.Index
            tempCommand.CommandTableUse = tempDriverTableItem.IsChecked
            tempCommand.CommandTableLevel = tempDriverTableItem.Level
            ' The row's text is parsed back to bytes with the same parser FormatChanged uses, so
            ' rows shown in hex, decimal or ASCII all save the same bytes.
            tempCommand.SetBytes(CommandDataToBytes(tempDriverTableItem.CommandData))
        Next
        RaiseEvent TreeChanged(True, 0, False)
    End Sub

    Public Sub DeleteCommand()
        If SelectedDriverTableItem Is Nothing Then
            Return
        End If
        ' Removal uses the row's Index as its position in the list, so Index must equal position.
        ' Only rows from the removed position onward are renumbered afterwards.
        Dim tempInt As Integer = SelectedDriverTableItem.Index
        _driverTableItemManagerList.RemoveAt(tempInt)
        RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        ' Setting RowsNumber to the current count takes the no-change branch of
        ' RowsNumberValueChanged, which still raises the list event and recomputes the index and
        ' step limits.
        RowsNumber = DriverTableItemList.Count
        For tempIndex As Integer = tempInt To DriverTableItemList.Count - 1
            DriverTableItemList(tempIndex).Index = tempIndex
        Next
        UpdateLevelMinimum()
    End Sub

    ''' <summary>
    ''' Inserts a clone of the selected row directly after it and renumbers from the original
    ''' position, so the original keeps its Index and the clone takes the next one. Duplication is
    ''' disabled once the table reaches 300 rows.
    ''' </summary>
    Public Sub DuplicateCommand()
        If SelectedDriverTableItem Is Nothing Then
            Return
        End If
        'make sure command syntax is currently valid
        DirectCast(SelectedDriverTableItem, DriverTableItemManager).CheckCommandSyntax(SelectedDriverTableItem.CommandData)
        Dim tempInt As Integer = SelectedDriverTableItem.Index
        Dim tempDriverTableItemManager As IDriverTableItem = SelectedDriverTableItem.Clone
        _driverTableItemManagerList.Insert(tempInt + 1, DirectCast(tempDriverTableItemManager, DriverTableItemManager))
        RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        RowsNumber = DriverTableItemList.Count
        IsDuplicateEnabled = RowsNumber < 300
        For tempIndex As Integer = tempInt To DriverTableItemList.Count - 1
            DriverTableItemList(tempIndex).Index = tempIndex
        Next
        UpdateLevelMinimum()
    End Sub

    Public Sub MoveUpCommand()
        ' Returns without changes when nothing is selected, the table has fewer than two rows, or
        ' the selected row is already first.
        If SelectedDriverTableItem Is Nothing OrElse DriverTableItemList Is Nothing OrElse DriverTableItemList.Count <= 1 OrElse SelectedDriverTableItem Is DriverTableItemList.FirstOrDefault Then
            Return
        End If
        Dim tempInt As Integer = SelectedDriverTableItem.Index
        Dim tempItem1 = SelectedDriverTableItem
        Dim tempItem2 = DriverTableItemList(tempInt - 1)
        Dim tempInt2 As Integer = tempItem1.Index
        ' The two rows swap Index values first, so their indexes match their new positions after
        ' the remove and insert below.
        tempItem1.Index = tempItem2.Index
        tempItem2.Index = tempInt2
        _driverTableItemManagerList.RemoveAt(tempInt)
        _driverTableItemManagerList.Insert(tempInt - 1, tempItem1)
        RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        ' Reselecting the moved row recomputes the Up and Down button states for its new position.
        SelectedDriverTableItem = tempItem1
        DirectCast(SelectedDriverTableItem, DriverTableItemManager).CheckCommandSyntax(SelectedDriverTableItem.CommandData)
        ' Each row's LevelMinimum is reset from the row now before it, because the order changed.
        UpdateLevelMinimum()
    End Sub

    Public Sub MoveDownCommand()
        ' Mirror of MoveUpCommand; returns when the selected row is already last.
        If SelectedDriverTableItem Is Nothing OrElse DriverTableItemList Is Nothing OrElse DriverTableItemList.Count <= 1 OrElse SelectedDriverTableItem Is DriverTableItemList.LastOrDefault Then
            Return
        End If
        Dim tempInt As Integer = SelectedDriverTableItem.Index
        Dim tempItem1 = SelectedDriverTableItem
        Dim tempItem2 = DriverTableItemList(tempInt + 1)
        Dim tempInt2 As Integer = tempItem1.Index
        tempItem1.Index = tempItem2.Index
        tempItem2.Index = tempInt2
        _driverTableItemManagerList.RemoveAt(tempInt)
        _driverTableItemManagerList.Insert(tempInt + 1, tempItem1)
        RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        SelectedDriverTableItem = tempItem1
        DirectCast(SelectedDriverTableItem, DriverTableItemManager).CheckCommandSyntax(SelectedDriverTableItem.CommandData)
        UpdateLevelMinimum()
    End Sub

    ''' <summary>
    ''' Resizes the backing list to RowsNumber, then refreshes the index and step limits. The three
    ''' branches are: no change, shrinking (only after the user confirms) or growing with new empty
    ''' rows.
    ''' </summary>
    Private Sub RowsNumberValueChanged()
        Dim tempRows As Integer = If(Me.DriverTableItemList Is Nothing, 0, Me.DriverTableItemList.Count)
        If RowsNumber = tempRows Then

        ElseIf RowsNumber < tempRows Then
            If DriversGlobals.GetDialogMessageResult IsNot Nothing AndAlso DriversGlobals.GetDialogMessageResult(String.Empty, "This will delete extra rows from table.") Then
                ' Removes rows from the end; for example, going from 5 rows to 3 removes position
                ' 4 and then position 3.
                For tempIndex As Integer = 1 To tempRows - RowsNumber
                    Me._driverTableItemManagerList.RemoveAt(tempRows - tempIndex)
                Next
            Else
                ' Declining, or having no dialog callback, sets RowsNumber back to the actual
                ' count. That nested call runs the no-change branch, which raises the list event
                ' and refreshes the limits, so this call returns without doing so again.
                RowsNumber = Me.DriverTableItemList.Count
                Return
            End If
        Else
            ' New rows copy the last existing row's level as both Level and LevelMinimum, so
            ' levels never drop at the end of the table; an empty table starts at level 0.
            Dim tempLevel As Integer = If(DriverTableItemList Is Nothing OrElse DriverTableItemList.Count <= 0, 0, DriverTableItemList.Last.Level)
            For tempIndex As Integer = tempRows To RowsNumber - 1
                Dim tempDriverTableItemManager As New DriverTableItemManager
                tempDriverTableItemManager.IsChecked = True
                tempDriverTableItemManager.Index = tempIndex
                tempDriverTableItemManager.CommandData = String.Empty
                tempDriverTableItemManager.Level = tempLevel
                tempDriverTableItemManager.LevelMinimum = tempLevel
                ' Each new row reports its level changes to LevelChanged, which spreads them to
                ' the rows after it.
                AddHandler tempDriverTableItemManager.LevelChanged, AddressOf LevelChanged
                _driverTableItemManagerList.Add(tempDriverTableItemManager)
            Next
        End If
        RaiseEvent DriverTableItemListChanged(Me, New EventArgs)
        ' Zero rows give index limits of 0 and a step limit of 1. MaxIndexMaximum also moves
        ' MaxIndex to the last row, and its own step-limit update is then overwritten on the next
        ' line by the row-count based value.
        MinIndexMaximum = Math.Max(0, RowsNumber - 1)
        MaxIndexMaximum = Math.Max(0, RowsNumber - 1)
        SelectEveryMaximum = Math.Max(RowsNumber - 1, 1)
    End Sub

    ''' <summary>
    ''' Re-renders each row's text in the chosen format by parsing it back to bytes. Empty rows are
    ''' skipped. If a row's text does not parse, the method stops there: earlier rows are already
    ''' converted and later rows keep their old text.
    ''' </summary>
    Private Sub FormatChanged()
        For Each tempItem As IDriverTableItem In Me.DriverTableItemList
            Dim tempCommand As String = tempItem.CommandData
            Dim tempCommandData As Byte() = Nothing
            If Not String.IsNullOrEmpty(tempCommand) Then
                tempCommandData = Drivers.MixList2Bytes(tempCommand, False, True)
                If tempCommandData Is Nothing Then
                    Return
                End If
                If IsHex Then
                    tempItem.CommandData = DriversGlobals.BytesVectorToHex(tempCommandData)
                ElseIf IsDecimal Then
                    tempItem.CommandData = DriversGlobals.BytesVectorToDecimal(tempCommandData)
                ElseIf IsAscii Then
                    tempItem.CommandData = DriversGlobals.BytesVectorToMix(tempCommandData, True)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False and shows a message only when non-empty text does not parse or parses to more
    ''' than MAX_COMMAND_LENGTH bytes; empty text counts as acceptable.
    ''' </summary>
    Private Function UpdateCommandData(command As String) As Boolean
        Dim result As Byte() = CommandDataToBytes(command)
        If result IsNot Nothing AndAlso result.Length > DriversGlobals.MAX_COMMAND_LENGTH Then
            result = Nothing
        End If
        If Not String.IsNullOrEmpty(command) And result Is Nothing Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("Invalid command data", String.Empty)
            End If
            Return False
        End If
        Return True
    End Function

    Private Function CommandDataToBytes(commandStr As String) As Byte()
        Dim commanddata As Byte() = Drivers.MixList2Bytes(commandStr, False, True)
        Return commanddata
    End Function

    Private Sub UpdateNudLinearText()
        ' The caption follows the two meanings of SelectEvery in SetCommand: a step in linear
        ' mode, and an approximate row count in logarithmic mode.
        NudLinearText = If(IsLinear, "Select every", "Apx. num of rows")
    End Sub

    Private Sub UpdateSelectEveryMaximum()
        SelectEveryMaximum = Math.Max(MaxIndex - MinIndex, 1)
    End Sub

    Private Sub UpdateBySelectedDriverTableItem()
        ' All four button states are cleared first, so with no selection every button stays
        ' disabled.
        IsDeletingEnabled = False
        IsDownEnabled = False
        IsDuplicateEnabled = False
        IsUpEnabled = False
        If SelectedDriverTableItem IsNot Nothing Then
            IsDeletingEnabled = True
            If Not SelectedDriverTableItem Is DriverTableItemList.LastOrDefault Then
                IsDownEnabled = True
            End If
            ' Matches the 300-row limit that DuplicateCommand applies after inserting.
            If DriverTableItemList.Count < 300 Then
                IsDuplicateEnabled = True
            End If
            If Not SelectedDriverTableItem Is DriverTableItemList.FirstOrDefault Then
                IsUpEnabled = True
            End If
            Dim commandStr As String = SelectedDriverTableItem.CommandData
            ' Sends the selected row's parsed bytes to the test-command manager; this dereferences
            ' the manager stored by DriverTable_Init, so selection before initialisation fails.
            _driverTestCommandManager.CurrentCommand = Drivers.MixList2Bytes(commandStr, False, True)
            _driverTestCommandManager.CurrentCommandShared = Nothing
            _driverTestCommandManager.CurrentCommandNonShared = Nothing

            _driverTestCommandManager.IsVisible = True
            _driverTestCommandManager.CurrentRoot = TreeRoots.Tables

            _driverTestCommandManager.EthernetProps = Me.CurrentRevision.EthernetSettings
            _driverTestCommandManager.SerialProps = Me.CurrentRevision.SerialSettings
        End If
    End Sub

    ''' <summary>
    ''' Spreads a row's new level forward: any later row with a lower level is raised to it, and
    ''' each later row's LevelMinimum becomes that level. For example, levels 0, 1, 1, 2 with row 1
    ''' set to 3 become 0, 3, 3, 3. Only senders of exactly the DriverTableItemManager type are
    ''' handled.
    ''' </summary>
    Private Sub LevelChanged(ByVal sender As Object, ByVal e As EventArgs)
        If sender IsNot Nothing AndAlso sender.GetType Is GetType(DriverTableItemManager) Then
            Dim tempItem As DriverTableItemManager = DirectCast(sender, DriverTableItemManager)
            ' The loop starts at the sender's own Index, which relies on Index equalling position
            ' in the backing list.
            For tempIndex As Integer = tempItem.Index To _driverTableItemManagerList.Count - 1
                If _driverTableItemManagerList(tempIndex).Level < tempItem.Level Then
                    _driverTableItemManagerList(tempIndex).Level = tempItem.Level
                End If
                If _driverTableItemManagerList(tempIndex).Index > tempItem.Index Then
                    _driverTableItemManagerList(tempIndex).LevelMinimum = tempItem.Level
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets each row's minimum level to the level of the row before it; the first row's minimum is
    ''' left as it is.
    ''' </summary>
    Private Sub UpdateLevelMinimum()
        For tempIndex As Integer = 1 To Me._driverTableItemManagerList.Count - 1
            _driverTableItemManagerList(tempIndex).LevelMinimum = _driverTableItemManagerList(tempIndex - 1).Level
        Next
    End Sub

    ''' <summary>
    ''' Checks if driver table is valid. Shows error message if invalid returns results.
    ''' </summary>
    ''' <returns>True if Table is valid</returns>
    Private Function IsTableValid() As Boolean
        ' Every check runs, so several messages can appear in one call; the method returns False
        ' if any check failed.
        Dim tempResult As Boolean = True
        If TableNameEditable AndAlso String.IsNullOrEmpty(TableNameText) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("Table Name Error", "Table Name Cannot be Empty.")
            End If
            tempResult = False
        End If
        ' Runs only for an editable table whose name changed. It rejects the new name if the
        ' revision already has commands under it, or if TableList contains it ignoring case. The
        ' change test itself is case-sensitive.
        If TableNameEditable AndAlso (Not TableName.Equals(TableNameText)) AndAlso ((CurrentRevision.GetTableCommands(TableNameText, True).Count > 0) OrElse (TableList IsNot Nothing AndAlso TableList.Count > 0 AndAlso TableList.Any(Function(x) x.ToLower = TableNameText.ToLower))) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("Table Name Error", "Table Name Exists.")
            End If
            tempResult = False
        End If
        If DriverTableItemList Is Nothing OrElse DriverTableItemList.Count = 0 Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("Table Items Error", "Table Items Cannot be Empty.")
            End If
            tempResult = False
        ElseIf DriverTableItemList.Any(Function(x) x.CommandSyntaxCurrentState = CommandSyntaxState.Invalid) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("Table Items Error", "Table Item is not Valid")
            End If
            tempResult = False
        ElseIf DriverTableItemList.Any(Function(x) x.CommandSyntaxCurrentState = CommandSyntaxState.Empty) Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("Table Items Error", "Table Item cannot be Empty")
            End If
            tempResult = False
        End If
        Return tempResult
    End Function

#End Region


End Class
