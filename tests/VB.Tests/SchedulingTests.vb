Imports KConfig3.VB

Public Class SchedulingTests
    ''' <summary>
    ''' Find searches every nested container. Single throws unless exactly one control has the name,
    ''' and DirectCast throws if that control is not a T, so a renamed or retyped designer control
    ''' fails the test here.
    ''' </summary>
    Private Shared Function Control(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Shows the dialog, runs the user's steps once it is shown, and closes the message dialogs it opens.</summary>
    Private Shared Function Show(dlg As Scheduling, mc As MasterController, trigger As BasicTrigger, steps As Action(Of Form)) As List(Of String)
        ' The timer polls every 50 ms. It keeps ticking while the modal dialog pumps messages, so
        ' it can see message boxes that the dialog opens inside its own handlers.
        Dim messages As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' ToList copies the open forms first, because closing a form
                                   ' inside the loop would change Application.OpenForms while it
                                   ' is being enumerated.
                                   For Each message In Application.OpenForms.OfType(Of KMain.MessageDialog)().ToList()
                                       messages.Add(Control(Of Label)(message, "lblText").Text)
                                       message.Close()
                                   Next
                               End Sub
        timer.Start()
        ' The steps run on Shown, so the controls exist and are loaded. ShowDialog returns only
        ' after the dialog closes, so either the steps or the dialog itself must close it.
        AddHandler dlg.Shown, Sub() steps(dlg)
        dlg.ShowDialog(mc, trigger)
        ' The timer is stopped after the dialog returns so that it does not keep closing message
        ' dialogs opened by later tests.
        timer.Stop()
        Return messages
    End Function

    ''' <summary>Trigger "Morning On" with its task "Wake up", 07:30 on Monday.</summary>
    Private Shared Function MorningWithTask() As ScheduleTrigger
        Dim morning As New ScheduleTrigger With {.MacroName = "MorningOn", .Description = "Morning On"}
        ' ActiveMacro points back at the owning trigger, which is how the dialog can tell which
        ' trigger a task belongs to.
        morning.Schedules.Add(New ScheduleTask With {.ActiveMacro = morning, .TaskHour = 7, .TaskMinutes = 30,
            .DaysOfTheWeek = New List(Of DayOfWeek) From {DayOfWeek.Monday}, .Description = "Wake up"})
        Return morning
    End Function

    <Fact>
    Public Sub TasksAreAddedEditedDeletedAndWrittenBackOnClose()
        Dim mc As New MasterController()
        Dim morning = MorningWithTask()
        Dim night As New ScheduleTrigger With {.MacroName = "NightOff", .Description = "Night Off"}
        ' A Startup trigger sits among the scheduled ones, and the dialog is opened for "Night
        ' Off".
        mc.Triggers.Triggers.AddRange({New BasicTrigger With {.Type = TriggerType.Startup}, morning, night})
        Dim dlg As New Scheduling()
        Dim messages = Show(dlg, mc, night,
            Sub(f)
                Dim add = Control(Of Button)(f, "btnAdd"), edit = Control(Of Button)(f, "btnEdit")
                Dim desc = Control(Of TextBox)(f, "txtDesc"), list = Control(Of ListView)(f, "lstviewST")
                ' This first Add has no day ticked, so it yields the single message asserted below
                ' and adds nothing.
                add.PerformClick()
                desc.Text = "Lights off"
                Control(Of CheckBox)(f, "chbxMon").Checked = True
                Control(Of CheckBox)(f, "chbxFri").Checked = True
                add.PerformClick()
                desc.Text = "Every day"
                ' Mon and Fri are still ticked from the previous task. Adding these five gives all
                ' seven days, which displays as "Daily".
                For Each day In {"chbxSun", "chbxTue", "chbxWed", "chbxThr", "chbxSat"}
                    Control(Of CheckBox)(f, day).Checked = True
                Next
                add.PerformClick()
                ' Edit mode selects the first task, the morning "Wake up", so the rename and Apply
                ' land on the morning trigger.
                edit.PerformClick()
                desc.Text = "Wake up early"
                Control(Of Button)(f, "btnApplay").PerformClick()
                edit.PerformClick()
                list.SelectedItems.Clear()
                ' Row 1 is "Lights off", the task that the final asserts show is gone from the
                ' night trigger.
                list.Items(1).Selected = True
                Control(Of Button)(f, "btnDelete").PerformClick()
                Control(Of Button)(f, "btnApplay").PerformClick()
                edit.PerformClick()
                desc.Text = "CANCELLED"
                ' Clicking Edit a second time leaves edit mode without applying, which is why
                ' "CANCELLED" never reaches any task.
                edit.PerformClick()
                Control(Of Button)(f, "btnClose").PerformClick()
            End Sub)
        Assert.Equal({"Please enter the day of the week for this task."}, messages)
        Assert.Equal({"07:30 Monday Wake up early"}, morning.Schedules.Select(Function(t) t.TimeToString() & " " & t.DayOfTheWeekDisplayString() & " " & t.Description))
        Assert.Equal({"Daily Every day"}, night.Schedules.Select(Function(t) t.DayOfTheWeekDisplayString() & " " & t.Description))
        Assert.True(dlg.Changed)
    End Sub

    <Fact>
    Public Sub TriggerBoxFollowsTheTaskAndATaskNeedsADay()
        Dim mc As New MasterController()
        Dim morning = MorningWithTask()
        Dim night As New ScheduleTrigger With {.MacroName = "Night", .Description = "Night"}
        Dim nightOff As New ScheduleTrigger With {.MacroName = "NightOff", .Description = "Night Off"}
        mc.Triggers.Triggers.AddRange({morning, night, nightOff})
        ' These two locals are assigned inside the steps lambda and checked after ShowDialog
        ' returns.
        Dim preselected As Object = Nothing, shown As Object = Nothing
        Dim messages = Show(New Scheduling(), mc, night,
            Sub(f)
                Dim add = Control(Of Button)(f, "btnAdd"), combo = Control(Of ComboBox)(f, "cmbxActiveMacro")
                ' Opened for "Night": that trigger is preselected, not "NightOff".
                preselected = combo.SelectedItem
                ' A day ticked and unticked leaves no day: refused.
                Control(Of CheckBox)(f, "chbxMon").Checked = True
                Control(Of CheckBox)(f, "chbxMon").Checked = False
                add.PerformClick()
                Control(Of CheckBox)(f, "chbxTue").Checked = True
                ' Only Tuesday is ticked now and no description was typed. This Add stores the
                ' empty-description task under the preselected "Night".
                add.PerformClick()
                ' Edit mode selects the first task: the box moves to its trigger, and choosing
                ' "Night" moves the task there.
                Control(Of Button)(f, "btnEdit").PerformClick()
                shown = combo.SelectedItem
                ' Choosing "Night" for the edited task moves it off "Morning On" on Apply. That
                ' empties the morning list and leaves "Night Off" untouched.
                combo.SelectedItem = night
                Control(Of Button)(f, "btnApplay").PerformClick()
                Control(Of Button)(f, "btnClose").PerformClick()
            End Sub)
        Assert.Equal({"Please enter the day of the week for this task."}, messages)
        Assert.Same(night, preselected)
        Assert.Same(morning, shown)
        Assert.Empty(morning.Schedules)
        Assert.Equal({"Wake up", ""}, night.Schedules.Select(Function(t) t.Description))
        Assert.Empty(nightOff.Schedules)
    End Sub

    <Fact>
    Public Sub NoControllerOrNoScheduledTrigger()
        Dim startup As New BasicTrigger With {.Type = TriggerType.Startup}
        ' With no controller, the dialog returns Abort.
        Assert.Equal(DialogResult.Abort, New Scheduling().ShowDialog(Nothing, startup))
        Dim mc As New MasterController()
        mc.Triggers.Triggers.Add(startup)
        Dim dlg As New Scheduling()
        ' The steps do nothing. The dialog shows the no-trigger message and closes by itself, and
        ' Changed stays False.
        Dim messages = Show(dlg, mc, startup, Sub(f) Return)
        Assert.Equal({"There is no Active trigger for scheduling, please set a Scheduled Action Trigger."}, messages)
        Assert.False(dlg.Changed)
    End Sub
End Class
