' Collects one sample of Windows performance counters from a host and writes it as rows into a
' collector database table chosen by report name. CollectData stores the task name and passes
' control to CollectByReport, which picks one monitor routine by matching the report name. Each
' host routine pings the host, opens a connection and an empty recordset on the matching table,
' and reads that report's counter list for the task from the schedule database. It then reads each
' counter on the remote machine, stores the values in columns named after the counters, and closes
' the recordset and the connection. The task name must be set by CollectData before any routine
' runs, because the non-Access table names and the counter lookups both include it.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports Pelvera.Windows.Application.UI
Imports Hyper_V_Suite_Common
Imports MonitorCounters
#End Region

<ProgId("VMMonitorInfo_NET.VMMonitorInfo")> _
Partial Public Class VMMonitor
    Inherits DataCollectionBase

    ''' <summary>
    ''' Passed as the category argument to every WriteToLogFile call in this class, so all log
    ''' entries from these routines share one category.
    ''' </summary>
    Private Const CategoryName As String = "DataCollection-MonitorInfo"
    Private WithEvents objProcessingDlg As ProcessingDialog
    Private ReportName As String
    Private _connectionManagerObject As Object
    Private ScanOption As Integer
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    Private _EnumMode As Integer
    '// Hypervb Optimization Start
    Private _errorLogFilePath As String
    '// Hypervb Optimization End
    Private _vmNames As List(Of String)
    Private HostMemoryCounters As New List(Of AnalyzerCounter)
    Private HostProcessorCounters As New List(Of AnalyzerCounter)
    Private HostNetworkCounters As New List(Of AnalyzerCounter)
    Private HostStorageCounters As New List(Of AnalyzerCounter)
    Private VMMemoryCounters As New List(Of AnalyzerCounter)
    Private VMProcessorCounters As New List(Of AnalyzerCounter)
    Private VMNetworkCounters As New List(Of AnalyzerCounter)
    Private VMStorageCounters As New List(Of AnalyzerCounter)
    Private HostInstanceMap As New Dictionary(Of String, String)
    Private CounterInstances As New List(Of CounterInstance)
    Private HostNetworkInstanceMap As New Dictionary(Of String, String)
    Private HostCounterVariables As New Dictionary(Of String, String)
    Private HostMemoryInstances As New List(Of CounterInstance)
    Private HostProcessorInstances As New List(Of CounterInstance)
    Private HostNetworkInstances As New List(Of CounterInstance)
    Private VMStorageInstances As New List(Of CounterInstance)
    Private _DomainName As String
    Private _HostName As String
    Private _DatabaseName As String
    ''' <summary>
    ''' Set at the start of each CollectData call and read by every monitor routine, both as part of
    ''' the non-Access table name and as the task filter when loading counters from the schedule
    ''' database.
    ''' </summary>
    Private _taskName As String

    Public Property EnumMode() As Integer
        Get
            EnumMode = _EnumMode
        End Get
        Set(ByVal Value As Integer)
            _EnumMode = Value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            _connectionManagerObject = value
        End Set
    End Property
    ''' <summary>
    ''' The setter writes the path in two places, mstrAppPath and the shared
    ''' DatabaseConstants.gstrAppPath, so any code that reads the shared value sees the path set
    ''' here.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal strNewValue As String)
            mstrAppPath = strNewValue
            DatabaseConstants.gstrAppPath = strNewValue
        End Set
    End Property
    ''' <summary>
    ''' Stored in mstrErrorLogFile, but the log calls in this class pass ErrorLogFilePath, so
    ''' setting only this property does not change where these routines log.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal strNewValue As String)
            mstrErrorLogFile = strNewValue
        End Set
    End Property
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property
    Public Property DomainName() As String
        Get
            DomainName = _DomainName
        End Get
        Set(ByVal value As String)
            _DomainName = value
        End Set
    End Property
    Public Property HostName() As String
        Get
            HostName = _HostName
        End Get
        Set(ByVal Value As String)
            _HostName = Value
        End Set
    End Property
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property
    Public Property DatabaseName() As String
        Get
            DatabaseName = _DatabaseName
        End Get
        Set(ByVal value As String)
            _DatabaseName = value
        End Set
    End Property
    '// Hypervb Optimization Start
    Public Property ErrorLogFilePath() As String
        Get
            ErrorLogFilePath = _errorLogFilePath
        End Get
        Set(ByVal value As String)
            _errorLogFilePath = value
        End Set
    End Property
    '// Hypervb Optimization End
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
                                       ByVal strDatabaseName As String, _
                                       ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
                                       ByVal lngWndHandle As Integer, ByVal strHostName As String, _
                                       ByVal strDomainName As String, ByVal strReportName As String, ByRef blnFormClosed As Boolean, ByVal strUserName As String, _
                                       ByVal strPassword As String, ByVal strScheduleDBName As String, ByVal blnHostResource As Boolean, ByVal lstVms As List(Of String), _
                                       ByVal strTaskName As String, Optional ByVal strScanProfileName As String = "")
        ' Any runtime error in the forwarding call jumps to mHandler, where the current Err number
        ' and description are written under the CollectData procedure name.
        On Error GoTo mHandler
        ' The task name must be stored before CollectByReport runs, because every routine it calls
        ' builds table names and counter queries from _taskName.
        _taskName = strTaskName
        ' blnFormClosed is passed on ByRef, so the True set by CollectByReport after a report
        ' finishes reaches the caller's variable.
        CollectByReport(strDatabaseName, strHostName, strDomainName, strReportName, blnFormClosed, strUserName, strPassword, strScheduleDBName, blnHostResource, lstVms)
