' Gathers the memory settings of every snapshot of one VM on a Hyper-V host and appends one row
' per snapshot to the snapshot memory table of the report database. The host must answer a ping
' and be recognised as a Hyper-V host. A WMI scope is then chosen by Windows version and
' connected, and the host must report at least one VM before any database work starts. Snapshots
' are listed through the scope, and each snapshot's memory settings are read by name and written
' through an ADO recordset opened for either the Jet or the SQL back end. Progress and status text
' go to the shared processing dialog, and every path ends in the Finally block that closes the
' recordset and connection.
Imports System.Management

Imports Hyper_V_Suite_Common

Imports HyperVCommonUtilities


Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Reads the host, domain and VM names from the class fields, and writes its results to the
    ''' database given by the connection string rather than returning them; failures are logged, not
    ''' thrown.
    ''' </summary>
    Private Sub GetSnapshotsMemoryReportForVM(ByVal sqlConnectionString As String)

        Dim adoDBConn As Object = Nothing
        Dim adoRecordset As Object = Nothing
        Dim strPreviousValueOfVmName, strFileSystemObjectCollected As String
        Dim blnConnected, blnOpenRecordSet, blnDynamicMemoryEnabled As Boolean
        Dim intCounter, intMaxCount As Integer
        Dim ulngMaxMemory, ulngMinMemory, ulngStartUpMemory As ULong
        Dim ulngMemoryBuf As UInteger
        Dim uliMemoryWeight As UInteger
        Dim strMemoryUnits As String
        Dim strCollectionKey, strCloudDomainName, strCloudHostName, strVmName As String
        Dim strConnectionStatus As String
        Dim vmSnapshotCollection As New Dictionary(Of String, String)
        Dim blnIsClustered As Boolean
        Dim strWindowsVersion As String
        Dim vms As ManagementBaseObject()
        Dim mgmtScope As ManagementScope
        Dim objVmManagePath As ManagementPath
        Try
            mgmtScope = Nothing
            objVmManagePath = Nothing

            strCloudHostName = mstrHostName
            strCloudDomainName = mstrDomainName
            strVmName = mstrVMName
            strCollectionKey = String.Empty
            strConnectionStatus = String.Empty
            strPreviousValueOfVmName = String.Empty
            strFileSystemObjectCollected = String.Empty
            ulngMaxMemory = 0
            ulngMinMemory = 0
            ulngStartUpMemory = 0
            uliMemoryWeight = 0
            ulngMemoryBuf = 0
            strMemoryUnits = String.Empty
            strWindowsVersion = String.Empty

            Dim timeout As Int64 = 0


            'Ping the Host Computer
            If (Utilities.IsHostPinging(strCloudHostName, timeout) = True) Then

                'Logic to detect whether Host computer is Hyper-V System are not and connect to it
                If (Utilities.IsHostingComputerSystem(strCloudHostName, mstrUserName, mstrPassword, strCloudDomainName) = True) Then
                    strWindowsVersion = Utilities.GetWindowsVersion(strCloudHostName, mstrUserName, mstrPassword)
                    ' Version strings beginning with 6.0 or 6.1 use the root\virtualization
                    ' namespace; every other version uses root\virtualization\v2, e.g. "6.3.9600"
                    ' takes the v2 path.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        mgmtScope = New System.Management.ManagementScope("\\" & strCloudHostName & "\root\virtualization")
                        blnIsClustered = False
                    Else
                        mgmtScope = New System.Management.ManagementScope("\\" & strCloudHostName & "\root\virtualization\v2")
                        blnIsClustered = True
                    End If
                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not this machine, since WMI refuses explicit credentials on
                    ' local connections. Because And does not short-circuit, all three tests
                    ' always run.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not strCloudHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        mgmtScope.Options.Username = mstrUserName
                        mgmtScope.Options.Password = mstrPassword
                    End If
                    mgmtScope.Connect()
                    ' If the scope fails to connect, no VM check is made and intMaxCount stays 0,
                    ' but the code still goes on to open the database.
                    If (mgmtScope.IsConnected) Then
                        ' Only whether the returned dictionary is non-empty is checked here; its
                        ' contents are not read later in this method.
                        vmSnapshotCollection = Utilities.GetVMState(strCloudHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If Not vmSnapshotCollection Is Nothing AndAlso vmSnapshotCollection.Count > 0 Then
                            ' One VM is processed, so the progress bar has a single step.
                            intMaxCount = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strCloudHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                            Exit Sub
                        End If
                    End If
                Else
                    WriteToLog(Err.Number, "Computer is not a Hyper-V host -" & strCloudHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                    Exit Sub
                End If
            Else
                'Error -- Unable to Bind
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strCloudHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(intMaxCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intCounter, intMaxCount)

            If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.Jet Then
                blnConnected = OpenConnection(adoDBConn, sqlConnectionString)
                ' The condition 1=2 matches no rows, so the recordset opens empty but carries the
                ' table's columns, ready for AddNew. The table name is prefixed by
                ' GetSQLTablesPrefixName using the Snapshots group and TimeStamp.
                blnOpenRecordSet = OpenRecordSet(adoRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", adoDBConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else 'The back end is SQL
                blnConnected = OpenDBConnectionEx(adoDBConn, sqlConnectionString)
                blnOpenRecordSet = OpenRecordsetEx(adoDBConn, adoRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")
            End If

            If blnConnected Then

                If blnOpenRecordSet Then
                    Try
                        ' GetInputState is nonzero when keyboard or mouse input is waiting in the
                        ' thread's queue, so DoEvents runs only then to keep the dialog
                        ' responsive.
                        If NativeMethods.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}" & "Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))

                        strCollectionKey = mstrVMName
                        ' Nothing is written when the VM name equals the host name
                        ' (case-insensitive) or when the report has been cancelled; the counter
                        ' below still advances.
                        If Not String.Equals(strCollectionKey, strCloudHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then
                            vms = Nothing
                            strConnectionStatus = ""

                            Try
                                ' An exception here is logged and swallowed, leaving vms as
                                ' Nothing, which produces the placeholder row below.
                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strCollectionKey, mgmtScope, vms)
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strCollectionKey, _
                                           "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                            End Try

                            If Not IsNothing(vms) Then
                                'Record the values in the Table tblSnapshotMemoryInfo
                                ulngMaxMemory = 0
                                ulngMinMemory = 0
                                ulngStartUpMemory = 0
                                blnDynamicMemoryEnabled = False
                                uliMemoryWeight = 0
                                ulngMemoryBuf = 0
                                strMemoryUnits = ""
                                For Each vm As ManagementBaseObject In vms
                                    'collect snapshot information
                                    Dim snapshotName As String = ""
                                    adoRecordset.AddNew()
                                    adoRecordset("Domain Name") = strCloudDomainName
                                    adoRecordset("Host Name") = strCloudHostName
                                    adoRecordset("VM Name") = strCollectionKey
                                    adoRecordset("Snapshot Name") = vm.Item("ElementName")
                                    ' The snapshot's ElementName is also the key used to look up
                                    ' its memory settings in the next call.
                                    snapshotName = vm.Item("ElementName")
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotMemoryInformation(snapshotName, mgmtScope, ulngMaxMemory, ulngMinMemory, ulngStartUpMemory, blnDynamicMemoryEnabled, ulngMemoryBuf, uliMemoryWeight, strMemoryUnits)

                                    ' The WMI unit "byte * 2^20" is shown as MB; any other unit
                                    ' string is kept as returned. For example, a startup value of
                                    ' 1024 in that unit is stored as "1024 MB".
                                    If String.Equals(strMemoryUnits, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                        strMemoryUnits = "MB"
                                    End If
                                    adoRecordset("Startup Memory") = ulngStartUpMemory.ToString + " " + strMemoryUnits
                                    ' Boolean.ToString stores "True" or "False".
                                    adoRecordset("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                                    adoRecordset("Minimum Memory") = ulngMinMemory.ToString + " " + strMemoryUnits
                                    adoRecordset("Maximum Memory") = ulngMaxMemory.ToString + " " + strMemoryUnits
                                    adoRecordset("Memory Buffer") = ulngMemoryBuf.ToString + " " + strMemoryUnits
                                    ' Weight is a relative number, so no unit is appended.
                                    adoRecordset("Memory Weight") = uliMemoryWeight.ToString()
                                    ' Local time of the write, not the snapshot's creation time.
                                    adoRecordset("Status Recorded as on") = System.DateTime.Now
                                    ' Update commits this row before the next AddNew starts
                                    ' another.
                                    adoRecordset.Update()
                                Next
                            Else
                                ' When no snapshot list was obtained, a single row with blank
                                ' values still records the VM in the table.
                                adoRecordset.AddNew()
                                adoRecordset("Domain Name") = strCloudDomainName
                                adoRecordset("Host Name") = strCloudHostName
                                adoRecordset("VM Name") = strCollectionKey
                                adoRecordset("Snapshot Name") = ""
                                adoRecordset("Startup Memory") = ""
                                adoRecordset("Dynamic Memory Enabled") = ""
                                adoRecordset("Minimum Memory") = ""
                                adoRecordset("Maximum Memory") = ""
                                adoRecordset("Memory Buffer") = ""
                                adoRecordset("Memory Weight") = ""
                                adoRecordset("Status Recorded as on") = System.DateTime.Now
                                adoRecordset.Update()
                            End If


                        End If
                        ' The counter advances even when the VM was skipped, so the progress bar
                        ' always completes its single step.
                        intCounter = intCounter + 1
                        objProcessingDlg.SetProgress(intCounter, intMaxCount)

                    Catch ex As Exception
                        ' Errors while writing rows are logged here so that the recordset and
                        ' connection are still closed below.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                    End Try

                    ' The close helper must match the back end used to open the recordset.
                    If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.Jet Then
                        CloseRecordset(adoRecordset, True)

                    Else 'The back end is SQL
                        CloseRecordsetEx(adoRecordset)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.Jet Then
                    CloseConnection(adoDBConn)
                Else 'The back end is SQL
                    CloseDBConnectionEx(adoDBConn)
                End If
            End If
        Catch ex As Exception
            ' Errors from the host checks, the WMI connection or opening the database are logged
            ' here instead of being thrown to the caller.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
        Finally
            ' The same closes run on every exit, including the early Exit Sub paths, where
            ' adoRecordset and adoDBConn are still Nothing.
            If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.Jet Then
                CloseRecordset(adoRecordset, True)
            Else 'The back end is SQL
                CloseRecordsetEx(adoRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.Jet Then
                CloseConnection(adoDBConn)
            Else 'The back end is SQL
                CloseDBConnectionEx(adoDBConn)
            End If
        End Try
    End Sub

End Class
