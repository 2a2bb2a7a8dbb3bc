Imports System.DirectoryServices
Imports System.Management
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Hyper_V_Suite_Common

''' <summary>
''' Host, database and WMI helpers of the Snapshots collector. The files also reach this module as
''' mGeneral, DataCollectionUtils, HyperVCommonReports, WMIHelper, HostInfoHelper, HyperVHelper,
''' WMIConnection, HostUtilities, HyperVWmiHelper, WMIHostHelper and Common (project imports). The
''' host checks are those of Hyper_V_Suite_Common; the tables are the report's (GetSQLTablesPrefixName).
''' </summary>
Friend Module modHyperVFunctions
    Private Const MODULE_NAME As String = "DataCollection-modHyperVFunctions"

    Public Function IsHostPinging(ByVal strHostName As String, ByRef lngStatus As Long) As Boolean
        Return Utilities.IsHostPinging(strHostName, lngStatus)
    End Function

    Public Function IsHostingComputerSystem(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByVal strDomainName As String = "") As Boolean
        Return mGlob.IsHostingComputerSystem(strHostName, strUserName, strPassword, strDomainName)
    End Function

    Public Function GetWindowsVersion(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String) As String
        Return mGlob.GetWindowsVersion(strHostName, strUserName, strPassword)
    End Function

    Public Function GetVMState(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strWindowsVersion As String,
                               Optional ByVal strReserved As String = "", Optional ByVal objReserved As Object = Nothing) As Dictionary(Of String, String)
        Return Utilities.GetVMState(strHostName, strUserName, strPassword, strWindowsVersion, strReserved, objReserved)
    End Function

    ''' <summary>
    ''' Adds a row to the report's tblError (Src and ReportName the tab, the error number, the item -
    ''' host or VM - and the message) and logs the error.
    ''' </summary>
    Public Sub SetErrorInfo(ByVal strDatabase As String, ByVal strItemName As String, ByVal strSource As String, ByVal strTabName As String,
                            ByVal lngErrorNumber As Long, ByVal strDescription As String, ByVal strModule As String, ByVal strProcedure As String,
                            ByVal strReportName As String, ByVal strTimeStamp As String)
        WriteToLog(CInt(lngErrorNumber), strItemName & "   " & strDescription, strModule, strProcedure)
        AddRow(strDatabase, GetSQLTablesPrefixName(strReportName, strTimeStamp) & "tblError",
               New String() {"Src", "ReportName", "ErrorNumber", "ErrorItemName", "ErrorMessage"},
               New Object() {strSource, strTabName, lngErrorNumber, strItemName, strDescription})
    End Sub

    ''' <summary>
    ''' Adds the collection status ("D" done, "C" cancelled) of one tab for a domain, host or VM, with
    ''' its date, to the report's tblStatus.
    ''' </summary>
    Public Sub SetReportCollectionStatus(ByVal strName As String, ByVal strReportID As String, ByVal strTabName As String, ByVal strDatabase As String,
                                         ByVal strStatus As String, ByVal strReportName As String, ByVal strTimeStamp As String, ByVal strDate As String)
        AddRow(strDatabase, GetSQLTablesPrefixName(strReportName, strTimeStamp) & "tblStatus",
               New String() {"Src", "ReportName", "ReportStatus", "ReportDate"}, New Object() {strName, strTabName, strStatus, strDate})
    End Sub

    ''' <summary>
    ''' The number of rows of strTable that match strWhere (a condition without WHERE); 0 on failure.
    ''' </summary>
    Public Function GetRecordCount(ByVal strTable As String, ByVal strDatabase As String, ByVal strReportName As String, ByVal strWhere As String) As Integer
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        GetRecordCount = 0
        Try
            If OpenReportRecordset(strDatabase, "SELECT COUNT(*) AS RecordCount FROM " & strTable & If(String.IsNullOrEmpty(strWhere), "", " WHERE " & strWhere), LockTypeEnum.adLockReadOnly, objConn, objRs) Then
                If Not objRs.EOF Then GetRecordCount = CInt(objRs("RecordCount").Value)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRecordCount")
        End Try
        CloseReport(objConn, objRs)
    End Function

    ''' <summary>
    ''' Asks Active Directory (LDAP://domain) for the domain's computers and adds them to the report's
    ''' tblServers. If the directory cannot be read, the failure is logged and tblServers keeps what it
    ''' holds.
    ''' </summary>
    Public Sub GetComputersInDomain(ByVal strDomainName As String, ByVal strDatabase As String, ByVal strReportName As String, ByVal strTimeStamp As String)
        Dim lstComputers As New List(Of String())
        Try
            Using objSearcher As New DirectorySearcher(New DirectoryEntry("LDAP://" & strDomainName), "(objectCategory=computer)", New String() {"name", "operatingSystem"})
                For Each objResult As SearchResult In objSearcher.FindAll()
                    Dim strOS As String = If(objResult.Properties("operatingSystem").Count > 0, CStr(objResult.Properties("operatingSystem")(0)), "")
                    lstComputers.Add(New String() {CStr(objResult.Properties("name")(0)), If(strOS.Contains("Server"), "Server", "Workstation")})
                Next
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, strDomainName & "   " & Err.Description, MODULE_NAME, "GetComputersInDomain")
            Exit Sub
        End Try
        Dim strTable As String = GetSQLTablesPrefixName(strReportName, strTimeStamp) & "tblServers"
        For Each astrComputer As String() In lstComputers
            AddRow(strDatabase, strTable, New String() {"Domain Name", "Host Name", "Server Type"}, New Object() {strDomainName, astrComputer(0), astrComputer(1)})
        Next
    End Sub

    ''' <summary>
    ''' One access rule of a folder: its rights, Allow or Deny, the account (looked up on the host) and
    ''' whether it is inherited.
    ''' </summary>
    Public Sub GetPathPermissions(ByVal strHostName As String, ByVal objRule As FileSystemAccessRule, ByRef strPermissions As String,
                                  ByRef strAccessType As String, ByRef strUserName As String, ByRef strIsInherited As String)
        Dim strSidType As String = ""
        strPermissions = objRule.FileSystemRights.ToString()
        strAccessType = objRule.AccessControlType.ToString()
        strUserName = TranslateAccountSid(CType(objRule.IdentityReference, SecurityIdentifier), strHostName, strUserName, strSidType)
        If String.IsNullOrEmpty(strUserName) Then strUserName = objRule.IdentityReference.Value
        strIsInherited = objRule.IsInherited.ToString()
    End Sub

    ''' <summary>
    ''' The machine's replication (root\virtualization\v2 Msvm_ComputerSystem): state, health and mode
    ''' as Hyper-V Manager names them, and the last replication time as text (1/1/1601 when it never
    ''' replicated).
    ''' </summary>
    Public Sub GetReplicationInfo(ByVal strHostName As String, ByVal strVMName As String, ByVal strUserName As String, ByVal strPassword As String,
                                  ByRef strState As String, ByRef strHealth As String, ByRef strMode As String, ByRef strLastReplication As String)
        For Each objVM As ManagementBaseObject In ReplicaQuery(strHostName, strUserName, strPassword, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = " & Quotes(strVMName))
            strState = Choose(CInt(objVM("ReplicationState")) + 1, "Disabled", "Ready for replication", "Waiting to complete initial replication",
                              "Replicating", "Synced replication complete", "Recovered", "Committed", "Suspended", "Critical",
                              "Waiting to start resynchronization", "Resynchronizing", "Resynchronization suspended")
            strHealth = Choose(CInt(objVM("ReplicationHealth")) + 1, "Not applicable", "Normal", "Warning", "Critical")
            strMode = Choose(CInt(objVM("ReplicationMode")) + 1, "Not enabled", "Primary", "Replica", "Test replica", "Extended replica")
            strLastReplication = CStr(WMIDateToString(objVM("LastReplicationTime")))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The machine's current primary and replica servers (Msvm_ReplicationSettingData).
    ''' </summary>
    Public Sub GetReplicationSettings(ByVal strHostName As String, ByVal strVMName As String, ByVal strUserName As String, ByVal strPassword As String,
                                      ByRef strPrimaryServer As String, ByRef strReplicaServer As String)
        For Each objVM As ManagementBaseObject In ReplicaQuery(strHostName, strUserName, strPassword, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = " & Quotes(strVMName))
            For Each objSetting As ManagementBaseObject In CType(objVM, ManagementObject).GetRelated("Msvm_ReplicationSettingData")
                strPrimaryServer = CStr(objSetting("PrimaryConnectionPoint"))
                strReplicaServer = CStr(objSetting("RecoveryConnectionPoint"))
                Exit For
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' A CIM datetime (yyyymmddHHMMSS.mmmmmmsUUU, UUU the offset from UTC in minutes) as local time.
    ''' </summary>
    Public Function WMIDateToString(ByVal objDate As Object) As Date
        Dim strDate As String = CStr(objDate)
        Dim dtmValue As Date = Date.ParseExact(strDate.Substring(0, 14), "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        Dim intOffset As Integer = CInt(strDate.Substring(21, 4))
        Return New DateTimeOffset(dtmValue, TimeSpan.FromMinutes(intOffset)).LocalDateTime
    End Function

    Private Function ReplicaQuery(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strQuery As String) As ManagementObjectCollection
        Dim objOptions As New ConnectionOptions
        If Not String.IsNullOrEmpty(strUserName) AndAlso Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
            objOptions.Username = strUserName
            objOptions.Password = strPassword
        End If
        Dim objScope As New ManagementScope(New ManagementPath("\\" & strHostName & "\root\virtualization\v2"), objOptions)
        objScope.Connect()
        Return New ManagementObjectSearcher(objScope, New ObjectQuery(strQuery)).Get()
    End Function

    ''' <summary>
    ''' Opens strSQL on a new connection to the report's database, with the ADO helpers of the back end.
    ''' </summary>
    Private Function OpenReportRecordset(ByVal strDatabase As String, ByVal strSQL As String, ByVal enmLock As LockTypeEnum, ByRef objConn As Object, ByRef objRs As Object) As Boolean
        If ADConnectionManager.BackEndDatabase = 0 Then
            Return OpenConnection(objConn, strDatabase) AndAlso OpenRecordSet(objRs, strSQL, objConn, CursorTypeEnum.adOpenForwardOnly, enmLock, CursorLocationEnum.adUseClient)
        End If
        Return OpenDBConnectionEx(objConn, strDatabase) AndAlso OpenRecordsetEx(objConn, objRs, strSQL)
    End Function

    Private Sub CloseReport(ByRef objConn As Object, ByRef objRs As Object)
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(objRs)
            CloseConnection(objConn)
        Else
            CloseRecordsetEx(objRs)
            CloseDBConnectionEx(objConn)
        End If
    End Sub

    ''' <summary>
    ''' Appends one row to strTable; a failure is logged.
    ''' </summary>
    Private Sub AddRow(ByVal strDatabase As String, ByVal strTable As String, ByVal astrColumns As String(), ByVal aobjValues As Object())
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Try
            If OpenReportRecordset(strDatabase, "SELECT * FROM " & strTable & " WHERE 1=2", LockTypeEnum.adLockOptimistic, objConn, objRs) Then
                objRs.AddNew()
                For intColumn As Integer = 0 To astrColumns.Length - 1
                    objRs(astrColumns(intColumn)) = aobjValues(intColumn)
                Next
                objRs.Update()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddRow")
        End Try
        CloseReport(objConn, objRs)
    End Sub
End Module
