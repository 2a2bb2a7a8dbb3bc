' Reads the network settings of each snapshot of one virtual machine over WMI and stores one row
' per snapshot in the snapshot network table. It first checks that the host answers a ping and
' hosts virtual machines. It then picks the WMI namespace from the host's Windows version and
' connects. Next it loads the host's VM states and opens an empty recordset on whichever backend
' is active. Snapshots come from VMSummaryInformation, and each snapshot's adapter, advanced
' features and switch are looked up only while the VM is Running. Recordset and connection are
' closed in the normal path and again in Finally.
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Principal
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Management.Instrumentation
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports System.Security

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Host, domain, VM and credentials come from the class fields mstrHostName, mstrDomainName,
    ''' mstrVMName, mstrUserName and mstrPassword. strServerKey selects the database to write to.
    ''' </summary>
    Private Sub GetSnapshotsNetworkReportForVM(ByVal strServerKey As String)

        Dim blnOutcome As Boolean
        Dim strDomainName As String
        Dim lngProgressPosition As Integer
        Dim lngProgressMaxValue As Integer
        Dim objDBEx As Object = Nothing
        Dim strTableName As String
        Dim objResultSet As Object = Nothing
        strTableName = Nothing
        blnOutcome = False

        Dim blnOpenRecordSet As Boolean = False
        Dim objLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim strHostName As String
        Dim strVMName As String
        Dim strSnapName As String
        Dim strAdapter As String
        Dim strConnection As String
        Dim strPrevSnapName As String = String.Empty
        Dim objNic As ManagementBaseObject()
        Dim objSnapData As ManagementBaseObject
        Dim strWinVersion As String = ""
        Dim strMacSpoofing As String = ""
        Dim strDHCPGuard As String = ""
        Dim strRouterGuard As String = ""
        Dim strPortMirroringMode As String = ""
        Dim strNICTeaming As String = ""
        Dim strConnectionType As String = ""
        Dim IsW8 As Boolean
        Dim objVMs As New Dictionary(Of String, String)


        Try
            Dim objWMIScope, objWMIPathScope As ManagementScope
            objWMIScope = Nothing
            objWMIPathScope = Nothing
            Dim objPath As ManagementPath = Nothing
            Dim port As Long
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName
            port = 0
            ' checking for host has pinged
            If HyperVWmiHelper.IsHostPinging(strHostName, port) Then

                If HyperVWmiHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                    strWinVersion = HyperVWmiHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' A version such as "6.1.7601" uses the older root\virtualization namespace
                    ' and leaves IsW8 False. Any other value, e.g. "6.3.9600", uses
                    ' root\virtualization\v2 and sets IsW8 True, which later selects the v2 lookup
                    ' methods.
                    If strWinVersion.StartsWith("6.0") Or strWinVersion.StartsWith("6.1") Then
                        objWMIScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        IsW8 = False
                    Else
                        objWMIScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        IsW8 = True
                    End If
                    ' Trying to connect with the user entered UserName and Password
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        ' Credentials are set only when both user name and password are non-empty
                        ' and the host is not the local machine. Because the condition uses And
                        ' rather than AndAlso, all three tests are always evaluated.
                        objWMIScope.Options.Username = mstrUserName
                        objWMIScope.Options.Password = mstrPassword
                    End If
                    objWMIScope.Connect()
                    'do progress related tasks
                    If objWMIScope.IsConnected Then
                        ' objVMs maps VM names to state text. It is read later by mstrVMName to
                        ' decide whether network details are queried.
                        objVMs = HyperVWmiHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strWinVersion, "", Nothing)
                        If objVMs IsNot Nothing AndAlso objVMs.Count > 0 Then
                            ' This is the only place lngProgressMaxValue becomes non-zero. If the
                            ' hosting check fails or the scope does not connect, it stays 0 and
                            ' the check below ends the method.
                            lngProgressMaxValue = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                            Exit Sub
                        End If

                    End If

                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                Exit Sub
            End If
            ' Covers both the failed hosting check and the unconnected scope, since neither branch
            ' above exits by itself.
            If lngProgressMaxValue = 0 Then
                WriteToLog(Err.Number, "Unable to connect to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(lngProgressMaxValue)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(lngProgressPosition, lngProgressMaxValue)

            If ADConnectionManager.BackEndDatabase = BackEnd.Database Then
                blnOutcome = OpenConnection(objDBEx, strServerKey)
                ' The "where 1=2" filter returns no rows, so the recordset holds only the table's
                ' columns and is used purely for AddNew. The table name gets a prefix built by
                ' GetSQLTablesPrefixName from "Snapshots" and TimeStamp.
                blnOpenRecordSet = OpenRecordSet(objResultSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2", objDBEx, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnOutcome = OpenDBConnectionEx(objDBEx, strServerKey)
                blnOpenRecordSet = OpenRecordsetEx(objDBEx, objResultSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2")
            End If
            If blnOutcome Then
                If blnOpenRecordSet Then

                    Try
                        ' GetInputState is non-zero when input is waiting in the thread's queue.
                        ' DoEvents is called only then, so the processing dialog keeps responding
                        ' during the WMI calls.
                        If NativeMethods.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        objLoggedOnUsers = Nothing

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))
                        strVMName = mstrVMName

                        ''''''''''
                        'Checking hostname is same as vmname
                        ''''''''''''''''''''''''''''
                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) And mblnReportCollectionCanceled = False Then
                            ' Reached only when the VM name differs from the host name, ignoring
                            ' case, and collection has not been canceled. Otherwise no row is
                            ' written and only the progress is advanced.
                            objNic = Nothing
                            strConnection = ""
                            'Getting the snapshot Informaiton 
                            Try
                                ' Fills objNic with the VM's snapshot objects. A failure is logged
                                ' and the method goes on with whatever objNic holds.
                                VMSummaryInformation.GetSnapshotsInformation(strVMName, objWMIScope, objNic)
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                            End Try

                            If Not IsNothing(objNic) Then
                                strAdapter = ""
                                'Connection Loop
                                For Each objSnapData In objNic
                                    strSnapName = ""
                                    'InsertValues
                                    objResultSet.AddNew()
                                    objResultSet("Domain Name") = strDomainName
                                    objResultSet("Host Name") = strHostName
                                    objResultSet("VM Name") = strVMName
                                    objResultSet("Snapshot Name") = objSnapData("ElementName")
                                    ' The snapshot's ElementName is both stored as the snapshot
                                    ' name and used as the key for the adapter, feature and switch
                                    ' lookups below.
                                    strSnapName = (objSnapData("ElementName"))
                                    If strWinVersion.StartsWith("6.0") Or strWinVersion.StartsWith("6.1") Then
                                        ' A fresh scope is built and connected for every snapshot,
                                        ' using the same namespace rule as before. When remote
                                        ' credentials apply, this scope also enables privileges
                                        ' and impersonation.
                                        objWMIPathScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                        IsW8 = False
                                    Else
                                        objWMIPathScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                        IsW8 = True
                                    End If
                                    ' Trying to connect with the user entered UserName and Password
                                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                        objWMIPathScope.Options.Username = mstrUserName
                                        objWMIPathScope.Options.Password = mstrPassword
                                        objWMIPathScope.Options.EnablePrivileges = True
                                        objWMIPathScope.Options.Impersonation = ImpersonationLevel.Impersonate
                                    End If
                                    objWMIPathScope.Connect()
                                    ' Reset before each snapshot, so values from the previous
                                    ' snapshot never reach this row. This matters when the VM is
                                    ' not Running or a lookup throws part way through.
                                    strAdapter = ""
                                    strConnection = ""
                                    strConnectionType = ""
                                    strMacSpoofing = ""
                                    strDHCPGuard = ""
                                    strRouterGuard = ""
                                    strPortMirroringMode = ""
                                    strNICTeaming = ""

                                    ' If mstrVMName is not a key in objVMs, Item throws. The outer
                                    ' Catch then logs the error, and no further snapshots are
                                    ' processed. For a VM that is not Running, the row is written
                                    ' with empty network fields.
                                    If objVMs.Item(mstrVMName).ToString = "Running" Then
                                        Try

                                            ' The v2 path passes both the base scope and the
                                            ' per-snapshot scope to GetSnapVirtualSwitch. The
                                            ' older namespace uses the V-suffixed variants, which
                                            ' take only the per-snapshot scope.
                                            If IsW8 = True Then
                                                VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapName, objWMIPathScope, strAdapter)
                                                VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strSnapName, objWMIPathScope, strMacSpoofing, strDHCPGuard, strRouterGuard, strPortMirroringMode, strNICTeaming)
                                                VMSummaryInformation.GetSnapVirtualSwitch(strSnapName, objWMIScope, objWMIPathScope, strConnection, strConnectionType)
                                            Else
                                                VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapName, objWMIPathScope, strAdapter)
                                                VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strSnapName, objWMIPathScope, strMacSpoofing, strDHCPGuard, strRouterGuard, strPortMirroringMode, strNICTeaming)
                                                VMSummaryInformation.GetVirtualSwitchForV(strSnapName, objWMIPathScope, strConnection, strConnectionType)
                                            End If
                                        Catch ex As Exception
                                            ' Lookup errors are recorded against the server key
                                            ' and VM through SetErrorInfo rather than the log
                                            ' file. The row is still written with whatever values
                                            ' were filled before the failure.
                                            HyperVWmiHelper.SetErrorInfo(strServerKey, strVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetNetworkingStatusReport", "Networking", TimeStamp)
                                        End Try
                                    End If
                                    objResultSet("Adapter") = strAdapter
                                    objResultSet("Connection") = strConnection
                                    ' Connection Type is assigned only when a connection name was
                                    ' found. Otherwise the column keeps the new row's default
                                    ' value.
                                    If Not String.IsNullOrWhiteSpace(strConnection) Then
                                        objResultSet("Connection Type") = strConnectionType
                                    End If
                                    objResultSet("MAC Address Spoofing") = strMacSpoofing
                                    objResultSet("DHCP Guard") = strDHCPGuard
                                    objResultSet("Router Guard") = strRouterGuard
                                    objResultSet("Port Mirroring Mode") = strPortMirroringMode
                                    objResultSet("NIC Teaming") = strNICTeaming
                                    ' Each row gets its own timestamp taken at write time, so rows
                                    ' for several snapshots can differ slightly.
                                    objResultSet("Status Recorded as on") = DateTime.Now()

                                    objResultSet.Update()
                                Next
                            Else

                                ' With no snapshot data, a single placeholder row of empty strings
                                ' is written, so the VM still appears in the report.
                                objResultSet.AddNew()
                                objResultSet("Domain Name") = strDomainName
                                objResultSet("Host Name") = strHostName
                                objResultSet("VM Name") = strVMName
                                objResultSet("Snapshot Name") = ""
                                objResultSet("Adapter") = ""
                                objResultSet("Connection") = ""
                                objResultSet("Connection Type") = ""
                                objResultSet("MAC Address Spoofing") = ""
                                objResultSet("DHCP Guard") = ""
                                objResultSet("Router Guard") = ""
                                objResultSet("Port Mirroring Mode") = ""
                                objResultSet("NIC Teaming") = ""
                                objResultSet("Status Recorded as on") = DateTime.Now()

                                objResultSet.Update()

                            End If

                        End If
                        ' Adds one. With a maximum of 1, this single VM fills the progress bar.
                        lngProgressPosition += +1
                        objProcessingDlg.SetProgress(lngProgressPosition, lngProgressMaxValue)
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                    End Try

                    ' Closes the recordset with the method that matches the backend used to open
                    ' it.
                    If ADConnectionManager.BackEndDatabase = BackEnd.Database Then
                        CloseRecordset(objResultSet, True)
                    Else
                        CloseRecordsetEx(objResultSet)
                    End If
                End If

                ' The connection is closed after the recordset, in the same backend-specific way.
                If ADConnectionManager.BackEndDatabase = BackEnd.Database Then
                    CloseConnection(objDBEx)
                Else
                    CloseDBConnectionEx(objDBEx)
                End If
            End If

            ' Finally still runs after this Exit Sub, as it does after the earlier Exit Sub
            ' statements.
            Exit Sub

        Catch ex As Exception
            ' Catches failures outside the inner Try, such as WMI connect errors or a failed
            ' recordset open, and logs the exception message.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
        Finally
            ' Closes the recordset and then the connection on every way out of the Try, with the
            ' same backend choice used to open them.
            If ADConnectionManager.BackEndDatabase = BackEnd.Database Then
                CloseRecordset(objResultSet, True)
            Else
                CloseRecordsetEx(objResultSet)
            End If
            If ADConnectionManager.BackEndDatabase = BackEnd.Database Then
                CloseConnection(objDBEx)
            Else
                CloseDBConnectionEx(objDBEx)
            End If

        End Try

    End Sub

End Class
