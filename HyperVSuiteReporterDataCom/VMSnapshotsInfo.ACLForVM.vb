' Builds a snapshot-folder permissions report for one VM. It first checks that the host answers
' and hosts VMs, then connects to the WMI virtualization namespace that matches the host's Windows
' version and writes rows into a timestamp-prefixed tblSnapshotsACLInfo table. The host, domain,
' VM name, credentials, progress dialog and cancel flag all come from the class's fields. For each
' snapshot of the VM it writes one row per access rule on the VM's snapshot folder, which it reads
' through the host's drive share; a VM with no snapshot data gets one row with blank snapshot
' columns. The output recordset and connection are closed in the Finally block on every exit path.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Threading
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Runs in three phases: host and WMI checks, each of which logs and returns early on failure;
    ''' opening the output table; and writing the report rows. strOutputConStr is used only to open
    ''' the output connection.
    ''' </summary>
    Private Sub GetSnapshotsACLReportForVM(ByVal strOutputConStr As String)
        Dim intProgressCount As Integer
        Dim intRowCount As Integer
        Dim objOutputRs As Object
        Dim objOutputCon As Object

        Dim objOutputRsForADDetails As Object

        objOutputCon = Nothing
        objOutputRs = Nothing

        objOutputRsForADDetails = Nothing

        Dim blnOutputConStatus As Boolean = False

        Dim isAssociate As Boolean = False
        Dim blnFasterQuery As Boolean
        ' Holds VM states keyed by VM name. Later it is indexed by mstrVMName, so a name missing
        ' from it throws KeyNotFoundException, which is caught and logged by the inner handler.
        Dim oVMNameColl As New Dictionary(Of String, String)
        Dim strVMName As String = String.Empty
        Dim snapshotRoot As String = String.Empty
        Dim Permission As String = String.Empty
        Dim accessType As String = String.Empty
        Dim userName As String = String.Empty
        Dim inherited As String = String.Empty
        Dim compVersion As String = String.Empty
        Dim queryScope As ManagementScope = Nothing
        Dim objManagementPath As ManagementPath = Nothing
        Dim VMName As String = ""

        Dim obj As System.Management.ManagementBaseObject
        Dim strDomainName As String
        Dim strHostName As String
        Dim objLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim scriptingDir As String
        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            VMName = mstrVMName
            Dim hostPingTime As Long = 0

            If HostUtilities.IsHostPinging(strHostName, hostPingTime) Then
                If HostUtilities.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    compVersion = HostUtilities.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Versions starting with "6.0" or "6.1" (for example "6.1.7601") use the older
                    ' root\virtualization namespace and the non-V2 snapshot-root lookup. Any other
                    ' version, such as "6.3.9600" or "10.0.17763", uses root\virtualization\v2 and
                    ' the V2 lookup.
                    If compVersion.StartsWith("6.0") Or compVersion.StartsWith("6.1") Then
                        queryScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnFasterQuery = False
                    Else
                        queryScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnFasterQuery = True
                    End If
                    ' Credentials are set only when both user name and password are present and
                    ' the host is not this machine, since WMI rejects explicit credentials on
                    ' local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        queryScope.Options.Username = mstrUserName
                        queryScope.Options.Password = mstrPassword
                    End If
                    queryScope.Connect()

                    If queryScope.IsConnected = True Then
                        oVMNameColl = HostUtilities.GetVMState(strHostName, mstrUserName, mstrPassword, compVersion, "", Nothing)
                        If oVMNameColl IsNot Nothing AndAlso oVMNameColl.Count > 0 Then
                            ' Only one VM is processed, so the progress total is 1 and the single
                            ' SetProgress call below shows 1 of 1.
                            intRowCount = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                            Exit Sub
                        End If
                    Else
                        WriteToLog(Err.Number, "Unable to connect to virtualization namespace on -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                        Exit Sub
                    End If
                Else
                    WriteToLog(Err.Number, "Not a hosting computer system -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                    Exit Sub
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                Exit Sub
            End If

            ' A BackEndDatabase of 0 selects the ADO-style helpers with a forward-only,
            ' optimistic-lock, client-side recordset; any other value uses the Ex helpers. The
            ' same choice is repeated at every close.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnOutputConStatus = mGlob.OpenConnection(objOutputCon, strOutputConStr)
                ' The "where 1=2" filter matches no rows, so the recordset carries the table's
                ' columns without loading data and is used only for AddNew/Update inserts.
                isAssociate = mGlob.OpenRecordSet(objOutputRs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2", objOutputCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnOutputConStatus = mGlob.OpenDBConnectionEx(objOutputCon, strOutputConStr)
                isAssociate = mGlob.OpenRecordsetEx(objOutputCon, objOutputRs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2")
            End If


            ' If the recordset failed to open, the connection is still closed here and again in
            ' Finally.
            If blnOutputConStatus Then
                If isAssociate Then

                    Try
                        ' Pumps pending window messages only when input is waiting, so the UI
                        ' stays responsive during collection.
                        If NativeMethods.GetInputState() <> 0 Then   'if any application level events are also to be processed
                            System.Windows.Forms.Application.DoEvents() 'this prevents application hanging while report / file / graph processing
                        End If

                        objLoggedOnUsers = Nothing
                        strVMName = mstrVMName
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, strVMName))
                        ' Nothing is written when the VM name equals the host name (compared
                        ' case-insensitively) or the user has cancelled.
                        If Not String.Equals(strVMName, strHostName, System.StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then

                            Dim instances() As System.Management.ManagementBaseObject = Nothing
                            snapshotRoot = ""
                            Permission = String.Empty
                            accessType = String.Empty
                            userName = String.Empty
                            inherited = String.Empty
                            Try

                                ' Failures here are logged with the VM name but do not stop the
                                ' method. instances starts as Nothing, so if no array comes back,
                                ' the placeholder-row branch below runs.
                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, queryScope, instances)

                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                            End Try
                            If Not IsNothing(instances) Then
                                For Each obj In instances

                                    ' The snapshot root is looked up again for every snapshot,
                                    ' with the lookup method matching the namespace chosen
                                    ' earlier.
                                    If blnFasterQuery Then
                                        HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strVMName, queryScope, snapshotRoot)
                                    Else
                                        HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strVMName, queryScope, snapshotRoot)
                                    End If

                                    ' Opens a session to the host with the report credentials
                                    ' before the snapshot folder is reached through its UNC share
                                    ' path.
                                    Hyper_V_Suite_Common.Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, 0, 0) 'Reconnect removed drive
                                    ' An empty root ends the snapshot loop, so this snapshot and
                                    ' any later ones get no rows.
                                    If String.IsNullOrWhiteSpace(snapshotRoot) Then Exit For
                                    scriptingDir = snapshotRoot
                                    ' Turns a local path into the host's drive share. For example,
                                    ' "D:\VMs\Snapshots" on HOST1 becomes
                                    ' "\\HOST1\D$\VMs\Snapshots".
                                    scriptingDir = "\\" & strHostName & "\" & scriptingDir.Replace(":", "$")
                                    Dim dirInfo As New DirectoryInfo(scriptingDir)

                                    ' ACL 
                                    Dim dirSecurity As DirectorySecurity = Directory.GetAccessControl(scriptingDir)

                                    ' Includes both explicit and inherited rules, with identities
                                    ' as SIDs. GetPathPermissions then fills the four string
                                    ' variables that go into each row.
                                    Dim colRules As AuthorizationRuleCollection = dirSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                    Dim myFileSystemAccessRule As FileSystemAccessRule
                                    ' Writes one row per rule for each snapshot. With 3 snapshots
                                    ' and 5 rules this gives 15 rows, all sharing the same
                                    ' Snapshot Path and differing in Snapshot Name and permission
                                    ' columns.
                                    For Each myFileSystemAccessRule In colRules
                                        HostUtilities.GetPathPermissions(strHostName, myFileSystemAccessRule, Permission, accessType, userName, inherited)
                                        objOutputRs.AddNew()
                                        objOutputRs("Domain Name") = strDomainName
                                        objOutputRs("Host Name") = strHostName
                                        objOutputRs("VM Name") = strVMName
                                        ' The state is looked up by the VM name field, not by the
                                        ' snapshot.
                                        objOutputRs("State") = oVMNameColl(mstrVMName).ToString()
                                        ' Snapshot Name comes from the ElementName property of the
                                        ' WMI snapshot object.
                                        objOutputRs("Snapshot Name") = obj("ElementName")
                                        objOutputRs("Snapshot Path") = snapshotRoot
                                        objOutputRs("Permission") = Permission
                                        objOutputRs("Access Type") = accessType
                                        objOutputRs("User Name") = userName
                                        objOutputRs("Is Inherited") = inherited
                                        objOutputRs("Status Recorded as on") = Date.Now
                                        objOutputRs.Update()
                                    Next
                                Next
                            Else
                                ' Placeholder row so the VM still appears in the report. It keeps
                                ' host, VM and state but leaves the snapshot and permission
                                ' columns empty.
                                objOutputRs.AddNew()
                                objOutputRs("Domain Name") = strDomainName
                                objOutputRs("Host Name") = strHostName
                                objOutputRs("VM Name") = strVMName
                                objOutputRs("State") = oVMNameColl(mstrVMName).ToString()
                                objOutputRs("Snapshot Name") = ""
                                objOutputRs("Snapshot Path") = ""
                                objOutputRs("Permission") = ""
                                objOutputRs("Access Type") = ""
                                objOutputRs("User Name") = ""
                                objOutputRs("Is Inherited") = ""
                                objOutputRs("Status Recorded as on") = Date.Now
                                objOutputRs.Update()
                            End If

                        End If
                    Catch ex As Exception
                        ' Errors while writing rows are logged here, so the progress update and
                        ' the closing of the recordset and connection below still run.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                    End Try

                    ' intProgressCount starts at 0, so this reports 1 of intRowCount.
                    intProgressCount = intProgressCount + 1
                    Me.objProcessingDlg.SetProgress(intProgressCount, intRowCount)
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Call CloseRecordset(objOutputRs, True)
                    Else
                        Call CloseRecordsetEx(objOutputRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseConnection(objOutputCon)
                Else
                    Call CloseDBConnectionEx(objOutputCon)
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
            Exit Sub
        Finally
            ' Runs after every return, including the early Exit Sub paths where the recordset and
            ' connection were never opened and are still Nothing, and after the closes above have
            ' already run.
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseRecordset(objOutputRs, True)
            Else
                Call CloseRecordsetEx(objOutputRs)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseConnection(objOutputCon)
            Else
                Call CloseDBConnectionEx(objOutputCon)
            End If
        End Try
    End Sub


End Class
