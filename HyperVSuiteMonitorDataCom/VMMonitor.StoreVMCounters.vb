' Writes collected VM performance counters into four backend tables, one each for memory,
' processor, network and storage. Each Store method opens a connection and an empty, updatable
' recordset on its table. It then walks every VM name in _vmNames against every entry of its
' instance list, and adds one row for each pair that has matching counters.
' ADConnectionManager.BackEndDatabase decides which open helpers are used, and the close helpers
' must be paired with them. None of the methods writes a class member, so their calls do not
' depend on each other's order, and each one logs its own failure instead of rethrowing.
#Region "Imports"
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports System.Management.Automation.Runspaces
Imports System.Management.Automation

#End Region

Partial Public Class VMMonitor
    Inherits DataCollectionBase


#Region "Private Methods"

#Region "Storing Data in DB"
    ''' <summary>
    ''' Writes one memory row per VM name and memory instance, but only when some memory counter
    ''' of that VM has that instance and its category. The SQL Server and file-based paths differ
    ''' only in how they open and close.
    ''' </summary>
    Private Sub StoreMemoryCounters(ByVal strDBPath As String)
        ' The connection and recordset are late-bound Object values, so the same variables can
        ' hold whichever objects the Access helpers or the Ex helpers create. Both start as
        ' Nothing because the Finally block passes them to the close helpers even when an open
        ' never ran.
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        ' These flags hold what each open helper reported. The write loop runs only when both are
        ' True.
        Dim bOpenConn As Boolean = False
        Dim bOpenRecords As Boolean = False
        Dim strVMName As String = ""

        Try
            '{Code added during 2k7 to 2k8 master merge
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                ' For Access the strDBPath argument is ignored. The connection path is always
                ' looked up for this host under "DataCollector".
                strDBPath = ""
                strDBPath = CStr(GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True)))
                bOpenConn = OpenConnection(objConn, strDBPath)
                ' The where 1=2 filter matches no row, so the recordset carries only the table's
                ' columns and serves just to receive AddNew rows. The client-side cursor with
                ' optimistic locking lets each Update write its new row.
                bOpenRecords = OpenRecordSet(objRs, "select * from tblVMMonitorMemory where 1=2", _
                            objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                ' For SQL Server the caller's strDBPath goes to OpenDBConnectionEx unchanged.
                bOpenConn = OpenDBConnectionEx(objConn, strDBPath)
                ' The SQL Server table name is built from the collector table name, then
                ' _taskName, then the suffix, with no separator between them. Square brackets keep
                ' the joined name as one identifier.
                bOpenRecords = OpenRecordsetEx(objConn, objRs, _
                      "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorMemory] where 1=2")

            End If
            'Code added during 2k7 to 2k8 master merge}
            If bOpenConn Then
                ' If the connection opened but the recordset did not, no rows are written and
                ' execution goes straight to the closes below.
                If bOpenRecords Then
                    ' Rows are produced VM by VM, and within each VM in the order of
                    ' HostMemoryInstances. Example: 2 VM names and 3 memory instances give at most
                    ' 6 rows, and a pair with no matching counter adds none. An instance entry
                    ' listed twice with the same category would add the same row twice.
                    For Each strVMName In _vmNames

                        Dim objNICName As CounterInstance
                        Dim strCatName As String = ""
                        Dim objCounter As AnalyzerCounter
                        Dim strInstanceName As String = ""
                        For Each objNICName In HostMemoryInstances

                            strInstanceName = objNICName.InstanceName
                            strCatName = objNICName.CounterCategory

                            ' Counters are picked by category, VM and instance.
                            Dim lstCputime As List(Of AnalyzerCounter) = (From objCpu As AnalyzerCounter In VMMemoryCounters _
                                    Where objCpu.CounterCategory = strCatName AndAlso objCpu.VMName = strVMName AndAlso objCpu.InstanceName = strInstanceName).ToList()
                            ' Only inserts happen here. A matching pair always adds a new row, and
                            ' nothing looks for an existing row to update.
                            If lstCputime.Count > 0 Then   ' check for insert or update
                                objRs.AddNew()
                                ' The four key columns are filled from the class's DomainName and
                                ' HostName and from the current loop values, before any counter
                                ' column is set.
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstanceName
                                objRs("VM Name") = strVMName
                                For Each objCounter In lstCputime
                                    ' Each counter's CounterName is used directly as the column
                                    ' name, so every counter name in the list must match a column
                                    ' of the table. An unknown name raises an error that ends the
                                    ' whole method in the Catch, after any earlier rows have
                                    ' already been passed to Update.
                                    objRs(objCounter.CounterName) = objCounter.CounterValue
                                    ' The timestamp column is rewritten on every pass, so the row
                                    ' keeps the GeneratedDateTime of the last counter in the list.
                                    ' Example: counters stamped t1 and then t2 leave t2 in the
                                    ' row.
                                    objRs("Time Stamped Recorded") = objCounter.GeneratedDateTime
                                Next
                                ' Update writes this row before the next pair is examined, so rows
                                ' are saved one at a time rather than as one batch.
                                objRs.Update()
                            End If


                        Next
                    Next
                End If
                ' This close sits inside If bOpenConn, so it runs only when the connection opened.
                ' When it did not, the recordset is left to the Finally block.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            ' The backend type is checked again at each close. The close call has to match the
            ' kind of open used above: OpenConnection/OpenRecordSet for Access, or the Ex
            ' variants otherwise.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            Else
                CloseDBConnectionEx(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            End If
        Catch ex As Exception
            ' In VB, Err.Number is set from the caught exception. The last text argument is the
            ' tag that appears in the log. The exception is not rethrown, so the caller is not
            ' told that storing failed.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, _
                           "DataCollection-MonitorInfo", "StoreVMMemoryPerformanceCounter", "")
        Finally
            '/* Code added during 2k7 to 2k8 master merge */
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                ' The Finally block repeats both closes on every exit path, including after an
                ' exception. This way the connection and recordset reach the close helpers even
                ' when the Try ended early.
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Same steps as StoreMemoryCounters, for processor data. Instances come from
    ''' HostProcessorInstances, counters come from VMProcessorCounters, and rows go to the processor
    ''' table.
    ''' </summary>
    Private Sub StoreProcessorCounters(strDBPath As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim bOpenConn As Boolean = False
        Dim bOpenRecords As Boolean = False
        Dim strVMName As String = ""
        Try
            '{Code added during 2k7 to 2k8 master merge
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strDBPath = ""
                ' As in the memory method, the Access path discards the strDBPath argument and
                ' uses the collector path looked up for this host.
                strDBPath = CStr(GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True)))
                bOpenConn = OpenConnection(objConn, strDBPath)
                bOpenRecords = OpenRecordSet(objRs, "select * from tblVMMonitorProcessor where 1=2", _
                            objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                bOpenConn = OpenDBConnectionEx(objConn, strDBPath)
                ' Example: if GetCollectorTableName returns "DC" and _taskName is "Nightly", the
                ' query reads from [DCNightly_tblVMMonitorProcessor].
                bOpenRecords = OpenRecordsetEx(objConn, objRs, _
                      "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorProcessor] where 1=2")

            End If
            'Code added during 2k7 to 2k8 master merge}
            If bOpenConn Then
                If bOpenRecords Then
                    For Each strVMName In _vmNames

                        Dim objNICName As CounterInstance
                        Dim strCatName As String = ""
                        Dim objCounter As AnalyzerCounter
                        Dim strInstanceName As String = ""
                        ' The instance list is the host's processor instances, while the counters
                        ' belong to VMs. A row is written for a VM only when one of its counters
                        ' carries one of these host instance names together with the same
                        ' category.
                        For Each objNICName In HostProcessorInstances

                            strInstanceName = objNICName.InstanceName
                            strCatName = objNICName.CounterCategory

                            Dim lstCputime As List(Of AnalyzerCounter) = (From objCpu As AnalyzerCounter In VMProcessorCounters _
                                    Where objCpu.CounterCategory = strCatName AndAlso objCpu.VMName = strVMName AndAlso objCpu.InstanceName = strInstanceName).ToList()
                            ' With one match the row gets one counter column filled. Any column
                            ' that no counter in the list names is left as the new row's default.
                            If lstCputime.Count > 0 Then   ' check for insert or update
                                objRs.AddNew()
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstanceName
                                objRs("VM Name") = strVMName
                                For Each objCounter In lstCputime
                                    objRs(objCounter.CounterName) = objCounter.CounterValue
                                    ' The row's timestamp ends as that of the last processor
                                    ' counter in lstCputime.
                                    objRs("Time Stamped Recorded") = objCounter.GeneratedDateTime
                                Next
                                objRs.Update()
                            End If


                        Next
                    Next
                End If
                ' Same pairing rule as the memory method: the Access helpers close what
                ' OpenRecordSet and OpenConnection opened, and the Ex helpers close the rest.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            Else
                CloseDBConnectionEx(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            End If
        Catch ex As Exception
            ' Failures here are logged under the tag StoreVMProcessorPerformanceCounter, which is
            ' not the method's own name, so search the log by that tag.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, _
                           "DataCollection-MonitorInfo", "StoreVMProcessorPerformanceCounter", "")
        Finally
            '/* Code added during 2k7 to 2k8 master merge */
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as StoreMemoryCounters, for network data. HostNetworkInstances is paired with
    ''' VMNetworkCounters, and rows go to the network table.
    ''' </summary>
    Private Sub StoreNetworkCounters(strDBPath As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim bOpenConn As Boolean = False
        Dim bOpenRecords As Boolean = False
        Dim strVMName As String = ""
        Try
            '{Code added during 2k7 to 2k8 master merge
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strDBPath = ""
                ' On Access the caller's strDBPath is replaced here, so the same value passed in
                ' on both backends can lead to different databases.
                strDBPath = CStr(GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True)))
                bOpenConn = OpenConnection(objConn, strDBPath)
                bOpenRecords = OpenRecordSet(objRs, "select * from tblVMMonitorNetwork where 1=2", _
                            objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                bOpenConn = OpenDBConnectionEx(objConn, strDBPath)
                ' The brackets keep the joined table name as one identifier even if the collector
                ' table name or _taskName contains spaces.
                bOpenRecords = OpenRecordsetEx(objConn, objRs, _
                      "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorNetwork] where 1=2")

            End If
            'Code added during 2k7 to 2k8 master merge}
            If bOpenConn Then
                If bOpenRecords Then
                    For Each strVMName In _vmNames

                        Dim objNICName As CounterInstance
                        Dim strCatName As String = ""
                        Dim objCounter As AnalyzerCounter
                        Dim strInstanceName As String = ""
                        ' Each CounterInstance entry gives its InstanceName and CounterCategory,
                        ' which together filter VMNetworkCounters for the current VM.
                        For Each objNICName In HostNetworkInstances

                            strInstanceName = objNICName.InstanceName
                            strCatName = objNICName.CounterCategory

                            Dim lstCputime As List(Of AnalyzerCounter) = (From objCpu As AnalyzerCounter In VMNetworkCounters _
                                    Where objCpu.CounterCategory = strCatName AndAlso objCpu.VMName = strVMName AndAlso objCpu.InstanceName = strInstanceName).ToList()
                            ' If no VM counter matches a host network instance, that instance is
                            ' skipped for this VM and leaves no empty row behind.
                            If lstCputime.Count > 0 Then   ' check for insert or update
                                objRs.AddNew()
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstanceName
                                objRs("VM Name") = strVMName
                                For Each objCounter In lstCputime
                                    ' As with memory, every network counter name must exist as a
                                    ' column of the network table, or the method stops in the
                                    ' Catch.
                                    objRs(objCounter.CounterName) = objCounter.CounterValue
                                    objRs("Time Stamped Recorded") = objCounter.GeneratedDateTime
                                Next
                                objRs.Update()
                            End If


                        Next
                    Next
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            Else
                CloseDBConnectionEx(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            End If
        Catch ex As Exception
            ' Network failures are logged under the tag StoreVMNetworkPerformanceCounter.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, _
                           "DataCollection-MonitorInfo", "StoreVMNetworkPerformanceCounter", "")
        Finally
            '/* Code added during 2k7 to 2k8 master merge */
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                ' The connection close runs in the Finally block whether or not the Try reached
                ' its own close.
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as StoreMemoryCounters, using VMStorageInstances, VMStorageCounters and the
    ''' storage table.
    ''' </summary>
    Private Sub StoreStorageCounters(strDBPath As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim bOpenConn As Boolean = False
        Dim bOpenRecords As Boolean = False
        Dim strVMName As String = ""
        Try
            '{Code added during 2k7 to 2k8 master merge
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strDBPath = ""
                strDBPath = CStr(GetCollectorListPath(HostName, "DataCollector", CurrentPath("", True)))
                bOpenConn = OpenConnection(objConn, strDBPath)
                bOpenRecords = OpenRecordSet(objRs, "select * from tblVMMonitorStorage where 1=2", _
                            objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                bOpenConn = OpenDBConnectionEx(objConn, strDBPath)
                bOpenRecords = OpenRecordsetEx(objConn, objRs, _
                      "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblVMMonitorStorage] where 1=2")

            End If
            'Code added during 2k7 to 2k8 master merge}
            If bOpenConn Then
                If bOpenRecords Then
                    ' If _vmNames is empty, the connection and recordset are still opened and
                    ' closed, but no row is written.
                    For Each strVMName In _vmNames

                        Dim objNICName As CounterInstance
                        Dim strCatName As String = ""
                        Dim objCounter As AnalyzerCounter
                        Dim strInstanceName As String = ""
                        ' Unlike the other three methods, instances here come from
                        ' VMStorageInstances rather than from a host instance list.
                        For Each objNICName In VMStorageInstances

                            strInstanceName = objNICName.InstanceName
                            strCatName = objNICName.CounterCategory

                            ' VMStorageCounters is filtered again for every VM and instance pair.
                            ' Its whole length is scanned once per pair, so the work grows with
                            ' VMs times instances times counters.
                            Dim lstCputime As List(Of AnalyzerCounter) = (From objCpu As AnalyzerCounter In VMStorageCounters _
                                    Where objCpu.CounterCategory = strCatName AndAlso objCpu.VMName = strVMName AndAlso objCpu.InstanceName = strInstanceName).ToList()
                            If lstCputime.Count > 0 Then   ' check for insert or update
                                objRs.AddNew()
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstanceName
                                objRs("VM Name") = strVMName
                                For Each objCounter In lstCputime
                                    objRs(objCounter.CounterName) = objCounter.CounterValue
                                    ' The storage row also takes the last counter's
                                    ' GeneratedDateTime as its timestamp.
                                    objRs("Time Stamped Recorded") = objCounter.GeneratedDateTime
                                Next
                                ' A failure in Update ends the method, and rows already updated
                                ' for earlier pairs stay in the table.
                                objRs.Update()
                            End If


                        Next
                    Next
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            Else
                CloseDBConnectionEx(objConn)   '/* Code added during 2k7 to 2k8 master merge */
            End If
        Catch ex As Exception
            ' Log entries from this method carry the tag StoreVMStroagePerformanceCounter, spelled
            ' as written, so log searches must use that form.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, _
                           "DataCollection-MonitorInfo", "StoreVMStroagePerformanceCounter", "")
        Finally
            '/* Code added during 2k7 to 2k8 master merge */
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                ' These closes follow the same backend check as the opens, so the helper that
                ' closes each object matches the one that created it.
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try

    End Sub


#End Region
#End Region

End Class
