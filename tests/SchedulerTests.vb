Imports System.IO
Imports System.Threading
Imports TaskScheduler
Imports Xunit

''' <summary>Runs alone: the tests read the windows of the display they share.</summary>
<CollectionDefinition("Scheduler", DisableParallelization:=True)>
Public Class SchedulerCollection
End Class

''' <summary>
''' 001 (HyperVDataCollectorEvaluator) run as its own process under Xvfb, with HOME (and so
''' its data folder) in a temporary folder, driven with xdotool as a user drives it; a message box is
''' read through its Ctrl+C copy. Tasks go to the Task Scheduler stand-in's folder.
''' </summary>
<Collection("Scheduler")>
Public Class SchedulerTests
    Private Const TASK As String = "Lab hosts"
    Private ReadOnly m_Home As String = NewTempFolder()
    Private ReadOnly m_Data As String = Path.Combine(m_Home, "Pelvera Virtualization Management Suite")
    Private ReadOnly m_Suite As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../bin/Suite"))
    Private m_Program As Process
    Private m_Window As String
    Private m_Windows As String()

    Public Sub New()
        Directory.CreateDirectory(m_Data)
        Environment.SetEnvironmentVariable("HVS_TASKS_DIR", Path.Combine(m_Home, "Tasks"))
    End Sub

    Private Function Xdo(ByVal strArgs As String) As String
        Using objXdo As Process = Process.Start(New ProcessStartInfo("xdotool", strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim strOut As String = objXdo.StandardOutput.ReadToEnd()
            objXdo.WaitForExit()
            Return strOut
        End Using
    End Function

    Private Function TopWindows() As String()
        Return Xdo("search --maxdepth 1 --onlyvisible --name """"").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>TempMonitorSchedule.XML with one schedule row, as the suite's UI writes it.</summary>
    Private Sub WriteSchedule(ByVal strMode As String, ByVal strType As String, ByVal strColumns As String)
        File.WriteAllText(Path.Combine(m_Data, "TempMonitorSchedule.XML"),
            "<Schedules><Schedule><TaskName>" & TASK & "</TaskName><ScheduleType>" & strType & "</ScheduleType><ScheduleMode>" & strMode & "</ScheduleMode>" &
            "<StartDate>12/16/2026</StartDate><EndDate></EndDate><StartTime>08:00</StartTime>" &
            "<RepeatExist>false</RepeatExist><RepeatDuration></RepeatDuration><RepeatCount>0</RepeatCount>" & strColumns & "</Schedule></Schedules>")
    End Sub

    ''' <summary>Starts the program, waits for its window and gives it the keyboard.</summary>
    Private Sub StartProgram()
        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(m_Suite, "HyperVDataCollectorEvaluator.exe") & """") With {.UseShellExecute = False}
        objStart.EnvironmentVariables("HOME") = m_Home
        objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        m_Program = Process.Start(objStart)
        For intTry As Integer = 1 To 100
            m_Window = Xdo("search --maxdepth 1 --onlyvisible --name ""^Task Scheduler$""").Split({vbLf}, StringSplitOptions.None)(0)
            If m_Window <> "" Then Exit For
            Thread.Sleep(300)
        Next
        m_Windows = TopWindows()
        Xdo("windowfocus --sync " & m_Window)
    End Sub

    ''' <summary>
    ''' Starts the program, tabs from OK (its first control) to the password boxes, types the two
    ''' passwords, presses Enter and returns the text of the message box that the program shows.
    ''' </summary>
    Private Function Submit(ByVal strPassword As String, ByVal strConfirm As String) As String
        StartProgram()
        Xdo("key Tab Tab Tab")
        If strPassword <> "" Then Xdo("type " & strPassword)
        Xdo("key Tab")
        If strConfirm <> "" Then Xdo("type " & strConfirm)
        Xdo("key Return")
        For intTry As Integer = 1 To 100
            Dim arrNew As String() = TopWindows().Except(m_Windows).ToArray()
            If arrNew.Length > 0 Then
                ' Ctrl+C copies "---", caption, "---", text, "---", buttons, "---".
                Dim strCopy As String = ""
                For intCopy As Integer = 1 To 50
                    Xdo("windowfocus --sync " & arrNew(0))
                    Xdo("key ctrl+c")
                    Thread.Sleep(200)
                    strCopy = Clipboard.GetText()
                    If strCopy <> "" Then Exit For
                Next
                Xdo("key Return")
                Return strCopy.Split({vbCrLf, vbLf}, StringSplitOptions.None)(3)
            End If
            Thread.Sleep(300)
        Next
        Return "(no message)"
    End Function

    Private Sub EndProgram()
        If Not m_Program.HasExited Then m_Program.Kill()
    End Sub

    <Fact>
    Public Sub OkCreatesTheTaskOfADailySchedule()
        WriteSchedule("New", "Daily", "<DayInterval>2</DayInterval>")
        Try
            Assert.Equal("Task created successfully.", Submit("secret", "secret"))
            Assert.True(m_Program.WaitForExit(20000))
        Finally
            EndProgram()
        End Try
        Dim objTask As ScheduledTask = TaskStore.Load(TASK)
        Assert.Equal(Environment.UserDomainName & "\" & Environment.UserName, objTask.Account)
        Assert.Equal(m_Suite & "\HyperVMonitorSchedule.exe", objTask.ApplicationName)
        Assert.Equal(TASK, objTask.Parameters)
        ' The schedule from the file, then the "when idle" one that the program adds.
        Assert.Equal({1, 5}, objTask.Schedules.Select(Function(s) s.ScheduleType))
        Assert.Equal({"12/16/2026", "08:00"}, {objTask.Schedules(0).StartDate, objTask.Schedules(0).StartTime})
        Assert.Equal(2, objTask.Schedules(0).DaysInterval)
        Assert.False(File.Exists(Path.Combine(m_Data, "TempMonitorSchedule.XML")))
        Assert.True(File.Exists(Path.Combine(m_Data, "TaskCreated.txt")))
    End Sub

    <Fact>
    Public Sub AnEditRowStopsAndReplacesTheTask()
        ' The task as an earlier run made it, now running: the stand-in's "run now" starts sleep and
        ' ends when it does.
        Dim objJobs As New JobScheduler()
        Dim objOld As ScheduledTask = objJobs.NewTask(TASK)
        objOld.ApplicationName = "/bin/sleep"
        objOld.Parameters = "60"
        objOld.AddSchedule().ScheduleType = 1
        objJobs.SaveTask()
        Dim objRun As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(m_Suite, "TaskScheduler.exe") & """ """ & TASK & """") With {.UseShellExecute = False})
        While TaskStore.Load(TASK).Pid = 0
            Thread.Sleep(100)
        End While
        WriteSchedule("Edit", "Weekly", "<WeekInterval>1</WeekInterval><WeekDays>mon,wed</WeekDays>")
        Try
            Assert.Equal("Task has been updated successfully.", Submit("secret", "secret"))
            Assert.True(m_Program.WaitForExit(20000))
        Finally
            EndProgram()
        End Try
        Assert.True(objRun.WaitForExit(10000))
        Dim objTask As ScheduledTask = TaskStore.Load(TASK)
        Assert.Equal({2, 5}, objTask.Schedules.Select(Function(s) s.ScheduleType))
        Assert.Equal("MON,WED", objTask.Schedules(0).SelectedWeekDays)
        Assert.EndsWith("HyperVMonitorSchedule.exe", objTask.ApplicationName)
    End Sub

    <Fact>
    Public Sub EmptyFieldsAndDifferentPasswordsMakeNoTask()
        WriteSchedule("New", "Daily", "<DayInterval>1</DayInterval>")
        For Each arrCase As String() In {({"secret", "", "Fill in all the fields to create the Task"}), ({"secret", "secreT", "Passwords do not match"})}
            Try
                Assert.Equal(arrCase(2), Submit(arrCase(0), arrCase(1)))
                Assert.False(m_Program.HasExited)
            Finally
                EndProgram()
            End Try
        Next
        Assert.Null(TaskStore.Load(TASK))
        Assert.True(File.Exists(Path.Combine(m_Data, "TempMonitorSchedule.XML")))
    End Sub

    <Fact>
    Public Sub CancelClosesTheProgram()
        WriteSchedule("New", "Daily", "<DayInterval>1</DayInterval>")
        Try
            StartProgram()
            Xdo("key Tab space")
            Assert.True(m_Program.WaitForExit(20000))
        Finally
            EndProgram()
        End Try
        Assert.Null(TaskStore.Load(TASK))
    End Sub
End Class
