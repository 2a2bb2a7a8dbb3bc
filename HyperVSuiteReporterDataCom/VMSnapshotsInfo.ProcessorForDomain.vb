' Builds the snapshot processor report by reading host names from a report table and writing one
' row per VM snapshot into the snapshot processor info table. Two database connections stay open
' together: a forward-only, read-only cursor over the host list, and an empty recordset on the
' target table that is used only to insert rows. For each host that answers a ping and passes
' IsHostingComputerSystem, the code connects to the host's Hyper-V WMI namespace, lists its VMs
' with their states, and fetches each VM's snapshots. Errors for one host are recorded through
' SetErrorInfo and the loop moves on to the next host. Cancellation is checked once per host, and
' the progress dialog advances once per host row.
Imports System.Management

Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region " Private Members "

#End Region

#Region " Properties "


#End Region

    ''' <summary>
    ''' Fills the snapshot processor report for one source list. One row goes in per snapshot of
    ''' every VM on every reachable virtualization host. A VM with no snapshot list still gets one
    ''' row. intScanOption picks the list: 0 for domain servers, 1 for the domain summary host list,
    ''' 2 for a profile's computer list.
    ''' </summary>
    Private Sub GetSnapshotsProcessorReport(ByVal intScanOption As Short, ByVal strReportDBName As String)
        Dim strAN As String
        Dim iNU As Integer
        Dim blnConnStatus As Boolean
        Dim blnConnStatus_VMDetails As Boolean
        Dim strVMNam As String
        Dim objConnStatus As ConMGRConnectionStatus
        Dim lngVMLimitProcessorValue As UInt64
        Dim lngCount As Integer
        Dim RecCnt As Integer
        Dim lngCPCount As UInt16
        Dim iPIC As UInt16
        ' These four are typed Object so either back end's connection and recordset objects fit.
        ' objConn and objRs are the insert side; the _VMDetails pair is the host-list side.
        Dim objConn As Object = Nothing
        Dim objConn_VMDetails As Object = Nothing
        Dim objtemp As Object = Nothing
        Dim objRs As Object = Nothing
        Dim objRs_VMDetails As Object = Nothing
        Dim iPSN As UInt16
        Dim blnRsStatus As Boolean
        Dim blnRsStatus_VMDetails As Boolean
        Dim lngVMReserveProcessorValue As UInt64
        Dim strUV As String
        Dim strPID As String
        Dim strStartTime As String
        Dim objVMSnapShots As ManagementBaseObject()
        Dim arrSnapShotName() As String
        Dim strWhereClause As String
        Dim strMachineType As String
        Dim strOrgName As String
        Dim strConnectionXML As String
        Dim strTableName As String = ""

        ' The status flags start False, so the nested If blocks below only use and close what
        ' actually opened.
        blnConnStatus = False
        blnRsStatus = False
        blnConnStatus_VMDetails = False
        blnRsStatus_VMDetails = False

        Dim strSnapShotName As String
        Dim strHS As String
        Dim strHnA As String
        Dim strHostName As String
        Dim strHnDa As String
        Dim strHnTi As String
        Dim strPCI As String
        Dim strQueryString As String
        Dim strHnF As String
        Dim strVMName As String
        Dim strWindowsVersion As String
        Dim strVMState As String
        ' This initial dictionary is replaced by the result of GetVMState for each connected host.
        Dim objVMStates As New Dictionary(Of String, String)

        strVMName = String.Empty
        strStartTime = String.Empty
        arrSnapShotName = Nothing
        strPID = String.Empty
        strHnF = String.Empty
        strHnA = String.Empty
        strHnTi = String.Empty
        strHnDa = String.Empty
        strHS = String.Empty
        iNU = 0
        iPIC = 0
        lngCPCount = 0
        iPSN = 0
        strMachineType = String.Empty
        strPCI = String.Empty
        strUV = String.Empty
        strVMState = String.Empty
        strAN = String.Empty
        strVMNam = String.Empty
        strSnapShotName = String.Empty
        lngVMLimitProcessorValue = 0
        lngVMReserveProcessorValue = 0
        Dim lngVMRelativeWeight As UInt32 = 0
        strWindowsVersion = String.Empty

        Dim objAllLoggedOnUsersDetails As Dictionary(Of String, LoggedOnUsersDetails)
        Dim managementPath As ManagementPath
        Dim intTimeOutValue As Long
        Dim objScope As System.Management.ManagementScope
        Dim objKeyValuePair As KeyValuePair(Of String, String)
        Dim strHnTD As String
        Dim iHZ As UInt16

        Try
            objConnStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every scan option filters on the domain name, and option 2 narrows the filter
            ' further by profile name. Any intScanOption other than 0 to 2 leaves strTableName
            ' empty, so the query below names no table.
            strWhereClause = "[Domain Name] = " & Quotes(mstrDomainName)

            If intScanOption = 0 Then
                ' With EnumMode 0, GetComputersInDomain is called before tblServers is read. Other
                ' modes read tblADServers without that call.
                If EnumMode = 0 Then
                    GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    strConnectionXML = strReportDBName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strConnectionXML = strReportDBName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then
                strConnectionXML = strReportDBName
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then
                strConnectionXML = strReportDBName
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            ' The count and the query share the same table and where clause, so RecCnt matches the
            ' number of host rows the loop walks, provided the table does not change in between.
            strQueryString = "SELECT * from " & strTableName & " WHERE " & strWhereClause
            RecCnt = GetRecordCount(strTableName, strReportDBName, "Snapshots", strWhereClause)
            objProcessingDlg.SetMaxProgressBarValue(RecCnt)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' lngCount is still 0 here, so the bar starts empty.
            objProcessingDlg.SetProgress(lngCount, RecCnt)

            ' BackEndDatabase 0 selects the OpenConnection/OpenRecordSet helpers with explicit
            ' cursor settings, and any other value selects the Ex helpers. The same split is
            ' repeated at every close below.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnStatus = OpenConnection(objConn, strReportDBName)
                ' The condition 1=2 matches no rows, which gives an empty recordset carrying the
                ' table's columns. The optimistic lock lets AddNew and Update write through it.
                blnRsStatus = OpenRecordSet(objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                blnConnStatus_VMDetails = OpenConnection(objConn_VMDetails, strReportDBName)
                ' The host list is read once from start to end with MoveNext, so a forward-only,
                ' read-only cursor is enough.
                blnRsStatus_VMDetails = OpenRecordSet(objRs_VMDetails, strQueryString, objConn_VMDetails, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnConnStatus = OpenDBConnectionEx(objConn, strReportDBName)
                blnRsStatus = OpenRecordsetEx(objConn, objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2")
                blnConnStatus_VMDetails = OpenDBConnectionEx(objConn_VMDetails, strReportDBName)
                blnRsStatus_VMDetails = OpenRecordsetEx(objConn_VMDetails, objRs_VMDetails, strQueryString)
            End If

            ' The close calls further down mirror this nesting: the host-list recordset and its
            ' connection are released before the insert recordset and its connection.
            If blnConnStatus Then
                If blnRsStatus Then
                    If blnConnStatus_VMDetails Then
                        If blnRsStatus_VMDetails Then
                            ' Run the loop, it could be all servers
                            While Not mblnReportCollectionCanceled And Not objRs_VMDetails.EOF
                                Try
                                    ' The Win32 GetInputState returns nonzero only when mouse or
                                    ' keyboard input is queued. DoEvents therefore runs only then,
                                    ' which keeps the dialog responsive without pumping messages
                                    ' on every host.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' These are cleared per host so nothing from the previous host
                                    ' carries over.
                                    objScope = Nothing
                                    managementPath = Nothing
                                    objAllLoggedOnUsersDetails = Nothing

                                    strHostName = objRs_VMDetails("Host Name").Value
                                    strOrgName = objRs_VMDetails("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                                    ' After IsHostPinging runs, this value is passed as the error
                                    ' number to SetErrorInfo when the host does not answer.
                                    intTimeOutValue = 0

                                    If IsHostPinging(strHostName, intTimeOutValue) Then
                                        If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strOrgName) Then
                                            strWindowsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' The namespace is chosen by the version prefix. For
                                            ' example, "6.1.7601" starts with "6.1" and connects
                                            ' to root\virtualization, while "6.3.9600" matches
                                            ' neither prefix and connects to
                                            ' root\virtualization\v2.
                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are set only when both the user name and
                                            ' the password are non-empty and the target is not the
                                            ' local machine, because WMI rejects explicit
                                            ' credentials on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the host cannot be reached. That
                                            ' is caught by the per-host handler, which records an
                                            ' error for this host and continues with the next one.
                                            objScope.Connect()

                                            If objScope.IsConnected Then
                                                ' GetVMState returns VM names mapped to state
                                                ' strings. If it returns Nothing or an empty
                                                ' dictionary, the host adds no rows and records no
                                                ' error.
                                                objVMStates = GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                                                If Not objVMStates Is Nothing AndAlso objVMStates.Count > 0 Then
                                                    For Each objKeyValuePair In objVMStates
                                                        strVMName = objKeyValuePair.Key
                                                        ' An entry whose name equals the host name, compared
                                                        ' without regard to case, is skipped so the host
                                                        ' itself is not reported as a VM.
                                                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                            ' Collect snap shot information data
                                                            objVMSnapShots = Nothing
                                                            strStartTime = ""

                                                            ' A failure here is logged but does not stop the VM.
                                                            ' objVMSnapShots stays Nothing, so the VM gets the
                                                            ' single blank row written further down.
                                                            Try
                                                                VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, objVMSnapShots)
                                                            Catch ex As Exception
                                                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
                                                            End Try

                                                            strHnTD = ""
                                                            iHZ = 0
                                                            If Not IsNothing(objVMSnapShots) Then
                                                                ' One row is added per snapshot object. An array
                                                                ' that is empty but not Nothing adds no rows at all
                                                                ' for this VM.
                                                                For Each objMgntObject As ManagementBaseObject In objVMSnapShots
                                                                    objRs.AddNew()
                                                                    objRs("Domain Name") = strOrgName
                                                                    objRs("Host Name") = strHostName
                                                                    objRs("VM Name") = strVMName
                                                                    objRs("Snapshot Name") = objMgntObject.Item("ElementName")
                                                                    strPID = objMgntObject.Item("ElementName")
                                                                    ' GetSnapshotProcessInfo takes an array, so the
                                                                    ' snapshot's ElementName is wrapped in a one-item
                                                                    ' array. Its element 0 is then passed to
                                                                    ' GetSnapShotProcessorInformation.
                                                                    arrSnapShotName = {strPID}
                                                                    ' These outputs are reset for each snapshot so
                                                                    ' values from the previous snapshot cannot leak into
                                                                    ' this row.
                                                                    strHnF = ""
                                                                    strHnA = ""
                                                                    strHnTi = ""
                                                                    strHnDa = ""
                                                                    strHS = ""
                                                                    iNU = 0
                                                                    iPIC = 0
                                                                    iPSN = 0
                                                                    strMachineType = ""
                                                                    strPCI = ""
                                                                    lngCPCount = 0
                                                                    lngVMLimitProcessorValue = 0
                                                                    lngVMReserveProcessorValue = 0
                                                                    lngVMRelativeWeight = 0

                                                                    ' Processor details are read only when the VM's
                                                                    ' state string is exactly "Running". For any other
                                                                    ' state, the four processor columns are not assigned
                                                                    ' in this row.
                                                                    If objKeyValuePair.Value = "Running" Then
                                                                        VMSummaryInformation.GetSnapshotProcessInfo(arrSnapShotName, objScope, strHnF, strMachineType, strHnA, strHnTi, strHnDa, strHS, iNU, iPIC, iPSN, strPCI)

                                                                        VMSummaryInformation.GetSnapShotProcessorInformation(arrSnapShotName(0), objScope, lngVMLimitProcessorValue, lngVMReserveProcessorValue, lngVMRelativeWeight)

                                                                        ' Of the values filled by GetSnapshotProcessInfo,
                                                                        ' only iPIC is stored. The limit, reserve and weight
                                                                        ' columns come from GetSnapShotProcessorInformation.
                                                                        objRs("Number of Processors") = iPIC.ToString
                                                                        objRs("Virtual machine limit (Percentage)") = lngVMLimitProcessorValue.ToString
                                                                        objRs("Virtual machine reserve (Percentage)") = lngVMReserveProcessorValue.ToString
                                                                        objRs("Relative weight") = lngVMRelativeWeight.ToString
                                                                    End If
                                                                    ' Each row is stamped with the time it is written,
                                                                    ' so rows from one run can carry different times.
                                                                    objRs("Status Recorded as on") = Date.Now
                                                                    objRs.Update()
                                                                Next
                                                            Else
                                                                ' This path is taken when no snapshot array came
                                                                ' back, including when the fetch above threw. All
                                                                ' report columns except the identifying names and
                                                                ' the time are written as empty strings.
                                                                objRs.AddNew()
                                                                objRs("Domain Name") = strOrgName
                                                                objRs("Host Name") = strHostName
                                                                objRs("VM Name") = strVMName
                                                                objRs("Snapshot Name") = ""
                                                                objRs("Number of Processors") = ""
                                                                objRs("Virtual machine limit (Percentage)") = ""
                                                                objRs("Virtual machine reserve (Percentage)") = ""
                                                                objRs("Relative weight") = ""
                                                                objRs("Status Recorded as on") = Date.Now
                                                                objRs.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If

                                    Else
                                        ' Only a failed ping is recorded here. A host that answers
                                        ' but fails IsHostingComputerSystem, or that does not end
                                        ' up connected, adds no row and records no error.
                                        SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(intTimeOutValue), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport", "Snapshots", TimeStamp)
                                    End If
                                Catch objException As Exception
                                    ' Catching per host keeps one host's failure from ending the
                                    ' scan. The number and description are taken from the VB Err
                                    ' object.
                                    SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport", "Snapshots", TimeStamp)
                                End Try
                                ' The counter, progress and MoveNext sit outside the per-host Try,
                                ' so the cursor always advances even after an error. Otherwise the
                                ' same host row would be processed again forever.
                                lngCount = lngCount + 1
                                objProcessingDlg.SetProgress(lngCount, RecCnt)
                                objRs_VMDetails.MoveNext()
                            End While

                            ' The host-list recordset is closed only after the loop ends, whether
                            ' it ended by cancel or by EOF.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                Call CloseRecordset(objRs_VMDetails, True)
                            Else
                                Call CloseRecordsetEx(objRs_VMDetails)
                            End If
                        End If

                        ' The host-list connection is closed after its recordset, using the helper
                        ' for the same back end that opened it.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            Call CloseConnection(objConn_VMDetails)
                        Else
                            Call CloseDBConnectionEx(objConn_VMDetails)
                        End If

                    End If

                    ' The insert recordset is closed only after every row has been written through
                    ' it.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Call CloseRecordset(objRs, True)
                    Else
                        Call CloseRecordsetEx(objRs)
                    End If

                End If

                ' The insert connection is released last, after its recordset.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseConnection(objConn)
                Else
                    Call CloseDBConnectionEx(objConn)
                End If

            End If

        Catch objException As Exception
            ' Failures outside the per-host handler, such as errors while building the query or
            ' opening connections, land here. They are only logged, and the method returns
            ' normally without raising.
            WriteToLog(Err.Number, objException.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
        End Try

    End Sub

End Class
