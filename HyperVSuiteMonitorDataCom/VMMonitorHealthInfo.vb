' Collects per-VM summary metrics from a Hyper-V host over WMI and writes them as rows into a
' summary table. CollectVMSummaryInformation opens the database connection and an empty recordset,
' chooses the WMI namespace from the host's Windows version, connects, then for each VM gathers
' memory values through CollectMemoryInformation, CPU and memory figures through
' VMSummaryInformation, and disk sizes through CollectHardDiskInformation. Each step zeroes or
' blanks any value whose counter name is absent from lstCounters, and zero or empty values are
' left out of the written row. Connection and recordset are closed in Finally by the same backend
' test that opened them.
Imports System.Management
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMMonitor
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' lstCounters decides which columns get filled; every VM in lstVMNames gets at least one row
    ''' unless an error escapes the inner Try. strDatabasePath is used only when BackEndDatabase is
    ''' nonzero, since the zero branch replaces it.
    ''' </summary>
    Private Sub CollectVMSummaryInformation(ByVal lstCounters As List(Of String), ByVal lstVMNames As List(Of String), ByVal strDatabasePath As String, ByVal strUserName As String, ByVal strPassword As String)
        Dim intSummaryValue As Integer
        Dim blnConnectionOpened, blnIsV2 As Boolean
        Dim lstHardDisks As List(Of HardDiskInformation)
        Dim ulngMaximumMemory, ulngMemoryDemand As ULong
        Dim ulngMinimumMemory As ULong
        Dim ushrtSummaryValue As UShort
        Dim objConnection, objRecordset As Object
        Dim ushrtCPUUsage As UShort
        Dim blnRecordsetOpened As Boolean
        Dim objScope As ManagementScope = Nothing
        Dim ulngStartupMemory As ULong
        Dim strSummaryValue, strAvailableMemory, strAssignedMemory As String
        Dim strWindowsVersion As String = String.Empty
        objConnection = Nothing
        objRecordset = Nothing
        blnConnectionOpened = False
        blnRecordsetOpened = False
        strAssignedMemory = String.Empty
        strAvailableMemory = String.Empty
        strSummaryValue = String.Empty
        intSummaryValue = 0
        ushrtSummaryValue = 0
        ushrtCPUUsage = 0
        Dim strVMNameArray As String() = Nothing
        blnIsV2 = False
        ulngMaximumMemory = 0
        ulngMinimumMemory = 0
        ulngStartupMemory = 0
        lstHardDisks = New List(Of HardDiskInformation)
        ulngMemoryDemand = 0
        Try
            ' Backend 0 uses a collector file path built from HostName and the current path. Any
            ' other backend uses the passed path and a table name made from the collector table
            ' name plus _taskName.
            If ADConnectionManager.BackEndDatabase = 0 Then
                strDatabasePath = ""
                strDatabasePath = CStr(Me.GetCollectorListPath(HostName, "DataCollector", mGlob.CurrentPath("", True)))
                blnConnectionOpened = mGlob.OpenConnection(objConnection, strDatabasePath)
                ' The "where 1=2" filter returns no rows, so the recordset only supplies the table
                ' schema for AddNew and existing rows are never loaded.
                blnRecordsetOpened = mGlob.OpenRecordSet(objRecordset, "select * from tblVMSummaryMonitor where 1=2", objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = mGlob.OpenDBConnectionEx(objConnection, strDatabasePath)
                blnRecordsetOpened = mGlob.OpenRecordsetEx(objConnection, objRecordset, CStr("select * from [" & GetCollectorTableName("DataCollector") & _taskName & "_tblVMSummaryMonitor] where 1=2"))
            End If
            ' If either open fails, nothing is collected, but Finally still runs both close calls.
            If blnConnectionOpened Then
                If blnRecordsetOpened Then
                    strWindowsVersion = mGlob.GetWindowsVersion(HostName, strUserName, strPassword)
                    ' Versions starting with 6.0 or 6.1 use the older root\virtualization
                    ' namespace and the rest use v2. blnIsV2 is later passed to
                    ' CollectHardDiskInformation so that the disk queries match the namespace.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objScope = New ManagementScope("\\" & HostName & "\root\virtualization")
                        blnIsV2 = False
                    Else
                        objScope = New ManagementScope("\\" & HostName & "\root\virtualization\v2")
                        blnIsV2 = True
                    End If
                    ' Credentials are set only when both are non-empty and the host is not this
                    ' machine, because WMI rejects explicit credentials on local connections.
                    If Not String.IsNullOrEmpty(strUserName) And Not String.IsNullOrEmpty(strPassword) And Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = strUserName
                        objScope.Options.Password = strPassword
                    End If
                    objScope.Connect()
                    If objScope.IsConnected Then
                        ' Each VM's numeric values are reset first, so a helper that fails part
                        ' way cannot leave the previous VM's numbers in this VM's row.
                        For Each strVMName As String In lstVMNames
                            ' The summary call takes an array of VM names, so each VM is passed
                            ' alone in a one-element array.
                            strVMNameArray = New String() {strVMName}
                            ulngMaximumMemory = 0
                            ulngMinimumMemory = 0
                            ulngStartupMemory = 0
                            ushrtCPUUsage = 0
                            ulngMemoryDemand = 0
                            strAssignedMemory = ""
                            ' Fills the three memory values by reference, already zeroed for
                            ' counters that were not requested.
                            CollectMemoryInformation(objScope, lstCounters, strVMName, ulngMaximumMemory, ulngMinimumMemory, ulngStartupMemory)
                            ' Errors from the summary call or the demand arithmetic are swallowed,
                            ' so the VM still gets a row and later VMs are still processed. Values
                            ' set before the failure are kept.
                            Try
                                ' After this call the loop uses only strAssignedMemory,
                                ' strAvailableMemory and ushrtCPUUsage. The other outputs are
                                ' ignored.
                                VMSummaryInformation.GetSummaryInformation(strVMNameArray, objScope, "", "", "", strAssignedMemory, strAvailableMemory, strSummaryValue, intSummaryValue, ushrtSummaryValue, ushrtCPUUsage, "")
                                ' Zeroing an unrequested value makes the row-building checks below
                                ' skip its column.
                                If Not lstCounters.Contains("CPU Usage %") Then
                                    ushrtCPUUsage = 0
                                End If
                                If Not lstCounters.Contains("Memory Demand (MB)") Then
                                    ulngMemoryDemand = 0
                                Else
                                    ' Demand is assigned memory times the share not available. For
                                    ' example, 4096 MB assigned with 25 available gives 4096 * 75
                                    ' / 100 = 3072 MB. If the host gives no assigned memory, CDbl
                                    ' throws and demand stays 0.
                                    ulngMemoryDemand = CULng(CDbl(strAssignedMemory) * (100 - CDbl(strAvailableMemory)) / 100)
                                End If
                                ' Blanking assigned memory comes after the demand calculation,
                                ' because demand needs the assigned figure even when only demand
                                ' is requested.
                                If Not lstCounters.Contains("Assigned Memory (MB)") Then
                                    strAssignedMemory = ""
                                End If
                            Catch ex As Exception
                            End Try
                            ' lstHardDisks is declared outside the loop and shared by all VMs, so
                            ' it is cleared before each fill to keep one VM's disks out of another
                            ' VM's rows.
                            If lstCounters.Contains("Maximum Disk Size (GB)") Or lstCounters.Contains("Current Disk Size (GB)") Then
                                lstHardDisks.Clear()
                                CollectHardDiskInformation(objScope, blnIsV2, strVMName, lstCounters, lstHardDisks)
                            End If
                            ' One row is written per disk, each repeating the VM-level values.
                            ' With no disks, a single row without disk columns is written.
                            If lstHardDisks.Count > 0 Then
                                For Each objHardDisk As HardDiskInformation In lstHardDisks
                                    objRecordset.AddNew()
                                    objRecordset("Domain Name") = DomainName
                                    objRecordset("Host Name") = HostName
                                    objRecordset("VM Name") = strVMName
                                    ' A zero is treated as not requested or not available and
                                    ' leaves the column unset. A real CPU usage of 0 % is
                                    ' therefore not recorded either.
                                    If ushrtCPUUsage <> 0 Then
                                        objRecordset("CPU Usage %") = ushrtCPUUsage
                                    End If
                                    If ulngStartupMemory <> 0 Then
                                        objRecordset("Start Up Memory (MB)") = ulngStartupMemory
                                    End If
                                    If ulngMinimumMemory <> 0 Then
                                        objRecordset("Minimum Memory (MB)") = ulngMinimumMemory
                                    End If
                                    If ulngMaximumMemory <> 0 Then
                                        objRecordset("Maximum Memory (MB)") = ulngMaximumMemory
                                    End If
                                    If Not String.IsNullOrEmpty(strAssignedMemory) Then
                                        objRecordset("Assigned Memory (MB)") = Convert.ToDouble(strAssignedMemory)
                                    End If
                                    If ulngMemoryDemand <> 0 Then
                                        objRecordset("Memory Demand (MB)") = ulngMemoryDemand
                                    End If
                                    objRecordset("Hard Disk Name") = objHardDisk.strHardDiskName
                                    If objHardDisk.CurrentFileSize <> 0 Then
                                        objRecordset("Current Disk Size (GB)") = objHardDisk.CurrentFileSize
                                    End If
                                    If objHardDisk.MaximumFileSize <> 0 Then
                                        objRecordset("Maximum Disk Size (GB)") = objHardDisk.MaximumFileSize
                                    End If
                                    ' The timestamp is read for each row, so the disk rows of one
                                    ' VM can differ slightly.
                                    objRecordset("Time Stamped Recorded") = DateTime.Now
                                    objRecordset.Update()
                                Next
                            Else
                                ' Row for a VM with no disk entries: either no disk counter was
                                ' requested or the disk lookup produced nothing.
                                objRecordset.AddNew()
                                objRecordset("Domain Name") = DomainName
                                objRecordset("Host Name") = HostName
                                objRecordset("VM Name") = strVMName
                                If ushrtCPUUsage <> 0 Then
                                    objRecordset("CPU Usage %") = ushrtCPUUsage
                                End If
                                If ulngStartupMemory <> 0 Then
                                    objRecordset("Start Up Memory (MB)") = ulngStartupMemory
                                End If
                                If ulngMinimumMemory <> 0 Then
                                    objRecordset("Minimum Memory (MB)") = ulngMinimumMemory
                                End If
                                If ulngMaximumMemory <> 0 Then
                                    objRecordset("Maximum Memory (MB)") = ulngMaximumMemory
                                End If
                                If Not String.IsNullOrEmpty(strAssignedMemory) Then
                                    objRecordset("Assigned Memory (MB)") = Convert.ToDouble(strAssignedMemory)
                                End If
                                If ulngMemoryDemand <> 0 Then
                                    objRecordset("Memory Demand (MB)") = ulngMemoryDemand
                                End If
                                objRecordset("Time Stamped Recorded") = DateTime.Now
                                objRecordset.Update()
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any error that reaches here is logged with Err.Number and the message, and the
            ' remaining VMs are skipped.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetVMSummaryInformation", "")
        Finally
            ' Closing follows the same BackEndDatabase test as opening, and runs even when the
            ' open failed.
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseRecordset(objRecordset, True)
            Else
                mGlob.CloseRecordsetEx(objRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds one HardDiskInformation per virtual disk path of the VM, with sizes converted from
    ''' bytes to GB by dividing by 1073741824 (2^30). For example, 42949672960 bytes gives 40. CLng
    ''' rounds half to even, so 2.5 GB stores 2, and a disk under 0.5 GB becomes 0 and is omitted
    ''' from the row. Entries are appended, so the caller clears the list first.
    ''' </summary>
    Private Sub CollectHardDiskInformation(ByVal objScope As ManagementScope, ByVal blnIsV2 As Boolean, ByVal strVMName As String, ByVal lstCounters As List(Of String), ByRef lstHardDisks As List(Of HardDiskInformation))
        Dim lngCurrentSize, lngMaximumSize As Long
        Dim strHardDiskName As String
        ' The path list stays Nothing until the path lookup fills it. If it is still Nothing, the
        ' For Each throws and the Catch logs the error.
        Dim lstDiskPaths As List(Of String) = Nothing
        strHardDiskName = ""
        Try
            ' The v2 namespace and the older namespace each need their own path and settings
            ' queries.
            If blnIsV2 Then
                VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objScope, lstDiskPaths)
                For Each strDiskPath As String In lstDiskPaths
                    ' The name and both sizes are reused across iterations, and each call
                    ' overwrites them with the current disk's values.
                    VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objScope, strDiskPath, strHardDiskName, "", "", "", lngMaximumSize, "", lngCurrentSize)
                    ' An unrequested size is forced to 0 so that its column is left out of the
                    ' row.
                    If lstCounters.Contains("Maximum Disk Size (GB)") Then
                        If lngMaximumSize <> 0 Then
                            lngMaximumSize = CLng(lngMaximumSize / 1073741824.0)
                        End If
                    Else
                        lngMaximumSize = 0
                    End If
                    If lstCounters.Contains("Current Disk Size (GB)") Then
                        If lngCurrentSize <> 0 Then
                            lngCurrentSize = CLng(lngCurrentSize / 1073741824.0)
                        End If
                    Else
                        lngCurrentSize = 0
                    End If
                    ' Each disk is added with its name and the converted sizes.
                    lstHardDisks.Add(New HardDiskInformation() With {.strHardDiskName = strHardDiskName, .CurrentFileSize = lngCurrentSize, .MaximumFileSize = lngMaximumSize})
                Next
            Else
                ' The older namespace uses the ForV variants of the same two lookups, followed by
                ' the same conversion.
                VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objScope, lstDiskPaths)
                For Each strDiskPath As String In lstDiskPaths
                    VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objScope, strDiskPath, strHardDiskName, "", "", "", lngMaximumSize, "", lngCurrentSize)
                    If lstCounters.Contains("Maximum Disk Size (GB)") Then
                        If lngMaximumSize <> 0 Then
                            lngMaximumSize = CLng(lngMaximumSize / 1073741824.0)
                        End If
                    Else
                        lngMaximumSize = 0
                    End If
                    If lstCounters.Contains("Current Disk Size (GB)") Then
                        If lngCurrentSize <> 0 Then
                            lngCurrentSize = CLng(lngCurrentSize / 1073741824.0)
                        End If
                    Else
                        lngCurrentSize = 0
                    End If
                    lstHardDisks.Add(New HardDiskInformation() With {.strHardDiskName = strHardDiskName, .CurrentFileSize = lngCurrentSize, .MaximumFileSize = lngMaximumSize})
                Next
            End If
        Catch ex As Exception
            ' Disks already added before the error stay in the list, and the caller still writes
            ' rows for them.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetVMHardDiskInformation", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only the three ByRef memory values reach the caller. The dynamic-memory flag, the two
    ''' integer values and the string from GetMemoryInformation are discarded. Values whose counters
    ''' are not requested are zeroed. On failure, the values keep whatever was set before the throw,
    ''' which is 0 here because the caller resets them for each VM.
    ''' </summary>
    Private Sub CollectMemoryInformation(ByVal objScope As ManagementScope, ByVal lstCounters As List(Of String), ByVal strVMName As String, ByRef ulngMaximumMemory As ULong, ByRef ulngMinimumMemory As ULong, ByRef ulngStartupMemory As ULong)
        Dim strMemoryValue As String
        Dim blnDynamicMemory As Boolean
        Dim uintMemoryValue1, uintMemoryValue2 As UInteger
        Dim strVMNameArray As String() = Nothing
        blnDynamicMemory = False
        uintMemoryValue1 = 0
        uintMemoryValue2 = 0
        strMemoryValue = String.Empty
        Try
            strVMNameArray = New String() {strVMName}
            ' The VM name is passed as a one-element array, matching the summary call.
            VMSummaryInformation.GetMemoryInformation(strVMNameArray, objScope, ulngMaximumMemory, ulngMinimumMemory, ulngStartupMemory, blnDynamicMemory, uintMemoryValue2, uintMemoryValue1, strMemoryValue)
            If Not lstCounters.Contains("Start Up Memory (MB)") Then
                ulngStartupMemory = 0
            End If
            If Not lstCounters.Contains("Minimum Memory (MB)") Then
                ulngMinimumMemory = 0
            End If
            If Not lstCounters.Contains("Maximum Memory (MB)") Then
                ulngMaximumMemory = 0
            End If
        Catch ex As Exception
            ' Memory errors are logged under their own method label and do not stop the caller's
            ' row for this VM.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetVMMemoryInformation", "")
        End Try
    End Sub

End Class
