' Collects Hyper-V host and VM data and writes per-VM storage counter rows to a collector table.
' CollectPerformanceCounterforHost stores the task, host, domain and VM list on the instance, then
' runs the host-counter and VM-summary collectors, in parallel when both have work.
' CollectVMStorage pings the host first, opens the collector store for the configured back end,
' and adds one row per matching counter instance. The helpers read memory, logical-disk and
' VM-state data over WMI and build the collector list path and table-name prefix. Most failures
' are logged and swallowed rather than thrown.
Option Strict Off
Option Explicit On

Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Management
Imports System.Security
Imports System.Text
Imports Pelvera.Windows.Application
Imports Pelvera.Wmi.Win32
Imports Hyper_V_Suite_Common
Imports System.ComponentModel
Imports System.Net.NetworkInformation

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Pelvera.Common.SecureDBCommunication

Imports MonitorCounters
Imports Hyper_V_Suite_Common.VMManager
Imports System.Dynamic

Partial Public Class VMMonitor
    Inherits DataCollectionBase

    ''' <summary>
    ''' For each VM it loads a map from counter name (key) to category name (value), then walks each
    ''' category listed for "VM Storage" on the remote host. An instance is written when its name
    ''' contains the VM name and the category appears among that VM's map values. It then reads
    ''' every counter in the map whose category equals the current one. The host must answer a ping,
    ''' or nothing is opened or written.
    ''' </summary>
    Private Sub CollectVMStorage(ByVal strHostConnection As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strDatabaseName As String, ByVal blnUseDefaultCredentials As Boolean, ByVal lstVM As List(Of String))

        Dim CounterNames As New ArrayList

        Dim defaultInstance As Integer

        Dim HYMON_Conn As Object = Nothing
        Dim rs_HYMON_VMMonitor_Storage As Object = Nothing

        Dim blnRetValue As Boolean = False
        Dim blnIsRecordExist As Boolean = False
        Dim strCollectorInfoDBName As String = ""

        Dim hostIPAddress As String = ""

        Dim ListOfVM As List(Of String)


        ListOfVM = Nothing

        Dim dictcounterandvariable As Dictionary(Of String, String)

        Dim VM As String
        Dim variable As String

        Try

            ''check if Host is available
            Dim pingReplyStatus As Long = 0
            ' pingReplyStatus keeps the IPStatus code from IsHostPinging, so the log line starts
            ' with that number; if the ping threw, it stays 0.
            If IsHostPinging(strHostName, pingReplyStatus) = False Then
                mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, pingReplyStatus & "unable to ping the host", "DataCollection-MonitorInfo", "MonitorVMStorage", "")
                Exit Sub
            End If

            ' The Access back end reads from a per-task list file in the current path, while other
            ' back ends use the supplied connection and a task-prefixed table name.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strHostConnection = ""
                strHostConnection = CStr(Me.GetCollectorListPath(strHostName, "DataCollector", mGlob.CurrentPath("", True)))
                blnRetValue = OpenConnection(HYMON_Conn, strHostConnection)
                ' The "where 1=2" filter returns no rows, so the recordset carries only the
                ' table's columns and is used purely to append rows.
                blnIsRecordExist = OpenRecordSet(rs_HYMON_VMMonitor_Storage, "select * from tblVMMonitorStorage where 1=2", HYMON_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRetValue = OpenDBConnectionEx(HYMON_Conn, strHostConnection)
                ' The table name is the prefix from GetCollectorTableName plus the task name plus
                ' "_tblVMMonitorStorage", for example a prefix followed by
                ' "Nightly_tblVMMonitorStorage".
                blnIsRecordExist = OpenRecordsetEx(HYMON_Conn, rs_HYMON_VMMonitor_Storage, "select * from " & GetCollectorTableName("DataCollector") & Me._taskName & "_tblVMMonitorStorage where 1=2")
            End If
            If blnRetValue = True Then
                If blnIsRecordExist = True Then
                    dictcounterandvariable = New Dictionary(Of String, String)
                    Dim countertobelogged = New List(Of String)

                    'Collecting from the dB
                    CounterDataQueries.GetCountersCategoryFromDB(strDatabaseName, strDomainName, strHostName, "VM Storage", Me._taskName, countertobelogged)

                    For Each VM In lstVM

                        ' A fresh map is built for each VM, so one VM's counter selection never
                        ' carries into the next.
                        dictcounterandvariable = New Dictionary(Of String, String)

                        CounterDataQueries.GetCountersVariablesForVMInDB(strDatabaseName, strDomainName, strHostName, VM, "VM Storage", Me._taskName, dictcounterandvariable)

                        Dim mycounter As System.Diagnostics.PerformanceCounter = Nothing
                        Dim myCounterValue As Single = 0

                        Dim myPerformanceCounterCategory As PerformanceCounterCategory
                        Dim myInstanceNames() As String
                        Dim intloop As Integer
                        Dim vmname As String

                        ' A VM with no counters configured in the database is skipped entirely,
                        ' and no row is written for it.
                        If dictcounterandvariable.Count > 0 Then
                            For Each item In countertobelogged

                                myPerformanceCounterCategory = New PerformanceCounterCategory(item, strHostName)
                                myInstanceNames = myPerformanceCounterCategory.GetInstanceNames()

                                'Check if the instance is for an existing VM
                                'And if the instance is for a counter in the list

                                For intloop = 0 To myInstanceNames.Length - 1

                                    ' Matching is by substring, so an instance is logged for every
                                    ' VM whose name appears anywhere in the instance name.
                                    If myInstanceNames(intloop).Contains(VM) AndAlso dictcounterandvariable.ContainsValue(item) Then

                                        ' Each matching instance becomes its own row. The key
                                        ' columns are filled first, and the counter columns are
                                        ' set as their categories match.
                                        rs_HYMON_VMMonitor_Storage.AddNew()
                                        rs_HYMON_VMMonitor_Storage("Domain Name") = strDomainName
                                        rs_HYMON_VMMonitor_Storage("Host Name") = strHostName
                                        rs_HYMON_VMMonitor_Storage("Instance Name") = myInstanceNames(intloop).ToString()
                                        rs_HYMON_VMMonitor_Storage("VM Name") = VM

                                        ' Inside this loop, vmname holds the category that the map
                                        ' gives for the counter name in variable.
                                        For Each variable In dictcounterandvariable.Keys

                                            vmname = ""
                                            dictcounterandvariable.TryGetValue(variable, vmname)

                                            'match counter

                                            If (String.Equals(vmname, item, StringComparison.InvariantCultureIgnoreCase)) Then
                                                ' The counter is opened with the map's category, the
                                                ' counter name, the exact instance name and the
                                                ' remote host name. It is disposed right after
                                                ' reading, so each value gets its own counter
                                                ' object.
                                                mycounter = New PerformanceCounter(vmname, variable, myInstanceNames(intloop), strHostName)
                                                ' A calculated counter needs two samples, so its
                                                ' first NextValue returns 0; one more read is made
                                                ' a second later in that case.
                                                myCounterValue = mycounter.NextValue()
                                                If myCounterValue = 0 Then
                                                    System.Threading.Thread.Sleep(1000)
                                                    myCounterValue = mycounter.NextValue()
                                                End If
                                                mycounter.Dispose()

                                                Dim value As Double = myCounterValue
                                                ' Column names are the counter names with every dot
                                                ' removed. For example, a counter "Avg. Latency" is
                                                ' stored in column "Avg Latency". The change applies
                                                ' only to the loop variable and leaves the map
                                                ' untouched.
                                                If variable.Contains(".") Then
                                                    variable = variable.Replace(".", "")
                                                End If
                                                rs_HYMON_VMMonitor_Storage(variable) = value

                                            End If

                                        Next


                                        ' The timestamp is set after all counters have been read,
                                        ' so it reflects the end of the sampling, including any
                                        ' one-second retry waits.
                                        rs_HYMON_VMMonitor_Storage("Time Stamped Recorded") = DateTime.Now
                                        rs_HYMON_VMMonitor_Storage.Update()

                                    End If
                                Next

                            Next

                        End If
                    Next
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        ' The recordset is closed before the connection, and each uses the close
                        ' routine of the same back end that opened it.
                        CloseRecordset(rs_HYMON_VMMonitor_Storage, True)
                    Else
                        CloseRecordsetEx(rs_HYMON_VMMonitor_Storage)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseConnection(HYMON_Conn)
                Else
                    CloseDBConnectionEx(HYMON_Conn)
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "MonitorVMStorage", "")
            ' On any failure the partly used recordset and connection are released together, and
            ' the method returns without throwing.
            CloseCollectorTable(rs_HYMON_VMMonitor_Storage, HYMON_Conn)
        End Try

    End Sub

    ''' <summary>
    ''' The returned path is the database path, the task name and a fixed suffix joined directly.
    ''' For example, "C:\Data\" with task "Nightly" gives "C:\Data\Nightly_HyperVCollector.lst". The
    ''' database path therefore needs its trailing separator.
    ''' </summary>
    Private Function GetCollectorListPath(ByVal strHostName As String, ByVal strTableName As String, ByVal strDBPath As String)

        Return strDBPath & Me._taskName & "_HyperVCollector.lst"

    End Function

    Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessCancelEventArgs) Handles objStatusUpdater.ProcessCancel

    End Sub

    Private Sub OnProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart

        ' While a process runs, the status display cannot be cancelled and shows a marquee instead
        ' of a measured progress bar.
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Try

            Dim ProcessName As String = e.ProcessName

            Select Case ProcessName

                Case "PrepareReport"

            End Select
        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "objStatusUpdater_ProcessStart", "")
        End Try

    End Sub

