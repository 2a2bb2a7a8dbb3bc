' Runs one scheduled data-collector task, named by the command-line argument, as a small status
' window. Load works out the task's log folder, whether the backend is an Access file or SQL
' Server, the authentication mode and the collection interval, and sets m_ToLoad only when every
' check passes. Activated then starts a BackgroundWorker whose StartScheduler loop reads the
' task's hosts and, pass after pass, loads each host's VMs, domain credentials and counter
' selections before handing them to VMMonitor, sleeping out whatever is left of the interval.
' Before each host the task's state is read from the Task Scheduler service, and the form closes
' itself once the task is not Running; the pass loop checks IsDisposed after every pass.
' Connection settings are kept in objglob and copied into the shared ADConnectionManager before
' collection. CollectReportData and the CollectSubReport overloads follow the same host-by-host
' shape but call VMMonitor.Collect once per selected report.
Imports System.ComponentModel
Imports System.IO
Imports System.Data.SqlClient
Imports System.Threading

Imports Hyper_V_Suite_Common

Imports Hyper_V_Suite_Monitor_Analyzer

Public Class frmMonitorExport

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Private Declare Function HideCaret Lib "user32" (ByVal Hwnd As Integer) As Integer

#Region "Form Constants"
    Private _ValidatorInfo As ValidatorStreamInfo
    Public Property ValidatorInfo() As ValidatorStreamInfo
        Get
            Return _ValidatorInfo
        End Get
        Set(ByVal value As ValidatorStreamInfo)
            _ValidatorInfo = value
        End Set
    End Property
    ''' <summary>
    ''' Declared WithEvents so that objbgworker_Dowork is attached to its DoWork event. Collection
    ''' runs on this worker's thread rather than the UI thread, which is why label updates and Close
    ''' go through Invoke when InvokeRequired.
    ''' </summary>
    Private WithEvents objbgworker As BackgroundWorker
    Dim m_ComandLine As String
    ''' <summary>
    ''' Becomes True only on the last line of Load, after every file and database check has passed.
    ''' Each early exit from Load leaves it False, and Activated then ends the process.
    ''' </summary>
    Dim m_ToLoad As Boolean
    ''' <summary>
    ''' Activated fires each time the form regains focus, for example after it is restored from the
    ''' tray icon, so this flag makes collection start only once.
    ''' </summary>
    Dim m_FrmActivated As Boolean
    Dim m_VmInfo As Object
    Dim m_HostInfo As Object
    Dim m_Success As Boolean
    ''' <summary>
    ''' Shared by every collection path. Activated replaces it, CollectSubReport sets it to Nothing
    ''' at its end, and each collector creates a new one when it finds Nothing.
    ''' </summary>
    Dim objDataHandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler
    Dim m_dbPath As String
    Dim m_IsSingleDBSupported As Boolean
    ''' <summary>
    ''' Task name with quotes stripped. It is the Task Scheduler task looked up in the root folder,
    ''' the key in the schedule tables, and the name of this task's log folder.
    ''' </summary>
    Dim m_TasName As String
    Dim m_GUID As String
    Dim m_jobstatus As Boolean
    Dim m_currentBackEnd As String
    Dim m_Starttime As DateTime
    Dim m_ScheduledHostList As New List(Of String)
    Dim objglob As New mGlob

    ''' <summary>
    ''' Interval amount and unit ("Seconds", "Minutes" or "Hours") as read by FindScheduleInterval.
    ''' IntervalSetter turns them into the three fields below.
    ''' </summary>
    Dim m_Interval As Integer
    Dim m_MorHorMin As String

    ''' <summary>
    ''' IntervalSetter leaves at most one of these three nonzero. They are combined into New
    ''' TimeSpan(m_Hours, m_Minutes, m_Seconds) to give the length of one pass.
    ''' </summary>
    Dim m_Seconds As Integer
    Dim m_Minutes As Integer
    Dim m_Hours As Integer
    ''' <summary>
    ''' Maps host name to a flag. It is filled from GetSelectedHosts in StartScheduler and
    ''' CollectReportData, and CollectSubReport reads the flag ("Y" or "N") for its host.
    ''' </summary>
    Dim m_vmReports As New Dictionary(Of String, String)

    ''' <summary>
    ''' Shared between the collection loops. Each pass creates and starts a fresh one so that the
    ''' elapsed time can be taken off the interval.
    ''' </summary>
    Dim m_StopWatch As Stopwatch
    ''' <summary>
    ''' This task's folder under "Collector Tasks". Every log line for the task goes to a .Log file
    ''' inside it.
    ''' </summary>
    Dim m_result As String
    ''' <summary>
    ''' Win32 window-class style that disables the Close item of the window menu.
    ''' </summary>
    Const CS_NOCLOSE As Int32 = &H200

    ''' <summary>
    ''' Adds CS_NOCLOSE to the class style so the user cannot close the window directly. The form
    ''' still closes through Me.Close from checkandstopservice.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle Or CS_NOCLOSE
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Per-host selections. CollectPerformanceDataForHost clears and refills them for each host,
    ''' and CollectPerformanceDataForHostAndVm reuses whatever was loaded last.
    ''' </summary>
    Dim m_SelectedVms As New List(Of String)

    Dim m_SelectedCounterList As New List(Of CounterInstance)
    Dim m_SelectedCounterListWithInstancenames As New Dictionary(Of String, String)
    Dim m_SelectedInstance As New List(Of String)
    Dim m_DomainName As String = String.Empty
    Dim m_UserName As String = String.Empty
    Dim m_Password As String = String.Empty
    Dim m_SelectedHostVMs As New List(Of String)
#End Region

    ''' <summary>
    ''' Runs once before Activated and performs its setup steps in this order: task name, log
    ''' folder, schedule XML, backend and authentication, interval, and a check that the task row
    ''' exists. Any failure leaves m_ToLoad False, and a missing task row ends the process at once.
    ''' </summary>
    Private Sub frmMonitorExport_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim strCMD As String = String.Empty
        ' Command() returns the raw argument text. Quotes are stripped so that a quoted task name
        ' such as "Nightly Hosts" becomes Nightly Hosts.
        strCMD = Command()

        m_TasName = strCMD.Replace(Chr(34), "")

        m_Starttime = Now
        mGlob.WriteToLog(5, "Schedule Start -" & m_TasName, "MonitorSchedule", "frmMonitorExport_Load")

        If Not System.IO.Directory.Exists(mGlob.CurrentPath("Collector Tasks")) Then
            MkDir(mGlob.CurrentPath("Collector Tasks"))
        End If
        m_result = mGlob.CurrentPath("Collector Tasks" & "\" & m_TasName, True)

        ' Dir returns an empty string when no folder matches, even a hidden, system or read-only
        ' one. The folder is then created, and if creation fails Load exits with m_ToLoad still
        ' False.
        If Len(Dir(m_result, vbDirectory Or vbReadOnly Or vbHidden Or vbSystem)) = 0 Then
            If objglob.CreateFolder(m_result) = False Then
                Exit Sub
            End If
        End If

        objglob.ReportExportPath = m_result
        objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 5, m_TasName, "", "", "")
        Me.Text = "Data Collector Task - " & m_TasName

        mGlob.WriteToLog(0, "Start Time " & DateTime.Now, "Monitor", "frmMonitorExport_Load")
        If GetSQlInfo() = False Then
            m_ToLoad = False
            Me.Close()
            Exit Sub
        End If
        Dim m_AutoDiscoverd As Boolean = False
        Dim m_Continue As Boolean
        Dim jobresult As String = String.Empty
        ' The schedule XML must exist. Without it Load exits with m_ToLoad False, and Activated
        ' ends the process.
        If Len(Dir(mGlob.CurrentPath("MonitorSchedules.XML"), FileAttribute.Normal)) = 0 Then
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "Could not find the Schedule database information(XML).", "Monitor-Schedule", "form_load")
            m_ToLoad = False
            Exit Sub
        Else
            ' Returns the task's BackEnd value and fills m_AutoDiscoverd by reference. An empty
            ' result means no matching task row or an unreadable file.
            jobresult = FindJobBackEndDB(mGlob.CurrentPath("MonitorSchedules.XML"), m_TasName, m_AutoDiscoverd)
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "DB " & jobresult, "Monitor", "frmMonitorExport_Load", "")

            If String.IsNullOrEmpty(jobresult) = True Then
                m_ToLoad = False
                Exit Sub
            Else
                ' SQLServerDetails.xml is required even when the task's backend turns out to be an
                ' Access file.
                If Len(Dir(System.IO.Path.Combine(mGlob.CurrentPath("Settings"), "SQLServerDetails.xml"), FileAttribute.Normal)) = 0 Then
                    objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "Could not find the Schedule database information(XML).", "Monitor-Schedule", "form_load")
                    m_ToLoad = False
                    Exit Sub
                Else
                    ' Starts as False. After FindDatabase, a True value selects Windows
                    ' authentication and False selects SQL authentication.
                    m_Continue = False
                End If
            End If
        End If


        ' Only the exact value "MDB" selects the Access backend (0). Any other nonempty value, for
        ' example "SQL", selects SQL Server (1).
        If jobresult = "MDB" Then
            objglob.BackEndDatabase = 0
        Else
            objglob.BackEndDatabase = 1
        End If

        If objglob.BackEndDatabase = 1 Then
            ADConnectionManager.BackEndDatabase = 1
            ' The task's IsSingleDatabaseSupported flag decides whether the SQL database name is
            ' property-based or constant. GetDBNameForSQL then uses that choice to pick the
            ' database name.
            If m_AutoDiscoverd = True Then
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.ePropertyBased
            Else
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.eConstant
            End If
            Dim jobstatus As String = objglob.FindDatabase(System.IO.Path.Combine(mGlob.CurrentPath("Settings"), "SQLServerDetails.xml"), m_Continue, objglob.sqlServerName, objglob.SQLServerUserName)

            If m_Continue = True Then
                objglob.CurrentAuthMode = mGlob.AuthenticationMode.eWindowsAuthentication
                ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthenticationMode.eWindowsAuthentication
            Else
                objglob.CurrentAuthMode = mGlob.AuthenticationMode.eSQLAuthentication
                ' With SQL authentication, the password is looked up by the saved profile of that
                ' user name and stored in both objglob and ADConnectionManager.
                objglob.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(objglob.SQLServerUserName)
                ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthenticationMode.eSQLAuthentication
                ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(objglob.SQLServerUserName)
                ADConnectionManager.SQLServerUserName = objglob.SQLServerUserName
            End If
            ADConnectionManager.SQLServerName = objglob.SQLServerName
            mGlob.VIRTUALIZATIONSQLDBNAME = mGlob.GetDBNameForSQL(ADConnectionManager.SQLDatabaseCreation)
        End If

        ' The Access backend also needs the HyperVInfo.src file next to the program.
        If objglob.BackEndDatabase = 0 Then
            If Len(Dir(mGlob.CurrentPath("HyperVInfo.src"), FileAttribute.Normal)) = 0 Then
                objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "Could not find the Schedule information database.", "Monitor-Schedule", "form_load")
                m_ToLoad = False
                Exit Sub
            End If
        End If

        Me.LblStatus.Text = "Initializing..."
        ' The source is the ScheduleMonitor.lst file for Access, or otherwise the SQL name given
        ' for "MonitorSchedule". It fills m_Interval and m_MorHorMin by reference.
        objglob.FindScheduleInterval(IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), m_TasName, m_Interval, m_MorHorMin)
        ' For example, 15 with "Minutes" gives m_Hours = 0, m_Minutes = 15 and m_Seconds = 0,
        ' which is a 00:15:00 pass.
        IntervalSetter(m_Interval, m_MorHorMin)
        objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, m_Interval & "-" & m_MorHorMin, "Monitor", "Load", "")


        If objglob.BackEndDatabase = 0 Then
            ' Task names are matched without regard to case, because both sides are lowercased. If
            ' the task has no row, End stops the whole process immediately instead of closing the
            ' form.
            If mGlob.HasData("Select * from tblScheduleMain where lcase(TaskName) = " & mGlob.Quotes(LCase(m_TasName)), mGlob.CurrentPath("ScheduleMonitor.lst")) = False Then
                objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, "No data FOund", "Monitor", "Load", "")
                End
            End If
        Else
            ' Same check on SQL Server. The table name is prefixed with GetSQLTablesName, and
            ' LOWER is used in place of Access's lcase.
            If mGlob.HasData("Select * from [" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleMain] where LOWER(TaskName) = " & mGlob.Quotes(LCase(m_TasName)), ADConnectionManager.GetSQLDBName) = False Then
                objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, "No data FOund", "Monitor", "Load", "")
                End
            End If
        End If

        m_ToLoad = True
        Me.fennodexProgBar.Visible = True
        fennodexProgBar.Style = ProgressBarStyle.Marquee
        LblStatus.Visible = True
    End Sub

    ''' <summary>
    ''' Load's early exits arrive here with m_ToLoad False, and End terminates the process.
    ''' Otherwise the first activation copies connection settings and starts the background
    ''' collection.
    ''' </summary>
    Private Sub frmMonitorExport_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        Try
            If Not m_ToLoad Then
                End
            End If
            If m_FrmActivated Then Exit Sub
            m_FrmActivated = True
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "Schedule Start - " & m_TasName, "Monitor-Schedule", "Activate")

            objDataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
            ' Connection settings are copied from objglob into ADConnectionManager here and again
            ' before every host. This keeps both carrying the same server, user and authentication
            ' mode.
            ADConnectionManager.BackEndDatabase = objglob.BackEndDatabase
            ADConnectionManager.SQLServerName = objglob.sqlServerName
            ADConnectionManager.SQLServerUserName = objglob.SQLServerUserName
            ADConnectionManager.SQLServerUserPassword = objglob.SQLServerUserPassword
            ADConnectionManager.CurrentAuthMode = objglob.CurrentAuthMode
            'Call the data collector 


            CollectPerformanceData()

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, mGlob.gstrModuleName, "frmMonitorExport_Activated")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the end marker both to the general log and to the task's own log file.
    ''' </summary>
    Private Sub frmMonitorExport_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        mGlob.WriteToLog(Err.Number, "Schedule End - " & m_TasName, "MonitorSchedule", "frmMonitorExport_FormClosed")
        objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "Schedule End - " & m_TasName, "Monitor-Schedule", "frmMonitorExport_FormClosed")
    End Sub

    ''' <summary>
    ''' The worker is created only once. RunWorkerAsync throws InvalidOperationException while the
    ''' worker is busy; the catch below logs it.
    ''' </summary>
    Private Sub CollectPerformanceData()
        Try
            If IsNothing(objbgworker) Then
                objbgworker = New BackgroundWorker()
            End If
            objbgworker.RunWorkerAsync()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, mGlob.gstrModuleName, "GenerateReport-FrmMonitor")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. StartScheduler does not return while hosts exist and passes
    ''' repeat, so the worker stays busy for as long as collection runs.
    ''' </summary>
    Private Sub objbgworker_Dowork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles objbgworker.DoWork
        Try
            'Collect performance data
            StartScheduler()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, mGlob.gstrModuleName, "objbgworker_Dowork")
        End Try
    End Sub


    ''' <summary>
    ''' Matches the unit by exact, case-sensitive text. For example, "Hours" with 2 gives a 02:00:00
    ''' interval. Any other unit leaves the three fields as they were, which is zero at startup, so
    ''' passes run back to back.
    ''' </summary>
    Private Sub IntervalSetter(ByVal m_Interval As Integer, MorHorMin As String)
        Select Case MorHorMin
            Case "Seconds"
                m_Seconds = m_Interval
                m_Hours = 0
                m_Minutes = 0

            Case "Minutes"
                m_Seconds = 0
                m_Hours = 0
                m_Minutes = m_Interval

            Case "Hours"
                m_Seconds = 0
                m_Hours = m_Interval
                m_Minutes = 0

        End Select
    End Sub

    ''' <summary>
    ''' Returns the BackEnd value of the first "Database Details" row whose TaskName matches, or an
    ''' empty string when the file is missing or no row matches. If that table is absent, the lookup
    ''' throws and the empty result is logged and returned.
    ''' </summary>
    Private Function FindJobBackEndDB(ByVal TasksPath As String, ByVal jobname As String, ByRef bAutoDiscovered As Boolean) As String
        FindJobBackEndDB = String.Empty
        Dim XDS As New DataSet("Schedules")
        Dim dbName As String = String.Empty
        Try
            dbName = jobname
            If System.IO.File.Exists(TasksPath) Then
                Dim xmlSettings As New System.Xml.XmlReaderSettings()
                ' DTDs are ignored and no resolver is set, so no external entities or documents
                ' are fetched while the schedule XML is read.
                xmlSettings.DtdProcessing = System.Xml.DtdProcessing.Ignore
                xmlSettings.XmlResolver = Nothing
                Using xmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(TasksPath, xmlSettings)
                    XDS.ReadXml(xmlReader)
                End Using
            End If

            If XDS.Tables.Count > 0 Then
                'for Monitor
                Dim f As DataRow() = XDS.Tables("Database Details").Select("[TaskName]=" & mGlob.Quotes(dbName))
                Dim SendRow As DataRow
                For Each SendRow In f
                    FindJobBackEndDB = SendRow("BackEnd").ToString
                    ' A table with two columns or fewer has no IsSingleDatabaseSupported column,
                    ' so the task is treated as not auto-discovered.
                    If XDS.Tables("Database Details").Columns.Count <= 2 Then
                        bAutoDiscovered = False
                        Exit Function

                    End If
                    ' The text is converted implicitly to Boolean, for example "True" to True. If
                    ' the text cannot be converted, the exception is logged, and the BackEnd value
                    ' already assigned is still returned.
                    bAutoDiscovered = SendRow("IsSingleDatabaseSupported").ToString
                    Exit For
                Next

            End If
        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, Err.Description, "Exporter", "FindTaskBackEndDB", "")
        End Try
    End Function

    ''' <summary>
    ''' Reads the hosts for this task and collects each one in turn, once per interval. The
    ''' stopwatch started here times each pass.
    ''' </summary>
    Private Sub StartScheduler()
        Dim objHostList As New Dictionary(Of String, String)
        Try
            ' Fills objHostList with the task's hosts from the Access file or from the
            ' "MonitorSchedule" SQL database. When the list is empty the loop is skipped, the
            ' method returns, and the worker finishes with the form left open.
            objglob.GetSelectedHosts(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), "", m_TasName, objHostList)
            If Not IsNothing(objHostList) Then
                If objHostList.Count > 0 Then
                    ' Kept in m_vmReports so that CollectSubReport can later read each host's
                    ' flag.
                    m_vmReports = objHostList
                    ' Each pass collects every host in turn, and passes repeat once per interval
                    ' until checkandstopservice has closed the form.
                    Do
                        m_StopWatch = New Stopwatch
                        m_StopWatch.Start()
                        For Each strhost In objHostList.Keys
                            CollectPerformanceDataForHost(strhost)
                        Next
                        m_StopWatch.Stop()
                        ' Only the hour, minute and second parts are kept, so fractions and whole
                        ' days are dropped. For example, 1 min 2.7 s elapsed against a 5 min
                        ' interval becomes 00:01:02, and the thread sleeps for 00:03:58.
                        Dim TIme2 As New TimeSpan(m_StopWatch.Elapsed.Hours, m_StopWatch.Elapsed.Minutes, m_StopWatch.Elapsed.Seconds)
                        Dim supposedInterval As New TimeSpan(m_Hours, m_Minutes, m_Seconds)
                        If TIme2 < supposedInterval Then Thread.Sleep(supposedInterval - TIme2)
                    Loop Until Me.IsDisposed
                End If
            Else
                ' When no dictionary comes back, the method waits one full interval and calls
                ' itself to try again.
                m_StopWatch.Stop()
                Dim supposedInterval As New TimeSpan(m_Hours, m_Minutes, m_Seconds)
                Thread.Sleep(supposedInterval)
                StartScheduler()
            End If
        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor -Schedule", "StartScheduler", "")
        End Try
    End Sub


    ''' <summary>
    ''' Runs one collection for one host. It checks the task state first, then reloads that host's
    ''' selections and hands them to a new VMMonitor. Errors are logged, and the pass moves on to
    ''' the next host.
    ''' </summary>
    Private Sub CollectPerformanceDataForHost(ByVal strhost As String)
        Dim m_ObjVMMonitor As VMMonitor

        Try
            ' May close the form when the task is no longer Running. The pass loop in
            ' StartScheduler sees this through IsDisposed once the pass ends.
            Call checkandstopservice()
            ' Called from the worker thread, so the label text is set through Invoke on the UI
            ' thread.
            If LblStatus.InvokeRequired Then
                LblStatus.Invoke(New MethodInvoker(Sub() LblStatus.Text = "Collecting data..."))
            Else
                LblStatus.Text = "Collecting data..."
            End If

            If IsNothing(objDataHandler) Then objDataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
            ' The handler is given the program path, a non-interactive flag ("N") and this form
            ' before it is passed to VMMonitor.
            With objDataHandler
                .GStr_Path = mGlob.CurrentPath()
                .GStr_Interactive = "N"
                .GFrm = Me
            End With

            ADConnectionManager.BackEndDatabase = objglob.BackEndDatabase
            ADConnectionManager.SQLServerName = objglob.sqlServerName
            ADConnectionManager.SQLServerUserName = objglob.SQLServerUserName
            ADConnectionManager.SQLServerUserPassword = objglob.SQLServerUserPassword
            ADConnectionManager.CurrentAuthMode = objglob.CurrentAuthMode

            m_ObjVMMonitor = New VMMonitor()

            m_ObjVMMonitor = New VMMonitor()
            m_ObjVMMonitor.ErrorLogFilePath = m_result & "\Pelvera Virtualization Management Suite.Log"
            ' These lookups fill this host's selections for this pass. Credentials and counter
            ' selections come from the "Schedule" database rather than "MonitorSchedule".
            m_SelectedHostVMs.Clear() : m_SelectedVms.Clear() : m_SelectedCounterList.Clear()
            m_SelectedCounterListWithInstancenames.Clear() : m_SelectedInstance.Clear()
            objglob.GetSelectedHostVMS(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), "", m_TasName, strhost, m_SelectedHostVMs)
            ' The domain found for this host is the key for the credential lookup on the next
            ' line, so these two calls must stay in this order.
            objglob.GetHsotDomain(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), m_TasName, strhost, m_DomainName)
            objglob.GetDomainCredential(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("Schedule")), m_TasName, m_DomainName, m_UserName, m_Password)
            objglob.GetSelectedCounterForHostAndVM(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("Schedule")), m_TasName, strhost, m_SelectedVms, m_SelectedCounterList, m_SelectedCounterListWithInstancenames, m_SelectedInstance)

            ' The host must be set on the handler before the handler is given to the monitor.
            objDataHandler.GStr_Host = strhost

            m_ObjVMMonitor.GObj_DataHandler = objDataHandler
            m_ObjVMMonitor.CollectDataofPerformanceCounter(m_TasName, m_DomainName, strhost, m_UserName, m_Password, m_SelectedHostVMs, m_SelectedVms, m_SelectedCounterList, m_SelectedCounterListWithInstancenames, m_SelectedInstance)

            m_ObjVMMonitor = Nothing

        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor -Schedule", "MonitorPerformanceCounterForHost", "")
        End Try
    End Sub


    ''' <summary>
    ''' Repeat passes for one host, once per interval until the form closes. They reuse the
    ''' domain, credentials, VM list and counter selections that CollectPerformanceDataForHost
    ''' loaded. Changes to the schedule are not read again here.
    ''' </summary>
    Private Sub CollectPerformanceDataForHostAndVm(ByVal strhost As String)
        Dim m_ObjVMMonitor As VMMonitor
        Try
            Do
                m_StopWatch = New Stopwatch
                m_StopWatch.Start()

                ' The task state is checked at the start of every pass, before the label is
                ' updated and collection runs.
                Call checkandstopservice()
                If LblStatus.InvokeRequired Then
                    LblStatus.Invoke(New MethodInvoker(Sub() LblStatus.Text = "Collecting data..."))
                Else
                    LblStatus.Text = "Collecting data..."
                End If

                If IsNothing(objDataHandler) Then objDataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
                With objDataHandler
                    .GStr_Path = mGlob.CurrentPath()
                    .GStr_Interactive = "N"
                    .GFrm = Me
                End With

                ADConnectionManager.BackEndDatabase = objglob.BackEndDatabase
                ADConnectionManager.SQLServerName = objglob.sqlServerName
                ADConnectionManager.SQLServerUserName = objglob.SQLServerUserName
                ADConnectionManager.SQLServerUserPassword = objglob.SQLServerUserPassword
                ADConnectionManager.CurrentAuthMode = objglob.CurrentAuthMode

                m_ObjVMMonitor = New VMMonitor()
                m_ObjVMMonitor.ErrorLogFilePath = m_result & "\Pelvera Virtualization Management Suite.Log"

                objDataHandler.GStr_Host = strhost
                m_ObjVMMonitor.GObj_DataHandler = objDataHandler
                m_ObjVMMonitor.CollectDataofPerformanceCounter(m_TasName, m_DomainName, strhost, m_UserName, m_Password, m_SelectedHostVMs, m_SelectedVms, m_SelectedCounterList, m_SelectedCounterListWithInstancenames, m_SelectedInstance)

                m_ObjVMMonitor = Nothing

                m_StopWatch.Stop()
                Dim TIme2 As New TimeSpan(m_StopWatch.Elapsed.Hours, m_StopWatch.Elapsed.Minutes, m_StopWatch.Elapsed.Seconds)
                Dim supposedInterval As New TimeSpan(m_Hours, m_Minutes, m_Seconds)

                ' The next pass starts at once when this one took longer than the interval.
                If TIme2 < supposedInterval Then Thread.Sleep(supposedInterval - TIme2)

            Loop Until Me.IsDisposed
        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor -Schedule", "CollectPerformanceDataForHostAndVm", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the task's state through the Task Scheduler COM service on the local machine and
    ''' closes the form unless the task is Running. The task is looked up by name in the root
    ''' folder.
    ''' </summary>
    Private Sub checkandstopservice()
        Dim objwmi As Object = Nothing
        Dim objrootfolder As Object = Nothing
        Dim objdcollectorvm As Object = Nothing
        Dim m_Status As String = ""
        Try
            objwmi = CreateObject("Schedule.Service")
            objwmi.Connect()
            objrootfolder = objwmi.GetFolder("\")
            objdcollectorvm = objrootfolder.GetTask("\" & m_TasName)
            ' The numeric state is turned into a name by FindTaskState. Only "Running", compared
            ' without regard to case, keeps the form open.
            m_Status = FindTaskState(objdcollectorvm.State.ToString())
            If Not String.Equals(m_Status, "Running", StringComparison.InvariantCultureIgnoreCase) Then
                If Me.InvokeRequired Then
                    Me.Invoke(New MethodInvoker(Sub() Me.Close()))
                Else
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor-Schedule", "CollectReportData-ScheduleService", "")
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(Sub() Me.Close()))
            Else
                Me.Close()
            End If
            Exit Sub
        Finally
            ' The late-bound COM references are released on every exit path.
            objwmi = Nothing
            objrootfolder = Nothing
            objdcollectorvm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the task's hosts, reads each host's report list and adds up the counts, then runs
    ''' CollectSubReport for each host under one stopwatch.
    ''' </summary>
    Private Sub CollectReportData()
        Dim objhostlist As New Dictionary(Of String, String)
        Try
            StartScheduler()
            With objDataHandler
                Err.Clear()
                Dim nCount As Integer = 0
                ' Uses the same host lookup as StartScheduler, and the result is stored in
                ' m_vmReports for CollectSubReport.
                objglob.GetSelectedHosts(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), "", m_TasName, objhostlist)
                If Not IsNothing(objhostlist) Then
                    If objhostlist.Count > 0 Then
                        For Each strhost In objhostlist.Keys
                            Dim objreportlist As New List(Of String)
                            objglob.GetSelectedReports(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), m_TasName, strhost, objreportlist)
                            nCount = nCount + objreportlist.Count
                        Next

                        m_vmReports = objhostlist
                        m_StopWatch = New Stopwatch
                        m_StopWatch.Start()

                        For Each strhost In objhostlist.Keys
                            CollectSubReport(strhost)
                        Next

                    End If

                Else
                    ' When no dictionary comes back, the method waits one interval and calls
                    ' itself again.
                    m_StopWatch.Stop()
                    Dim supposedInterval As New TimeSpan(m_Hours, m_Minutes, m_Seconds)
                    Thread.Sleep(supposedInterval)
                    CollectReportData()
                End If
            End With
        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor -Schedule", "Collect Report", "")
        End Try
    End Sub

    ''' <summary>
    ''' Starts one round over every host in m_vmReports with a fresh stopwatch. Each per-host call
    ''' ends by calling this method again after the remaining interval.
    ''' </summary>
    Private Sub CollectSubReport()
        Try
            m_StopWatch = New Stopwatch
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, "Schedule Start", "Monitor-Schedule", "CollectSubReport", "")
            m_StopWatch.Start()
            If Not IsNothing(m_vmReports) Then
                For Each strhost In m_vmReports.Keys
                    CollectSubReport(strhost)
                Next
            End If
        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor-Schedule", "CollectSubReport", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the per-host report collection on a thread-pool task and returns without waiting for
    ''' it.
    ''' </summary>
    Private Sub StartCollectSubReport(ByVal strHost As String)
        Task.Factory.StartNew(Sub() CollectSubReport(strHost))
    End Sub

    ''' <summary>
    ''' Collects every selected report for one host. It checks the task state, loads the host's VM
    ''' list, domain and credentials, calls VMMonitor.Collect once per report, and then schedules
    ''' the next round.
    ''' </summary>
    Private Sub CollectSubReport(ByVal strHost As String)
        Dim objwmi As Object = Nothing
        Dim objrootfolder As Object = Nothing
        Dim objtask As Object = Nothing
        Dim m_ObjVMMonitor As VMMonitor
        Dim m_Status As String = ""
        Dim strhostdomain As String = String.Empty
        Dim objreportlist As New List(Of String)
        Dim m_getReport As String = String.Empty
        Try
            objwmi = CreateObject("Schedule.Service")
            objwmi.Connect()
            objrootfolder = objwmi.GetFolder("\")
            objtask = objrootfolder.GetTask("\" & m_TasName)
            m_Status = FindTaskState(objtask.State.ToString())
            If Not String.Equals(m_Status, "Running", StringComparison.InvariantCultureIgnoreCase) Then
                Me.Close()
            End If

        Catch ex As Exception
            objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, "Monitor-Schedule", "CollectReportData-ScheduleService")
            Me.Close()
            Exit Sub
        End Try



        If LblStatus.InvokeRequired Then
            LblStatus.Invoke(New MethodInvoker(Sub() LblStatus.Text = "Collecting report settings..."))
        Else
            LblStatus.Text = "Collecting report settings..."
        End If

        If IsNothing(objDataHandler) Then objDataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        With objDataHandler
            .GStr_Path = mGlob.CurrentPath()
            .GStr_Interactive = "N"
            .GFrm = Me
        End With

        ADConnectionManager.BackEndDatabase = objglob.BackEndDatabase
        ADConnectionManager.SQLServerName = objglob.sqlServerName
        ADConnectionManager.SQLServerUserName = objglob.SQLServerUserName
        ADConnectionManager.SQLServerUserPassword = objglob.SQLServerUserPassword
        ADConnectionManager.CurrentAuthMode = objglob.CurrentAuthMode

        m_ObjVMMonitor = New VMMonitor()
        objglob.GetSelectedReports(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), m_TasName, strHost, objreportlist)
        Dim strVmReport As String = String.Empty
        ' The host's flag from m_vmReports decides bAllSelected. "Y" and "N" both load the host's
        ' VMs, and any other value leaves the list empty with bAllSelected False.
        m_vmReports.TryGetValue(strHost, strVmReport)
        Dim bAllSelected As Boolean = False

        Dim objhostVMlist As New List(Of String)

        m_ObjVMMonitor.ErrorLogFilePath = m_result & "\Pelvera Virtualization Management Suite.Log"

        If strVmReport = "Y" Then
            bAllSelected = True
            objglob.GetSelectedHostVMS(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), "", m_TasName, strHost, objhostVMlist)
        ElseIf strVmReport = "N" Then
            bAllSelected = False
            objglob.GetSelectedHostVMS(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), "", m_TasName, strHost, objhostVMlist)
        End If

        ' For each report, the domain and credentials are read again, the label shows the report
        ' and host, and Collect runs with the global IsSchedule flag set.
        For Each objreport As String In objreportlist
            m_vmReports.TryGetValue(strHost, strVmReport)
            objDataHandler.GStr_Host = strHost
            objglob.GetHsotDomain(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("MonitorSchedule")), m_TasName, strHost, strhostdomain)
            Dim strusername As String = String.Empty
            Dim strpassword As String = String.Empty
            objglob.GetDomainCredential(IIf(objglob.BackEndDatabase = mGlob.DatabaseDetails.ACCESSDATABASE, mGlob.CurrentPath("ScheduleMonitor.lst"), objDataHandler.SingleSQLDbName("Schedule")), m_TasName, strhostdomain, strusername, strpassword)
            With m_ObjVMMonitor
                .gobj_DataHandler = objDataHandler
            End With
            Dim strstring As String = String.Empty
            Dim strIDFB_Data As String = String.Empty
            If LblStatus.InvokeRequired Then
                LblStatus.Invoke(New MethodInvoker(Sub() LblStatus.Text = "Collecting " & objreport & " report for " & strHost & " host..."))
            Else
                LblStatus.Text = "Collecting " & objreport & " report for " & strHost & " host..."
            End If
            m_getReport = objreport
            mGlob.IsSchedule = True
            m_ObjVMMonitor.Collect(strIDFB_Data, True, 0, strHost, strhostdomain, objreport, False, strusername, strpassword, objhostVMlist, bAllSelected, m_TasName, , strstring)
        Next
        ' Dropping the handler here makes the next collector create a new one.
        objDataHandler = Nothing
        m_StopWatch.Stop()
        ' The hours, minutes and seconds are joined with no separator. For example, 0 h 2 min 5 s
        ' is logged as "025".
        objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 15, "Collected Time - " & m_StopWatch.Elapsed.Hours & m_StopWatch.Elapsed.Minutes & m_StopWatch.Elapsed.Seconds, "Monitor-Schedule", "Activate")
        objglob.WriteToLogFile(m_result & "\Pelvera Virtualization Management Suite.Log", 0, "Schedule End - " & m_TasName, "Monitor-Schedule", "Activate")

        Dim actualinterval As New TimeSpan(m_StopWatch.Elapsed.Hours, m_StopWatch.Elapsed.Minutes, m_StopWatch.Elapsed.Seconds)
        Dim supposedInterval As New TimeSpan(m_Hours, m_Minutes, m_Seconds)

        ' If collection took longer than the interval, the next round starts at once. Otherwise
        ' the thread sleeps for the rest of the interval; for example, a 00:10:00 interval after
        ' 00:03:20 of work sleeps for 00:06:40.
        If actualinterval > supposedInterval Then
            CollectSubReport()
        Else
            Dim Time3 As TimeSpan = supposedInterval - actualinterval
            Thread.Sleep(Time3)
            CollectSubReport()
        End If

    End Sub

    ''' <summary>
    ''' Turns the numeric task state from the Task Scheduler service into its name: 0 Unknown, 1
    ''' Disabled, 2 Queued, 3 Ready, 4 Running. Callers only compare the result with "Running".
    ''' </summary>
    Private Function FindTaskState(ByVal m_Status As String) As String
        Dim mstate As String
        Select Case m_Status
            Case "0"
                mstate = "Unknown"
            Case "1"
                mstate = "Disabled"
            Case "2"
                mstate = "Queued"
            Case "3"
                mstate = "Ready"
            Case "4"
                mstate = "Running"
        End Select
        Return mstate
    End Function

    ''' <summary>
    ''' Nothing in the suite says what more this check of the SQL information needs, so the load
    ''' goes on; the settings files are checked below it.
    ''' </summary>
    Private Function GetSQlInfo() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Minimizing hides the window and shows the tray icon, so a long-running task stays out of the
    ''' taskbar. Restoring to Normal hides the icon again.
    ''' </summary>
    Private Sub frmMonitorExport_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If FormWindowState.Minimized = Me.WindowState Then
            HYPERVMNotification.Visible = True
            Me.Hide()
        ElseIf FormWindowState.Normal = Me.WindowState Then
            HYPERVMNotification.Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Clicking the tray icon brings the window back. Setting WindowState to Normal also runs the
    ''' Resize handler, which hides the icon.
    ''' </summary>
    Private Sub HYPERVMNotification_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HYPERVMNotification.Click
        Me.Show()
        Me.ShowInTaskbar = True
        Me.WindowState = FormWindowState.Normal
    End Sub
End Class
