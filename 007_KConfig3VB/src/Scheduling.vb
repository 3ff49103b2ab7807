' Dialog for editing the time-and-weekday schedules attached to a master controller's schedule
' triggers. Load flattens the tasks of every schedule trigger into _scheduleTaskList, stamps each
' task with its owning trigger, and shows one list-view row per task, with the task object held in
' the row's Tag. Add, Delete, Cancel and Apply change the rows and then rebuild _scheduleTaskList
' from the row Tags, so the rows are the source of truth. In edit mode the time picker, trigger
' combo, description box and day boxes write straight into the selected row's task. Only the Close
' button copies tasks back into the triggers, regrouped by MacroName, and publishes Changed.
Imports KConfigData
Imports KConfigData.Utilities

Public Class Scheduling

#Region "Fields & Variables"

  Dim _macroSchedulerTxtFile As String
  Dim _selectedTime As TimeSpan
  Dim _dayOfTheWeek(6) As Byte
  Dim _datOfTheWeekString As String
  ''' <summary>
  ''' Flat list of tasks across all schedule triggers, in row order; Refresh_scheduleTaskList
  ''' replaces it with a new list built from the row Tags after each row change.
  ''' </summary>
  Dim _scheduleTaskList As New List(Of ScheduleTask)
  ''' <summary>
  ''' Snapshot taken on entering edit mode: new task objects with the same field values, which
  ''' Cancel restores.
  ''' </summary>
  Dim _tempList As New List(Of ScheduleTask)
  Dim _scheduleTriggers As New List(Of ScheduleTrigger)
  ''' <summary>
  ''' The day-box handler assigns a brand-new list on every change and never mutates an old one, so
  ''' tasks and snapshots that hold an earlier list keep their days.
  ''' </summary>
  Dim _dayOfTheWeekTemp As List(Of System.DayOfWeek)

  Dim _mode As ListViewMode
  Private _activeMasterController As MasterController = Nothing
  Private _activeTrigger As ScheduleTrigger = Nothing
  Private _selectedTriggerIndex As Integer = 0
  ''' <summary>
  ''' Set by every handler, including plain selection changes, so it records interaction during the
  ''' session; it becomes visible through Changed only when Close is clicked.
  ''' </summary>
  Private _wasChanged As Boolean

#End Region

#Region "Properties"

  ''' <summary>
  ''' Reset to False by Load and assigned from _wasChanged only in btnClose_Click_1, so closing the
  ''' form any other way leaves it False.
  ''' </summary>
  Public Property Changed As Boolean

  ''' <summary>
  ''' Holds the Duplicate copy of the trigger handed to ShowDialog until Load uses its MacroName to
  ''' preselect a combo entry; after that it holds the combo's selected trigger.
  ''' </summary>
  Public Property ActiveTrigger() As ScheduleTrigger
    Get
      Return _activeTrigger
    End Get
    Set(ByVal value As ScheduleTrigger)
      _activeTrigger = value
    End Set
  End Property

  Private Property ActiveMasterController() As MasterController
    Get
      Return _activeMasterController
    End Get
    Set(ByVal value As MasterController)
      _activeMasterController = value
    End Set
  End Property

#End Region

#Region "Methods"
  ''' <summary>
  ''' Hides the base ShowDialog so the controller is stored before Load runs inside
  ''' MyBase.ShowDialog; with no controller the form is not shown and Abort is returned. For a
  ''' non-schedule trigger _activeTrigger keeps its earlier value, and when that is Nothing Load
  ''' falls back to the first trigger.
  ''' </summary>
  Public Overloads Function ShowDialog(ByVal mc As MasterController, ByVal ba As BasicTrigger) As DialogResult
    If mc Is Nothing Then
      Return DialogResult.Abort
    End If

    ActiveMasterController = mc
    If ba.Type = TriggerType.Schedule Then
      Dim st As ScheduleTrigger = DirectCast(ba, ScheduleTrigger)
      _activeTrigger = DirectCast(st.Duplicate, ScheduleTrigger)
    End If

    Return MyBase.ShowDialog()
  End Function
