' The trigger model that the Scheduling dialog edits: a controller's triggers, among them the
' scheduled ones with their tasks.

''' <summary>
''' A controller of the project, with its triggers.
''' </summary>
Public Class MasterController
  Public Property Triggers As New TriggerList
End Class

Public Class TriggerList
  Public Property Triggers As New List(Of BasicTrigger)

  ''' <summary>
  ''' Adds the scheduled triggers, in their order, to the list given.
  ''' </summary>
  Public Sub GetScheduledTriggers(scheduledTriggers As List(Of ScheduleTrigger))
    scheduledTriggers.AddRange(Triggers.Where(Function(t) t.Type = TriggerType.Schedule).Cast(Of ScheduleTrigger)())
  End Sub
End Class

Public Class BasicTrigger
  Public Property Type As TriggerType
End Class

''' <summary>
''' A trigger that runs its macro at the times of its tasks.
''' </summary>
Public Class ScheduleTrigger
  Inherits BasicTrigger

  Public Property MacroName As String
  Public Property Description As String
  Public Property Schedules As New List(Of ScheduleTask)

  Public Sub New()
    Type = TriggerType.Schedule
  End Sub

  ''' <summary>
  ''' A copy of the trigger with copies of its tasks.
  ''' </summary>
  Public Function Duplicate() As BasicTrigger
    Dim copy As New ScheduleTrigger With {.MacroName = MacroName, .Description = Description}
    For Each task In Schedules
      copy.Schedules.Add(New ScheduleTask With {.ActiveMacro = copy, .TaskHour = task.TaskHour, .TaskMinutes = task.TaskMinutes,
        .DaysOfTheWeek = If(task.DaysOfTheWeek Is Nothing, Nothing, New List(Of DayOfWeek)(task.DaysOfTheWeek)), .Description = task.Description})
    Next
    Return copy
  End Function

  Public Overrides Function ToString() As String
    Return Description
  End Function
End Class

''' <summary>
''' One time of a scheduled trigger: hour and minute on some days of the week.
''' </summary>
Public Class ScheduleTask
  Public Property ActiveMacro As ScheduleTrigger
  Public Property TaskHour As Integer
  Public Property TaskMinutes As Integer
  Public Property DaysOfTheWeek As List(Of DayOfWeek)
  Public Property Description As String

  Public Function TimeToString() As String
    Return TaskHour.ToString("00") & ":" & TaskMinutes.ToString("00")
  End Function

  ''' <summary>
  ''' "Daily" for all seven days, else the day names joined by the separator, e.g. "Monday&amp;Friday".
  ''' </summary>
  Public Function DayOfTheWeekDisplayString() As String
    If DaysOfTheWeek Is Nothing Then Return String.Empty
    If DaysOfTheWeek.Distinct().Count() = 7 Then Return ScheduleTaskData.EVERY_DAY
    Return String.Join(ScheduleTaskData.SEPARATOR, DaysOfTheWeek.Select(Function(d) d.ToString()))
  End Function
End Class