#Region "GetMemoryInformation"

    ''' <summary>
    ''' Win32_OperatingSystem reports memory in kilobytes, so dividing by 1024 gives megabytes. For
    ''' example, 16777216 KB becomes 16384. If the query returns no object or fails, the ByRef
    ''' values keep what the caller passed in.
    ''' </summary>
    Private Sub GetHostMemoryInformation(ByVal scope As ManagementScope, ByRef intFreePhysicalMemory As Integer, ByRef intTotalVisibleMemory As Integer)
        Dim selectQuery As ObjectQuery
        Dim searcher As ManagementObjectSearcher
        Dim m As Management.ManagementObject

        Try

            selectQuery = New ObjectQuery("select * from Win32_OperatingSystem")
            searcher = New ManagementObjectSearcher(scope, selectQuery)


            For Each m In searcher.Get()

                ' The property values are late-bound under Option Strict Off, and the division
                ' yields a Double that Convert.ToInt64 rounds to the nearest whole number.
                intFreePhysicalMemory = Convert.ToInt64(m.Item("FreePhysicalMemory") / 1024)
                intTotalVisibleMemory = Convert.ToInt64(m.Item("TotalVisibleMemorySize") / 1024)


            Next
        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetMemoryInformationForHost", "")
        End Try
    End Sub

#End Region


#Region "Ping"

    ''' <summary>
    ''' Returns True only for an IPStatus.Success reply within 2000 ms. replyStatus receives the
    ''' reply status as a number. If Send throws, the result is False and replyStatus is left
    ''' unchanged.
    ''' </summary>
    Public Function IsHostPinging(ByVal strHostName As String, ByRef replyStatus As Long) As Boolean

        Dim blnIsHostPinging As Boolean = False

        Dim objPing As New Ping()

        Dim options As New PingOptions()

        Dim buffer As Byte() = System.Text.Encoding.ASCII.GetBytes("Data Buffer")
        Dim reply As PingReply = Nothing
        Try
            'Use the default Ttl value which is 128,
            'but change options.DontFragment to true
            options.DontFragment = True

            reply = objPing.Send(strHostName, 2000, buffer, options)
            If reply.Status = IPStatus.Success Then
                blnIsHostPinging = True
            End If
            ' The status is stored even when it is not Success, so callers can log codes such as a
            ' timeout.
            replyStatus = reply.Status
        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, strHostName & Space(3) & Err.Description, "DataCollection-MonitorInfo", "IsHostPinging", "")
        Finally
            objPing.Dispose()
            objPing = Nothing
            options = Nothing
        End Try
        Return blnIsHostPinging
    End Function

