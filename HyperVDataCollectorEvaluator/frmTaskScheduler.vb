''' <summary>
''' Collects a Windows account and password, then turns schedule settings saved earlier in a
''' temporary XML file into a Windows Task Scheduler task that launches HyperVMonitorSchedule.exe
''' from the application folder. On OK, ReadTaskNameFromXMLFile fills the form's private fields from
''' the XML. CreateSchedule then reads those same fields to configure and save the schedule,
''' deleting the existing task first in Edit mode, and IsTaskExist asks Task Scheduler whether the
''' task is now registered. Because the fields are shared, ReadTaskNameFromXMLFile must run before
''' CreateSchedule. Success deletes the temporary XML, sets a shared startup flag, writes a marker
''' file and ends every process named HyperVDataCollectorEvaluator; Reset ends those processes
''' without scheduling anything.
''' </summary>
Public Class frmTaskScheduler
#Region "Declaration"
    ''' <summary>
    ''' btnOk_Click fills these from the text boxes after trimming them and also passes UserName and
    ''' PassWord to CreateSchedule as arguments.
    ''' </summary>
    Public UserName As String
    Public PassWord As String
    Public ConfirmPassword As String
    ''' <summary>
    ''' ReadTaskNameFromXMLFile sets this through its ByRef parameter. It is the registered task
    ''' name used when deleting the old task, when saving the new one and when checking existence.
    ''' </summary>
    Public strTaskName As String
    ''' <summary>
    ''' Dates and time stay as the strings read from the XML. CreateSchedule skips an empty start or
    ''' end date, except for Once, which always assigns StartDate.
    ''' </summary>
    Public strStartDate As String
    Public strEndDate As String
    Public strStartTime As String
    ''' <summary>
    ''' Each schedule field below is read only from the XML columns of its own ScheduleType. A field
    ''' not read for that type keeps its earlier or default value, and CreateSchedule does not use
    ''' it for that type.
    ''' </summary>
    Dim intDaysInterval As Int32
    Dim intWeeksInterval As Int32
    ''' <summary>
    ''' This starts as an empty string rather than Nothing. The Weekly case upper-cases it before
    ''' handing it on.
    ''' </summary>
    Dim strWeekDays As String = ""
    Dim intDayOfMonth As Int32
    Dim intWeekPart As Int32
    Dim intDays As Int32
    ''' <summary>
    ''' When True, the monthly schedule runs on a fixed day of the month. When False, it uses a week
    ''' position together with a weekday.
    ''' </summary>
    Dim blnMonthType As Boolean
    Dim strSelectedMonths As String
    Dim intHoursInterval As Int32
    Dim blnRepeat As Boolean
    ''' <summary>
    ''' This is kept as Object so the RepeatDuration column value passes to the settings object
    ''' without conversion.
    ''' </summary>
    Dim oDuration As Object
    Dim intRepeatCount As Int32
    ''' <summary>
    ''' strScheduleType must exactly match one of the Select Case labels in CreateSchedule. A
    ''' strScheduleMode of "Edit" removes the existing task before it is saved again and changes the
    ''' success message.
    ''' </summary>
    Dim strScheduleType As String
    Dim strScheduleMode As String

#End Region

    ''' <summary>
    ''' Configures a settings object from the shared fields and saves it. If the task is then
    ''' registered, it reopens the task through the COM scheduler and sets the account, password,
    ''' program path and program parameter on it. Exceptions are logged here and not rethrown.
    ''' btnOk_Click ignores the Boolean result and confirms success with IsTaskExist instead.
    ''' </summary>
    Private Function CreateSchedule(ByVal strScheduleTaskName As String, ByVal UserName As String, ByVal PassWord As String) As Boolean
        Dim objScheduleTaskSettings As New Pelvera.Windows.Application.Schedule.ScheduleTaskSettings
        Dim objJobScheduler As Object = Nothing
        Dim objLogon As Object = Nothing
        Dim objSchTask As Object = Nothing
        Dim objNewTask As Object = Nothing
        Dim objEditTask As Object = Nothing
        Dim objTaskDefinition As Object = Nothing
        Dim objColDelObjRes As Object = Nothing
        Dim objScheduleHandle As Object = Nothing
        Dim Logon As Object = Nothing
        Dim TaskFolder As Object = Nothing
        Dim objTask As Object = Nothing
        Try
            objJobScheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
            If Err.Number <> Nothing Then
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmTaskScheduler", "CreateSchedule")
                Exit Function
            End If
            objJobScheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
            ' The runner path and handle association are static settings, set before the instance
            ' is saved. This makes the saved task run HyperVMonitorSchedule.exe from the same
            ' folder as this executable.
            Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = Application.StartupPath & "\HyperVMonitorSchedule.exe"
            Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")
            objScheduleTaskSettings.ScheduleTaskName = strScheduleTaskName
            objScheduleTaskSettings.UserName = UserName
            objScheduleTaskSettings.Password = PassWord
            objScheduleTaskSettings.EnableSchedule = True
            ' In Edit mode the old task is stopped and deleted from the Task Scheduler root folder
            ' before saving, so the save registers it again under the same name. A failure here,
            ' such as the task not existing, is logged and the method carries on.
            If strScheduleMode = "Edit" Then
                Try
                    objLogon = CreateObject("Schedule.Service")
                    objLogon.Connect()
                    TaskFolder = objLogon.GetFolder("\")
                    ' Prefixing the name with a backslash looks the task up in the root folder,
                    ' which is the same place IsTaskExist searches.
                    objScheduleHandle = TaskFolder.GetTask("\" & strTaskName)
                    objScheduleHandle.Stop(0)
                    TaskFolder.DeleteTask(strTaskName, 0)
                Catch ex As Exception
                    Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "StartupEvalutor", "CreateSchedule-EditTask")
                End Try
            End If
            ' Each case sets the run type and only the properties that schedule type needs. Other
            ' properties keep whatever defaults the settings object has.
            Select Case strScheduleType
                Case "Daily"
                    objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Daily
                    objScheduleTaskSettings.DaysInterval = intDaysInterval
                    objScheduleTaskSettings.StartTime = strStartTime
                    ' An empty start or end date is not assigned, so the settings object keeps its
                    ' own default.
                    If Not String.IsNullOrEmpty(strStartDate) Then
                        objScheduleTaskSettings.StartDate = strStartDate
                    End If
                    If Not String.IsNullOrEmpty(strEndDate) Then
                        objScheduleTaskSettings.EndDate = strEndDate
                    End If
                    ' Repeat duration and count are copied only when RepeatExist was true in the
                    ' XML.
                    If blnRepeat Then
                        objScheduleTaskSettings.IsRepeated = blnRepeat
                        objScheduleTaskSettings.RepeatedDuration = oDuration
                        objScheduleTaskSettings.RepeatedCount = intRepeatCount
                    End If
                Case "Weekly"
                    objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Weekly
                    objScheduleTaskSettings.WeeksInterval = intWeeksInterval
                    ' Upper-casing means weekday names stored in lower or mixed case reach the
                    ' settings object in upper case.
                    objScheduleTaskSettings.SelectedWeekDays = strWeekDays.ToUpper
                    objScheduleTaskSettings.StartTime = strStartTime
                    If Not String.IsNullOrEmpty(strStartDate) Then
                        objScheduleTaskSettings.StartDate = strStartDate
                    End If
                    If Not String.IsNullOrEmpty(strEndDate) Then
                        objScheduleTaskSettings.EndDate = strEndDate
                    End If
                    If blnRepeat Then
                        objScheduleTaskSettings.IsRepeated = blnRepeat
                        objScheduleTaskSettings.RepeatedDuration = oDuration
                        objScheduleTaskSettings.RepeatedCount = intRepeatCount
                    End If
                Case "Monthly"
                    ' MonthType picks the monthly form. True uses the DayofMonth column; False
                    ' uses the WeekIndex and WeekDay columns as week part and weekday.
                    If blnMonthType = True Then
                        objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Monthly
                        objScheduleTaskSettings.DayOfMonth = intDayOfMonth
                    Else
                        objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.MonthlyDaysOfWeek
                        objScheduleTaskSettings.WeekPart = intWeekPart
                        objScheduleTaskSettings.WeekDays = intDays
                    End If
                    objScheduleTaskSettings.StartTime = strStartTime
                    If Not String.IsNullOrEmpty(strStartDate) Then
                        objScheduleTaskSettings.StartDate = strStartDate
                    End If
                    If Not String.IsNullOrEmpty(strEndDate) Then
                        objScheduleTaskSettings.EndDate = strEndDate
                    End If
                    If blnRepeat Then
                        objScheduleTaskSettings.IsRepeated = blnRepeat
                        objScheduleTaskSettings.RepeatedDuration = oDuration
                        objScheduleTaskSettings.RepeatedCount = intRepeatCount
                    End If
                    ' SelectedMonths is assigned after the branch, so both monthly forms receive
                    ' the chosen months.
                    objScheduleTaskSettings.SelectedMonths = strSelectedMonths
                Case "Once"
                    objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Once
                    ' Unlike the other types, Once assigns StartDate even when it is empty.
                    objScheduleTaskSettings.StartDate = strStartDate
                    objScheduleTaskSettings.StartTime = strStartTime
                    If Not String.IsNullOrEmpty(strEndDate) Then
                        objScheduleTaskSettings.EndDate = strEndDate
                    End If
                    If blnRepeat Then
                        objScheduleTaskSettings.IsRepeated = blnRepeat
                        objScheduleTaskSettings.RepeatedDuration = oDuration
                        objScheduleTaskSettings.RepeatedCount = intRepeatCount
                    End If
                Case "At System startup"
                Case "At Logon"
                    objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.AtLogOn
                Case "When idle"
                    objScheduleTaskSettings.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.WhenIdle
                    ' The idle interval comes from the XML IdleInterval column by way of
                    ' intHoursInterval.
                    objScheduleTaskSettings.IdleInterval = intHoursInterval
            End Select
            ' Saving registers the task. The existence check that follows depends on it being
            ' registered under strTaskName.
            objScheduleTaskSettings.SaveScheduleSettings()
            ' The COM adjustments below run only when the save actually produced a registered
            ' task.
            If IsTaskExist(strTaskName) Then
                objSchTask = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
                objSchTask.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
                objTaskDefinition = objSchTask.EditTask(strScheduleTaskName)
                objTaskDefinition.AddSchedule()
                objTaskDefinition.Account = UserName
                objTaskDefinition.Password = PassWord
                ' The launched program receives the task name as its only parameter.
                objTaskDefinition.ApplicationName = Application.StartupPath & "\HyperVMonitorSchedule.exe"
                objTaskDefinition.Parameters = strScheduleTaskName
                objColDelObjRes = objTaskDefinition.EditSchedule(2)
                objColDelObjRes.ScheduleType = 5
                objSchTask.SaveTask()
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HyperVDataCollectorEvaluator", "CreateSchedule")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Validates the credentials, loads the schedule from the temporary XML, creates the task, and
    ''' treats the task being present in Task Scheduler as success.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Try
            UserName = txtUserName.Text.Trim
            PassWord = txtPassword.Text.Trim
            ConfirmPassword = txtConfirmPassword.Text.Trim
            Me.Cursor = Cursors.WaitCursor
            ' Each field is checked after trimming, so input made only of spaces counts as empty.
            If String.IsNullOrEmpty(UserName) Or String.IsNullOrEmpty(PassWord) Or String.IsNullOrEmpty(ConfirmPassword) Then
                MessageBox.Show("Fill in all the fields to create the Task", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.Cursor = Cursors.Default
                Exit Sub
            ElseIf Not String.Equals(PassWord, ConfirmPassword) Then
                MessageBox.Show("Passwords do not match", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            ' This must run before CreateSchedule, because it fills strTaskName and every schedule
            ' field that CreateSchedule reads.
            ReadTaskNameFromXMLFile(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), strTaskName)
            CreateSchedule(strTaskName, UserName, PassWord)
            ' Success is decided by querying Task Scheduler, not by the value CreateSchedule
            ' returns.
            If IsTaskExist(strTaskName) Then
                If strScheduleMode = "Edit" Then
                    MsgBox("Task has been updated successfully.", vbInformation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
                Else
                    MsgBox("Task created successfully.", vbInformation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
                End If
                ' The temporary XML is deleted only on success; after a failure it stays in place.
                If System.IO.File.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True)) Then
                    System.IO.File.Delete(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True))
                End If
                ' Success is recorded in two ways: a shared flag and an empty TaskCreated.txt file
                ' created in the same folder.
                Hyper_V_Suite_Common.mVariables.IS_STARTUP_SUCCEED = True
                CreateFile(Hyper_V_Suite_Common.mGlob.CurrentPath("TaskCreated.txt", True))
                Me.Cursor = Cursors.Default
                Dim aProc As Object
                Dim aItem As Object
                ' This ends every process with this name. If the running process has that name, it
                ' ends here and Me.Close is never reached.
                aProc = System.Diagnostics.Process.GetProcessesByName("HyperVDataCollectorEvaluator")
                For Each aItem In aProc
                    aItem.Kill()
                Next
                Me.Close()
            Else
                ' On failure the form stays open with its fields still filled in.
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HyperVDataCollectorEvaluator", "CreateSchedule")
        Finally
            ' The Finally block restores the cursor on every path, including the early Exit Sub
            ' branches.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Connects to the local Task Scheduler service and looks the name up in the root folder. It
    ''' returns True only if GetTask returns without throwing. Any exception, whether from a missing
    ''' task, a failed connection or failed COM creation, gives False.
    ''' </summary>
    Function IsTaskExist(ByVal strTaskName As String) As Boolean
        Dim Logon As Object
        Dim TaskFolder As Object
        Dim SchTask As Object
        Try
            SchTask = Nothing
            Logon = CreateObject("Schedule.Service")
            Logon.Connect()
            TaskFolder = Logon.GetFolder("\")
            SchTask = TaskFolder.GetTask("\" & strTaskName)
            IsTaskExist = True
        Catch ex As Exception
            IsTaskExist = False
        End Try
    End Function

    Private Sub frmTaskScheduler_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Me.ShowInTaskbar = False
            txtUserName.Text = Environment.UserDomainName & "\" & Environment.UserName
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HyperVDataCollectorEvaluator", "frmTaskScheduler_Load")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the file, or truncates it to zero length if it already exists. Dispose releases the
    ''' handle immediately so the file is not left open. Errors are logged, not thrown.
    ''' </summary>
    Private Sub CreateFile(ByVal strFilePath As String)
        Try
            System.IO.File.Create(strFilePath).Dispose()
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HyperVDataCollectorEvaluator", "CreateFile")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the XML into a DataSet and walks the rows of its first table. For each row with a
    ''' recognised ScheduleType, it copies that type's columns into the shared fields. Later rows
    ''' overwrite earlier ones, so the last matching row wins, and rows with any other type are
    ''' ignored. A missing column or failed conversion throws, which is logged and stops the
    ''' reading; fields already assigned keep their new values.
    ''' </summary>
    Private Sub ReadTaskNameFromXMLFile(ByVal strFile As String, ByRef strTaskName As String)
        Dim objXMLDS As New System.Data.DataSet("Schedules")
        Dim objXMLDataTable As System.Data.DataTable
        Dim objXMLDataRow As System.Data.DataRow
        Try
            objXMLDS.ReadXml(strFile)
            If objXMLDS.Tables.Count > 0 Then
                objXMLDataTable = objXMLDS.Tables(0)
                If objXMLDataTable.Rows.Count > 0 Then
                    For Each objXMLDataRow In objXMLDataTable.Rows
                        ' ScheduleType is compared case-sensitively against the same strings
                        ' CreateSchedule switches on.
                        If objXMLDataRow.Item("ScheduleType").ToString = "Daily" Then
                            strScheduleType = objXMLDataRow.Item("ScheduleType")
                            strTaskName = objXMLDataRow.Item("TaskName").ToString
                            strStartDate = objXMLDataRow.Item("StartDate").ToString
                            strEndDate = objXMLDataRow.Item("EndDate").ToString
                            strStartTime = objXMLDataRow.Item("StartTime").ToString
                            ' These columns are converted implicitly to Boolean or Int32. A DBNull
                            ' or non-numeric value throws and ends the read in the Catch block.
                            blnRepeat = objXMLDataRow.Item("RepeatExist")
                            oDuration = objXMLDataRow.Item("RepeatDuration")
                            intRepeatCount = objXMLDataRow.Item("RepeatCount")
                            intDaysInterval = objXMLDataRow.Item("DayInterval")
                            strScheduleMode = objXMLDataRow.Item("ScheduleMode")
                        ElseIf objXMLDataRow.Item("ScheduleType").ToString = "Weekly" Then
                            strScheduleType = objXMLDataRow.Item("ScheduleType")
                            strTaskName = objXMLDataRow.Item("TaskName").ToString
                            strStartDate = objXMLDataRow.Item("StartDate").ToString
                            strEndDate = objXMLDataRow.Item("EndDate").ToString
                            strStartTime = objXMLDataRow.Item("StartTime").ToString
                            blnRepeat = objXMLDataRow.Item("RepeatExist")
                            oDuration = objXMLDataRow.Item("RepeatDuration")
                            intRepeatCount = objXMLDataRow.Item("RepeatCount")
                            intWeeksInterval = objXMLDataRow.Item("WeekInterval")
                            strWeekDays = objXMLDataRow.Item("WeekDays")
                            strScheduleMode = objXMLDataRow.Item("ScheduleMode")
                        ElseIf objXMLDataRow.Item("ScheduleType").ToString = "Monthly" Then
                            strScheduleType = objXMLDataRow.Item("ScheduleType")
                            strTaskName = objXMLDataRow.Item("TaskName").ToString
                            strStartDate = objXMLDataRow.Item("StartDate").ToString
                            strEndDate = objXMLDataRow.Item("EndDate").ToString
                            strStartTime = objXMLDataRow.Item("StartTime").ToString
                            blnRepeat = objXMLDataRow.Item("RepeatExist")
                            oDuration = objXMLDataRow.Item("RepeatDuration")
                            intRepeatCount = objXMLDataRow.Item("RepeatCount")
                            blnMonthType = objXMLDataRow.Item("MonthType")
                            intDayOfMonth = objXMLDataRow.Item("DayofMonth")
                            intWeekPart = objXMLDataRow.Item("WeekIndex")
                            intDays = objXMLDataRow.Item("WeekDay")
                            strSelectedMonths = objXMLDataRow.Item("SelectedMonth")
                            strScheduleMode = objXMLDataRow.Item("ScheduleMode")
                        ElseIf objXMLDataRow.Item("ScheduleType").ToString = "Once" Then
                            strScheduleType = objXMLDataRow.Item("ScheduleType")
                            strTaskName = objXMLDataRow.Item("TaskName").ToString
                            strStartDate = objXMLDataRow.Item("StartDate").ToString
                            strEndDate = objXMLDataRow.Item("EndDate").ToString
                            strStartTime = objXMLDataRow.Item("StartTime").ToString
                            blnRepeat = objXMLDataRow.Item("RepeatExist")
                            oDuration = objXMLDataRow.Item("RepeatDuration")
                            intRepeatCount = objXMLDataRow.Item("RepeatCount")
                            strScheduleMode = objXMLDataRow.Item("ScheduleMode")
                        ElseIf objXMLDataRow.Item("ScheduleType").ToString = "At Logon" Then
                            strScheduleType = objXMLDataRow.Item("ScheduleType")
                            strTaskName = objXMLDataRow.Item("TaskName").ToString
                            ' At Logon needs only the task name and the mode; no timing columns
                            ' are read.
                            strScheduleMode = objXMLDataRow.Item("ScheduleMode")
                        ElseIf objXMLDataRow.Item("ScheduleType").ToString = "When idle" Then
                            strScheduleType = objXMLDataRow.Item("ScheduleType")
                            strTaskName = objXMLDataRow.Item("TaskName").ToString
                            ' When idle reads just the IdleInterval column, which CreateSchedule
                            ' later passes on as the idle interval.
                            intHoursInterval = objXMLDataRow.Item("IdleInterval")
                            strScheduleMode = objXMLDataRow.Item("ScheduleMode")
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "frmTaskScheduler", "ReadTaskNameFromXMLFile")
        End Try
    End Sub

    ''' <summary>
    ''' Ends every process named HyperVDataCollectorEvaluator and closes the form without scheduling
    ''' anything. The temporary XML, the shared flag and the marker file are left untouched.
    ''' </summary>
    Private Sub btnReset_Click(sender As System.Object, e As System.EventArgs) Handles btnReset.Click
        Dim aProc As Object
        Dim aItem As Object
        Try
            aProc = System.Diagnostics.Process.GetProcessesByName("HyperVDataCollectorEvaluator")
            For Each aItem In aProc
                aItem.Kill()
            Next
            Me.Close()
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HyperVDataCollectorEvaluator", "btnReset_Click")
        End Try
    End Sub

End Class
