' Shows the Scheduling dialog as the program that uses it does, for a controller with a startup
' trigger and three scheduled triggers (the first with a task), opened for trigger "Night", and
' prints each scheduled trigger's tasks and Changed after it closes. "--none": the controller has
' no scheduled trigger; "--no-controller": no controller at all.
Module Program
    Function Main(args As String()) As Integer
        Application.EnableVisualStyles()
        Dim mc As New MasterController()
        Dim startup As New BasicTrigger With {.Type = TriggerType.Startup}
        mc.Triggers.Triggers.Add(startup)
        Dim night As New ScheduleTrigger With {.MacroName = "Night", .Description = "Night"}
        If Not args.Contains("--none") Then
            Dim morning As New ScheduleTrigger With {.MacroName = "MorningOn", .Description = "Morning On"}
            morning.Schedules.Add(New ScheduleTask With {.ActiveMacro = morning, .TaskHour = 7, .TaskMinutes = 30,
                .DaysOfTheWeek = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Wednesday}, .Description = "Wake up"})
            mc.Triggers.Triggers.AddRange({morning, night, New ScheduleTrigger With {.MacroName = "NightOff", .Description = "Night Off"}})
        End If

        Dim dlg As New Scheduling()
        Dim result = dlg.ShowDialog(If(args.Contains("--no-controller"), Nothing, mc), If(args.Contains("--none"), startup, night))
        Console.WriteLine("result: " & result.ToString())
        Dim scheduled As New List(Of ScheduleTrigger)
        mc.Triggers.GetScheduledTriggers(scheduled)
        For Each trigger In scheduled
            Console.WriteLine(trigger.Description & ":")
            For Each task In trigger.Schedules
                Console.WriteLine("  " & task.TimeToString() & " " & task.DayOfTheWeekDisplayString() & " " & task.Description)
            Next
        Next
        Console.WriteLine("Changed: " & dlg.Changed)
        Return 0
    End Function
End Module