#End Region


    ''' <summary>
    ''' Only "DataCollector" maps to a database name. With the MsSql back end the result is the SQL
    ''' table prefix followed by "CollectorInfo", and with other back ends it is the prefix alone.
    ''' Any exception is swallowed, and whatever was built so far is returned, possibly an empty
    ''' string.
    ''' </summary>
    Private Function GetCollectorTableName(ByVal strTableName As String)
        Dim strTableConnection As String = String.Empty
        Dim strCollectorInfoDBName As String = String.Empty
        Try
            Select Case strTableName
                Case "DataCollector"
                    strCollectorInfoDBName = "CollectorInfo"
            End Select
            strTableConnection = ADConnectionManager.GetSQLTablesName() & IIf(ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql, strCollectorInfoDBName, "")
        Catch ex As Exception
        End Try
        Return strTableConnection
    End Function

#Region "GetLogicalInformationForHost"

    ''' <summary>
    ''' diskSpaceReturned tells callers whether a disk with that name was found, because the size
    ''' outputs are left untouched when no object matches.
    ''' </summary>
    Private Sub GetLogicalDiskInformation(ByVal scope As ManagementScope, ByVal strDiskID As String, ByRef intDiskSize As Integer, ByRef intDiskFreeSpace As Integer, ByRef diskSpaceReturned As Boolean)
        Dim selectQuery As ObjectQuery
        Dim searcher As ManagementObjectSearcher
        Dim m1 As Management.ManagementObject

        diskSpaceReturned = False

        Try

            ' Backslashes and single quotes in the disk ID are escaped for the WQL string literal,
            ' and a Nothing ID becomes an empty name that matches no disk.
            selectQuery = New ObjectQuery("SELECT * FROM Win32_LogicalDisk" & _
                                            " WHERE Name='" & If(strDiskID, "").Replace("\", "\\").Replace("'", "\'") & "'")

            searcher = New ManagementObjectSearcher(scope, selectQuery)


            For Each m1 In searcher.Get()

                ' Bytes are divided by 1024^3 to give gigabytes. For example, 536870912000 bytes
                ' gives 500.
                intDiskSize = Convert.ToInt64(m1.Item("Size") / 1073741824)
                intDiskFreeSpace = Convert.ToInt64(m1.Item("FreeSpace") / 1073741824)
                diskSpaceReturned = True
            Next

        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetLogicalInformationForHost", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns a map from each Msvm_ComputerSystem ElementName to a readable state, built from the
    ''' EnabledState code. Codes not listed map to an empty string. On a query failure, the entries
    ''' gathered so far are returned after the error is logged.
    ''' </summary>
    Function GetVMState(ByVal scope As System.Management.ManagementScope)

        Dim objPath As ManagementPath = Nothing

        Dim VMState As String

        Dim VMStateCollection As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim Fc_ManagementScope As ManagementScope = Nothing

        Try
            VMStateCollection = New Dictionary(Of String, String)

            Dim ObjectQ As ObjectQuery = New System.Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem")
            Dim M_objEnumByQ As ManagementObjectSearcher = New ManagementObjectSearcher(scope, ObjectQ)
            Dim M_objMORByQ As ManagementObjectCollection = M_objEnumByQ.Get()

            For Each M_objItemByQ As ManagementObject In M_objMORByQ

                Dim statenumber = M_objItemByQ("EnabledState").ToString()

                Select Case statenumber
                    Case "2"
                        VMState = "Running"
                    Case "3"
                        VMState = "Turned off"
                    Case "4"
                        VMState = "Shutting Down"
                    Case "32768"
                        VMState = "Paused"
                    Case "32769"
                        VMState = "Saved"
                    Case "32770"
                        VMState = "Starting"
                    Case "32773"
                        VMState = "Saving"
                    Case "32774"
                        VMState = "Stopping"
                    Case "32776"
                        VMState = "Pausing"
                    Case "32777"
                        VMState = "Resuming"
                    Case Else
                        VMState = ""
                End Select


                ' A second VM with the same ElementName replaces the state stored for the earlier
                ' one.
                VMStateCollection(M_objItemByQ("ElementName").ToString()) = VMState

            Next

        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetVMState", "")
        End Try

        Return VMStateCollection

    End Function
    ''' <summary>
    ''' The task, VM list, host and domain are stored on the instance before any collector starts,
    ''' so both collectors see the same values.
    ''' </summary>
    Public Sub CollectPerformanceCounterforHost(ByVal strTaskName As String, ByVal strDomainName As String, _
                                                         ByVal strDatabaseName As String, ByVal strHostName As String, _
                                                         ByVal strUserName As String, ByVal strPassword As String, _
                                                          ByVal lstVM As List(Of String), ByVal lstCounterPath As List(Of String), _
                                                          ByVal lstCounterInstance As List(Of CounterInstance), ByVal Dcounterlist As Dictionary(Of String, String), ByVal lstVMSummaryCounter As List(Of String))

        Try
            Me._taskName = strTaskName
            Me._vmNames = lstVM
            Me.HostName = strHostName
            Me.DomainName = strDomainName

            ' Both lists are non-empty here, so the two collectors run as parallel tasks, and
            ' WaitAll blocks until both finish. An exception in either task reaches the Catch
            ' below as an AggregateException. When only one list has entries, that collector runs
            ' on the calling thread, and when neither does, nothing runs.
            If lstVMSummaryCounter.Count > 0 And lstCounterPath.Count > 0 Then

                Dim _t1 As Task = Task.Factory.StartNew(Sub() Me.CollectCountersFromHost(strHostName, lstCounterPath, lstCounterInstance, False, strUserName, strPassword, lstVM, Dcounterlist, strDatabaseName))
                Dim _t2 As Task = Task.Factory.StartNew(Sub() Me.CollectVMSummaryInformation(lstVMSummaryCounter, lstVM, strDatabaseName, strUserName, strPassword))
                Task.WaitAll(_t1, _t2)

            ElseIf lstCounterPath.Count > 0 Then

                Me.CollectCountersFromHost(strHostName, lstCounterPath, lstCounterInstance, False, strUserName, strPassword, lstVM, Dcounterlist, strDatabaseName)

            ElseIf lstVMSummaryCounter.Count > 0 Then

                Me.CollectVMSummaryInformation(lstVMSummaryCounter, lstVM, strDatabaseName, strUserName, strPassword)

            End If

        Catch ex As Exception
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "CollectPerformanceCounterforHost", "")
        End Try

    End Sub

End Class