#End Region

#Region "Form Events"
  Private Sub Scheduling_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    If ActiveMasterController Is Nothing Then
      Return
    End If

    ' Everything is cleared first so a form shown more than once does not accumulate triggers or
    ' rows.
    cmbxActiveMacro.Items.Clear()
    lstviewST.Items.Clear()
    _mode = ListViewMode.READ
    _scheduleTaskList.Clear()
    _scheduleTriggers.Clear()
    ' The emptied list is handed over to be filled with the controller's schedule triggers.
    ActiveMasterController.Triggers.GetScheduledTriggers(_scheduleTriggers)

    For Each sct As ScheduleTrigger In _scheduleTriggers
      cmbxActiveMacro.Items.Add(sct)
      If _activeTrigger IsNot Nothing Then
        ' The trigger whose name equals the active trigger's name is selected.
        If sct.MacroName.Equals(_activeTrigger.MacroName) Then
          cmbxActiveMacro.SelectedItem = sct
        End If
      End If
      For Each st As ScheduleTask In sct.Schedules
        ' Each task is stamped with its owning trigger; row text, grouping on Close and combo sync
        ' all read ActiveMacro.
        st.ActiveMacro = sct
        _scheduleTaskList.Add(st)
      Next
    Next


    If cmbxActiveMacro.Items.Count > 0 Then
      ActiveTrigger = DirectCast(cmbxActiveMacro.SelectedItem, ScheduleTrigger)
      btnAdd.Enabled = True
      btnEdit.Enabled = True
    Else
      KMain.MessageDialog.ShowDialog(Me, "There is no Active trigger for scheduling, please set a Scheduled Action Trigger.", False)
      Me.Close()
    End If

    If Not _scheduleTaskList Is Nothing Then
      ListViewDataBind(_scheduleTaskList)
    Else
      _scheduleTaskList = New List(Of ScheduleTask)
    End If

    ' Reached when no trigger name matched the active one, for example when _activeTrigger is
    ' Nothing; the first trigger becomes the default.
    If cmbxActiveMacro.SelectedItem Is Nothing AndAlso cmbxActiveMacro.Items.Count > 0 Then
      cmbxActiveMacro.SelectedIndex = 0
      ActiveTrigger = DirectCast(cmbxActiveMacro.SelectedItem, ScheduleTrigger)
      btnAdd.Enabled = True
      btnEdit.Enabled = True
    End If

    ' Selecting combo items above raised SelectedIndexChanged, which set _wasChanged, so both
    ' flags are reset only after loading finishes.
    _wasChanged = False
    Changed = False
  End Sub

#End Region

