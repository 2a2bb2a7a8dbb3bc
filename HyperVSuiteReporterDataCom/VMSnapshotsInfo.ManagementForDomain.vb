' Collects the Hyper-V automatic start and stop settings of every VM snapshot on the hosts listed
' for one domain, and stores them in the snapshot management info table for the current report
' run. The host list table is chosen from the scan option. A read recordset walks that list while
' a separate empty recordset takes the new rows. For each reachable Hyper-V host, the routine
' connects to the WMI virtualization namespace that matches the host's Windows version, lists the
' VMs, and queries each VM's snapshots and their management actions. Progress goes to the
' processing dialog, each failing host gets an error record, and the recordsets and connections
' are closed in the reverse of the order they were opened.
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports System.Management

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' intScanOption picks the host source. With 0 it reads the domain server list, or the AD OU
    ''' server list when EnumMode is nonzero. With 1 it reads the domain summary hosts list, and
    ''' with 2 the profile computer list filtered by profile name. Any other value leaves
    ''' strTableName empty.
    ''' </summary>
    Private Sub GetSnapshotsManagementReport(ByVal intScanOption As Short, ByVal strReportDBName As String)
        Dim blnInsertConnOpen As Boolean
        Dim blnReadConnOpen As Boolean
        Dim enmConnStatus As ConMGRConnectionStatus
        Dim blnIsNewVersion As Boolean
        Dim intProcessed As Integer
        Dim intTotal As Integer
        ' The connections and recordsets are held as Object so the same statements can drive
        ' either back end through late binding.
        Dim objInsertConn As Object = Nothing
        Dim objReadConn As Object = Nothing
        Dim objUnused As Object = Nothing
        Dim objInsertRs As Object = Nothing
        Dim objReadRs As Object = Nothing
        ' These open flags drive the nested checks further down, so that only what actually opened
        ' gets closed.
        Dim blnInsertRsOpen As Boolean = False
        Dim blnReadRsOpen As Boolean = False
        Dim strElementName As String = String.Empty
        Dim strVMOsVersion As String = String.Empty
        Dim objSnapshots() As ManagementBaseObject
        Dim strWhere As String
        Dim strDomainName As String
        Dim strConnection As String
        Dim strTableName As String = ""
        Dim strHostName As String
        Dim strSQL As String
        Dim strStopAction As String = String.Empty
        Dim strPagingFileLocation As String = String.Empty
        Dim strReserved As String = String.Empty
        Dim strStartAction As String = String.Empty
        Dim tsStartDelay As TimeSpan
        Dim strVMName As String = String.Empty
        Dim strOsVersion As String = String.Empty
        Dim strExtraInfo As String = String.Empty
        Dim vmList As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim vmInfo As Dictionary(Of String, LoggedOnUsersDetails)
        Dim objPath As ManagementPath
        Dim objNameSpace As ManagementScope
        Dim objWMIService As ManagementScope
        Dim objProperties As ManagementBaseObject

        Try
            enmConnStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            ' Every host-list query is limited to the current domain; scan option 2 also adds a
            ' profile-name condition to this filter.
            strWhere = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)

            If intScanOption = 0 Then
                ' In domain enumeration mode, GetComputersInDomain is called before the server
                ' table is queried.
                If EnumMode = 0 Then
                    'Enumration based on the domain
                    GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    strConnection = strReportDBName
                    ' The table prefix comes from GetSQLTablesPrefixName with the "Snapshots"
                    ' report and TimeStamp, the same arguments used for the insert table below, so
                    ' reads and writes target tables of the same run.
                    strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    'Enumeration based on the AD  OU 

                    strConnection = strReportDBName
                    strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then
                strConnection = strReportDBName
                strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then
                strConnection = strReportDBName
                strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strWhere = strWhere & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End If

            strSQL = "SELECT * from " & strTableName & " WHERE " & strWhere

            ' The count uses the same table and filter as strSQL, so the progress bar maximum
            ' matches the number of rows the loop will visit.
            intTotal = GetRecordCount(strTableName, strReportDBName, "Snapshots", strWhere)

            objProcessingDlg.SetMaxProgressBarValue(intTotal)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & _
                                        mGlob.Quotes(mstrDomainName) & "...")

            ' intProcessed is still zero here, so the dialog starts at 0 of intTotal.
            objProcessingDlg.SetProgress(intProcessed, intTotal)

            ' The Access back end uses the plain helpers with explicit cursor settings. The insert
            ' recordset gets optimistic locking so AddNew and Update are allowed, while the host
            ' list is read-only and forward-only.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.CDatabaseMode.AccessDatabase Then
                blnInsertConnOpen = mGlob.OpenConnection(objInsertConn, strReportDBName)
                ' The condition 1=2 matches no rows, so the recordset opens with the table's
                ' columns but no data and serves only as the target of AddNew.
                blnInsertRsOpen = mGlob.OpenRecordSet(objInsertRs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
              "tblSnapshotManagementInfo where 1=2", objInsertConn, _
                 mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)


                blnReadConnOpen = mGlob.OpenConnection(objReadConn, strReportDBName)
                blnReadRsOpen = mGlob.OpenRecordSet(objReadRs, strSQL, objReadConn, mGlob.CursorTypeEnum.adOpenForwardOnly, _
                            mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else

                ' The other back end uses the Ex helpers, which take no cursor or lock arguments
                ' here.
                blnInsertConnOpen = mGlob.OpenDBConnectionEx(objInsertConn, strReportDBName)
                blnInsertRsOpen = mGlob.OpenRecordsetEx(objInsertConn, objInsertRs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                "tblSnapshotManagementInfo where 1=2")


                blnReadConnOpen = mGlob.OpenDBConnectionEx(objReadConn, strReportDBName)
                blnReadRsOpen = mGlob.OpenRecordsetEx(objReadConn, objReadRs, strSQL)

            End If

            ' Each nesting level closes its own resource after the inner work. If a later open
            ' fails, the resources opened before it are still closed.
            If blnInsertConnOpen Then
                If blnInsertRsOpen Then
                    If blnReadConnOpen Then
                        If blnReadRsOpen Then
                            ' The cancel flag is only checked between hosts, so a host already
                            ' being processed runs to completion before the loop stops.
                            Do While Not mblnReportCollectionCanceled And Not objReadRs.EOF
                                Try
                                    ' DoEvents runs only when GetInputState reports pending input,
                                    ' which keeps the dialog responsive without pumping messages
                                    ' on every host.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' These are cleared per host so nothing from the previous
                                    ' host's WMI connection carries over if this host fails early.
                                    objNameSpace = Nothing
                                    objPath = Nothing
                                    objWMIService = Nothing
                                    vmInfo = Nothing

                                    strHostName = objReadRs("Host Name").Value
                                    strDomainName = objReadRs("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))
                                    Dim lngSuccess As Long = 0

                                    ' A host that does not answer the ping gets an error record. A
                                    ' host that answers but is not a Hyper-V host is skipped
                                    ' without any record.
                                    If IsHostPinging(strHostName, lngSuccess) Then
                                        If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                                            strOsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            strOsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Versions 6.0 and 6.1 (Windows Server 2008 and 2008
                                            ' R2) expose only the original root\virtualization
                                            ' namespace. Later versions are queried through
                                            ' root\virtualization\v2.
                                            If strOsVersion.StartsWith("6.0") Or strOsVersion.StartsWith("6.1") Then
                                                objNameSpace = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                                blnIsNewVersion = False
                                            Else
                                                objNameSpace = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                blnIsNewVersion = True
                                            End If

                                            ' Credentials are applied only when both user name and
                                            ' password are given and the target is not the local
                                            ' machine, because WMI refuses explicit credentials on
                                            ' local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objNameSpace.Options.Username = mstrUserName
                                                objNameSpace.Options.Password = mstrPassword
                                            End If

                                            ' If Connect fails, it throws. The per-host Catch then
                                            ' records the error and the loop moves to the next
                                            ' host.
                                            objNameSpace.Connect()
                                            If objNameSpace.IsConnected Then

                                                vmList = GetVMState(strHostName, mstrUserName, mstrPassword, strOsVersion, "", Nothing)
                                                If Not vmList Is Nothing Then
                                                    If vmList.Count > 0 Then
                                                        For Each item As KeyValuePair(Of String, String) In vmList

                                                            strVMName = item.Key
                                                            ' An entry whose name equals the host name is
                                                            ' skipped, so the host itself is not reported as a
                                                            ' VM.
                                                            If String.Equals(strVMName, strHostName, System.StringComparison.InvariantCultureIgnoreCase) Then
                                                            Else
                                                                ' The array is reset for each VM. If the lookup
                                                                ' fails, it stays Nothing and the VM gets the
                                                                ' placeholder row instead of the previous VM's
                                                                ' snapshots.
                                                                objSnapshots = Nothing
                                                                strVMOsVersion = ""

                                                                ' A failure for one VM is logged and then handled as
                                                                ' "no snapshots". That VM still gets a row and the
                                                                ' remaining VMs are still processed.
                                                                Try
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objNameSpace, objSnapshots)
                                                                Catch ex As Exception
                                                                    mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                End Try


                                                                If Not IsNothing(objSnapshots) Then
                                                                    For Each objProperties In objSnapshots
                                                                        ' The outputs are reset per snapshot so values from
                                                                        ' the previous snapshot cannot leak in when the
                                                                        ' helper leaves one of them unset.
                                                                        strStartAction = ""
                                                                        strStopAction = ""
                                                                        tsStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                                        strPagingFileLocation = ""
                                                                        strExtraInfo = ""
                                                                        objInsertRs.AddNew()
                                                                        objInsertRs("Domain Name") = strDomainName
                                                                        objInsertRs("Host Name") = strHostName

                                                                        objInsertRs("VM Name") = strVMName
                                                                        objInsertRs("Snapshot Name") = objProperties("ElementName")
                                                                        ' The snapshot's ElementName is both stored as its
                                                                        ' name and passed to the helper that reads its start
                                                                        ' and stop actions.
                                                                        strElementName = objProperties("ElementName")

                                                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(strElementName, objNameSpace, strStartAction, tsStartDelay, strStopAction, strReserved, strPagingFileLocation, strExtraInfo)

                                                                        objInsertRs("Automatic Start Action") = strStartAction
                                                                        ' The delay is stored as whole seconds in text. For
                                                                        ' example, a delay of 1 minute 30 seconds gives
                                                                        ' TotalSeconds 90, which is stored as "90 Seconds".
                                                                        objInsertRs("Automatic Start Delay") = CLng(tsStartDelay.TotalSeconds).ToString & " Seconds"
                                                                        objInsertRs("Automatic Stop Action") = strStopAction
                                                                        objInsertRs("Smart Paging File Location") = strPagingFileLocation
                                                                        ' The timestamp is local time, taken separately for
                                                                        ' each row.
                                                                        objInsertRs("Status Recorded as on") = Datetime.Now()

                                                                        ' Update commits each snapshot row immediately, so
                                                                        ' rows written before a later failure are kept.
                                                                        objInsertRs.Update()
                                                                    Next
                                                                Else
                                                                    ' A VM with no snapshots, or whose lookup failed,
                                                                    ' gets one row with an empty snapshot name, empty
                                                                    ' actions and a delay of "0 Seconds".
                                                                    strStartAction = ""
                                                                    strStopAction = ""
                                                                    tsStartDelay = TimeSpan.Zero
                                                                    strPagingFileLocation = ""

                                                                    objInsertRs.AddNew()
                                                                    objInsertRs("Domain Name") = strDomainName
                                                                    objInsertRs("Host Name") = strHostName

                                                                    objInsertRs("VM Name") = strVMName
                                                                    objInsertRs("Snapshot Name") = ""


                                                                    objInsertRs("Automatic Start Action") = strStartAction
                                                                    objInsertRs("Automatic Start Delay") = CLng(tsStartDelay.TotalSeconds).ToString & " Seconds"
                                                                    objInsertRs("Automatic Stop Action") = strStopAction
                                                                    objInsertRs("Smart Paging File Location") = strPagingFileLocation
                                                                    objInsertRs("Status Recorded as on") = Datetime.Now()

                                                                    objInsertRs.Update()

                                                                End If
                                                            End If

                                                        Next
                                                    End If

                                                End If
                                            End If

                                        End If

                                    Else
                                        ' lngSuccess, set by IsHostPinging, is passed as the error
                                        ' number for the unreachable host.
                                        SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, _
                                        CInt(lngSuccess), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)

                                    End If

                                Catch ex As Exception
                                    ' Any exception while processing a host, such as a WMI
                                    ' connection failure or an insert error, is recorded against
                                    ' that host, and the loop goes on.
                                    SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, _
                                Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try

                                ' The counter advances whether the host succeeded or not, so the
                                ' progress bar reaches intTotal when the list is exhausted.
                                intProcessed = intProcessed + 1

                                objProcessingDlg.SetProgress(intProcessed, intTotal)
                                ' MoveNext sits outside the per-host Try, so a failing host never
                                ' stops the cursor from advancing.
                                objReadRs.MoveNext()

                            Loop
                            ' Each close helper matches the helper that opened the object for the
                            ' active back end.
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.CDatabaseMode.AccessDatabase Then
                                mGlob.CloseRecordset(objReadRs, True)
                            Else
                                mGlob.CloseRecordsetEx(objReadRs)
                            End If

                        End If
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.CDatabaseMode.AccessDatabase Then
                            mGlob.CloseConnection(objReadConn)
                        Else
                            mGlob.CloseDBConnectionEx(objReadConn)

                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.CDatabaseMode.AccessDatabase Then
                        mGlob.CloseRecordset(objInsertRs, True)
                    Else
                        mGlob.CloseRecordsetEx(objInsertRs)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.CDatabaseMode.AccessDatabase Then
                    mGlob.CloseConnection(objInsertConn)
                Else
                    mGlob.CloseDBConnectionEx(objInsertConn)

                End If
            End If
        Catch ex As Exception
            ' Errors outside the per-host loop, such as a failure while counting or opening, are
            ' only logged; the sub returns without re-raising.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReport")
        End Try
    End Sub

End Class
