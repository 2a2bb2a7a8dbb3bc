' Builds the snapshot memory report for one domain. It reads a host list from the report database,
' contacts each host that answers a ping and passes the hosting check over WMI, and writes one row
' per VM snapshot into the run's tblSnapshotMemoryInfo table. All work happens in one method, in a
' fixed order: choose the host table from the scan option, size the progress dialog, open four
' database objects, loop over the hosts, then close the objects in reverse order. A failure on one
' host is recorded with SetErrorInfo and the loop moves on. A failure outside that loop ends the
' run and is only logged.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase
#Region " Private Variables "

    ' #######################################
    ' ## PRIVATE VARIABLES
    ' #######################################

#End Region

#Region " Gather the statistical information "

    ' #######################################
    ' ## Get the statistical information   ##
    ' ## from the machines in the          ##
    ' ## speicified domain                 ##
    ' #######################################
    Private Sub GetSnapshotsMemoryReport(ByVal intScanOption As Short, ByVal strReportDBName As String)
        Dim strTempDB As String
        ' Each flag records whether its open call succeeded. The nested Ifs below use them so the
        ' loop runs only when all four objects opened, and each object is closed only inside the
        ' branch where it was opened.
        Dim blnDBSrvOpened As Boolean
        Dim blnDBRptOpened As Boolean
        Dim blnTempConnection As Boolean
        Dim blnTempRecordset As Boolean
        ' Declared as Object, so members such as EOF, AddNew, Update and MoveNext are resolved at
        ' run time through late binding.
        Dim AdoDBSrvConn As Object = Nothing
        Dim AdoTempConn As Object = Nothing
        Dim AdoRptRs As Object = Nothing
        Dim AdoTempRs As Object = Nothing

        ' Despite its name, this counts processed host rows. It starts at 0 and is the current
        ' value of the progress bar.
        Dim intColumnCount As Integer
        ' Total host rows matching strProfileClause, used as the progress bar maximum.
        Dim lngMaxRecordCount As Integer

        ' Profile specific information
        Dim strProfileClause As String
        ' If intScanOption is outside 0 to 2, no Case assigns it and it stays empty.
        Dim strTempTableName As String = ""
        blnDBSrvOpened = False
        blnDBRptOpened = False
        blnTempConnection = False
        blnTempRecordset = False

        Dim strTempHostName As String
        Dim strTempDomainName As String
        Dim strTempQuery As String
        Dim strTempVMName As String

        ' Replaced for each host by GetVMState. Only the keys (VM names) are used below.
        Dim dictVMList As New Dictionary(Of String, String)
        strTempVMName = String.Empty

        ' These are cleared before each VM's snapshots and passed to GetSnapshotMemoryInformation.
        ' Whatever values they hold after that call are written to the row.
        Dim ulong_MaximumMemory As UInt64 = 0
        Dim ulong_MinimumMemory As UInt64 = 0
        Dim ulong_StartMemory As UInt64 = 0

        Dim uint_MemoryWeight As UInt32 = 0
        Dim uint_MemoryBuffer As UInt32 = 0
        Dim strMemoryDisplay As String = String.Empty
        Dim blnDynamicMemoryEnabled As Boolean

        Dim strParentVMName As String = Nothing
        Dim agSnapshots As Management.ManagementBaseObject()
        Dim strWindowsVersion As String = String.Empty

        Try
            ' The same clause filters both GetRecordCount and the SELECT, so the progress maximum
            ' matches the rows the loop reads.
            strProfileClause = "[Domain Name] = " & Quotes(mstrDomainName)

            ' intScanOption chooses the host list. Pass 0 uses all domain servers: tblServers when
            ' EnumMode is 0, otherwise tblADServers. Pass 1 uses the domain summary hosts. Pass 2
            ' uses the profile's computers, also filtered by the profile name in
            ' mstrScanProfileName.
            Select Case intScanOption
                Case 0
                    ' Only this branch calls GetComputersInDomain before reading its table. The
                    ' other branches read their tables as they already stand.
                    If EnumMode = 0 Then
                        GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                        strTempDB = strReportDBName
                        strTempTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                    Else
                        strTempDB = strReportDBName
                        strTempTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                    End If
                Case 1
                    strTempDB = strReportDBName
                    strTempTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
                Case 2
                    strTempDB = strReportDBName
                    strTempTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                    ' The profile filter is appended here, so both the count and the query below
                    ' are narrowed to mstrScanProfileName.
                    strProfileClause = strProfileClause & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End Select

            strTempQuery = "SELECT * from " & strTempTableName & " WHERE " & strProfileClause
            lngMaxRecordCount = GetRecordCount(strTempTableName, strReportDBName, "Snapshots", strProfileClause)
            objProcessingDlg.SetMaxProgressBarValue(lngMaxRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' intColumnCount is still 0 here, so the bar starts empty.
            objProcessingDlg.SetProgress(intColumnCount, lngMaxRecordCount)

            ' Both branches open the same four objects in the same order: server connection,
            ' report recordset, temp connection, host recordset. The report query uses "where
            ' 1=2", so it returns no rows but carries the table's columns for AddNew. On the
            ' MicrosoftJet path the host list is opened forward-only and read-only, because it is
            ' only read and advanced.
            If ADConnectionManager.BackEndDatabase = eBackend.MicrosoftJet Then
                'Open DB connections
                blnDBSrvOpened = OpenConnection(AdoDBSrvConn, strReportDBName)
                'open Target DB connection
                blnDBRptOpened = OpenRecordSet(AdoRptRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", AdoDBSrvConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                'open tempdb connection
                blnTempConnection = OpenConnection(AdoTempConn, strReportDBName)
                'open servers recordset
                blnTempRecordset = OpenRecordSet(AdoTempRs, strTempQuery, AdoTempConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                ' The non-Jet backend uses the Ex helpers, which take the connection first and no
                ' cursor or lock options.
                blnDBSrvOpened = OpenDBConnectionEx(AdoDBSrvConn, strReportDBName)
                blnDBRptOpened = OpenRecordsetEx(AdoDBSrvConn, AdoRptRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")
                blnTempConnection = OpenDBConnectionEx(AdoTempConn, strReportDBName)
                blnTempRecordset = OpenRecordsetEx(AdoTempConn, AdoTempRs, strTempQuery)
            End If

            'Set the objects SERVER records for processing
            If blnDBSrvOpened = True Then
                If blnDBRptOpened = True Then
                    If blnTempConnection = True Then
                        ' The cancel flag is checked once per host, so a cancel takes effect only
                        ' after the current host finishes.
                        If blnTempRecordset = True Then
                            ' Cycle thru the servers in the database

                            While Not mblnReportCollectionCanceled And Not AdoTempRs.EOF

                                ' This Try covers one host. Any exception is recorded under that
                                ' host's name and the loop continues, because the counter update
                                ' and MoveNext come after it.
                                Try
                                    'Added to get Inputs from the user for refreshing the page while waiting
                                    If GetInputState() <> 0 Then
                                        ' DoEvents runs only when GetInputState reports pending
                                        ' input, so the processing dialog can repaint and respond
                                        ' while hosts are scanned.
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    'Creating a WMI Connection on the Server
                                    Dim objWMIConnection As Management.ManagementScope = Nothing

                                    ' The domain written to each row comes from the host row, not
                                    ' from mstrDomainName.
                                    strTempHostName = AdoTempRs("Host Name").Value
                                    strTempDomainName = AdoTempRs("Domain Name").Value
                                    '****************************************
                                    ' Progress Update Message
                                    '****************************************
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strTempHostName))
                                    ' IsHostPinging receives this variable, and it is what
                                    ' SetErrorInfo reports in the Else branch when the ping fails.
                                    Dim lngErrNumber As Long = 0

                                    If IsHostPinging(strTempHostName, lngErrNumber) Then

                                        ' A host that pings but fails this check is counted for
                                        ' progress but gets no report row and no error entry.
                                        If IsHostingComputerSystem(strTempHostName, mstrUserName, mstrPassword, strTempDomainName) = True Then
                                            '#############################################
                                            '#### Get Hyper-V VM info from the server  ###
                                            '#############################################

                                            strWindowsVersion = GetWindowsVersion(strTempHostName, mstrUserName, mstrPassword)

                                            ' Versions starting with 6.0 or 6.1 use the older
                                            ' root\virtualization namespace; every other version
                                            ' uses v2. For example, "6.1.7601" gives
                                            ' root\virtualization, and "6.3.9600" or "10.0.17763"
                                            ' gives root\virtualization\v2.
                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                objWMIConnection = New Management.ManagementScope("\\" & strTempHostName & "\root\virtualization")
                                            Else
                                                objWMIConnection = New Management.ManagementScope("\\" & strTempHostName & "\root\virtualization\v2")
                                            End If
                                            ' Credentials are set only when both user name and
                                            ' password are non-empty and the host is not the local
                                            ' machine, because WMI does not accept explicit
                                            ' credentials for local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strTempHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objWMIConnection.Options.Username = mstrUserName
                                                objWMIConnection.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the connection fails. The per-host
                                            ' Catch then records the error for this host.
                                            objWMIConnection.Connect()

                                            If objWMIConnection.IsConnected Then

                                                'Gets the list of VMs on the Host Selected
                                                dictVMList = GetVMState(strTempHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                ' A Nothing or empty VM list writes no rows for this
                                                ' host.
                                                If dictVMList IsNot Nothing Then
                                                    If dictVMList.Count > 0 Then

                                                        For Each objEntry As KeyValuePair(Of String, String) In dictVMList
                                                            'Assigning to a String which is Used to get the Memory Details
                                                            strTempVMName = objEntry.Key
                                                            'Enhancement 2862: "Virtual Memory information": Filtering out Host's own information from VM's Details
                                                            ' If the Collected VM Name is not equal to the Host Name, then only we fetch Virtual Machine's information
                                                            If String.Equals(strTempVMName, strTempHostName, StringComparison.InvariantCultureIgnoreCase) = False Then

                                                                ' Reset before each VM so that, if the call below
                                                                ' fails, this VM gets a placeholder row rather than
                                                                ' the previous VM's snapshots.
                                                                agSnapshots = Nothing
                                                                Try
                                                                    VMSummaryInformation.GetSnapshotsInformation(strTempVMName, objWMIConnection, agSnapshots)
                                                                Catch ex As Exception
                                                                    ' A failure here is only logged and does not go
                                                                    ' through SetErrorInfo. The remaining VMs on the
                                                                    ' host are still processed.
                                                                    mGlob.WriteToLog(Err.Number, (ex.Message & " Collecting data for " & strTempVMName), "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport")
                                                                End Try
                                                                ' A non-Nothing array writes one row per snapshot,
                                                                ' so an empty array writes no rows for this VM.
                                                                ' Nothing writes one placeholder row instead.
                                                                If Not IsNothing(agSnapshots) Then


                                                                    ulong_MaximumMemory = 0
                                                                    ulong_MinimumMemory = 0
                                                                    ulong_StartMemory = 0
                                                                    blnDynamicMemoryEnabled = False
                                                                    uint_MemoryWeight = 0
                                                                    uint_MemoryBuffer = 0
                                                                    strMemoryDisplay = ""
                                                                    For Each snapshot As Management.ManagementBaseObject In agSnapshots
                                                                        strParentVMName = ""
                                                                        AdoRptRs.AddNew()
                                                                        AdoRptRs("Domain Name") = strTempDomainName
                                                                        AdoRptRs("Host Name") = strTempHostName
                                                                        AdoRptRs("VM Name") = strTempVMName
                                                                        AdoRptRs("Snapshot Name") = snapshot.Item("ElementName")
                                                                        ' The snapshot's ElementName is the name passed to
                                                                        ' look up that snapshot's memory settings.
                                                                        strParentVMName = snapshot.Item("ElementName")
                                                                        VMSummaryInformation.GetSnapshotMemoryInformation(strParentVMName, objWMIConnection, ulong_MaximumMemory, ulong_MinimumMemory, ulong_StartMemory, blnDynamicMemoryEnabled, uint_MemoryBuffer, uint_MemoryWeight, strMemoryDisplay)

                                                                        ' "byte * 2^20" means units of 2^20 bytes
                                                                        ' (1,048,576), so a startup value of 2048 is stored
                                                                        ' as "2048 MB". Any other unit string is appended
                                                                        ' unchanged.
                                                                        If String.Equals(strMemoryDisplay, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                                                            strMemoryDisplay = "MB"
                                                                        End If

                                                                        AdoRptRs("Startup Memory") = ulong_StartMemory.ToString + " " + strMemoryDisplay
                                                                        ' Stored as the text "True" or "False".
                                                                        AdoRptRs("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                                                                        AdoRptRs("Minimum Memory") = ulong_MinimumMemory.ToString + " " + strMemoryDisplay
                                                                        AdoRptRs("Maximum Memory") = ulong_MaximumMemory.ToString + " " + strMemoryDisplay
                                                                        AdoRptRs("Memory Buffer") = uint_MemoryBuffer.ToString + " " + strMemoryDisplay
                                                                        ' Weight is a relative number, so no unit is
                                                                        ' appended.
                                                                        AdoRptRs("Memory Weight") = uint_MemoryWeight.ToString
                                                                        ' Local time of the write, taken separately for each
                                                                        ' row.
                                                                        AdoRptRs("Status Recorded as on") = DateTime.Now
                                                                        ' Each row is committed as soon as it is filled, so
                                                                        ' rows already written are kept if a later snapshot
                                                                        ' or VM fails.
                                                                        AdoRptRs.Update()
                                                                    Next

                                                                Else
                                                                    ' Keeps the VM in the report with blank values when
                                                                    ' no snapshot information came back.
                                                                    AdoRptRs.AddNew()
                                                                    AdoRptRs("Domain Name") = strTempDomainName
                                                                    AdoRptRs("Host Name") = strTempHostName
                                                                    AdoRptRs("VM Name") = strTempVMName
                                                                    AdoRptRs("Snapshot Name") = ""
                                                                    AdoRptRs("Startup Memory") = ""
                                                                    AdoRptRs("Dynamic Memory Enabled") = ""
                                                                    AdoRptRs("Minimum Memory") = ""
                                                                    AdoRptRs("Maximum Memory") = ""
                                                                    AdoRptRs("Memory Buffer") = ""
                                                                    AdoRptRs("Memory Weight") = ""
                                                                    AdoRptRs("Status Recorded as on") = DateTime.Now
                                                                    AdoRptRs.Update()
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Reached only when the ping fails. It records the number
                                        ' IsHostPinging supplied with a fixed message.
                                        SetErrorInfo(strReportDBName, strTempHostName, mstrTabName, mstrTabName, lngErrNumber, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' In a VB.NET Catch, Err.Number and Err.Description reflect
                                    ' the caught exception.
                                    SetErrorInfo(strReportDBName, strTempHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
                                End Try
                                ' The counter advances after every host, whether it succeeded,
                                ' failed or was skipped.
                                intColumnCount = intColumnCount + 1
                                objProcessingDlg.SetProgress(intColumnCount, lngMaxRecordCount)

                                ' Placed outside the per-host Try, so an exception on one host
                                ' cannot stop the move to the next row.
                                AdoTempRs.MoveNext()

                            End While
                            'CloseRecordSet
                            If ADConnectionManager.BackEndDatabase = eBackend.MicrosoftJet Then
                                ' Closing runs innermost first: host recordset, temp connection,
                                ' report recordset, then server connection. Each is closed with
                                ' the helper matching the backend that opened it.
                                CloseRecordset(AdoTempRs, True)
                            Else
                                CloseRecordsetEx(AdoTempRs)
                            End If
                        End If
                        'Close Temp connection
                        If ADConnectionManager.BackEndDatabase = eBackend.MicrosoftJet Then
                            CloseConnection(AdoTempConn)
                        Else
                            CloseDBConnectionEx(AdoTempConn)
                        End If
                    End If
                    'Close RPT Recordset
                    If ADConnectionManager.BackEndDatabase = eBackend.MicrosoftJet Then
                        CloseRecordset(AdoRptRs, True)
                    Else
                        CloseRecordsetEx(AdoRptRs)
                    End If
                End If
                'close server connection
                If ADConnectionManager.BackEndDatabase = eBackend.MicrosoftJet Then
                    CloseConnection(AdoDBSrvConn)
                Else
                    CloseDBConnectionEx(AdoDBSrvConn)
                End If
            End If
        Catch ex As Exception
            ' Errors raised outside the per-host Try end the whole run. They are written only to
            ' the log, under the domain name, with no SetErrorInfo entry.
            mGlob.WriteToLog(Err.Number, (ex.Message & " Collecting data for " & mstrDomainName), "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport")
        End Try
    End Sub

#End Region

End Class
