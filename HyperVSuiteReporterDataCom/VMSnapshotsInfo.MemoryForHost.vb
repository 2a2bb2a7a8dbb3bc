' Collects the memory settings of every snapshot of each virtual machine on one Hyper-V host and
' appends them as rows to the snapshot memory table. The host is pinged and checked first, then a
' WMI scope is chosen from the host's Windows version and connected, and the VM list fetched
' through it sets the progress total. A database connection and an empty recordset are opened with
' the helper pair that matches the back-end type. Each VM is then looped over to write rows, and
' the Finally block closes both again. Host name, domain, credentials, progress dialog, tab name
' and TimeStamp come from class state, not parameters.
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common
Imports System.Runtime.InteropServices

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Reports failures only through WriteToLog and never throws to the caller; strConnectionString
    ''' is used only to open the database connection.
    ''' </summary>
    Private Sub GetSnapshotsMemoryReportForHost(ByVal strConnectionString As String)
        Dim blnSQLDB As Boolean
        Dim lngRetVal As Integer
        Dim intCurrentCount As Integer
        Dim intTotalItemsToProcess As Integer
        Dim lngMaxMemorySize As ULong
        Dim lngMinMemorySize As ULong
        Dim lngStartupMemorySize As ULong
        Dim uintMemoryBuffer As UInteger
        Dim lngMemoryWeight As UInteger
        Dim blnDynamicMemoryEnabled As Boolean
        Dim strMemoryUnit As String
        Dim objADOCn As Object = Nothing
        Dim objADORs As Object = Nothing
        Dim objMgmt As Object = Nothing
        Dim blnADOCn As Boolean = False
        Dim blnADORs As Boolean = False
        Dim VMEnumerator As Object
        Dim strVMName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strDomainName As String
        Dim strSnapshotName As String = String.Empty
        Dim strVMId As String = Nothing
        Dim strVirtualSystemType As String = String.Empty
        Dim objVMSnapShots() As System.Management.ManagementBaseObject
        ' Keys are VM names; this empty dictionary is replaced by the result of GetVMState once
        ' the scope connects.
        Dim strVMIdentifiers As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ' 2008 R2 Hyper-V Related Variable
        Dim strManagementPath As System.Management.ManagementPath = Nothing
        Dim objManagementScope As System.Management.ManagementScope = Nothing
        Dim lngPing As Long
        Dim strUserName, strPassword As String
        Dim lngTimeout As ULong
        Dim blnIs2008HyperV As Boolean
        Dim strHostOSVersion As String = String.Empty
        Dim objVMEntry As KeyValuePair(Of String, String)
        Dim objException As Exception
        Dim objVMSnapshotMemorySettings As System.Management.ManagementBaseObject
        Try

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            lngPing = 0

            ' Bind to Computer using management object.
            If WMIHelper.IsHostPinging(strHostName, lngPing) Then
                If WMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strHostOSVersion = WMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Versions beginning "6.0" or "6.1" use the root\virtualization namespace, for
                    ' example "6.1.7601" gives \\host\root\virtualization, while any other
                    ' version, such as "10.0.17763", uses root\virtualization\v2.
                    If strHostOSVersion.StartsWith("6.0") Or strHostOSVersion.StartsWith("6.1") Then
                        ' OS is 2008, So it is 2008 R2 Hyper-V
                        objManagementScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIs2008HyperV = False
                    Else
                        objManagementScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIs2008HyperV = True
                    End If

                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not this machine, because WMI refuses explicit credentials on
                    ' local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    objManagementScope.Connect()
                    If objManagementScope.IsConnected Then
                        ' The number of entries returned here becomes the progress-bar maximum.
                        strVMIdentifiers = WMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strHostOSVersion, "", Nothing)
                        If strVMIdentifiers IsNot Nothing AndAlso strVMIdentifiers.Count > 0 Then
                            intTotalItemsToProcess = strVMIdentifiers.Count()
                        Else
                            ' Exit Sub still runs the Finally block, so the close helpers are
                            ' called even though nothing was opened.
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' A host that does not answer the ping is logged and skipped without touching the
                ' database.
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                Exit Sub
            End If
            ' If the host check or the connect fails, the total stays 0 and strVMIdentifiers stays
            ' the empty dictionary, so the loop below writes no rows.
            objProcessingDlg.SetMaxProgressBarValue(intTotalItemsToProcess)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(intCurrentCount, intTotalItemsToProcess)

            '/                     if we are using non SQL DB then open connection once
            If ADConnectionManager.BackEndDatabase = e_BackEndDatabase.Access Then
                blnADOCn = OpenConnection(objADOCn, strConnectionString)
                ' The condition 1=2 never matches, so the recordset opens with the table's columns
                ' but no rows and serves only as a target for AddNew; the table name is prefixed
                ' by GetSQLTablesPrefixName from "Snapshots" and TimeStamp.
                blnADORs = OpenRecordSet(objADORs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", objADOCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnADOCn = OpenDBConnectionEx(objADOCn, strConnectionString)
                blnADORs = OpenRecordsetEx(objADOCn, objADORs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")
            End If

            If blnADOCn Then
                If blnADORs Then

                    Try
                        ' GetInputState returns nonzero when keyboard or mouse input is waiting in
                        ' the thread's queue, and DoEvents then pumps messages so the progress
                        ' dialog can repaint; this check runs once, before the loop starts.
                        If NativeMethods.GetInputState() <> 0 Then
                            ' Use this since we are a EXE
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' Now Go through each VM.
                        For Each objVMEntry In strVMIdentifiers
                            strVMName = objVMEntry.Key
                            ' An entry whose name equals the host name, ignoring case, writes no
                            ' row but still advances the progress count below.
                            If Not (String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase)) Then
                                objVMSnapShots = Nothing
                                strVirtualSystemType = "Microsoft:Hyper-V:Snapshot:Realized"
                                Try
                                    ' A failure here is logged for that VM only; objVMSnapShots
                                    ' stays Nothing, so the VM still gets a placeholder row.
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objManagementScope, objVMSnapShots)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                                End Try

                                ' With a snapshot collection, one row is added per snapshot; with
                                ' Nothing, a single row with empty memory fields is added for the
                                ' VM.
                                If Not IsNothing(objVMSnapShots) Then
                                    ' These are reset once per VM, before the snapshot loop, not
                                    ' before each snapshot.
                                    lngMaxMemorySize = 0
                                    lngMinMemorySize = 0
                                    lngStartupMemorySize = 0
                                    blnDynamicMemoryEnabled = False
                                    uintMemoryBuffer = 0
                                    lngMemoryWeight = 0
                                    strMemoryUnit = ""
                                    For Each objVMSnapshot As System.Management.ManagementBaseObject In objVMSnapShots
                                        strVMId = ""
                                        objADORs.AddNew()
                                        objADORs("Domain Name") = strDomainName
                                        objADORs("Host Name") = strHostName
                                        objADORs("VM Name") = strVMName
                                        objADORs("Snapshot Name") = objVMSnapshot("ElementName")
                                        ' The snapshot's ElementName is passed as the identifier
                                        ' to GetSnapshotMemoryInformation together with the memory
                                        ' variables whose values are written to the row below.
                                        strVMId = objVMSnapshot("ElementName")
                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotMemoryInformation(strVMId, objManagementScope, lngMaxMemorySize, lngMinMemorySize, lngStartupMemorySize, blnDynamicMemoryEnabled, uintMemoryBuffer, lngMemoryWeight, strMemoryUnit)
                                        ' The WMI unit "byte * 2^20" means units of 2^20 bytes and
                                        ' is shown as "MB", so a startup size of 1024 is stored as
                                        ' "1024 MB"; any other unit text is appended unchanged.
                                        If String.Equals(strMemoryUnit, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                            strMemoryUnit = "MB"
                                        End If
                                        objADORs("Startup Memory") = lngStartupMemorySize.ToString & " " & strMemoryUnit
                                        objADORs("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                                        objADORs("Minimum Memory") = lngMinMemorySize.ToString & " " & strMemoryUnit
                                        objADORs("Maximum Memory") = lngMaxMemorySize.ToString & " " & strMemoryUnit
                                        objADORs("Memory Buffer") = uintMemoryBuffer.ToString & " " & strMemoryUnit
                                        ' Weight is a relative number, so no unit is appended.
                                        objADORs("Memory Weight") = lngMemoryWeight.ToString
                                        ' Each row gets its own local time stamp at the moment it
                                        ' is written.
                                        objADORs("Status Recorded as on") = Date.Now
                                        ' Update commits each row as soon as it is filled, so rows
                                        ' written before a later failure remain in the table.
                                        objADORs.Update()
                                    Next
                                Else
                                    ' Placeholder row that keeps a VM without snapshot data
                                    ' visible in the report, with every memory column set to an
                                    ' empty string.
                                    objADORs.AddNew()
                                    objADORs("Domain Name") = strDomainName
                                    objADORs("Host Name") = strHostName
                                    objADORs("VM Name") = strVMName
                                    objADORs("Snapshot Name") = ""
                                    objADORs("Startup Memory") = ""
                                    objADORs("Dynamic Memory Enabled") = ""
                                    objADORs("Minimum Memory") = ""
                                    objADORs("Maximum Memory") = ""
                                    objADORs("Memory Buffer") = ""
                                    objADORs("Memory Weight") = ""
                                    objADORs("Status Recorded as on") = Date.Now
                                    objADORs.Update()
                                End If
                            End If
                            ' The count advances for every dictionary entry, including the skipped
                            ' host entry, so it reaches intTotalItemsToProcess when the loop
                            ' completes.
                            intCurrentCount += 1
                            objProcessingDlg.SetProgress(intCurrentCount, intTotalItemsToProcess)
                        Next

                    Catch ex As Exception
                        ' An exception at this level stops the remaining VMs, but the recordset is
                        ' still closed right after.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                    End Try

                    ' Closing uses the helper that matches the back end, mirroring the way the
                    ' recordset was opened.
                    If ADConnectionManager.BackEndDatabase = e_BackEndDatabase.Access Then
                        CloseRecordset(objADORs, True)
                    Else
                        CloseRecordsetEx(objADORs)
                    End If

                End If

                ' The connection is closed only after its recordset, and only when the connection
                ' opened.
                If ADConnectionManager.BackEndDatabase = e_BackEndDatabase.Access Then
                    CloseConnection(objADOCn)
                Else
                    CloseDBConnectionEx(objADOCn)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
        Finally
            ' The Finally block closes the recordset and connection again on every path, including
            ' the early Exit Sub returns and exceptions caught above.
            If ADConnectionManager.BackEndDatabase = e_BackEndDatabase.Access Then
                CloseRecordset(objADORs, True)
            Else
                CloseRecordsetEx(objADORs)
            End If

            If ADConnectionManager.BackEndDatabase = e_BackEndDatabase.Access Then
                CloseConnection(objADOCn)
            Else
                CloseDBConnectionEx(objADOCn)
            End If
        End Try
    End Sub


End Class
