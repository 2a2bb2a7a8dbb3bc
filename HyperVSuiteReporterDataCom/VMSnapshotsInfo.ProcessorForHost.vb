' Collects processor settings for every snapshot of every virtual machine on one Hyper-V host and
' appends them as rows to the snapshot processor-info table. Control first checks that the host
' answers a ping and is a hosting system, then picks the WMI virtualization namespace from the
' host's Windows version, connects, and asks for a map of VM name to state. Only after that map is
' filled does it open an empty recordset on the table and walk the map, querying each VM's
' snapshots and adding one row per snapshot. It reads the host, domain, credentials, tab name,
' timestamp and progress dialog from shared class fields.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports System.Management


Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Get Processor Report"
    Private Sub GetSnapshotsProcessorReportForHost(ByVal pstrConnection As String)

        Dim lobjDb As Object = Nothing
        Dim lobjRs As Object = Nothing
        Dim lblnOpen As Boolean = False
        Dim lblnRsOpen As Boolean = False

        Dim lintCurrentVM As Integer
        Dim lintSnapshotCount As Integer

        Dim nprocessors As UInt16
        Dim vmMemory As UInt16

        Dim limit As UInt64
        Dim reservation As UInt64
        Dim weight As UInt32

        Dim lstrVMName As String
        Dim lstrDomainName As String
        Dim lstrComputerName As String
        Dim lvntVirtualMachines() As ManagementBaseObject
        Dim lvntSnapshotNames() As String

        Dim lstrSavedOn As String
        Dim lstrSnapshotTime As String
        Dim lstrSnapshotType As String
        Dim lstrNotes As String
        Dim lstrSnapshotSize As String
        Dim lstrMemory As String
        Dim lstrVMHDDsList As String
        Dim lstrProcessorType As String

        Dim lintProcessorCount As Int32

        Dim objRemoteScope As ManagementScope
        Dim strWindowsVersion As String
        Dim lintPing As Long

        ' Starts as an empty map, so if the host is not a hosting system or the scope fails to
        ' connect, the count stays 0 and the loop below writes no rows.
        Dim objSnapshotsCollection As Dictionary(Of String, String) = New Dictionary(Of String, String)

        lstrVMName = String.Empty
        lvntSnapshotNames = Nothing
        lstrVMHDDsList = String.Empty
        lstrSavedOn = String.Empty
        lstrSnapshotTime = String.Empty
        lstrSnapshotType = String.Empty
        lstrNotes = String.Empty
        lstrSnapshotSize = String.Empty
        lintProcessorCount = 0
        nprocessors = 0
        vmMemory = 0
        lstrMemory = String.Empty
        lstrProcessorType = String.Empty
        limit = 0
        reservation = 0
        weight = 0
        strWindowsVersion = String.Empty

        Try
            objRemoteScope = Nothing
            lstrComputerName = mstrHostName
            lstrDomainName = mstrDomainName
            lintPing = 0
            ' A host that does not answer the ping is logged and the method returns before any
            ' database work.
            If HyperVHelper.IsHostPinging(lstrComputerName, lintPing) Then

                If HyperVHelper.IsHostingComputerSystem(lstrComputerName, mstrUserName, mstrPassword, lstrDomainName) Then
                    strWindowsVersion = HyperVHelper.GetWindowsVersion(lstrComputerName, mstrUserName, mstrPassword)

                    ' The version string picks the namespace: "6.1.7601" starts with "6.1" and
                    ' uses root\virtualization, while "6.2.9200" or "6.3.9600" fall to
                    ' root\virtualization\v2.
                    If (strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1")) Then
                        objRemoteScope = New ManagementScope("\\" & lstrComputerName & "\root\virtualization")
                    Else
                        objRemoteScope = New ManagementScope("\\" & lstrComputerName & "\root\virtualization\v2")
                    End If

                    ' Credentials are set only when both user name and password are given and the
                    ' target is not this machine, because WMI rejects explicit credentials on
                    ' local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not lstrComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objRemoteScope.Options.Username() = mstrUserName
                        objRemoteScope.Options.Password() = mstrPassword
                    End If

                    objRemoteScope.Connect()

                    If objRemoteScope.IsConnected Then
                        ' The map is keyed by VM name with the VM's state as value; an empty or
                        ' missing map is logged and the method returns, so no table is opened.
                        objSnapshotsCollection = HyperVHelper.GetVMState(lstrComputerName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If objSnapshotsCollection IsNot Nothing AndAlso objSnapshotsCollection.Count > 0 Then
                            lintSnapshotCount = objSnapshotsCollection.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & lstrComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & lstrComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
                Exit Sub
            End If


            ' The progress bar is sized by the number of VM entries, and the counter starts at 0
            ' because it is never assigned before this point.
            objProcessingDlg.SetMaxProgressBarValue(lintSnapshotCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")

            objProcessingDlg.SetProgress(lintCurrentVM, lintSnapshotCount)

            ' BackEndDatabase 0 selects the OpenConnection/OpenRecordSet pair with explicit cursor
            ' settings; any other value uses the Ex helpers, and the same choice is repeated for
            ' every close.
            If ADConnectionManager.BackEndDatabase = 0 Then
                lblnOpen = OpenConnection(lobjDb, pstrConnection)
                ' The condition 1=2 matches no rows, so the recordset carries only the table's
                ' columns and AddNew can append without loading existing data.
                lblnRsOpen = OpenRecordSet(lobjRs, "select * " & _
                                                 "from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo " & _
                                                 "where 1=2", lobjDb, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else

                lblnOpen = OpenDBConnectionEx(lobjDb, pstrConnection)
                lblnRsOpen = OpenRecordsetEx(lobjDb, lobjRs, "select * " & _
                                                 "from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo " & _
                                                 "where 1=2")
            End If

            If lblnOpen Then
                If lblnRsOpen Then

                    Try
                        ' GetInputState is nonzero when mouse or keyboard input is waiting, so
                        ' DoEvents runs only then to let the dialog repaint; it is called once,
                        ' before the loop.
                        If NativeMethods.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        For Each kvpSnapshot As KeyValuePair(Of String, String) In objSnapshotsCollection

                            lstrVMName = kvpSnapshot.Key

                            ' An entry whose name equals the host name, ignoring case, writes no
                            ' row but still advances the progress counter below.
                            If Not String.Equals(lstrVMName, lstrComputerName, StringComparison.InvariantCultureIgnoreCase) Then

                                lvntVirtualMachines = Nothing
                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, lstrVMName))
                                ' A failure while fetching snapshots is logged and leaves the
                                ' array as Nothing, which sends this VM down the placeholder-row
                                ' branch instead of stopping the loop.
                                Try
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(lstrVMName, objRemoteScope, lvntVirtualMachines)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & lstrVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
                                End Try

                                If Not IsNothing(lvntVirtualMachines) Then

                                    ' One row is added per snapshot object returned for the VM;
                                    ' Update commits each row before the next AddNew.
                                    For Each objVCMWS As ManagementBaseObject In lvntVirtualMachines
                                        lobjRs.AddNew()
                                        lobjRs("Domain Name") = lstrDomainName
                                        lobjRs("Host Name") = lstrComputerName
                                        lobjRs("VM Name") = lstrVMName

                                        lobjRs("Snapshot Name") = objVCMWS("ElementName")

                                        lstrVMHDDsList = CStr(objVCMWS("ElementName"))
                                        ' The snapshot's ElementName is wrapped in a one-element
                                        ' array because GetSnapshotProcessInfo takes an array of
                                        ' names; its first element is also passed to the processor
                                        ' query.
                                        Dim temparray1(0) As String
                                        temparray1(0) = lstrVMHDDsList
                                        lvntSnapshotNames = temparray1

                                        ' Every output value is reset per snapshot so values
                                        ' filled in for an earlier snapshot cannot carry into this
                                        ' one.
                                        lstrSavedOn = ""
                                        lstrSnapshotTime = ""
                                        lstrSnapshotType = ""
                                        lstrNotes = ""
                                        lstrSnapshotSize = ""
                                        lintProcessorCount = 0
                                        nprocessors = 0
                                        vmMemory = 0
                                        lstrMemory = ""
                                        lstrProcessorType = ""
                                        limit = 0
                                        reservation = 0
                                        weight = 0

                                        ' Processor fields are read and written only when the VM's
                                        ' state is exactly "Running"; for any other state the row
                                        ' keeps just names and the timestamp.
                                        If kvpSnapshot.Value = "Running" Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapshotProcessInfo(lvntSnapshotNames, objRemoteScope, lstrSavedOn, lstrMemory, lstrSnapshotTime, lstrSnapshotType, lstrNotes, lstrSnapshotSize, lintProcessorCount, nprocessors, vmMemory, lstrProcessorType)
                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapShotProcessorInformation(lvntSnapshotNames(0), objRemoteScope, limit, reservation, weight)

                                            lobjRs("Number of Processors") = nprocessors.ToString
                                            lobjRs("Virtual machine limit (Percentage)") = limit.ToString
                                            lobjRs("Virtual machine reserve (Percentage)") = reservation.ToString
                                            lobjRs("Relative weight") = weight.ToString

                                        End If

                                        lobjRs("Status Recorded as on") = DateTime.Now
                                        lobjRs.Update()
                                    Next

                                Else

                                    ' A VM with no snapshot objects still gets one row, with an
                                    ' empty snapshot name and empty processor columns, so every VM
                                    ' appears in the report.
                                    lobjRs.AddNew()
                                    lobjRs("Domain Name") = lstrDomainName
                                    lobjRs("Host Name") = lstrComputerName
                                    lobjRs("VM Name") = lstrVMName

                                    lobjRs("Snapshot Name") = ""

                                    lobjRs("Number of Processors") = ""
                                    lobjRs("Virtual machine limit (Percentage)") = ""
                                    lobjRs("Virtual machine reserve (Percentage)") = ""
                                    lobjRs("Relative weight") = ""
                                    lobjRs("Status Recorded as on") = DateTime.Now

                                    lobjRs.Update()

                                End If

                            End If

                            ' The counter advances once per map entry, skipped host entries
                            ' included, so it ends equal to the maximum set above.
                            lintCurrentVM = lintCurrentVM + 1
                            objProcessingDlg.SetProgress(lintCurrentVM, lintSnapshotCount)
                        Next

                    Catch oErr As System.Exception
                        ' An error inside the loop ends the remaining VMs but rows already updated
                        ' stay written, and control continues to the closes below.
                        WriteToLog(Err.Number, oErr.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(lobjRs, True)
                    Else
                        CloseRecordsetEx(lobjRs)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(lobjDb)
                Else
                    CloseDBConnectionEx(lobjDb)
                End If
            End If
        Catch oErr As System.Exception
            WriteToLog(Err.Number, oErr.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
        Finally
            ' The Finally block repeats the closes so the recordset and connection are also
            ' released when an exception jumps past the normal close calls or when an early Exit
            ' Sub leaves them unopened.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(lobjRs, True)
            Else
                CloseRecordsetEx(lobjRs)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(lobjDb)
            Else
                CloseDBConnectionEx(lobjDb)
            End If
        End Try
        ' End of Collecting Process Information

    End Sub


#End Region

End Class
