' Builds a snapshot-folder permissions report for one Hyper-V host and writes it to the
' tblSnapshotsACLInfo table. GetSnapshotsACLReportForHost checks that the host answers and hosts
' VMs, and connects to the virtualization WMI namespace that matches its OS version. It lists the
' VMs, then reads each VM's snapshots and the access rules on its snapshot folder over the host's
' administrative share. It writes one row per rule per snapshot, or one placeholder row for a VM
' with no snapshot data. The database connection and recordset are opened for the Access or the
' other back end and closed to match.
Imports Hyper_V_Suite_Common
Imports System.Runtime.InteropServices
Imports System.Management
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Reads host, domain and credentials from the mstr fields and drives objProcessingDlg for
    ''' progress; failures are logged, not thrown to the caller.
    ''' </summary>
    Private Sub GetSnapshotsACLReportForHost(ByVal strConnectionString As String)
        Dim oConnection As Object = Nothing
        Dim oRecordSet As Object = Nothing
        Dim bOpened As Boolean = False
        Dim bRecOpened As Boolean = False
        Dim nProgress As Integer = 0
        Dim strCurrentMachine As String = String.Empty
        Dim objScope As ManagementScope = Nothing
        Dim nStartTime As Long = 0
        Dim strSnapshotPath As String = String.Empty
        Dim strACLText As String = String.Empty
        Dim strAcessType As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strIsInherited As String = String.Empty
        ' Maps each VM name to its state text; that text is stored in the State column.
        Dim dicVMs As New Dictionary(Of String, String)
        Dim nVMCount As Integer = 0
        Dim strComputerName As String
        Dim strDomainName As String
        Dim strOSVersion As String = String.Empty
        ' Selects between the v1 and v2 WMI namespaces and the matching snapshot-root lookup later
        ' on.
        Dim bIsWin2012 As Boolean
        Try

            strComputerName = mstrHostName
            strDomainName = mstrDomainName


            'check connectivity for hostname
            If HostInfoHelper.IsHostPinging(strComputerName, nStartTime) = True Then
                If HostInfoHelper.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strDomainName) Then
                    strOSVersion = HostInfoHelper.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                    ' Version strings beginning 6.0 or 6.1 use root\virtualization; any other
                    ' version, for example 6.2, uses root\virtualization\v2.
                    If (strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1")) Then
                        objScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                        bIsWin2012 = False
                    Else
                        objScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                        bIsWin2012 = True
                    End If
                    'Check for remote connectivity and pass credentials
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    objScope.Connect()

                    If objScope.IsConnected Then

                        ' If the host is not a hosting system or the scope does not connect, this
                        ' is skipped and dicVMs stays empty, so the table is opened but no rows
                        ' are written.
                        dicVMs = HostInfoHelper.GetVMState(strComputerName, mstrUserName, mstrPassword, strOSVersion, "", Nothing)
                        If (dicVMs IsNot Nothing) AndAlso dicVMs.Count > 0 Then
                            nVMCount = dicVMs.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
                            Exit Sub
                        End If

                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
                Exit Sub

            End If

            ' The bar maximum is the VM count, so each dictionary entry is one progress step.
            objProcessingDlg.SetMaxProgressBarValue(nVMCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(nProgress, nVMCount)

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.ACCESSDB Then
                bOpened = OpenConnection(oConnection, strConnectionString)
                ' The where 1=2 filter opens an empty recordset whose only use is adding new rows
                ' with the table's columns; the table name gets a prefix from the Snapshots
                ' category and TimeStamp.
                bRecOpened = OpenRecordSet(oRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2", oConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                bOpened = OpenDBConnectionEx(oConnection, strConnectionString)
                bRecOpened = OpenRecordsetEx(oConnection, oRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2")
            End If

            If bOpened Then
                If (bRecOpened = True) Then
                    Try

                        ' Pumps pending window messages once before the loop so the dialog can
                        ' repaint.
                        If (Win32API.GetInputState() <> 0) Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        Dim dicSnapshots As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails) = Nothing

                        For Each objSnapshots As KeyValuePair(Of String, String) In dicVMs
                            strCurrentMachine = objSnapshots.Key
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrHostName), vbNewLine, strCurrentMachine))

                            ' An entry whose name equals the host name is not reported, but it
                            ' still advances the progress bar.
                            If (Not String.Equals(strCurrentMachine, strComputerName, StringComparison.InvariantCultureIgnoreCase)) Then
                                Dim mosSnapshots As ManagementBaseObject() = Nothing
                                ' The per-VM fields are cleared so values from the previous VM
                                ' cannot leak into this one's rows.
                                strSnapshotPath = ""

                                strACLText = String.Empty
                                strAcessType = String.Empty
                                strUserName = String.Empty
                                strIsInherited = String.Empty

                                Try
                                    ' A failure here is logged and leaves mosSnapshots as Nothing,
                                    ' so the VM falls through to the placeholder row.
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strCurrentMachine, objScope, mosSnapshots)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strCurrentMachine, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")

                                End Try


                                If Not IsNothing(mosSnapshots) Then
                                    For Each mosSnapshot As ManagementBaseObject In mosSnapshots

                                        ' The snapshot root belongs to the VM, not the snapshot,
                                        ' so every snapshot of one VM gets the same path and the
                                        ' same rules.
                                        If bIsWin2012 Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strCurrentMachine, objScope, strSnapshotPath)
                                        Else
                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strCurrentMachine, objScope, strSnapshotPath)
                                        End If

                                        ' Sets up a session to the host with the report
                                        ' credentials before its administrative share is read.
                                        Hyper_V_Suite_Common.Utilities.EstablishSession(strComputerName, mstrUserName, mstrPassword, 0, 0L)

                                        ' With no snapshot root, the remaining snapshots of this
                                        ' VM and its progress step are skipped.
                                        If (String.IsNullOrWhiteSpace(strSnapshotPath)) Then
                                            GoTo NextMachine
                                        End If

                                        Dim fileDirectory As String = strSnapshotPath

                                        ' A local path is turned into an admin-share UNC path:
                                        ' D:\Snapshots on host HV1 becomes \\HV1\D$\Snapshots.
                                        fileDirectory = "\\" & strComputerName & "\" & fileDirectory.Replace(":", "$")

                                        Dim dirinfo As New IO.DirectoryInfo(fileDirectory)

                                        Dim objDirectorySecurity As System.Security.AccessControl.DirectorySecurity = dirinfo.GetAccessControl()
                                        ' Both explicit and inherited rules are returned, with
                                        ' identities as security identifiers instead of account
                                        ' names.
                                        Dim rules As System.Security.AccessControl.AuthorizationRuleCollection = objDirectorySecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                        ' The permission, access type, user and inheritance text
                                        ' written into the row come from GetPathPermissions for
                                        ' this rule.
                                        For Each rule As System.Security.AccessControl.FileSystemAccessRule In rules
                                            HostInfoHelper.GetPathPermissions(strComputerName, rule, strACLText, strAcessType, strUserName, strIsInherited)

                                            ' One row is added per access rule, so a VM with 2
                                            ' snapshots and 5 rules gets 10 rows.
                                            oRecordSet.AddNew()

                                            oRecordSet("Domain Name") = strDomainName
                                            oRecordSet("Host Name") = strComputerName
                                            oRecordSet("VM Name") = strCurrentMachine
                                            oRecordSet("State") = objSnapshots.Value
                                            ' The snapshot's display name is taken from its
                                            ' ElementName WMI property.
                                            oRecordSet("Snapshot Name") = mosSnapshot("ElementName")
                                            oRecordSet("Snapshot Path") = strSnapshotPath
                                            oRecordSet("Permission") = strACLText
                                            oRecordSet("Access Type") = strAcessType
                                            oRecordSet("User Name") = strUserName
                                            oRecordSet("Is Inherited") = strIsInherited

                                            oRecordSet("Status Recorded as on") = Date.Now

                                            oRecordSet.Update()
                                        Next

                                    Next
                                Else
                                    ' A VM with no snapshot data still gets a row with its name
                                    ' and state and empty snapshot and permission fields.
                                    oRecordSet.AddNew()

                                    oRecordSet("Domain Name") = strDomainName
                                    oRecordSet("Host Name") = strComputerName
                                    oRecordSet("VM Name") = strCurrentMachine
                                    oRecordSet("State") = objSnapshots.Value
                                    oRecordSet("Snapshot Name") = ""
                                    oRecordSet("Snapshot Path") = ""
                                    oRecordSet("Permission") = ""
                                    oRecordSet("Access Type") = ""
                                    oRecordSet("User Name") = ""
                                    oRecordSet("Is Inherited") = ""

                                    oRecordSet("Status Recorded as on") = Date.Now

                                    oRecordSet.Update()
                                End If

                            End If
                            ' Counts every dictionary entry that reaches here, including the
                            ' host-named one.
                            nProgress = nProgress + 1
                            objProcessingDlg.SetProgress(nProgress, nVMCount)

' Jump target for a missing snapshot root; it is placed after the progress update, so that VM does
' not advance the bar.
NextMachine:
                        Next

                    Catch ex As Exception
                        ' An error inside the loop ends collection for all remaining VMs, but the
                        ' rows already updated stay written and the recordset is still closed
                        ' below.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")

                    End Try


                    ' Each close call matches the back end used to open the object.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.ACCESSDB Then
                        CloseRecordset(oRecordSet, True)
                    Else
                        CloseRecordsetEx(oRecordSet)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.ACCESSDB Then
                    CloseConnection(oConnection)
                Else
                    CloseDBConnectionEx(oConnection)
                End If
            End If

            ' Leaves the Try; the Finally block still runs after this and after every early Exit
            ' Sub, including those taken before anything was opened.
            Return
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")

        Finally

            ' Closes the recordset and connection again on every exit path, so an exception thrown
            ' before the normal close still releases them.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.ACCESSDB Then
                CloseRecordset(oRecordSet, True)
            Else
                CloseRecordsetEx(oRecordSet)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.ACCESSDB Then
                CloseConnection(oConnection)
            Else
                CloseDBConnectionEx(oConnection)
            End If

        End Try
    End Sub


End Class