#Region "Add Functions"

  ''' <summary>
  ''' Builds the task from the current editors but only adds a row when at least one day is chosen;
  ''' the task list is rebuilt from the rows either way. With 07:30 picked and Mon and Fri checked,
  ''' the row shows the trigger description, TimeToString for 7 and 30, and the two-day display
  ''' string.
  ''' </summary>
  Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click


    Dim curScheduleTask As New ScheduleTask
    Dim tempDate As Date = dpTime.Value
    curScheduleTask.ActiveMacro = DirectCast(cmbxActiveMacro.SelectedItem, ScheduleTrigger)
    curScheduleTask.TaskHour = tempDate.TimeOfDay.Hours
    curScheduleTask.TaskMinutes = tempDate.TimeOfDay.Minutes
    ' Stays Nothing until a day box first changes. Unchecking every box leaves an empty list;
    ' the check below refuses both.
    curScheduleTask.DaysOfTheWeek = _dayOfTheWeekTemp
    curScheduleTask.Description = txtDesc.Text

    If _scheduleTaskList Is Nothing Then
      _scheduleTaskList = New List(Of ScheduleTask)
    End If

    If _dayOfTheWeekTemp Is Nothing OrElse _dayOfTheWeekTemp.Count = 0 Then
      KMain.MessageDialog.ShowDialog(Me, "Please enter the day of the week for this task.", False)
    Else
      Dim tempListViewItem As New ListViewItem(curScheduleTask.ActiveMacro.Description)
      tempListViewItem.Tag = curScheduleTask
      tempListViewItem.SubItems.Add(curScheduleTask.TimeToString)
      tempListViewItem.SubItems.Add(curScheduleTask.DayOfTheWeekDisplayString)
      tempListViewItem.SubItems.Add(curScheduleTask.Description)

      lstviewST.Items.Add(tempListViewItem)
    End If

    Refresh_scheduleTaskList()
    _wasChanged = True

  End Sub

  ''' <summary>
  ''' The parameter shadows the field. Columns are fixed as 0 trigger description, 1 time, 2 days, 3
  ''' description, and the edit handlers write to those sub-item indexes.
  ''' </summary>
  Private Sub ListViewDataBind(ByVal _scheduleTaskList As List(Of ScheduleTask))

    lstviewST.Items.Clear()
    For Each scheduleTask As ScheduleTask In _scheduleTaskList
      Dim tempListViewItem As New ListViewItem(scheduleTask.ActiveMacro.Description)

      tempListViewItem.Tag = scheduleTask
      tempListViewItem.SubItems.Add(scheduleTask.TimeToString)
      tempListViewItem.SubItems.Add(scheduleTask.DayOfTheWeekDisplayString)
      tempListViewItem.SubItems.Add(scheduleTask.Description)
      lstviewST.Items.Add(tempListViewItem)
    Next
  End Sub

  ''' <summary>
  ''' In edit mode the picker writes its hour and minute into the selected row's task object in
  ''' place and refreshes only the time cell.
  ''' </summary>
  Sub dpTime_changed(sender As Object, e As EventArgs) Handles dpTime.ValueChanged
    Dim lv As New ListViewItem
    If _mode = ListViewMode.EDIT Then
      If lstviewST.SelectedItems IsNot Nothing Then
        If lstviewST.SelectedItems.Count > 0 Then
          lv = lstviewST.SelectedItems.Item(0)
          Dim st As ScheduleTask = DirectCast(lv.Tag, ScheduleTask)
          st.TaskHour = dpTime.Value.Hour
          st.TaskMinutes = dpTime.Value.Minute
          lv.SubItems.Item(1).Text = st.TimeToString
        End If
      End If
    End If
    _wasChanged = True
  End Sub

  ''' <summary>
  ''' In edit mode this moves the selected task to the chosen trigger; because Close regroups by
  ''' MacroName, the task then lands under that trigger's schedules.
  ''' </summary>
  Private Sub cmbxActiveMacro_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbxActiveMacro.SelectedIndexChanged

    ActiveTrigger = DirectCast(cmbxActiveMacro.SelectedItem, ScheduleTrigger)

    Dim lv As New ListViewItem
    If _mode = ListViewMode.EDIT Then
      If lstviewST.SelectedItems IsNot Nothing Then
        If lstviewST.SelectedItems.Count > 0 Then
          lv = lstviewST.SelectedItems.Item(0)
          Dim st As ScheduleTask = DirectCast(lv.Tag, ScheduleTask)
          st.ActiveMacro = DirectCast(cmbxActiveMacro.SelectedItem, ScheduleTrigger)
          lv.SubItems.Item(0).Text = st.ActiveMacro.Description
        End If
      End If
    End If
    _wasChanged = True
  End Sub

  ''' <summary>
  ''' One handler for all seven boxes: it rebuilds the day list from scratch in Sunday-to-Saturday
  ''' order, so checking Fri then Mon yields [Monday, Friday].
  ''' </summary>
  Private Sub chbxSun_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbxSun.CheckedChanged, chbxMon.CheckedChanged, chbxTue.CheckedChanged, chbxWed.CheckedChanged, chbxThr.CheckedChanged, chbxFri.CheckedChanged, chbxSat.CheckedChanged
    Dim lv As New ListViewItem
    _datOfTheWeekString = ""
    _dayOfTheWeekTemp = New List(Of System.DayOfWeek)
    If chbxSun.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Sunday)
    If chbxMon.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Monday)
    If chbxTue.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Tuesday)
    If chbxWed.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Wednesday)
    If chbxThr.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Thursday)
    If chbxFri.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Friday)
    If chbxSat.Checked Then _dayOfTheWeekTemp.Add(System.DayOfWeek.Saturday)
    If _mode = ListViewMode.EDIT Then
      If lstviewST.SelectedItems IsNot Nothing Then
        If lstviewST.SelectedItems.Count > 0 Then
          lv = lstviewST.SelectedItems.Item(0)
          Dim st As ScheduleTask = DirectCast(lv.Tag, ScheduleTask)
          st.DaysOfTheWeek = _dayOfTheWeekTemp
          lv.SubItems.Item(2).Text = st.DayOfTheWeekDisplayString
        End If
      End If
    End If


    _wasChanged = True

  End Sub

  ''' <summary>
  ''' Every schedule trigger's Schedules is emptied and refilled with the tasks whose trigger
  ''' MacroName matches, so deleted tasks disappear and a task whose trigger matches none is
  ''' dropped.
  ''' </summary>
  Private Sub btnClose_Click_1(sender As Object, e As EventArgs) Handles btnClose.Click
    Dim sFUll As String = ""
    Dim sPersistant As String = ""
    _macroSchedulerTxtFile = ""

    If ActiveMasterController IsNot Nothing AndAlso _
      ActiveMasterController.Triggers IsNot Nothing AndAlso _
      ActiveMasterController.Triggers.Triggers IsNot Nothing Then
      For Each ba As BasicTrigger In ActiveMasterController.Triggers.Triggers
        If ba.Type = TriggerType.Schedule Then
          Dim st As ScheduleTrigger = CType(ba, ScheduleTrigger)
          st.Schedules.Clear()
          For Each _scheduleTask As ScheduleTask In _scheduleTaskList
            ' Exact name match, as used when loading.
            If _scheduleTask.ActiveMacro.MacroName.Equals(st.MacroName) Then
              st.Schedules.Add(_scheduleTask)
            End If
          Next
        End If
      Next
    End If

    _macroSchedulerTxtFile = sPersistant
    Changed = _wasChanged
    Me.Close()
  End Sub

  ''' <summary>
  ''' Loading the editors here raises their change handlers while the new row is selected; each one
  ''' writes the same value back into that row's task.
  ''' </summary>
  Private Sub lstviewST_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstviewST.SelectedIndexChanged
    Dim lv_origin As New ListViewItem
    Dim lv_selection As New ListViewItem

    If lstviewST.SelectedItems.Count > 0 Then
      If _mode = ListViewMode.EDIT Then 'only change activeTrigger group if in edit mode

        For Each l As ListViewItem In lstviewST.Items
          l.BackColor = Color.Empty
        Next

        Dim st As ScheduleTask = DirectCast(lstviewST.SelectedItems.Item(0).Tag, ScheduleTask)
        cmbxActiveMacro.SelectedIndex = cmbxActiveMacro.FindStringExact(st.ActiveMacro.Description)
        txtDesc.Text = st.Description
        ' The date part is kept and only the time is replaced, with seconds forced to 0.
        dpTime.Value = New Date(dpTime.Value.Year, dpTime.Value.Month, dpTime.Value.Day, st.TaskHour, st.TaskMinutes, 0)
        CheckedDaysOfTheWeek(st.DaysOfTheWeek)
        lv_selection = lstviewST.SelectedItems.Item(0)
      End If
    End If
    _wasChanged = True
  End Sub

  Private Sub ResizeColumns()
    lstviewST.Columns(0).Width = 60
    lstviewST.Columns(1).Width = 132 ' Time 
    lstviewST.Columns(2).Width = 77  ' Repeat every
    lstviewST.Columns(3).Width = 380 ' Desc
    lstviewST.Columns(4).Width = 295
  End Sub

  ''' <summary>
  ''' The button text decides the direction: "Edit" enters edit mode, anything else (the "Cancel"
  ''' text set below) leaves it. Nothing happens on an empty list.
  ''' </summary>
  Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
    If Not lstviewST.Items.Count = 0 Then
      If btnEdit.Text.Contains("Edit") Then 'enter edit mode
        _tempList = New List(Of ScheduleTask)
        If _scheduleTaskList IsNot Nothing Then
          For Each st As ScheduleTask In _scheduleTaskList
            Dim newST As New ScheduleTask
            newST.ActiveMacro = st.ActiveMacro
            newST.TaskHour = st.TaskHour
            newST.TaskMinutes = st.TaskMinutes
            ' The day list is shared by reference, which is enough because edits replace the list
            ' instead of changing it.
            newST.DaysOfTheWeek = st.DaysOfTheWeek
            newST.Description = st.Description
            _tempList.Add(newST)
          Next
        End If
        _mode = ListViewMode.EDIT
        btnDelete.Enabled = True
        btnEdit.Text = "Cancel"
        btnApplay.Enabled = True
        lstviewST.FullRowSelect = True
        ' Selecting the first row raises the selection handler, which loads that task into the
        ' editors.
        lstviewST.Items(0).Selected = True
      Else                          'exit edit mode
        _mode = ListViewMode.READ
        ' Cancel rebinds the rows from the snapshot taken when edit mode was entered, and the
        ' task list follows the rows, so Close writes the snapshot back.
        ListViewDataBind(_tempList)
        Refresh_scheduleTaskList()
        btnEdit.Text = "Edit"
        lstviewST.FullRowSelect = False
        btnDelete.Enabled = False
        btnApplay.Enabled = False
        If lstviewST IsNot Nothing Then
          For Each l As ListViewItem In lstviewST.Items
            l.BackColor = Nothing
          Next
        End If
      End If
      _wasChanged = True
    End If
  End Sub

  Private Function CopyListView() As ListView
    Dim _returnList As New ListView
    For Each lv As ListViewItem In lstviewST.Items
      _returnList.Items.Add(lv)
    Next
    Return _returnList
  End Function

  ''' <summary>
  ''' Clearing and then setting the boxes fires the day handler each time, and in edit mode every
  ''' firing overwrites the selected task's days; only the final state persists. The loop is
  ''' unaffected because the handler assigns a new list instead of changing the one being iterated.
  ''' </summary>
  Private Sub CheckedDaysOfTheWeek(ByVal days As List(Of DayOfWeek))
    chbxSun.Checked = False
    chbxMon.Checked = False
    chbxTue.Checked = False
    chbxWed.Checked = False
    chbxThr.Checked = False
    chbxFri.Checked = False
    chbxSat.Checked = False
    For Each d As DayOfWeek In days
      If d.Equals(System.DayOfWeek.Sunday) Then
        chbxSun.Checked = True
      ElseIf d.Equals(System.DayOfWeek.Monday) Then
        chbxMon.Checked = True
      ElseIf d.Equals(System.DayOfWeek.Tuesday) Then
        chbxTue.Checked = True
      ElseIf d.Equals(System.DayOfWeek.Wednesday) Then
        chbxWed.Checked = True
      ElseIf d.Equals(System.DayOfWeek.Thursday) Then
        chbxThr.Checked = True
      ElseIf d.Equals(System.DayOfWeek.Friday) Then
        chbxFri.Checked = True
      ElseIf d.Equals(System.DayOfWeek.Saturday) Then
        chbxSat.Checked = True
      End If
    Next
  End Sub

  ''' <summary>
  ''' Only the first selected row is removed; the rebuild then drops its task from the list.
  ''' </summary>
  Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
    If lstviewST.SelectedItems.Count > 0 Then
      lstviewST.SelectedItems.Item(0).Remove()
    End If

    Refresh_scheduleTaskList()
    _wasChanged = True
  End Sub

  Private Enum ListViewMode
    EDIT
    READ
  End Enum

  ''' <summary>
  ''' Scans every row and returns the last one whose Tag equals the task, or Nothing when none does.
  ''' </summary>
  Private Function FindItemInListView(ByVal curScheduleTask As ScheduleTask) As ListViewItem
    Dim IsFound As Boolean = False
    Dim retrunVal As New ListViewItem
    For Each lvi As ListViewItem In lstviewST.Items
      If lvi.Tag.Equals(curScheduleTask) Then
        IsFound = True
        retrunVal = lvi
      End If
    Next

    If IsFound Then
      Return retrunVal
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Returns the row after the matching one: for rows A, B, C with B matching, the match sets
  ''' step_number, and the next pass returns C. When the match is the last row, the new empty item
  ''' is returned instead of Nothing.
  ''' </summary>
  Private Function NextItemInListView(ByVal curScheduleTask As ScheduleTask) As ListViewItem
    Dim IsFound As Boolean = False
    Dim step_number As Integer = 0
    Dim retrunVal As New ListViewItem
    For Each lvi As ListViewItem In lstviewST.Items
      If step_number = 1 Then
        retrunVal = lvi

        Exit For
      End If
      If lvi.Tag.Equals(curScheduleTask) Then
        IsFound = True
      End If

      If IsFound Then
        step_number = 1

      End If
    Next

    If IsFound Then
      Return retrunVal
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Order follows the rows, so the list always mirrors what is displayed.
  ''' </summary>
  Private Sub Refresh_scheduleTaskList()
    _scheduleTaskList = New List(Of ScheduleTask)
    For Each lvi As ListViewItem In lstviewST.Items
      _scheduleTaskList.Add(DirectCast(lvi.Tag, ScheduleTask))
    Next
  End Sub

  ''' <summary>
  ''' Leaves edit mode keeping the in-place edits, unlike Cancel, and rebinds so every cell is
  ''' redrawn from the tasks.
  ''' </summary>
  Private Sub btnApplay_Click(sender As Object, e As EventArgs) Handles btnApplay.Click
    btnApplay.Enabled = False
    btnApplay.BackColor = btnAdd.BackColor
    btnEdit.BackColor = btnAdd.BackColor
    btnDelete.BackColor = btnAdd.BackColor
    btnEdit.Text = "Edit"
    btnDelete.Enabled = False
    lstviewST.FullRowSelect = False

    _mode = ListViewMode.READ
    Refresh_scheduleTaskList()
    ListViewDataBind(_scheduleTaskList)

    For Each l As ListViewItem In lstviewST.Items
      l.BackColor = Nothing
    Next
    _wasChanged = True
  End Sub

  ''' <summary>
  ''' In edit mode each keystroke is copied into the selected task and its description cell (index
  ''' 3).
  ''' </summary>
  Private Sub txtDesc_TextChanged(sender As Object, e As EventArgs) Handles txtDesc.TextChanged
    Dim lv As New ListViewItem
    If _mode = ListViewMode.EDIT Then
      If lstviewST.SelectedItems IsNot Nothing Then
        If lstviewST.SelectedItems.Count > 0 Then
          lv = lstviewST.SelectedItems.Item(0)
          Dim st As ScheduleTask = DirectCast(lv.Tag, ScheduleTask)
          st.Description = txtDesc.Text
          lv.SubItems.Item(3).Text = st.Description
        End If
      End If
    End If
    _wasChanged = True
  End Sub
#End Region

End Class
