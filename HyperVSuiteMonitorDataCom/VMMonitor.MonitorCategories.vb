' Reads Windows performance counters from a Hyper-V host and appends one row per matching counter
' instance to collector tables, with one routine each for host storage, VM memory, VM processor
' and VM network. Each routine opens a connection and an empty recordset. When BackEndDatabase is
' 0 it uses a per-host path from GetCollectorListPath; otherwise it uses the supplied DSN and a
' table name prefixed with the collector table name and _taskName. CounterDataQueries then
' supplies which counters to read, as a dictionary from counter name to category name. Each value
' is read through PerformanceCounter on the remote machine and written with domain, host, instance
' and timestamp columns. Any exception is logged, and CloseCollectorTable releases whatever was
' opened.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports MonitorCounters

Partial Public Class VMMonitor
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Private Methods"
    ''' <summary>
    ''' Writes one tblHostMonitorStorage row per LogicalDisk instance on the host, holding every
    ''' configured "Host Storage" counter for that instance. Nothing is done or logged when the host
    ''' does not answer the ping.
    ''' </summary>
    Private Sub MonitorHostStorage(ByVal strDSN As String, ByVal HostName As String, ByVal DomainName As String, ByVal DataCollectionDatabasename As String, ByVal AgentVersionNumber As String, ByVal DSNasDatabase As String)
        ' Declared outside the Try so the Catch block can hand them to CloseCollectorTable.
        Dim objTable As Object = Nothing
        Dim objRS As Object = Nothing
        Try
            Dim objCounterColl As ArrayList = New ArrayList
            ' Despite its name, this holds whether the connection opened, while flag holds whether
            ' the recordset opened.
            Dim IsStoragePercentUsed As Boolean = False
            Dim pingTime As Long = 0
            Dim flag As Boolean = False


            If (IsHostPinging(HostName, pingTime)) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strDSN = ""
                    ' The incoming strDSN is discarded on this back end; the connection target is
                    ' the per-host path built from the current path.
                    strDSN = GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True))
                    IsStoragePercentUsed = OpenConnection(objTable, strDSN)
                    ' The always-false filter returns no rows, only the table's columns, so AddNew
                    ' can append without loading existing data.
                    flag = OpenRecordSet(objRS, "select * from tblHostMonitorStorage where 1=2", objTable, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    IsStoragePercentUsed = OpenDBConnectionEx(objTable, strDSN)
                    ' With a collector table name P and task T, the table queried is
                    ' "PT_tblHostMonitorStorage", so each task writes to its own table.
                    flag = OpenRecordsetEx(objTable, objRS, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorStorage where 1=2")
                End If
                ' The connection is closed only when it opened. If the recordset failed to open,
                ' the connection is still closed below.
                If IsStoragePercentUsed Then
                    If flag Then
                        Dim DcVariables As Dictionary(Of String, String) = New Dictionary(Of String, String)
                        ' Fills DcVariables with counter name as key and category name as value,
                        ' which is the order the PerformanceCounter constructor below relies on.
                        CounterDataQueries.GetCountersVariablesFromDB(DSNasDatabase, DomainName, HostName, "Host Storage", _taskName, DcVariables)

                        Dim objPerfCounterCat As PerformanceCounterCategory
                        Dim instances() As String
                        Dim iCount As Integer

                        ' Instance names come from LogicalDisk on the remote machine, while each
                        ' counter is read from whatever category its variable maps to, under that
                        ' same instance name.
                        objPerfCounterCat = New PerformanceCounterCategory("LogicalDisk", HostName)
                        instances = objPerfCounterCat.GetInstanceNames()

                        ' With no instances, the counters are only gathered into a local list and
                        ' no row is written.
                        If instances.Length = 0 Then
                            objCounterColl.AddRange(objPerfCounterCat.GetCounters())
                        Else
                            For iCount = 0 To instances.Length - 1

                                Dim countPerf As PerformanceCounter = Nothing
                                Dim varCounterValuefloat As Single = 0.0
                                ' With no configured counters, no row is added for any instance.
                                If DcVariables.Count > 0 Then
                                    objRS.AddNew()
                                    objRS("Domain Name") = DomainName
                                    objRS("Host Name") = HostName
                                    objRS("Instance Name") = instances(iCount).ToString
                                    Dim countervarible As String
                                    For Each countervarible In DcVariables.Keys
                                        Dim varCaption As String = ""
                                        Dim varCounterValue As Double
                                        DcVariables.TryGetValue(countervarible, varCaption)
                                        ' If a configured category or counter does not exist for
                                        ' this instance, the constructor or NextValue throws and
                                        ' control jumps to the Catch. Rows already updated stay
                                        ' written, and the remaining instances are skipped.
                                        countPerf = New PerformanceCounter(varCaption, countervarible, instances(iCount), HostName)
                                        varCounterValuefloat = countPerf.NextValue()
                                        ' A computed counter needs two samples and returns 0 on
                                        ' its first read, so a zero reading is taken once more a
                                        ' second later. A value that is truly zero is simply read
                                        ' twice.
                                        If (varCounterValuefloat = 0.0) Then
                                            ' Every zero reading costs a full second. For example,
                                            ' 5 counters on 4 disks that all read zero add 20
                                            ' seconds to one pass.
                                            System.Threading.Thread.Sleep(1000)
                                            varCounterValuefloat = countPerf.NextValue()
                                        End If
                                        varCounterValue = varCounterValuefloat
                                        countPerf.Dispose()
                                        ' Column names drop every dot, so a counter "Avg. Disk
                                        ' sec/Read" is stored in column "Avg Disk sec/Read".
                                        If (countervarible.Contains(".")) Then
                                            countervarible = countervarible.Replace(".", "")
                                        End If
                                        objRS(countervarible) = varCounterValue
                                    Next
                                    ' Local time is taken after all reads for the row, so it
                                    ' includes any one-second retries.
                                    objRS("Time Stamped Recorded") = Date.Now
                                    objRS.Update()
                                End If
                            Next
                        End If
                        ' The recordset is closed with the helper matching the back end that
                        ' opened it.
                        If (ADConnectionManager.BackEndDatabase = 0) Then
                            CloseRecordset(objRS, True)
                        Else
                            CloseRecordsetEx(objRS)
                        End If
                    End If
                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        CloseConnection(objTable)
                    Else
                        CloseDBConnectionEx(objTable)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Err.Number comes from the Visual Basic Err object that the exception populates. The
            ' collector table is then released so a failed pass does not leave it open.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "MonitorHostStorage", "")
            CloseCollectorTable(objRS, objTable)
        End Try
    End Sub
    ''' <summary>
    ''' For each active VM, writes tblVMMonitorMemory rows for every configured "VM Memory" category
    ''' whose instances contain the VM's name. Each row holds only the counters of that one
    ''' category.
    ''' </summary>
    Private Sub MonitorVMMemory(ByVal strDSN As String, ByVal HostName As String, ByVal DomainName As String, ByVal DataCollectionDatabasename As String, ByVal AgentVersionNumber As String, ByVal DSNasDatabase As String, ByVal ShowActvMonitorVM As Boolean, ByVal lstActiveVMs As List(Of String))
        Dim objTable As Object = Nothing
        Dim objRS As Object = Nothing
        Try
            Dim objCounterColl As ArrayList = New ArrayList
            Dim IsStoragePercentUsed As Boolean = False
            Dim pingTime As Long = 0
            Dim flag As Boolean = False

            If (IsHostPinging(HostName, pingTime)) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strDSN = ""
                    strDSN = GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True))
                    IsStoragePercentUsed = OpenConnection(objTable, strDSN)
                    flag = OpenRecordSet(objRS, "select * from tblVMMonitorMemory where 1=2", objTable, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    IsStoragePercentUsed = OpenDBConnectionEx(objTable, strDSN)
                    flag = OpenRecordsetEx(objTable, objRS, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorMemory where 1=2")
                End If
                If IsStoragePercentUsed Then
                    If flag Then
                        Dim DcVariables As Dictionary(Of String, String) = New Dictionary(Of String, String)

                        Dim objPerfCounterCatNames As List(Of String) = New List(Of String)


                        Dim VMcolNewColl As Boolean = False
                        ' Fills the list of category names to scan for this host and task; the
                        ' same list is used for every VM.
                        CounterDataQueries.GetCountersCategoryFromDB(DSNasDatabase, DomainName, HostName, "VM Memory", _taskName, objPerfCounterCatNames)

                        Dim objPerfCounterCat As PerformanceCounterCategory
                        Dim instances() As String = Nothing
                        objPerfCounterCat = Nothing

                        objPerfCounterCat = New PerformanceCounterCategory("Hyper-V Dynamic Memory VM", HostName)

                        instances = objPerfCounterCat.GetInstanceNames()

                        ' Only VMs in lstActiveVMs are read. An empty list writes no rows, but the
                        ' recordset and connection are still closed.
                        For Each vmName As String In lstActiveVMs

                            DcVariables = New Dictionary(Of String, String)
                            ' A fresh dictionary per VM keeps one VM's counter selection from
                            ' carrying over to the next.
                            CounterDataQueries.GetCountersVariablesForVMInDB(DSNasDatabase, DomainName, HostName, vmName, "VM Memory", _taskName, DcVariables)

                            VMcolNewColl = False

                            Dim iCount As Integer

                            Dim varCounterValuefloat As Single = 0.0
                            Dim countPerf As PerformanceCounter = Nothing

                            If DcVariables.Count > 0 Then
                                ' Instance names are reread per category, because each category
                                ' has its own instances.
                                For Each item In objPerfCounterCatNames
                                    objPerfCounterCat = New PerformanceCounterCategory(item, HostName)
                                    instances = objPerfCounterCat.GetInstanceNames()
                                    For iCount = 0 To instances.Length - 1

                                        ' The match is by substring, so a VM named "web" also
                                        ' matches an instance named "web2". A category is only
                                        ' used when at least one of the VM's counters maps to it.
                                        If (instances(iCount).Contains(vmName) AndAlso DcVariables.ContainsValue(item)) Then
                                            objRS.AddNew()
                                            objRS("Domain Name") = DomainName
                                            objRS("Host Name") = HostName
                                            objRS("Instance Name") = instances(iCount).ToString
                                            objRS("VM Name") = vmName

                                            Dim countervarible As String
                                            For Each countervarible In DcVariables.Keys
                                                Dim varCaption As String = ""
                                                Dim varCounterValue As Double
                                                DcVariables.TryGetValue(countervarible, varCaption)
                                                ' This is an exact, case-sensitive comparison, so a
                                                ' category stored with different casing than the
                                                ' name in objPerfCounterCatNames never matches, and
                                                ' its counters are left empty.
                                                If (String.Equals(item, varCaption)) Then
                                                    countPerf = New PerformanceCounter(varCaption, countervarible, instances(iCount), HostName)
                                                    varCounterValuefloat = countPerf.NextValue()

                                                    If (varCounterValuefloat = 0.0) Then
                                                        System.Threading.Thread.Sleep(1000)
                                                        varCounterValuefloat = countPerf.NextValue()
                                                    End If
                                                    varCounterValue = varCounterValuefloat
                                                    countPerf.Dispose()

                                                    ' Here the counter name is used as the column name
                                                    ' unchanged; the other routines remove dots first.
                                                    objRS(countervarible) = varCounterValue
                                                End If

                                            Next
                                            objRS("Time Stamped Recorded") = Date.Now
                                            ' With variables {A→Cat1, B→Cat2} and an instance
                                            ' matching the VM in both categories, two rows are
                                            ' written: one holding A and one holding B.
                                            objRS.Update()
                                        End If
                                    Next
                                Next
                            End If

                        Next
                        If (ADConnectionManager.BackEndDatabase = 0) Then
                            CloseRecordset(objRS, True)
                        Else
                            CloseRecordsetEx(objRS)
                        End If
                    End If
                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        CloseConnection(objTable)
                    Else
                        CloseDBConnectionEx(objTable)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "MonitorVMMemory", "")
            CloseCollectorTable(objRS, objTable)
        End Try
    End Sub


    ''' <summary>
    ''' For each active VM, writes at most one tblVMMonitorProcessor row, built from the first
    ''' "Hyper-V Hypervisor Virtual Processor" instance whose name contains the VM's name.
    ''' </summary>
    Private Sub MonitorVMProcessor(ByVal strDSN As String, ByVal HostName As String, ByVal DomainName As String, ByVal DSNasDatabase As String, ByVal ShowActvMonitorVM As Boolean, ByVal lstActiveVMs As List(Of String))
        Dim objTable As Object = Nothing
        Dim objRS As Object = Nothing
        Try
            Dim objPerfCounterCatNames As PerformanceCounterCategory
            Dim instances() As String

            Dim vmName As String
            Dim IsStoragePercentUsed As Boolean = False
            Dim pingTime As Long = 0
            Dim flag As Boolean = False
            If (IsHostPinging(HostName, pingTime)) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strDSN = ""
                    strDSN = GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True))
                    IsStoragePercentUsed = OpenConnection(objTable, strDSN)
                    flag = OpenRecordSet(objRS, "select * from tblVMMonitorProcessor where 1=2", objTable, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    IsStoragePercentUsed = OpenDBConnectionEx(objTable, strDSN)
                    flag = OpenRecordsetEx(objTable, objRS, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorProcessor where 1=2")
                End If
                If IsStoragePercentUsed Then
                    If flag Then
                        Dim DcVariables As Dictionary(Of String, String) = New Dictionary(Of String, String)
                        ' Counters are loaded once at host level, so every VM gets the same
                        ' counter columns.
                        CounterDataQueries.GetCountersVariablesFromDB(DSNasDatabase, DomainName, HostName, "VM Processor", _taskName, DcVariables)

                        Dim iCount As Integer
                        objPerfCounterCatNames = New PerformanceCounterCategory("Hyper-V Hypervisor Virtual Processor", HostName)
                        instances = objPerfCounterCatNames.GetInstanceNames()

                        ' With no virtual processor instances, the counters are only gathered
                        ' locally and no row is written.
                        If instances.Length = 0 Then
                            Dim objCounterColl As ArrayList = New ArrayList
                            objCounterColl.AddRange(objPerfCounterCatNames.GetCounters())
                        Else

                            For Each vmName In lstActiveVMs
                                For iCount = 0 To instances.Length - 1
                                    ' This is a substring match on the instance name, as in the
                                    ' memory routine.
                                    If instances(iCount).Contains(vmName) Then
                                        Dim countPerf As PerformanceCounter = Nothing
                                        Dim varCounterValuefloat As Single = 0.0
                                        ' When no counters are configured, no row is added, but
                                        ' the Exit For below still ends the scan for this VM.
                                        If DcVariables.Count > 0 Then
                                            objRS.AddNew()
                                            objRS("Domain Name") = DomainName
                                            objRS("Host Name") = HostName
                                            objRS("Instance Name") = instances(iCount).ToString
                                            objRS("VM Name") = vmName

                                            Dim countervarible As String
                                            For Each countervarible In DcVariables.Keys
                                                Dim varCaption As String = ""
                                                Dim varCounterValue As Double
                                                DcVariables.TryGetValue(countervarible, varCaption)
                                                ' The category comes from the variable, while the
                                                ' instance name comes from the virtual processor
                                                ' category.
                                                countPerf = New PerformanceCounter(varCaption, countervarible, instances(iCount), HostName)
                                                varCounterValuefloat = countPerf.NextValue()

                                                ' A zero reading is retried once after a second, as
                                                ' in MonitorHostStorage, and each retry adds that
                                                ' second to the pass.
                                                If (varCounterValuefloat = 0.0) Then
                                                    System.Threading.Thread.Sleep(1000)
                                                    varCounterValuefloat = countPerf.NextValue()
                                                End If
                                                varCounterValue = varCounterValuefloat
                                                countPerf.Dispose()
                                                If (countervarible.Contains(".")) Then
                                                    countervarible = countervarible.Replace(".", "")
                                                End If
                                                objRS(countervarible) = varCounterValue
                                            Next
                                            objRS("Time Stamped Recorded") = Date.Now
                                            objRS.Update()
                                        End If
                                        ' This leaves only the instance loop after the first
                                        ' match. If a VM's name matches three instances, only the
                                        ' first in GetInstanceNames order is recorded.
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        If (ADConnectionManager.BackEndDatabase = 0) Then
                            CloseRecordset(objRS, True)
                        Else
                            CloseRecordsetEx(objRS)
                        End If
                    End If
                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        CloseConnection(objTable)
                    Else
                        CloseDBConnectionEx(objTable)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "MonitorVMProcessor", "")
            CloseCollectorTable(objRS, objTable)
        End Try
    End Sub
    ''' <summary>
    ''' For each active VM, writes tblVMMonitorNetwork rows for every configured "VM Network"
    ''' category whose instances contain the VM's name. Each row holds only the counters of that
    ''' category.
    ''' </summary>
    Private Sub MonitorVMNetwork(ByVal strDSN As String, ByVal HostName As String, ByVal DomainName As String, ByVal DSNasDatabase As String, ByVal ShowActvMonitorVM As Boolean, ByVal lstActiveVMs As List(Of String))
        Dim objTable As Object = Nothing
        Dim objRS As Object = Nothing
        Try
            Dim instances() As String
            Dim objPerfCounterCat As PerformanceCounterCategory
            Dim objCounterColl As ArrayList = New ArrayList
            Dim iCount As Integer
            Dim vmName As String
            Dim IsStoragePercentUsed As Boolean = False

            Dim pingTime As Long = 0
            Dim flag As Boolean = False
            ' Unlike the other routines, a failed ping is only logged. The connection, recordset
            ' and counter reads are attempted anyway.
            If (IsHostPinging(HostName, pingTime)) Then
            Else
                WriteToLogFile(ErrorLogFilePath, Err.Number, pingTime & "unable to ping the host", "DataCollection-MonitorInfo", "MonitorVMNetwork", "")
            End If
            ' The back end choice, the empty recordset and the table naming follow the same
            ' pattern as MonitorHostStorage.
            If ADConnectionManager.BackEndDatabase = 0 Then
                strDSN = ""
                strDSN = GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True))
                IsStoragePercentUsed = OpenConnection(objTable, strDSN)
                flag = OpenRecordSet(objRS, "select * from tblVMMonitorNetwork where 1=2", objTable, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                IsStoragePercentUsed = OpenDBConnectionEx(objTable, strDSN)
                flag = OpenRecordsetEx(objTable, objRS, "select * from " & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorNetwork where 1=2")
            End If
            If IsStoragePercentUsed Then
                If flag Then
                    Dim objPerfCounterCatnames As List(Of String) = New List(Of String)
                    Dim DCVariables As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    ' Category names are loaded once per host. Counter selections are loaded per
                    ' VM inside the loop.
                    CounterDataQueries.GetCountersCategoryFromDB(DSNasDatabase, DomainName, HostName, "VM Network", _taskName, objPerfCounterCatnames)

                    For Each vmName In lstActiveVMs
                        DCVariables = New Dictionary(Of String, String)
                        CounterDataQueries.GetCountersVariablesForVMInDB(DSNasDatabase, DomainName, HostName, vmName, "VM Network", _taskName, DCVariables)
                        Dim countPerf As PerformanceCounter = Nothing
                        Dim varCounterValuefloat As Single = 0.0

                        ' A VM with no configured network counters produces no rows.
                        If DCVariables.Count > 0 Then


                            For Each item In objPerfCounterCatnames
                                objPerfCounterCat = New PerformanceCounterCategory(item, HostName)
                                ' Each listed category is enumerated on the remote machine for
                                ' every VM, so the instance lists are fetched once per VM per
                                ' category.
                                instances = objPerfCounterCat.GetInstanceNames()



                                For iCount = 0 To instances.Length - 1
                                    ' A substring match plus a check that at least one of the VM's
                                    ' counters belongs to this category; every instance passing
                                    ' both gets its own row.
                                    If (instances(iCount).Contains(vmName) AndAlso DCVariables.ContainsValue(item)) Then


                                        objRS.AddNew()
                                        objRS("Domain Name") = DomainName
                                        objRS("Host Name") = HostName
                                        objRS("Instance Name") = instances(iCount).ToString
                                        objRS("VM Name") = vmName
                                        Dim countervarible As String
                                        For Each countervarible In DCVariables.Keys
                                            Dim varCaption As String = ""
                                            Dim varCounterValue As Double
                                            DCVariables.TryGetValue(countervarible, varCaption)
                                            ' This comparison ignores case, so "network adapter"
                                            ' and "Network Adapter" count as the same category
                                            ' here, unlike in the memory routine.
                                            If (String.Equals(varCaption, item, StringComparison.InvariantCultureIgnoreCase)) Then
                                                countPerf = New PerformanceCounter(varCaption, countervarible, instances(iCount), HostName)
                                                varCounterValuefloat = countPerf.NextValue()

                                                If (varCounterValuefloat = 0.0) Then
                                                    System.Threading.Thread.Sleep(1000)
                                                    varCounterValuefloat = countPerf.NextValue()
                                                End If
                                                varCounterValue = varCounterValuefloat
                                                countPerf.Dispose()
                                                ' Dots are removed so the counter name matches its
                                                ' column name, as in the storage and processor
                                                ' routines.
                                                If (countervarible.Contains(".")) Then
                                                    countervarible = countervarible.Replace(".", "")
                                                End If
                                                objRS(countervarible) = varCounterValue
                                            End If
                                        Next
                                        ' The timestamp is set once per row after its counters are
                                        ' read.
                                        objRS("Time Stamped Recorded") = Date.Now
                                        objRS.Update()

                                    End If
                                Next

                            Next
                        End If
                    Next


                    ' These closes run only on the normal path; an exception goes to the Catch,
                    ' which calls CloseCollectorTable instead.
                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        CloseRecordset(objRS, True)
                    Else
                        CloseRecordsetEx(objRS)
                    End If
                End If
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    CloseConnection(objTable)
                Else
                    CloseDBConnectionEx(objTable)
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "MonitorVMNetwork", "")
            CloseCollectorTable(objRS, objTable)
        End Try
    End Sub
    ''' <summary>
    ''' Closes a collector table's recordset and connection with the back end's helpers; either may
    ''' be Nothing or already closed.
    ''' </summary>
    Private Sub CloseCollectorTable(ByRef objRS As Object, ByRef objTable As Object)
        ' The branch mirrors the one used to open, so each object is released by the helper family
        ' that created it.
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(objRS, True)
            CloseConnection(objTable)
        Else
            CloseRecordsetEx(objRS)
            CloseDBConnectionEx(objTable)
        End If
    End Sub
#End Region
End Class
