' Writes host performance counter samples into four tables of the data collector database: memory,
' storage, processor and network, with one method per table. Each method checks
' ADConnectionManager.BackEndDatabase. A value of 0 builds its own connection string from the
' host's collector path and uses fixed table names; any other value uses the passed connection
' string and a task-prefixed table name. It then opens an empty recordset over the table, groups
' the matching counter list by instance, and appends one row per instance whose columns are named
' by each counter's CounterName. Failures are logged rather than rethrown, and the recordset and
' connection are closed again in Finally.
Partial Public Class VMMonitor
    Inherits Hyper_V_Suite_Common.DataCollectionBase
#Region "Store Performance Counter Information For Memory For host"
    ''' <summary>
    ''' Reads HostMemoryCounters and HostInstanceMap and appends rows to the host memory table
    ''' through one recordset. The strConnectionString argument is only used when BackEndDatabase is
    ''' not 0; on the 0 path it is overwritten before use.
    ''' </summary>
    Private Sub StoreMemoryPerformanceCounterForHost(ByVal strConnectionString As String)
        Dim strInstanceName As String
        Dim isConnectionOpen As Boolean
        Dim lstCounterValues As List(Of AnalyzerCounter)
        Dim objConnection As Object = Nothing
        Dim objResult As Object = Nothing
        isConnectionOpen = False
        ' The two flags gate the writing and the closes inside Try, so nothing is written unless
        ' both the connection and the recordset opened; the Finally block closes without checking
        ' them.
        Dim isRecordOpen As Boolean = False

        Try
            'Managing the Data Collector database connections information
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                'initializing the Database Connection string
                strConnectionString = ""
                'Getting the database connection information
                strConnectionString = GetCollectorListPath(HostName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True))
                ' On back end 0 the connection string comes from the collector list path for
                ' HostName under the current path, so whatever the caller passed is discarded.
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(objConnection, strConnectionString)
                'Opening tblHostMonitorMemory table
                isRecordOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objResult, "select * from tblHostMonitorMemory where 1=2", objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                ' Other back ends keep the caller's connection string and open through the Ex
                ' helpers instead.
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnection, strConnectionString)
                ' The condition 1=2 is never true, so the query returns no rows and only supplies
                ' the table's columns, which is all AddNew needs to append. The table name is the
                ' collector table prefix, then _taskName, then the suffix, in square brackets: a
                ' prefix P and task T give [PT_tblHostMonitorMemory].
                isRecordOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnection, objResult, "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorMemory] where 1=2")
            End If

            ' If the connection failed, nothing is written. If the connection opened but the
            ' recordset did not, the recordset close is skipped here but the connection is still
            ' closed below.
            If (isConnectionOpen) Then
                If (isRecordOpen) Then
                    ' An empty HostMemoryCounters writes no row, but the recordset and connection
                    ' are still closed normally.
                    If (HostMemoryCounters.Count > 0) Then
                        ' With instance names known, counters are split into one row per instance.
                        ' With an empty map, all memory counters collapse into a single row with a
                        ' blank instance name.
                        If (HostInstanceMap.Count > 0) Then
                            'Loop to get the unique instance values for the memory information
                            For Each objInstance As KeyValuePair(Of String, String) In HostInstanceMap
                                ' Only counters whose InstanceName is a key of HostInstanceMap
                                ' are stored; others are dropped. Dictionary keys are unique, so
                                ' each instance gets at most one row per call.
                                strInstanceName = objInstance.Key
                                'Filter the list object based on the instance value
                                lstCounterValues = HostMemoryCounters.Where(Function(Status As AnalyzerCounter) Status.InstanceName = strInstanceName).ToList()
                                ' Instances in the map that have no matching counter are skipped,
                                ' so no row holding only the domain, host and instance is ever
                                ' added.
                                If (lstCounterValues.Count > 0) Then
                                    ' AddNew starts one row that gathers every counter for this
                                    ' instance; the Update after the inner loop commits it.
                                    objResult.AddNew()
                                    objResult("Domain Name") = DomainName
                                    objResult("Host Name") = HostName
                                    objResult("Instance Name") = strInstanceName
                                    'Loop to store the counter value with respect to the instance
                                    For Each objAnalyzer As AnalyzerCounter In lstCounterValues
                                        ' Each counter fills the column named by its CounterName,
                                        ' so every CounterName must exist as a column in the
                                        ' memory table. Otherwise the assignment throws and the
                                        ' Catch ends the whole method, leaving later instances
                                        ' unwritten. Two counters with the same CounterName for
                                        ' one instance leave only the later value.
                                        objResult(objAnalyzer.CounterName) = objAnalyzer.CounterValue
                                        ' Timestamp and category are rewritten on each pass, so
                                        ' the row keeps those of the last counter in the list. For
                                        ' example, counters A at time t1 and B at time t2 for
                                        ' instance X give one row with columns A and B and time
                                        ' t2.
                                        objResult("Time Stamped Recorded") = objAnalyzer.GeneratedDateTime
                                        objResult("Counter Category") = objAnalyzer.CounterCategory
                                    Next
                                    'Update the Record set
                                    objResult.Update()
                                End If
                            Next
                        Else
                            ' With no instance map, one row for the whole host, with Instance Name
                            ' set to an empty string, receives every memory counter whatever its
                            ' InstanceName.
                            objResult.AddNew()
                            objResult("Domain Name") = DomainName
                            objResult("Host Name") = HostName
                            objResult("Instance Name") = ""
                            'Loop for storing all the counter values and generated time into the database
                            For Each objAnalyzer As AnalyzerCounter In HostMemoryCounters
                                ' Counters from different instances that share a CounterName
                                ' overwrite one another here, leaving the value of the last one in
                                ' HostMemoryCounters.
                                objResult(objAnalyzer.CounterName) = objAnalyzer.CounterValue
                                objResult("Time Stamped Recorded") = objAnalyzer.GeneratedDateTime
                                objResult("Counter Category") = objAnalyzer.CounterCategory
                            Next
                            ' Only this single row is committed on the no-map path.
                            objResult.Update()
                        End If
                    End If

                    ' This normal-path close uses the helper matching the back end that opened the
                    ' recordset; the Finally block repeats both closes so that a path ending in an
                    ' exception also releases them.
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
                    End If
                End If

                ' The connection close sits outside the isRecordOpen check, so it runs even when
                ' only the recordset failed to open.
                If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a bad column name or a failed Update, is logged with
            ' Err.Number, the message and the method name. It is not rethrown, so the caller gets
            ' no sign that the store failed.
            Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "StoreMemoryPerformanceCounterForHost", "")
        Finally
            ' This block runs after both success and failure, choosing the close helpers again by
            ' BackEndDatabase so that they match the open calls above.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
            End If

            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub
#End Region
#Region " Store the Performance Counter Information for Storage Into database"
    ''' <summary>
    ''' Follows the same flow as the memory method against the storage table. Instance names come
    ''' from the keys of HostCounterVariables, and there is no single-row fallback, so an empty
    ''' HostCounterVariables means no storage rows are written even when counters exist.
    ''' </summary>
    Private Sub StoreStoragePerformanceCounterForHost(ByVal strConnectionString As String)
        Dim strInstanceName As String
        Dim isConnectionOpen As Boolean
        Dim lstStorageValues As List(Of AnalyzerCounter)
        Dim objConnection As Object = Nothing
        Dim objResult As Object = Nothing
        isConnectionOpen = False
        Dim isRecordsOpen As Boolean = False

        Try
            'Managing the Data Collector database connections information
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                'initializing the Database Connection string
                strConnectionString = ""
                'Getting the database connection information
                strConnectionString = GetCollectorListPath(HostName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True))
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(objConnection, strConnectionString)
                ' Opens an empty recordset over tblHostMonitorStorage; 1=2 matches no row, so only
                ' the column layout is fetched for appending.
                isRecordsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objResult, "select * from tblHostMonitorStorage where 1=2", objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnection, strConnectionString)
                ' The task-prefixed storage table name is built the same way as the memory table
                ' name: collector prefix, _taskName, then _tblHostMonitorStorage.
                isRecordsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnection, objResult, "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorStorage] where 1=2")
            End If

            If (isConnectionOpen) Then
                If (isRecordsOpen) Then
                    ' With no storage counters, nothing is appended, but the closes below still
                    ' run.
                    If (HostStorageCounters.Count > 0) Then
                        'Loop for getting the unique instance values for the storage information
                        For Each objInstance As KeyValuePair(Of String, String) In HostCounterVariables
                            ' Dictionary keys are unique, so each instance yields at most one
                            ' storage row per call; storage counters whose InstanceName is not a
                            ' key of HostCounterVariables are never stored.
                            strInstanceName = objInstance.Key
                            'Filter the list object based on the instance value
                            lstStorageValues = HostStorageCounters.Where(Function(StatusData As AnalyzerCounter) StatusData.InstanceName = strInstanceName).ToList()
                            ' An instance key with no storage counters is skipped rather than
                            ' written as an empty row.
                            If (lstStorageValues.Count > 0) Then
                                objResult.AddNew()
                                objResult("Domain Name") = DomainName
                                objResult("Host Name") = HostName
                                objResult("Instance Name") = strInstanceName

                                'Loop to store all the counter information with respect to the storage instance
                                For Each aNerCounter As AnalyzerCounter In lstStorageValues
                                    ' The column is chosen by CounterName, as in the memory
                                    ' method; the timestamp and category written after it end up
                                    ' being those of the last counter for the instance.
                                    objResult(aNerCounter.CounterName) = aNerCounter.CounterValue
                                    objResult("Time Stamped Recorded") = aNerCounter.GeneratedDateTime
                                    objResult("Counter Category") = aNerCounter.CounterCategory
                                Next aNerCounter
                                ' Commits the row for this instance before the next key starts a
                                ' new one with AddNew.
                                objResult.Update()
                            End If
                        Next objInstance
                    End If

                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
                    End If
                End If

                If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            ' The error is logged under this method's name and swallowed, matching the other store
            ' methods.
            Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "StoreStoragePerformanceCounterForHost", "")
        Finally
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
            End If

            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub
#End Region
#Region "Store Performance Counter Information For Processor For host"
    ''' <summary>
    ''' Writes processor rows keyed by instance and category together. CounterInstances is walked
    ''' entry by entry, and each entry selects the counters that match both its InstanceName and its
    ''' CounterCategory.
    ''' </summary>
    Private Sub StoreProcessorPerformanceCounterForHost(ByVal strConnectionString As String)
        Dim strInstanceName As String
        Dim isConnectionOpen As Boolean
        Dim lstCounterValues As List(Of AnalyzerCounter)
        Dim objConnection As Object = Nothing
        Dim objResult As Object = Nothing
        isConnectionOpen = False
        Dim isRecordOpen As Boolean = False

        Try
            'Managing the Data Collector database connections information
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                'initializing the Database Connection string
                strConnectionString = ""
                'Getting the database connection information
                strConnectionString = GetCollectorListPath(HostName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True))
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(objConnection, strConnectionString)
                'Opening tblHostMonitorProcessor table
                isRecordOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objResult, "select * from tblHostMonitorProcessor where 1=2", objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnection, strConnectionString)
                isRecordOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnection, objResult, "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorProcessor] where 1=2")
            End If

            If (isConnectionOpen) Then
                If (isRecordOpen) Then
                    If (HostProcessorCounters.Count > 0) Then
                        ' The Where lambda below reads strInstanceName and strCategory, which
                        ' change on each iteration. ToList runs the filter at once, so each list
                        ' is built from the current pair.
                        Dim strCategory As String = ""
                        'Loop to get the unique instance value of the processor information
                        For Each objInstance As Hyper_V_Suite_Common.CounterInstance In CounterInstances
                            strInstanceName = objInstance.InstanceName
                            strCategory = objInstance.CounterCategory
                            'Filter the performance counter information for each instance
                            lstCounterValues = HostProcessorCounters.Where(Function(Status As AnalyzerCounter) Status.InstanceName = strInstanceName AndAlso Status.CounterCategory = strCategory).ToList()
                            ' Entries (X, C1) and (X, C2) give two rows for instance X, one per
                            ' category, each holding only that category's counters. Because
                            ' CounterInstances is a list rather than a dictionary, a repeated
                            ' entry would append the same row again.
                            If (lstCounterValues.Count > 0) Then
                                'Add new row in the tblHostMonitorProcessor table
                                objResult.AddNew()
                                objResult("Domain Name") = DomainName
                                objResult("Host Name") = HostName
                                ' Counter Category is not written here; it is filled from the
                                ' counters in the loop below.
                                objResult("Instance Name") = strInstanceName
                                'Loop to store the counter value with respect to the instance
                                For Each objAnalyzer As AnalyzerCounter In lstCounterValues
                                    objResult(objAnalyzer.CounterName) = objAnalyzer.CounterValue
                                    objResult("Time Stamped Recorded") = objAnalyzer.GeneratedDateTime
                                    ' Every counter in this list shares strCategory, so Counter
                                    ' Category always equals the entry's category; only the
                                    ' timestamp depends on which counter comes last.
                                    objResult("Counter Category") = objAnalyzer.CounterCategory
                                Next
                                'Update the Record set
                                objResult.Update()
                            End If
                        Next
                    End If

                    ' The recordset is closed once the loop ends, whether or not any row was
                    ' appended.
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
                    End If
                End If

                If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            ' Processor store failures are logged under this method's name and not rethrown.
            Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "StoreProcessorPerformanceCounterForHost", "")
        Finally
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
            End If

            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub
#End Region
#Region "Store Performance Counter Information For Network for host"
    ''' <summary>
    ''' Network rows use the keys of HostNetworkInstanceMap, filtered by InstanceName only. Each key
    ''' with counters gives one row, and an empty map writes nothing even when network counters
    ''' exist.
    ''' </summary>
    Private Sub StoreNetworkPerformanceCounterForHost(ByVal strConnectionString As String)
        Dim strInstanceName As String
        Dim isConnectionOpen As Boolean
        Dim lstCounterValues As List(Of AnalyzerCounter)
        Dim objConnection As Object = Nothing
        Dim objResult As Object = Nothing
        isConnectionOpen = False
        Dim isRecordOpen As Boolean = False

        Try
            'Managing the Data Collector database connections information
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                'initializing the Database Connection string
                strConnectionString = ""
                'Getting the database connection information
                strConnectionString = GetCollectorListPath(HostName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True))
                'Open Connection for the Database
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(objConnection, strConnectionString)
                'Opening tblHostMonitorNetwork table
                isRecordOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objResult, "select * from tblHostMonitorNetwork where 1=2", objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                isConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnection, strConnectionString)
                ' The task-prefixed network table name follows the same pattern as the other three
                ' tables.
                isRecordOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnection, objResult, "select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblHostMonitorNetwork] where 1=2")
            End If

            If (isConnectionOpen) Then
                If (isRecordOpen) Then
                    If (HostNetworkCounters.Count > 0) Then
                        'Loop to get the unique instance value of the network information
                        For Each objInstance As KeyValuePair(Of String, String) In HostNetworkInstanceMap
                            strInstanceName = objInstance.Key
                            'Filter the performance counter information for each instance
                            lstCounterValues = HostNetworkCounters.Where(Function(Status As AnalyzerCounter) Status.InstanceName = strInstanceName).ToList()
                            ' Keys of the network map with no counters are skipped.
                            If (lstCounterValues.Count > 0) Then
                                'Add new row in the tblHostMonitorNetwork table
                                objResult.AddNew()
                                objResult("Domain Name") = DomainName
                                objResult("Host Name") = HostName
                                objResult("Instance Name") = strInstanceName
                                'Loop to store the counter value with respect to the instance
                                For Each objAnalyzer As AnalyzerCounter In lstCounterValues
                                    ' Each network CounterName must be a column of the network
                                    ' table; a missing column throws and stops the rest of the
                                    ' instances.
                                    objResult(objAnalyzer.CounterName) = objAnalyzer.CounterValue
                                    objResult("Time Stamped Recorded") = objAnalyzer.GeneratedDateTime
                                    objResult("Counter Category") = objAnalyzer.CounterCategory
                                Next
                                'Update the Record set
                                objResult.Update()
                            End If
                        Next
                    End If

                    ' This is the normal-path recordset close; the Finally block below closes
                    ' again through the same helper.
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
                    End If
                End If

                If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            ' Network store failures are logged under this method's name and not rethrown.
            Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "StoreNetworkPerformanceCounterForHost", "")
        Finally
            ' Runs on every exit path, selecting the close helpers by BackEndDatabase exactly as
            ' the open calls did.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objResult, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objResult)
            End If

            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0) Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub
#End Region
End Class