mHandler:
        Call WriteToLogFile(ErrorLogFilePath, Err.Number, Err.Description, CategoryName, "CollectData", "") ' PatchID=1892
    End Sub

    Private Sub CollectByReport(ByVal strDatabaseName As String, ByVal strHostname As String, _
                                       ByVal strDomainName As String, ByVal strReportName As String, ByRef blnFormClosedInstance As Boolean, ByVal strUserName As String, _
                                       ByVal strPassword As String, ByVal strScheduleDBName As String, ByVal blnHostResource As Boolean, ByVal lstVms As List(Of String))
        Try
            ' The report name must match one of the eight literals exactly. A name that matches
            ' none runs no routine, but the flag below is still set to True.
            Select Case strReportName
                Case "Host Memory"
                    MonitorHostMemory(strDatabaseName, strHostname, strDomainName, strUserName, strPassword, strScheduleDBName)
                Case "Host Processor"
                    MonitorHostProcessor(strDatabaseName, strHostname, strDomainName, strScheduleDBName)
                Case "Host Network"
                    MonitorHostNetwork(strDatabaseName, strHostname, strDomainName, strScheduleDBName)
                Case "Host Storage"
                    MonitorHostStorage(strDatabaseName, strHostname, strDomainName, strUserName, strPassword, strScheduleDBName)
                Case "VM Memory"
                    MonitorVMMemory(strDatabaseName, strHostname, strDomainName, strUserName, strPassword, strScheduleDBName, blnHostResource, lstVms)
                Case "VM Processor"
                    MonitorVMProcessor(strDatabaseName, strHostname, strDomainName, strScheduleDBName, blnHostResource, lstVms)
                Case "VM Network"
                    MonitorVMNetwork(strDatabaseName, strHostname, strDomainName, strScheduleDBName, blnHostResource, lstVms)
                Case "VM Storage"
                    CollectVMStorage(strDatabaseName, strHostname, strDomainName, strUserName, strPassword, strScheduleDBName, blnHostResource, lstVms)
            End Select
            ' Reached only when the chosen routine returns without throwing. Since each host
            ' routine catches its own exceptions, a failed sample usually still reaches this line.
            blnFormClosedInstance = True
        Catch ex As Exception
            ' Entries from this handler are tagged with the procedure name
            ' "GetPerformanceCounters", so that is the name to search for in the log.
            Call WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, CategoryName, "GetPerformanceCounters", "") ' PatchId=1892
        End Try
    End Sub
