' Gathers Hyper-V snapshot details for every host in a domain's host list and writes them as rows
' into the report database's snapshots table. One connection and recordset pair reads the host
' list while a second pair appends result rows, so both must be open before the loop starts. For
' each host, the code pings it, checks that it hosts virtual machines, then opens the WMI
' virtualization namespace that matches its Windows version. It lists the VMs and their states,
' and writes one row per snapshot, or a single blank-snapshot row when no snapshot array comes
' back. Progress, cancellation and credentials come from class-level fields.
Imports System.Management

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVCommonUtilities.VMSummaryInformation

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region " Report Generating Functions Related To Computer Category "

    ''' <summary>
    ''' Collects snapshot rows for every host listed for the current domain. intScanOption picks the
    ''' source list: 0 for the domain computers, 1 for the domain summary hosts list, 2 for a
    ''' profile's computer list (narrowed by mstrScanProfileName). strReportDBName is handed to
    ''' every connection and table helper.
    ''' </summary>
    Private Sub GetSnapshotsReport(ByVal intScanOption As Int16, ByVal strReportDBName As String)
        Dim objConn As Object = Nothing
        Dim rsInfo As Object = Nothing
        Dim objConnStatus As Object = Nothing
        Dim rsInfoStatus As Object = Nothing
        ' The four Boolean flags record which connections and recordsets actually opened; the
        ' Finally block reads them to close only those.
        Dim blnFirstTime As Boolean = False
        Dim blnFirstTimeStatus As Boolean = False
        Dim blnConnState As Boolean = False
        Dim blnConnStateStatus As Boolean = False
        Dim ConMgrConnStatus As ConMGRConnectionStatusEnum
        Dim sDomainName As String
        Dim sSQL As String
        Dim strTableName As String = ""
        Dim strHostName As String = Nothing
        Dim strHostDomainName As String = ""
        ' Maps each VM name to its state text, and is replaced with a fresh result for every host.
        Dim objVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim nProcessingRecords As Int32 = 0

        Try
            ConMgrConnStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
            ' This WHERE fragment feeds both the row count and the host-list SELECT, so the
            ' progress bar's maximum matches the rows the loop walks.
            sDomainName = "[Domain Name] = " & Quotes(mstrDomainName)

            If intScanOption = 0 Then
                ' When EnumMode is 0, GetComputersInDomain is called before tblServers is read;
                ' any other mode reads tblADServers as it already stands.
                If EnumMode = 0 Then
                    Call GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                ' The profile filter is added to the same fragment, so the count and the SELECT
                ' are both narrowed to that profile's computers.
                sDomainName = sDomainName & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            sSQL = "SELECT * from " & strTableName & " WHERE " & sDomainName

            Dim nTotalRecords As Int32 = GetRecordCount(strTableName, strReportDBName, "Snapshots", sDomainName)

            objProcessingDlg.SetMaxProgressBarValue(nTotalRecords)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(nProcessingRecords, nTotalRecords)

            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnState = OpenConnection(objConn, strReportDBName)
                ' The condition 1=2 matches no rows, so this opens an empty recordset that carries
                ' only the snapshots table's columns; it is used purely to append rows through
                ' AddNew and Update.
                blnFirstTime = OpenRecordSet(rsInfo, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                blnConnStateStatus = OpenConnection(objConnStatus, strReportDBName)
                ' The host list only needs one forward, read-only pass, unlike the output
                ' recordset, which is opened with optimistic locking so it can be written.
                blnFirstTimeStatus = OpenRecordSet(rsInfoStatus, sSQL, objConnStatus, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnConnState = OpenDBConnectionEx(objConn, strReportDBName)
                blnFirstTime = OpenRecordsetEx(objConn, rsInfo, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")
                blnConnStateStatus = OpenDBConnectionEx(objConnStatus, strReportDBName)
                blnFirstTimeStatus = OpenRecordsetEx(objConnStatus, rsInfoStatus, sSQL)
            End If

            '' If the database connection succeeds ...
            If blnConnState = True Then
                ' The loop runs only when all four opens succeeded; if any one fails, nothing is
                ' collected and no error row is written here.
                If blnFirstTime = True Then
                    If blnConnStateStatus = True Then
                        If blnFirstTimeStatus = True Then
                            ' Cancellation is checked before each host, so a cancel takes effect
                            ' once the current host finishes.
                            Do While Not mblnReportCollectionCanceled And Not rsInfoStatus.EOF
                                ' This inner Try limits a failure to the current host: the error
                                ' is recorded and the loop moves on to the next host.
                                Try
                                    ' GetInputState returns nonzero when mouse or keyboard input
                                    ' is waiting, and only then is DoEvents called, so the dialog
                                    ' stays responsive (including its cancel) without pumping
                                    ' messages on every pass.
                                    If GetInputState() <> 0 Then
                                        Application.DoEvents()
                                    End If

                                    Dim objScope As ManagementScope = Nothing
                                    Dim objPath As ManagementPath = Nothing
                                    Dim objCollectLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                                    Dim blnUseIsStandard As Boolean

                                    strHostName = rsInfoStatus("Host Name").Value
                                    strHostDomainName = rsInfoStatus("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))

                                    Dim ErrNum As Long = 0

                                    ' A host that does not answer the ping gets an error row with
                                    ' the ping's error number. A host that answers but fails the
                                    ' hosting check is skipped without any record.
                                    If IsHostPinging(strHostName, ErrNum) = True Then
                                        If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strHostDomainName) = True Then
                                            Dim WindowsVersion As String = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Versions starting with 6.0 or 6.1 use the older
                                            ' root\virtualization namespace, and every other
                                            ' version uses root\virtualization\v2. For example,
                                            ' "6.1.7601" takes the first branch and "6.3.9600" the
                                            ' second. The flag set here later chooses the matching
                                            ' snapshot-root helper.
                                            If WindowsVersion.StartsWith("6.0") Or WindowsVersion.StartsWith("6.1") Then
                                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                                blnUseIsStandard = False
                                            Else
                                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                blnUseIsStandard = True
                                            End If

                                            ' Explicit credentials are set only when both user
                                            ' name and password are present and the target is not
                                            ' the local machine, because WMI refuses explicit
                                            ' credentials on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If

                                            ' Connect throws on failure; the per-host catch turns
                                            ' that into an error row for this host.
                                            objScope.Connect()

                                            If objScope.IsConnected Then

                                                objVMStates = GetVMState(strHostName, mstrUserName, mstrPassword, WindowsVersion, "", Nothing)

                                                If objVMStates IsNot Nothing AndAlso objVMStates.Count > 0 Then

                                                    For Each objProp As KeyValuePair(Of String, String) In objVMStates

                                                        Dim VMName As String = objProp.Key

                                                        ' An entry whose name matches the host name,
                                                        ' compared without regard to case, is skipped, so
                                                        ' the host is never reported as one of its own VMs.
                                                        If Not String.Equals(VMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                                            Dim Snapshots As ManagementBaseObject() = Nothing
                                                            Dim snapshot As ManagementBaseObject
                                                            Dim strSnapshotpath As String = ""

                                                            ' A failed snapshot lookup is only logged, so one
                                                            ' bad VM neither stops the host nor drops the VM's
                                                            ' other data.
                                                            Try
                                                                GetSnapshotsInformation(VMName, objScope, Snapshots)
                                                            Catch ex As Exception
                                                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & VMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                            End Try

                                                            ' When Snapshots is Nothing, the VM still gets a row
                                                            ' with its state and empty snapshot fields. An
                                                            ' empty, non-Nothing array produces no row at all.
                                                            If Not IsNothing(Snapshots) Then
                                                                For Each snapshot In Snapshots

                                                                    rsInfo.AddNew()
                                                                    rsInfo("Domain Name") = strHostDomainName
                                                                    rsInfo("Host Name") = strHostName
                                                                    rsInfo("VM Name") = VMName
                                                                    rsInfo("State") = objProp.Value
                                                                    rsInfo("Snapshot Name") = snapshot.Item("ElementName")

                                                                    ' A blank creation time, or one that converts to
                                                                    ' 1/1/1601 (the zero point of Windows file times),
                                                                    ' is stored as empty text rather than as a date.
                                                                    If String.IsNullOrWhiteSpace(snapshot.Item("CreationTime")) Or WMIDateToString(snapshot.Item("CreationTime")) = "#1/1/1601#" Then
                                                                        rsInfo("Creation Time") = ""
                                                                    Else
                                                                        rsInfo("Creation Time") = WMIDateToString(snapshot.Item("CreationTime"))
                                                                    End If

                                                                    ' The snapshot root is looked up by VM name and
                                                                    ' scope, and the helper writes it into
                                                                    ' strSnapshotpath by reference before that value is
                                                                    ' copied into the row.
                                                                    If blnUseIsStandard Then
                                                                        GetVMSnapshotRootForV2(VMName, objScope, strSnapshotpath)
                                                                    Else
                                                                        GetVMSnapshotRoot(VMName, objScope, strSnapshotpath)
                                                                    End If

                                                                    rsInfo("Snapshot Path") = strSnapshotpath
                                                                    ' Each row is stamped with the local time at the
                                                                    ' moment it is written, so rows from one run can
                                                                    ' carry different times.
                                                                    rsInfo("Status Recorded as on") = System.DateTime.Now
                                                                    ' Update commits this row on its own, so rows
                                                                    ' already written stay in place if a later snapshot
                                                                    ' or host fails.
                                                                    rsInfo.Update()
                                                                Next

                                                            Else
                                                                ' This placeholder row keeps the VM and its state in
                                                                ' the report even when no snapshot details were
                                                                ' returned.
                                                                rsInfo.AddNew()
                                                                rsInfo("Domain Name") = strHostDomainName
                                                                rsInfo("Host Name") = strHostName
                                                                rsInfo("VM Name") = VMName
                                                                rsInfo("State") = objProp.Value
                                                                rsInfo("Snapshot Name") = ""
                                                                rsInfo("Creation Time") = ""
                                                                rsInfo("Snapshot Path") = ""
                                                                rsInfo("Status Recorded as on") = System.DateTime.Now
                                                                rsInfo.Update()
                                                            End If
                                                        End If
                                                    Next

                                                End If
                                            End If
                                        End If
                                    Else
                                        ' ErrNum here is whatever IsHostPinging set for the failed
                                        ' ping.
                                        SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(ErrNum), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If

                                Catch ex As Exception
                                    ' Err.Number and Err.Description carry the failure details
                                    ' from the exception caught for this host.
                                    SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try
                                ' The counter and the cursor move forward even after an error, so
                                ' a failing host is never retried and the loop always reaches EOF.
                                nProcessingRecords = nProcessingRecords + 1
                                objProcessingDlg.SetProgress(nProcessingRecords, nTotalRecords)
                                rsInfoStatus.MoveNext()
                            Loop
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' This outer catch handles failures outside the host loop, such as the count or the
            ' opens. If the failure happens before the first host is read, strHostName is still
            ' Nothing.
            SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
        Finally
            ' Cleanup runs inward to outward. Each recordset and connection is
            ' closed only if it was shown to have opened.
            If ADConnectionManager.BackEndDatabase = 0 Then
                If blnFirstTimeStatus Then CloseRecordset(rsInfoStatus, True)
                If blnConnStateStatus Then CloseConnection(objConnStatus)
                If blnFirstTime Then CloseRecordset(rsInfo, True)
                If blnConnState Then CloseConnection(objConn)
            Else
                ' The Ex close helpers pair with the Ex open helpers used for this back-end
                ' choice, so the same BackEndDatabase test must decide both opening and closing.
                If blnFirstTimeStatus Then CloseRecordsetEx(rsInfoStatus)
                If blnConnStateStatus Then CloseDBConnectionEx(objConnStatus)
                If blnFirstTime Then CloseRecordsetEx(rsInfo)
                If blnConnState Then CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

#End Region

End Class
