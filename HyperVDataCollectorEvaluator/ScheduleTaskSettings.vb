Namespace Global.Pelvera.Windows.Application.Schedule
    ''' <summary>
    ''' How often a task runs; the values are the schedule manager's ScheduleType numbers.
    ''' </summary>
    Public Enum ScheduleTaskRunType
        Once = 0
        Daily = 1
        Weekly = 2
        Monthly = 3
        MonthlyDaysOfWeek = 4
        WhenIdle = 5
        ''' <summary>
        ''' No member has the value 6. SaveScheduleSettings passes each value unchanged as the
        ''' ScheduleType number.
        ''' </summary>
        AtLogOn = 7
    End Enum

    ''' <summary>
    ''' The settings of one scheduled task. SaveScheduleSettings registers the task, with one schedule
    ''' made of these settings, through the schedule manager that AssociateProductScheduleHandle names;
    ''' the task runs ScheduleTaskRunnerAbsolutePath with the task name as its argument.
    ''' </summary>
    Public Class ScheduleTaskSettings
        ''' <summary>
        ''' Shared by every instance, so each saved task runs the same program. It must be set
        ''' before SaveScheduleSettings.
        ''' </summary>
        Public Shared ScheduleTaskRunnerAbsolutePath As String
        ''' <summary>
        ''' Set only by AssociateProductScheduleHandle, which must run before any
        ''' SaveScheduleSettings call because that call reads both fields.
        ''' </summary>
        Private Shared m_SchedulerProgId As String
        Private Shared m_ScheduleHandle As String

        Public ScheduleTaskName As String
        Public UserName As String
        Public Password As String
        Public EnableSchedule As Boolean
        Public ScheduleRunType As ScheduleTaskRunType
        Public StartTime As String
        Public StartDate As String
        Public EndDate As String
        Public DaysInterval As Integer
        Public WeeksInterval As Integer
        Public SelectedWeekDays As String
        Public DayOfMonth As Integer
        Public WeekPart As Integer
        Public WeekDays As Integer
        Public SelectedMonths As String
        Public IsRepeated As Boolean
        ''' <summary>
        ''' Typed as Object and passed through Convert.ToString when saved, so Nothing becomes an
        ''' empty string.
        ''' </summary>
        Public RepeatedDuration As Object
        Public RepeatedCount As Integer
        Public IdleInterval As Integer

        Public Shared Sub AssociateProductScheduleHandle(ByVal strProgId As String, ByVal strScheduleHandle As String)
            m_SchedulerProgId = strProgId
            m_ScheduleHandle = strScheduleHandle
        End Sub

        Public Sub SaveScheduleSettings()
            ' Late-bound COM object, so its member names are resolved only at run time.
            Dim objScheduler As Object = CreateObject(m_SchedulerProgId)
            objScheduler.ScheduleHandle = m_ScheduleHandle
            Dim objTask As Object = objScheduler.NewTask(ScheduleTaskName)
            objTask.Account = UserName
            objTask.Password = Password
            objTask.ApplicationName = ScheduleTaskRunnerAbsolutePath
            ' Quoted so that a task name with spaces arrives as one argument. For example, My Task
            ' is sent as "My Task", and frmMonitorExport strips the quotes again.
            objTask.Parameters = """" & ScheduleTaskName & """"
            objTask.Enabled = EnableSchedule
            Dim objSchedule As Object = objTask.AddSchedule()
            ' The enum's number is sent, for example Weekly gives 2.
            objSchedule.ScheduleType = CInt(ScheduleRunType)
            objSchedule.StartDate = StartDate
            objSchedule.StartTime = StartTime
            objSchedule.EndDate = EndDate
            objSchedule.DaysInterval = DaysInterval
            objSchedule.WeeksInterval = WeeksInterval
            objSchedule.SelectedWeekDays = SelectedWeekDays
            objSchedule.DayOfMonth = DayOfMonth
            objSchedule.WeekPart = WeekPart
            objSchedule.WeekDays = WeekDays
            objSchedule.SelectedMonths = SelectedMonths
            objSchedule.IsRepeated = IsRepeated
            objSchedule.RepeatedDuration = Convert.ToString(RepeatedDuration)
            objSchedule.RepeatedCount = RepeatedCount
            objSchedule.IdleInterval = IdleInterval
            ' Called only after the task and its schedule are fully set, because this call commits
            ' them to the schedule manager.
            objScheduler.SaveTask()
        End Sub
    End Class
End Namespace
