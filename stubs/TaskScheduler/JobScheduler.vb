' Stand-in for the suite's schedule manager COM ("HyperVSuiteScheduleMgr.JobScheduler"), which
' keeps Task Scheduler work items: a task runs an application with parameters under an account, on
' one or more schedules (triggers). Tasks are the files of TaskStore; only the members that the
' suite calls are here. The password is taken but not stored: the stand-in runs tasks as the
' current user.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<ProgId("HyperVSuiteScheduleMgr.JobScheduler")>
Public Class JobScheduler
    ''' <summary>The product handle the tasks are saved under.</summary>
    Public ScheduleHandle As String
    Private m_Task As ScheduledTask

    ''' <summary>A new task of that name; SaveTask registers it, replacing any task of that name.</summary>
    Public Function NewTask(ByVal strName As String) As ScheduledTask
        m_Task = New ScheduledTask With {.Name = strName}
        Return m_Task
    End Function

    Public Function EditTask(ByVal strName As String) As ScheduledTask
        m_Task = TaskStore.Load(strName)
        If m_Task Is Nothing Then Throw New FileNotFoundException("The task does not exist.", strName)
        Return m_Task
    End Function

    ''' <summary>Saves the task last opened by NewTask or EditTask.</summary>
    Public Sub SaveTask()
        m_Task.ScheduleHandle = ScheduleHandle
        TaskStore.Save(m_Task)
    End Sub
End Class

Public Class ScheduledTask
    Public Name As String
    Public ScheduleHandle As String
    Public Account As String
    <XmlIgnore> Public Password As String
    Public ApplicationName As String
    Public Parameters As String
    Public Enabled As Boolean = True
    ''' <summary>The process that "run now" last started for the task (0: none).</summary>
    Public Pid As Integer
    Public Schedules As New List(Of TaskSchedule)

    Public Function AddSchedule() As TaskSchedule
        Schedules.Add(New TaskSchedule)
        Return Schedules(Schedules.Count - 1)
    End Function

    ''' <summary>The schedule at that position, counted from 1.</summary>
    Public Function EditSchedule(ByVal intIndex As Integer) As TaskSchedule
        Return Schedules(intIndex - 1)
    End Function
End Class

''' <summary>
''' One trigger. ScheduleType: 0 once, 1 daily, 2 weekly, 3 monthly on a day, 4 monthly on a week
''' day, 5 when idle, 7 at logon; the other fields as the suite's schedule settings give them.
''' </summary>
Public Class TaskSchedule
    Public ScheduleType As Integer
    Public StartDate As String
    Public StartTime As String
    Public EndDate As String
    Public DaysInterval As Integer
    Public WeeksInterval As Integer
    Public SelectedWeekDays As String
    Public DayOfMonth As Integer
    Public WeekPart As Integer
    Public WeekDays As Integer
    Public SelectedMonths As String
    Public IsRepeated As Boolean
    Public RepeatedDuration As String
    Public RepeatedCount As Integer
    Public IdleInterval As Integer
End Class
