' Collects, for one Hyper-V host, the network settings of every VM snapshot and writes one
' database row per snapshot into the snapshot network table. The host must first answer a ping and
' be confirmed as a hosting system. It then picks a WMI virtualization namespace by Windows
' version, connects, and reads a dictionary of VM names and states. It opens an empty recordset on
' the target table and walks the VMs, asking the shared VM summary helpers for each snapshot's
' adapter, switch and advanced features. A progress dialog is updated per VM, and the Finally
' block closes the recordset and connection on every exit path.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Reporter_ComUtils

Partial Public Class VMSnapshotsInfo : Inherits DataCollectionBase
    ''' <summary>
    ''' strServerName names the database server used for the connection and for error records; the
    ''' Hyper-V host itself comes from mstrHostName and mstrDomainName.
    ''' </summary>
    Private Sub GetSnapshotsNetworkReportForHost(ByVal strServerName As String)
        Dim bADConnection As Boolean
        Dim strComputerName As String
        Dim strDomainName As String
        ' oADCn and rsRecordset are late-bound Objects so the same variables serve both back-end
        ' modes chosen below; each mode has its own open and close helpers.
        Dim oADCn = Nothing
        Dim obj As Object = Nothing
        Dim rsRecordset As Object = Nothing
        Dim blnConnected As Boolean = False

        Dim lngCount As Integer
        Dim lngMaxCount As Integer


        ' Keys are VM names and values are VM state strings; only the exact value "Running" is
        ' tested later.
        Dim dictVM As New Dictionary(Of String, String)


        Dim strVMName As String = String.Empty
        Dim strSnapshotName As String = String.Empty
        Dim objCol As ManagementBaseObject()
        Dim strWindowsVersion As String = ""
        Dim strVMSnapshotNames As String
        Dim strNICName As String
        Dim strVMSwitchName As String
        Dim strMACSpoof As String = ""
        Dim strDHCPGuard As String = ""
        Dim strMirririnigMode As String = ""
        Dim strPortMirroring As String = ""
        Dim strVirtualSwitchName As String
        Dim strNICTeam As String = ""
        Dim strRouterGuard As String = ""

        Try

            Dim ms As Management.ManagementScope = Nothing
            Dim msGone As Management.ManagementScope = Nothing


            Dim svcs As ManagementBaseObject
            Dim bIsWindows8Host As Boolean

            Dim ErrNumber As Long

            strComputerName = mstrHostName
            strDomainName = mstrDomainName
            ErrNumber = 0


            ' An unreachable host ends the method before any WMI or database work, so no rows are
            ' written for it.
            If Not WmiHelper.IsHostPinging(strComputerName, ErrNumber) Then
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                Exit Sub
            End If

            'Check whether the host is Hyper-V Host or not
            If WmiHelper.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strDomainName) Then

                ' The version string drives both the namespace choice here and the choice of
                ' lookup helpers later, so the two must stay in step.
                strWindowsVersion = WmiHelper.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)

                ' A version such as "6.1.7601" matches and uses root\virtualization; anything
                ' else, such as "6.3.9600" or "10.0.17763", falls to the v2 namespace.
                If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                    ms = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                    bIsWindows8Host = False
                Else 'for windows 8 host
                    ms = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                    bIsWindows8Host = True

                End If

                ' Credentials are set only for a remote host with both user name and password,
                ' since WMI rejects explicit credentials on a local connection.
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    ms.Options.Username = mstrUserName
                    ms.Options.Password = mstrPassword
                End If

                ms.Connect()

                If ms.IsConnected Then

                    ' If the host is not a hosting system or the scope fails to connect, dictVM
                    ' stays the empty dictionary created above, so the VM loop below writes
                    ' nothing.
                    dictVM = WmiHelper.GetVMState(strComputerName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                    'Assigning the VM count to Max Count for Calculation
                    If Not dictVM Is Nothing AndAlso dictVM.Count > 0 Then
                        ' The maximum includes any dictionary entry named after the host itself,
                        ' which is skipped below but still counted, so the bar can still reach its
                        ' end.
                        lngMaxCount = dictVM.Count
                    Else
                        mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                        Exit Sub
                    End If

                End If
            End If

            ' Set the Maximum count for the Processing Form Progress Bar
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            ' Set Report Name In Processing Form...
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrHostName) & "...")
            ' lngCount is still 0 here, so the bar starts empty.
            objProcessingDlg.SetProgress(lngCount, lngMaxCount)

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.OLEDBMODE Then
                bADConnection = mGlob.OpenConnection(oADCn, strServerName)
                ' The "where 1=2" filter returns no rows, so the recordset only carries the table
                ' layout that AddNew needs; the table name is prefixed from the "Snapshots" group
                ' and TimeStamp.
                blnConnected = mGlob.OpenRecordSet(rsRecordset, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2", oADCn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                bADConnection = mGlob.OpenDBConnectionEx(oADCn, strServerName)
                blnConnected = mGlob.OpenRecordsetEx(oADCn, rsRecordset, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2")
            End If

            ' Rows are written only when both the connection and the recordset opened; if only the
            ' connection opened, it is still closed below.
            If bADConnection Then
                If blnConnected Then

                    Try

                        ' Win32 GetInputState is nonzero when mouse or keyboard input is waiting,
                        ' so DoEvents lets the UI handle it before the long loop starts.
                        If NativeMethods.GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If

                        Dim objSwitchInfo As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails) = Nothing

                        For Each kvp As KeyValuePair(Of String, String) In dictVM


                            strVMName = kvp.Key

                            ' An entry whose name equals the host name gets no row but still
                            ' advances the progress count.
                            If Not String.Equals(strVMName, strComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                                objCol = Nothing
                                strSnapshotName = ""

                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, strVMName))
                                ' A failed snapshot lookup is logged and leaves objCol as Nothing,
                                ' so the VM falls to the placeholder row further down.
                                Try
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, ms, objCol)
                                Catch ex As Exception
                                    mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                                End Try
                                If Not IsNothing(objCol) Then
                                    strNICName = ""
                                    For Each svcs In objCol
                                        strVMSnapshotNames = ""
                                        ' Each snapshot gets its own row, and its ElementName is
                                        ' also the key passed to every network lookup below.
                                        rsRecordset.AddNew()
                                        rsRecordset("Domain Name") = strDomainName
                                        rsRecordset("Host Name") = strComputerName
                                        rsRecordset("VM Name") = strVMName
                                        rsRecordset("Snapshot Name") = svcs("ElementName")
                                        strVMSnapshotNames = svcs("ElementName")

                                        ' A second scope is built and connected for every snapshot
                                        ' with the same namespace rule as ms; when credentials
                                        ' apply, it also enables privileges and impersonation.
                                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                            msGone = New Management.ManagementScope("\\" & strComputerName & "\root\virtualization")
                                            bIsWindows8Host = False
                                        Else 'for windows 8 host
                                            msGone = New Management.ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                                            bIsWindows8Host = True
                                        End If


                                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                            msGone.Options.Username = mstrUserName
                                            msGone.Options.Password = mstrPassword
                                            msGone.Options.EnablePrivileges = True
                                            msGone.Options.Impersonation = System.Management.ImpersonationLevel.Impersonate
                                        End If
                                        msGone.Connect()

                                        ' Resetting every field per snapshot keeps values from the
                                        ' previous snapshot out of this row when the VM is not
                                        ' running or a lookup throws.
                                        strNICName = ""
                                        strVirtualSwitchName = ""
                                        strVMSwitchName = ""
                                        strMACSpoof = ""
                                        strDHCPGuard = ""
                                        strNICTeam = ""
                                        strRouterGuard = ""
                                        strPortMirroring = ""

                                        ' Network details are queried only for a VM whose state is
                                        ' "Running"; for any other state the row keeps empty
                                        ' adapter and feature columns.
                                        If kvp.Value = "Running" Then
                                            Try
                                                If bIsWindows8Host = True Then
                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotNetworkAdapter(strVMSnapshotNames, msGone, strNICName)
                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strVMSnapshotNames, msGone, strMACSpoof, strDHCPGuard, strRouterGuard, strPortMirroring, strNICTeam)
                                                    ' The v2 switch lookup takes both the original scope
                                                    ' and the per-snapshot scope, while the older path
                                                    ' below uses only msGone and the V-named helper
                                                    ' variants.
                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapVirtualSwitch(strVMSnapshotNames, ms, msGone, strVirtualSwitchName, strVMSwitchName)
                                                Else
                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotNetworkAdapter(strVMSnapshotNames, msGone, strNICName)
                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strVMSnapshotNames, msGone, strMACSpoof, strDHCPGuard, strRouterGuard, strPortMirroring, strNICTeam)
                                                    HyperVCommonUtilities.VMSummaryInformation.GetVirtualSwitchForV(strVMSnapshotNames, msGone, strVirtualSwitchName, strVMSwitchName)
                                                End If

                                            Catch ex As Exception
                                                ' A throw in any lookup records the error under the
                                                ' Networking category and skips the remaining
                                                ' lookups, but the row is still written with
                                                ' whatever values were filled so far.
                                                WmiHelper.SetErrorInfo(strServerName, strVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetNetworkingStatusReport", "Networking", TimeStamp)
                                            End Try
                                        End If

                                        rsRecordset("Adapter") = strNICName
                                        rsRecordset("Connection") = strVirtualSwitchName

                                        ' Connection Type is written only when a switch name was
                                        ' found; otherwise that column keeps the new row's
                                        ' default.
                                        If Not String.IsNullOrWhiteSpace(strVirtualSwitchName) Then
                                            rsRecordset("Connection Type") = strVMSwitchName
                                        End If

                                        rsRecordset("MAC Address Spoofing") = strMACSpoof
                                        rsRecordset("DHCP Guard") = strDHCPGuard
                                        rsRecordset("Router Guard") = strRouterGuard
                                        rsRecordset("Port Mirroring Mode") = strPortMirroring
                                        rsRecordset("NIC Teaming") = strNICTeam
                                        ' Each row is stamped with the local time at which it is
                                        ' written, not when collection began.
                                        rsRecordset("Status Recorded as on") = DateTime.Now
                                        rsRecordset.Update()
                                    Next svcs

                                Else

                                    ' A VM without a snapshot collection still appears in the
                                    ' report as one row with empty snapshot and network columns.
                                    rsRecordset.AddNew()
                                    rsRecordset("Domain Name") = strDomainName
                                    rsRecordset("Host Name") = strComputerName
                                    rsRecordset("VM Name") = strVMName
                                    rsRecordset("Snapshot Name") = ""
                                    rsRecordset("Adapter") = ""
                                    rsRecordset("Connection") = ""
                                    rsRecordset("Connection Type") = ""
                                    rsRecordset("MAC Address Spoofing") = ""
                                    rsRecordset("DHCP Guard") = ""
                                    rsRecordset("Router Guard") = ""
                                    rsRecordset("Port Mirroring Mode") = ""
                                    rsRecordset("NIC Teaming") = ""
                                    rsRecordset("Status Recorded as on") = DateTime.Now
                                    rsRecordset.Update()

                                End If

                            End If


                            ' The count advances for every dictionary entry, including the skipped
                            ' host entry, so it ends equal to lngMaxCount.
                            lngCount = lngCount + 1
                            ' Set the Progress Count for the Processing Form Progress Bar
                            objProcessingDlg.SetProgress(lngCount, lngMaxCount)

                        Next kvp
                    Catch ex As Exception
                        ' An exception here stops processing of the remaining VMs; the recordset
                        ' is still closed just below.
                        mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                    End Try

                    If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.OLEDBMODE Then
                        ' The Finally block repeats these closes, so the recordset and connection
                        ' are also released after an early Exit Sub or an exception.
                        mGlob.CloseRecordset(rsRecordset, True)
                    Else
                        mGlob.CloseRecordsetEx(rsRecordset)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.OLEDBMODE Then
                    mGlob.CloseConnection(oADCn)
                Else
                    mGlob.CloseDBConnectionEx(oADCn)
                End If
            End If

        Catch ex As Exception
            ' Catches failures outside the loop, such as a WMI Connect that throws for a bad
            ' namespace or rejected credentials.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
        Finally

            ' This also runs after the early exits for an unreachable host or an empty VM list,
            ' when no recordset or connection was ever opened.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.OLEDBMODE Then
                mGlob.CloseRecordset(rsRecordset, True)
            Else
                mGlob.CloseRecordsetEx(rsRecordset)
            End If

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.OLEDBMODE Then
                mGlob.CloseConnection(oADCn)
            Else
                mGlob.CloseDBConnectionEx(oADCn)
            End If


        End Try
    End Sub

End Class
