Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports TaskScheduler
Imports Xunit

''' <summary>Runs alone: a window manager runs on the shared display meanwhile.</summary>
<CollectionDefinition("MonitorSchedule", DisableParallelization:=True)>
Public Class MonitorScheduleCollection
End Class

''' <summary>
''' 003 (HyperVMonitorSchedule) run as the scheduled task runs it: the Task Scheduler
''' stand-in's "run now" starts it for a task whose schedule is in the suite database on the SQL
''' Server stand-in (port SQLSTUB_PORT, default 14330), with HOME (and so its data folder) in a
''' temporary folder. A window manager (matchbox-window-manager) runs on the display, so that the
''' program's window is activated as on a desktop.
''' </summary>
<Collection("MonitorSchedule")>
Public Class MonitorScheduleTests
    Private ReadOnly m_Task As String = "Lab collector " & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly m_Home As String = NewTempFolder()
    Private ReadOnly m_Data As String = Path.Combine(m_Home, "Pelvera Virtualization Management Suite")
    Private ReadOnly m_Suite As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../bin/Suite"))
    Private ReadOnly m_Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")
    Private ReadOnly m_DbName As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(m_Data, "Settings"))
        Environment.SetEnvironmentVariable("HVS_TASKS_DIR", Path.Combine(m_Home, "Tasks"))
        ' The settings files as the suite writes them: the task's back end (SQL Server, one
        ' database), the server and its login, and the login's saved password.
        mGlob.CheckandCreateTaskSettings(Path.Combine(m_Data, "MonitorSchedules.XML"), m_Task, "SQL", True, 0)
        mGlob.CheckandCreateDatabaseSettings(Path.Combine(m_Data, "Settings", "SQLServerDetails.xml"), "SQL", False, m_Server, "sa", 0, True)
        Dim dsProfiles As New DataSet("Profiles")
        dsProfiles.Tables.Add("Profile Details").Columns.AddRange({New DataColumn("UserName"), New DataColumn("Password")})
        dsProfiles.Tables(0).Rows.Add("sa", "sa")
        dsProfiles.WriteXml(Path.Combine(m_Data, "Settings", mGlob.PROFILE_SETTINGS))
        ' The suite database, as 006 makes it, under the name that the program will choose.
        UseSqlServerStandIn()
        ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
        m_DbName = mGlob.GetDBNameForSQL(mGlob.SQLDatabaseCreation.SingleDB)
        mGlob.VIRTUALIZATIONSQLDBNAME = m_DbName
        Call New DataHandler().CheckSQLDBTables("MonitorSchedule")
    End Sub

    Private Function Rows(ByVal strQuery As String, ParamArray arrValues As Object()) As List(Of String)
        Return SqlRows(m_DbName, strQuery, arrValues)
    End Function

    ''' <summary>
    ''' The task's schedule: two lab hosts with a VM each, their domain's credentials, a counter of
    ''' the host and one of its VMs, a 2-second interval; and the task's collector tables.
    ''' </summary>
    Private Sub WriteSchedule()
        Rows("Insert Into [MonitorInfotblScheduleMain] ([TaskName]) Values (@p0)", m_Task)
        Rows("Insert Into [MonitorInfotblScheduleInterval] ([TaskName], [Interval], [Unit]) Values (@p0, 2, 'Seconds')", m_Task)
        Rows("Insert Into [MonitorInfotblHostsCredential] ([TaskName], [Report Name], [Domain Name], [User Name], [Password], [IsLocal]) Values (@p0, '', 'LAB', 'LAB\hvadmin', 'Lab!Pass1', '0')", m_Task)
        For Each arrHost As String() In {({"hv-lab-01", "lab-dc01"}), ({"hv-lab-02", "lab-web01"})}
            Rows("Insert Into [MonitorInfotblScheduleTaskDetails] ([TaskName], [Report Name], [Domain Name], [Host Name], [VM Name], [IsHostResource], [IsScanProfile]) Values (@p0, '', 'LAB', @p1, @p2, 'Y', 'N')", m_Task, arrHost(0), arrHost(1))
            Rows("Insert Into [MonitorInfotblSelectedCounters] ([Task Name], [Domain Name], [Host Name], [VM Name], [Counter Name], [Counter Variable], [Counter Path], [Counters]) Values (@p0, 'LAB', @p1, '', 'Memory', 'Available MBytes', '\Memory\Available MBytes', 'Host Memory')", m_Task, arrHost(0))
            Rows("Insert Into [MonitorInfotblSelectedCounters] ([Task Name], [Domain Name], [Host Name], [VM Name], [Counter Name], [Counter Variable], [Counter Path], [Counters]) Values (@p0, 'LAB', @p1, @p2, 'Hyper-V Dynamic Memory VM', 'Physical Memory', '\Hyper-V Dynamic Memory VM(*)\Physical Memory', 'VM Memory')", m_Task, arrHost(0), arrHost(1))
        Next
        Rows("Create Table [CollectorInfo" & m_Task & "_tblHostMonitorMemory] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Instance Name] nvarchar(255), [Counter Category] nvarchar(255), [Time Stamped Recorded] DateTime, [Available MBytes] Float)")
        Rows("Create Table [CollectorInfo" & m_Task & "_tblVMMonitorMemory] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Instance Name] nvarchar(255), [Counter Category] nvarchar(255), [Time Stamped Recorded] DateTime, [Physical Memory] Float)")
    End Sub

    Private Function Collected(ByVal strTable As String, ByVal strColumns As String) As List(Of String)
        Return Rows("Select " & strColumns & " From [CollectorInfo" & m_Task & "_" & strTable & "] Order By " & strColumns)
    End Function

    Private Function TaskLog() As String
        Dim strLog As String = Path.Combine(m_Data, "Collector Tasks", m_Task, "Pelvera Virtualization Management Suite.Log")
        Return If(File.Exists(strLog), File.ReadAllText(strLog), "")
    End Function

    ''' <summary>
    ''' Registers the task as 001 does (the program and the task name as its parameter) and runs it
    ''' now through the stand-in, as the Task Scheduler does, in a window manager's display.
    ''' </summary>
    Private Sub RunTask(ByVal objCheck As Action(Of Process))
        Dim objJobs As New JobScheduler With {.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"}
        Dim objTask As ScheduledTask = objJobs.NewTask(m_Task)
        objTask.ApplicationName = m_Suite & "\HyperVMonitorSchedule.exe"
        objTask.Parameters = m_Task
        objTask.AddSchedule().ScheduleType = 5
        objJobs.SaveTask()
        Dim objWm As Process = Process.Start(New ProcessStartInfo("matchbox-window-manager") With {.UseShellExecute = False})
        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(m_Suite, "TaskScheduler.exe") & """ """ & m_Task & """") With {.UseShellExecute = False}
        objStart.EnvironmentVariables("HOME") = m_Home
        objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim objRun As Process = Process.Start(objStart)
        Try
            objCheck(objRun)
        Finally
            If Not objRun.HasExited Then
                Dim intPid As Integer = TaskStore.Load(m_Task).Pid
                If intPid <> 0 Then Process.GetProcessById(intPid).Kill()
                objRun.Kill()
            End If
            objWm.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub TheTaskCollectsEveryHostEachIntervalUntilItIsNoLongerRunning()
        WriteSchedule()
        RunTask(Sub(objRun)
                    ' Two passes over both hosts.
                    Dim lstHosts As List(Of String) = Nothing
                    For intTry As Integer = 1 To 300
                        lstHosts = Collected("tblHostMonitorMemory", "[Host Name]")
                        If lstHosts.Where(Function(h) h = "hv-lab-01").Count() >= 2 AndAlso lstHosts.Where(Function(h) h = "hv-lab-02").Count() >= 2 Then Exit For
                        Assert.False(objRun.HasExited, TaskLog())
                        Thread.Sleep(200)
                    Next
                    Assert.True(lstHosts.Where(Function(h) h = "hv-lab-02").Count() >= 2, TaskLog())
                    Assert.False(objRun.HasExited)
                    ' Disabled, the task is no longer Running, and the program ends at its next check.
                    Dim objTask As ScheduledTask = TaskStore.Load(m_Task)
                    objTask.Enabled = False
                    TaskStore.Save(objTask)
                    Assert.True(objRun.WaitForExit(30000), TaskLog())
                End Sub)
        Assert.Equal({"LAB|hv-lab-01|Memory|9216", "LAB|hv-lab-02|Memory|20480"},
                     Collected("tblHostMonitorMemory", "[Domain Name], [Host Name], [Counter Category], [Available MBytes]").Distinct())
        Assert.Equal({"hv-lab-01|lab-dc01|2048", "hv-lab-02|lab-web01|4096"},
                     Collected("tblVMMonitorMemory", "[Host Name], [VM Name], [Physical Memory]").Distinct())
        Assert.Contains("Schedule End - " & m_Task, TaskLog())
    End Sub

    ''' <summary>
    ''' Minimising hides the window behind the tray icon, and clicking the icon shows it again in the
    ''' taskbar. Xvfb has neither a window manager that minimises and restores nor a tray, so the
    ''' form's Resize and the icon's Click are raised as they would raise them, on a form whose handle
    ''' is made when it is shown. The data folder that its Load writes to is a temporary one.
    ''' </summary>
    <Fact>
    Public Sub MinimisingHidesTheWindowInTheTrayAndTheIconShowsIt()
        mGlob.CommonAppDataPath = m_Home
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = m_Home
        ProductConfiguration.ConfigurationManager.Serialize()
        Dim objResize As Reflection.MethodInfo = GetType(Control).GetMethod("OnResize", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Using frm As New HyperVMonitorSchedule.frmMonitorExport
            frm.HYPERVMNotification.Visible = False
            frm.WindowState = FormWindowState.Minimized
            objResize.Invoke(frm, {EventArgs.Empty})
            Assert.True(frm.HYPERVMNotification.Visible)
            Assert.False(frm.Visible)
            ' Mono makes the window in the state that it holds, and no window manager here restores
            ' a minimised one: the window is made in the normal state.
            frm.WindowState = FormWindowState.Normal
            GetType(NotifyIcon).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.HYPERVMNotification, {EventArgs.Empty})
            Assert.True(frm.Visible)
            Assert.True(frm.ShowInTaskbar)
            objResize.Invoke(frm, {EventArgs.Empty})
            Assert.False(frm.HYPERVMNotification.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ATaskWithoutScheduleRowsEndsAtOnce()
        RunTask(Sub(objRun) Assert.True(objRun.WaitForExit(30000), TaskLog()))
        Assert.Contains("No data FOund", TaskLog())
        Assert.DoesNotContain("Schedule Start - ", TaskLog())
    End Sub
End Class