#Region "Monitor Host Memory"
    '***************************************************************
    'This procedure is used to monitor host memory objects
    '***************************************************************
    Private Sub MonitorHostMemory(ByVal strDatabaseName As String, ByVal strHost As String, ByVal strDomainName As String, _
                                      ByVal strUserName As String, ByVal strPassword As String, ByVal strScheduleDBName As String)
        ' Writes one row per call to the host memory table, with an empty instance name and one
        ' column per counter configured for the "Host Memory" report.
        Dim HostMemCat As PerformanceCounterCategory = Nothing
        Dim Instances() As String
        Dim HostMemArrList As ArrayList = New ArrayList
        Dim ivar As Integer
        Dim rsMemory As Object
        Dim rsCollector As Object
        Dim recordsOpen As Boolean
        Dim delay As Long
        Dim IsComputerPing As Boolean
        Dim open As Boolean
        Dim categoryCounter As System.Diagnostics.PerformanceCounter = Nothing
        Try
            Instances = Nothing
            rsMemory = Nothing
            rsCollector = Nothing
            open = False
            recordsOpen = False
            ivar = 0

            'This code used to check whether computer is working or not
            IsComputerPing = IsHostPinging(strHost, delay)

            ' When the host does not answer the ping, nothing is opened, read or logged, and the
            ' routine returns quietly.
            If IsComputerPing = True Then
                ' An Access back end uses a separate collector database file for each host, so the
                ' caller's database name is replaced by the path found for this host. Other back
                ' ends keep the caller's name and use a table named after the task.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strDatabaseName = ""

                    strDatabaseName = GetCollectorListPath(strHost, "DataCollector", CurrentPath("", True)) ' PatchID=1892
                    open = OpenConnection(rsCollector, strDatabaseName)
                    ' The condition 1=2 matches no row, so this opens an empty recordset that
                    ' carries only the table's column layout, ready for AddNew.
                    recordsOpen = OpenRecordSet(rsMemory, "select * from tblHostMonitorMemory where 1=2", rsCollector, _
                        CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    ' On a non-Access back end the table name is the collector prefix, then the
                    ' task name, then "_tblHostMonitorMemory". For a task named T1 the suffix is
                    ' "T1_tblHostMonitorMemory".
                    open = OpenDBConnectionEx(rsCollector, strDatabaseName)
                    ' This should be taken from the schedule Task database.
                    recordsOpen = OpenRecordsetEx(rsCollector, rsMemory, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorMemory where 1=2")
                End If

                ' The connection is closed only if it opened, and the recordset only if it opened,
                ' so either failure skips all counter reads.
                If open = True Then
                    If recordsOpen = True Then
                        Dim Counterlist As New Dictionary(Of String, String)
                        ' Fills Counterlist with counter name as key and category name as value
                        ' for this domain, host, report and task. Because the key is the counter
                        ' name, each counter name can be read from only one category.
                        CounterDataQueries.GetCountersVariablesFromDB(strScheduleDBName, strDomainName, strHost, "Host Memory", _taskName, Counterlist)

                        HostMemCat = Nothing
                        categoryCounter = Nothing
                        Dim itemcnt As Single = 0
                        ' An empty counter list adds no row, so no sample is recorded for this
                        ' run.
                        If Counterlist.Count > 0 Then
                            ' Every counter value goes into this single new row. The instance name
                            ' stays empty because memory counters are read without an instance.
                            rsMemory.AddNew()
                            rsMemory("Domain Name") = strDomainName
                            rsMemory("Host Name") = strHost
                            rsMemory("Instance Name") = ""
                            Dim mem_counter As String = ""


                            For Each Counter As String In Counterlist.Keys
                                mem_counter = ""
                                ' The counter's category is looked up from the dictionary entry
                                ' for this key and passed to the PerformanceCounter constructor.
                                Counterlist.TryGetValue(Key:=Counter, value:=mem_counter)
                                ' An empty instance name reads the category's single-instance
                                ' counter on the remote machine named by strHost.
                                categoryCounter = New PerformanceCounter(categoryName:=mem_counter, counterName:=Counter, instanceName:="", machineName:=strHost)
                                ' NextValue returns a Single. A calculated counter gives 0 on
                                ' its first read because it needs two samples, so a 0 is read
                                ' once more a second later. A counter that really reads 0 just
                                ' costs one extra read.
                                itemcnt = categoryCounter.NextValue()
                                If itemcnt = 0 Then
                                    System.Threading.Thread.Sleep(1000)
                                    itemcnt = categoryCounter.NextValue()
                                End If
                                ' Each counter is disposed right after its read, so only one
                                ' counter object is open at a time.
                                categoryCounter.Dispose()
                                Dim Value As Double = CType(itemcnt, Double)
                                ' Column names have no dots, so the counter name is changed to
                                ' match. For example, a counter named "A.B" is stored in column
                                ' "AB". Changing the loop variable here does not affect the
                                ' enumeration of the keys.
                                If Counter.Contains(".") Then
                                    Counter = Counter.Replace(".", "")
                                End If
                                ' The Single sample is widened to Double before it is stored. A
                                ' counter name with no matching column raises an error, which the
                                ' Catch below logs.
                                rsMemory(Counter) = Value
                            Next

                            ' The timestamp is set after all counter reads, so it marks the end of
                            ' the sample, which includes any one-second waits.
                            rsMemory("Time Stamped Recorded") = System.DateTime.Now
                            rsMemory.Update()
                        End If

                        ' The close calls follow the same back end choice as the open calls, so a
                        ' recordset opened with the Access helpers is closed with them as well.
                        If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                            CloseRecordset(rsMemory, True)
                        Else
                            CloseRecordsetEx(rsMemory)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseConnection(rsCollector)
                    Else
                        CloseDBConnectionEx(rsCollector)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception logs Err.Number and the message under MonitorHostMemory. Counters not
            ' yet read are skipped, and the row is not updated.
            Call WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, CategoryName, "MonitorHostMemory", "")
        End Try
    End Sub
#End Region
#Region "Monitor Host Processor"
    ''' <summary>
    ''' Writes one row to the host processor table for each instance of each category configured for
    ''' the "Host Processor" report. Each row's columns come from the processor counter list.
    ''' </summary>
    Private Sub MonitorHostProcessor(ByVal strDatabaseName As String, ByVal strHost As String, ByVal strDomainName As String, ByVal strScheduleDBName As String)
        Dim HostPrscat As PerformanceCounterCategory
        Dim Instances() As String
        Dim HostPrsArrList As ArrayList = New ArrayList
        Dim open As Boolean
        Dim rsProcessor As Object = Nothing
        Dim rsCollector As Object = Nothing
        Dim recordsOpen As Boolean = False
        Dim delay As Long
        Dim IsComputerPing As Boolean
        Dim itemcnt As Integer
        Try
            open = False

            'This code used to check whether computer is working or not
            IsComputerPing = IsHostPinging(strHost, delay)

            If IsComputerPing = True Then
                ' Same back end choice as the memory routine: an Access file for each host, or a
                ' table named after the task on other back ends, each opened as an empty
                ' recordset.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strDatabaseName = ""

                    strDatabaseName = GetCollectorListPath(strHost, "DataCollector", CurrentPath("", True)) ' PatchID=1892
                    open = OpenConnection(rsCollector, strDatabaseName)
                    recordsOpen = OpenRecordSet(rsProcessor, "select * from tblHostMonitorProcessor where 1=2", rsCollector, _
                        CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    open = OpenDBConnectionEx(rsCollector, strDatabaseName)
                    ' This should be taken from the schedule Task database.
                    recordsOpen = OpenRecordsetEx(rsCollector, rsProcessor, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorProcessor where 1=2")
                End If

                If open = True Then
                    If recordsOpen = True Then
                        Dim lstProcessorCounters As New List(Of String)
                        Dim lstCatNames As New List(Of String)

                        ' lstCatNames receives the category names configured for this host, report
                        ' and task, and the outer loop below runs once for each of them.
                        CounterDataQueries.GetCountersCategoryFromDB(strScheduleDBName, strDomainName, strHost, "Host Processor", _taskName, lstCatNames)

                        ' The "Processor" category is opened here only to check whether the host
                        ' reports any processor instances before the configured categories are
                        ' read.
                        HostPrscat = New PerformanceCounterCategory("Processor", strHost)
                        Instances = HostPrscat.GetInstanceNames()

                        ' Each entry must have the form "counter|category". The split below uses
                        ' index 0 as the counter name and index 1 as the category.
                        CounterDataQueries.GetProcessorCountersVariablesFromDB(strScheduleDBName, strDomainName, strHost, "Host Processor", _taskName, lstProcessorCounters)
                        ' When the host reports no processor instances, the category's counters
                        ' are gathered into a local list and no rows are written.
                        If Instances.Length = 0 Then
                            '// If there is no instance for the category then add the default
                            '// category counters. Some categories like processor depend on the system configuration
                            HostPrsArrList.AddRange(HostPrscat.GetCounters)
                        Else
                            For Each strLCatName As String In lstCatNames
                                ' Each configured category is opened again on the remote host, and
                                ' its own instance names decide how many rows it produces.
                                HostPrscat = New PerformanceCounterCategory(strLCatName, strHost)
                                Instances = HostPrscat.GetInstanceNames()
                                ' One row is added for each instance. For example, instances "0",
                                ' "1" and "_Total" on one configured category give three rows,
                                ' each filled only with the counters whose category matches.
                                For itemcnt = 0 To Instances.Length - 1
                                    rsProcessor.AddNew()
                                    rsProcessor("Domain Name") = strDomainName
                                    rsProcessor("Host Name") = strHost
                                    rsProcessor("Instance Name") = Instances(itemcnt).ToString()
                                    '// Insert data into the datbase table

                                    For Each Counter As String In lstProcessorCounters
                                        ' An entry without a "|" has no index 1, and the resulting
                                        ' exception ends the whole routine through the Catch
                                        ' below.
                                        Dim strPrcCnt() As String = Counter.Split("|"c)
                                        Dim prctr As PerformanceCounter = Nothing
                                        Dim item As Single = 0
                                        Dim strPcount As String = ""
                                        ' The case-insensitive match keeps counters of other
                                        ' configured categories out of this category's rows. Their
                                        ' columns are left unset on this row.
                                        If String.Equals(strLCatName, strPrcCnt(1).ToString(), StringComparison.InvariantCultureIgnoreCase) Then
                                            ' The counter is opened for the current instance on
                                            ' the remote host, so one counter name gives a
                                            ' separate value for each instance row.
                                            prctr = New PerformanceCounter(categoryName:=strPrcCnt(1).ToString(), counterName:=strPrcCnt(0).ToString(), instanceName:=Instances(itemcnt), machineName:=strHost)
                                            item = prctr.NextValue()
                                            If item = 0 Then
                                                ' The 50 ms pause gives the counter a sampling
                                                ' interval before the second read. The memory and
                                                ' network readers pause a second.
                                                System.Threading.Thread.Sleep(50)
                                                item = prctr.NextValue()
                                            End If
                                            ' The counter is disposed right after its read, so no
                                            ' counter object stays open across instances or
                                            ' categories.
                                            prctr.Dispose()
                                            strPcount = strPrcCnt(0).ToString()

                                            ' Dots are removed from the counter name to form the
                                            ' column name, as in the memory routine. For example,
                                            ' "A.B" is stored in column "AB".
                                            strPcount = strPcount.Replace(".", "")
                                            If strPcount.Contains(".") Then
                                                strPcount = strPcount.Replace(".", "")
                                            End If
                                            Dim Value As Double = CType(item, Double)
                                            rsProcessor(strPcount) = Value
                                        End If
                                    Next
                                    ' Each instance row gets its own timestamp when its counters
                                    ' are done and is saved at once, so a later failure does not
                                    ' remove rows already updated.
                                    rsProcessor("Time Stamped Recorded") = System.DateTime.Now
                                    rsProcessor.Update()
                                Next
                            Next
                        End If

                        If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                            CloseRecordset(rsProcessor, True)
                        Else
                            CloseRecordsetEx(rsProcessor)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseConnection(rsCollector)
                    Else
                        CloseDBConnectionEx(rsCollector)
                    End If
                End If
            End If

        Catch ex As Exception
            ' The exception is logged under MonitorHostProcessor. Rows already written by Update
            ' stay in the table, and the rest of the instances are skipped.
            Call WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, CategoryName, "MonitorHostProcessor", "")
        End Try
    End Sub
#End Region
#Region "Monitor Host Network"
    '***************************************************************
    'This procedure is used to monitor network objects
    '***************************************************************
    Private Sub MonitorHostNetwork(ByVal strDatabaseName As String, ByVal strHost As String, ByVal strDomainName As String, ByVal strScheduleDBName As String)
        ' Writes one row per network interface instance on the host to the host network table,
        ' filling one column for each counter configured for the "Host Network" report.
        Dim HostNetCat As PerformanceCounterCategory
        Dim Instances() As String
        Dim HostNetArrList As ArrayList = New ArrayList
        Dim ivar As Integer
        Dim rsNetwork As Object = Nothing
        Dim rsCollector As Object = Nothing
        Dim recordsOpen As Boolean = False
        Dim open As Boolean
        Dim categoryCounter As PerformanceCounter = Nothing
        Dim delay As Long
        Dim IsComputerPing As Boolean
        Try
            open = False
            ' This code used to check whether computer is working or not
            IsComputerPing = IsHostPinging(strHost, delay)

            If IsComputerPing = True Then
                ' Same back end choice as the other host routines, here against the host network
                ' table.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strDatabaseName = ""

                    strDatabaseName = GetCollectorListPath(strHost, "DataCollector", CurrentPath("", True)) ' PatchID=1892
                    open = OpenConnection(rsCollector, strDatabaseName)
                    recordsOpen = OpenRecordSet(rsNetwork, "select * from tblHostMonitorNetwork where 1=2", rsCollector, _
                        CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    open = OpenDBConnectionEx(rsCollector, strDatabaseName)
                    ' This should be taken from the schedule Task database.
                    recordsOpen = OpenRecordsetEx(rsCollector, rsNetwork, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorNetwork where 1=2")
                End If

                If open = True Then
                    If recordsOpen = True Then

                        Dim counterlist As New Dictionary(Of String, String)
                        ' Instances are taken from the "Network Interface" category on the remote
                        ' host, and every configured counter is read once for each instance.
                        HostNetCat = New PerformanceCounterCategory(categoryName:="Network Interface", machineName:=strHost)
                        Instances = HostNetCat.GetInstanceNames()
                        ' counterlist maps counter name to category name. The category from each
                        ' entry, not "Network Interface", is what the counter is opened with
                        ' below.
                        CounterDataQueries.GetCountersVariablesFromDB(strScheduleDBName, strDomainName, strHost, "Host Network", _taskName, counterlist)

                        categoryCounter = Nothing
                        Dim itemcnt As Single = 0
                        ' A host that reports no interface instances gets no rows. Its category
                        ' counters are only gathered into a local list.
                        If Instances.Length = 0 Then
                            HostNetArrList.AddRange(HostNetCat.GetCounters)
                        Else
                            ' One row is written for each interface. For example, two adapters and
                            ' three configured counters give two rows with three values each.
                            For ivar = 0 To Instances.Length - 1
                                categoryCounter = Nothing
                                itemcnt = 0
                                ' An empty counter list skips the row for every interface, so
                                ' nothing is written for this run.
                                If counterlist.Count > 0 Then
                                    rsNetwork.AddNew()
                                    rsNetwork("Domain Name") = strDomainName
                                    rsNetwork("Host Name") = strHost
                                    rsNetwork("Instance Name") = Instances(ivar).ToString()
                                    Dim networkname As String = ""
                                    For Each Counter As String In counterlist.Keys
                                        networkname = ""
                                        counterlist.TryGetValue(Key:=Counter, value:=networkname)
                                        ' The counter is read for the current interface name, so
                                        ' the same counter gives a separate value in each
                                        ' interface row.
                                        categoryCounter = New PerformanceCounter(categoryName:=networkname, counterName:=Counter, instanceName:=Instances(ivar), machineName:=strHost)
                                        itemcnt = categoryCounter.NextValue()
                                        ' Each zero reading waits one full second. For example,
                                        ' four counters that read zero on each of three interfaces
                                        ' add about twelve seconds to the run.
                                        If itemcnt = 0 Then
                                            System.Threading.Thread.Sleep(1000)
                                            itemcnt = categoryCounter.NextValue()
                                        End If
                                        ' Disposed right after the read, so only one counter
                                        ' object exists at a time inside the nested loops.
                                        categoryCounter.Dispose()
                                        Dim Value As Double = CType(itemcnt, Double)
                                        ' Dots are removed to match the column name, for example
                                        ' "A.B" becomes "AB". A name that still matches no column
                                        ' raises an error and ends the routine.
                                        If Counter.Contains(".") Then
                                            Counter = Counter.Replace(".", "")
                                        End If
                                        rsNetwork(Counter) = Value
                                    Next

                                    ' The timestamp is taken after this interface's reads, so rows
                                    ' for later interfaces carry later times.
                                    rsNetwork("Time Stamped Recorded") = System.DateTime.Now
                                    rsNetwork.Update()
                                End If

                            Next
                        End If

                        If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                            CloseRecordset(rsNetwork, True)
                        Else
                            CloseRecordsetEx(rsNetwork)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseConnection(rsCollector)
                    Else
                        CloseDBConnectionEx(rsCollector)
                    End If
                End If
            End If

        Catch ex As Exception
            ' The exception is logged under MonitorHostNetwork. Interfaces already updated keep
            ' their rows, and the remaining interfaces are not read.
            Call WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, CategoryName, "MonitorHostNetwork", "")
        End Try
    End Sub
#End Region
End Class
