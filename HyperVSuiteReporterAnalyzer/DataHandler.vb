' Brings an Access (Jet) database schema up to date for the domain and server lists, and holds the
' shared report settings that callers read and write. OpenDb drives the schema work. Before it
' adds a column or creates a table, it asks TableExists and ColumnExists. Each of these opens its
' own ADO connection to the same file, so every check re-opens the database. The public fields and
' the property wrappers are two views of the same storage.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Hyper_V_Suite_Common


<System.Runtime.InteropServices.ProgId("DataHandler_NET.DataHandler")> Partial Public Class DataHandler

#Region "***********************Public Declaration****************************"
    ''' <summary>
    ''' GStrDomain, GStrHost and GstrVM are also exposed through GStr_Domain, GStr_Host and Gstr_VM,
    ''' so writing either the field or the property changes the same value.
    ''' </summary>
    Public GStrDomain As String
    Public GStrHost As String
    Public GstrVM As String
    Public GStr_Tab As String
    Public GStr_FileName As String
    Public GFrm As Object
    Public Gstr_ExportFormat As String
    Public Gstr_ExportPath As String
    Public GStr_Interactive As String
    Public GGrid As Object
    Public IsComparison As Boolean
    Public Processing As Boolean
    Public GstrCustomDomainName As String
    Public Gstr_TableTimeStamp As String
    Public GstrTaskName As String
#End Region

#Region "***********************Private Declaration****************************"
    Private mBlnFlag As Boolean
    Private mStrValue As String
    ''' <summary>
    ''' GStr_AppPath and GStr_ResourceName can only be reached through the GStr_Path and
    ''' GStr_Resource properties.
    ''' </summary>
    Private GStr_AppPath As String
    Private GStr_ResourceName As String
#End Region

#Region "***********************Declaration****************************"
    Private Const DefaultCount As Short = 10
    Public Const MODULE_NAME As String = "PelveraVirtualizationManagementSuite-Analyzer-DataHandler"
    ''' <summary>
    ''' Starts as an empty list, so callers can add to it without checking for Nothing.
    ''' </summary>
    Public Property Gstr_SelectedAccount() As List(Of String) = New List(Of String)
    Private EnumMode_Renamed As Integer


    Public Property EnumMode() As Integer
        Get
            'Used to get current backEnd details of Application
            EnumMode = EnumMode_Renamed
        End Get
        Set(ByVal Value As Integer)
            'Used to set current backEnd details of Application
            EnumMode_Renamed = Value
        End Set
    End Property
#End Region

#Region "********************************************************************************************"
#Region "'''''''''''''''''''''''Public Property Procedures'''''''''''''''''''''''''''''''''''''''''''"

    Public Property GStr_Host() As String
        Get
            Return GStrHost
        End Get
        Set(ByVal Value As String)
            GStrHost = Value
        End Set
    End Property

    Public Property GStr_Domain() As String
        Get
            Return GStrDomain
        End Get
        Set(ByVal Value As String)
            GStrDomain = Value
        End Set
    End Property

    Public Property Gstr_VM() As String
        Get
            Return GstrVM
        End Get
        Set(ByVal Value As String)
            GstrVM = Value
        End Set
    End Property

    Public Property GStr_Path() As String
        Get
            GStr_Path = GStr_AppPath
        End Get
        Set(ByVal Value As String)
            GStr_AppPath = Value
        End Set
    End Property

    Public Property GStr_Resource() As String
        Get
            GStr_Resource = GStr_ResourceName
        End Get
        Set(ByVal Value As String)
            GStr_ResourceName = Value
        End Set
    End Property
#End Region
#End Region

#Region "***************This Module is used to Change Access Tables when New tables are added***********************"
    ''' <summary>
    ''' Only a BackEndDatabase value of 0 does any work, and only for strTab "DomainList" or
    ''' "ServerList"; any other value returns without touching the file.
    ''' </summary>
    Private Sub OpenDb(ByRef strDBPath As String, ByRef strTab As String)
        Dim objConn As Object = Nothing
        Try
            ' The Jet provider string shows that value 0 selects an Access file backend.
            If ADConnectionManager.BackEndDatabase = 0 Then
                objConn = CreateObject("ADODB.Connection")
                objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath)
                ' Every step checks before it changes anything, so running this again on an
                ' upgraded file is harmless. Example: if tblADDomains already has IsHost, only the
                ' tblADServers and tblHosts checks can lead to a change.
                If strTab = "DomainList" Then
                    If TableExists(strDBPath, "tblADDomains") Then
                        If Not ColumnExists(strDBPath, "tblADDomains", "IsHost") Then
                            ' ADO option 128 tells Execute that no records are returned.
                            objConn.execute("ALTER TABLE [tblADDomains] ADD COLUMN  [IsHost] Text(5)", , 128S)
                        End If
                    End If
                    If TableExists(strDBPath, "tblADServers") Then
                        If Not ColumnExists(strDBPath, "tblADServers", "IsHost") Then
                            objConn.execute("ALTER TABLE [tblADServers] ADD COLUMN  [IsHost] Text(5)", , 128S)
                        End If
                    End If
                    ' tblHosts is created with Host Name and Domain Name columns only when the
                    ' table is absent.
                    If Not TableExists(strDBPath, "tblHosts") Then
                        objConn.execute("Create Table [tblHosts] ([Host Name] Text(255),[Domain Name] Text(255))", , 128S)
                    End If
                    ' Closing here and setting objConn to Nothing lets the Finally block skip its
                    ' own close.
                    objConn.Close()
                    objConn = Nothing
                    Exit Sub
                End If
                ' Applies the same IsHost and tblHosts upgrades as the DomainList branch.
                If strTab = "ServerList" Then
                    If TableExists(strDBPath, "tblADDomains") Then
                        If Not ColumnExists(strDBPath, "tblADDomains", "IsHost") Then
                            objConn.execute("ALTER TABLE [tblADDomains] ADD COLUMN  [IsHost] Text(5)", , 128S)
                        End If
                    End If
                    If TableExists(strDBPath, "tblADServers") Then
                        If Not ColumnExists(strDBPath, "tblADServers", "IsHost") Then
                            objConn.execute("ALTER TABLE [tblADServers] ADD COLUMN  [IsHost] Text(5)", , 128S)
                        End If
                    End If
                    If Not TableExists(strDBPath, "tblHosts") Then
                        objConn.execute("Create Table [tblHosts] ([Host Name] Text(255),[Domain Name] Text(255))", , 128S)
                    End If
                    If strTab = "Summary" Then
                        If TableExists(strDBPath, "tblSummaryInfo") Then
                            If ColumnExists(strDBPath, "tblSummaryInfo", "[Notes]") Then
                                objConn.execute("alter Table [tblSummaryInfo] ALTER COLUMN [Notes] Text(255)", , 128S)
                            End If
                        End If
                    End If
                    objConn.Close()
                    objConn = Nothing
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' The error is logged under the name "CheckNewTables" and not rethrown, so a failed
            ' upgrade looks like success to the caller.
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTables")
        Finally
            ' State 0 means closed, so only a connection still open is closed here.
            If Not objConn Is Nothing Then
                ' The connection is closed only if it is still open, whether an error stopped the
                ' work or the upgrade finished.
                If objConn.State <> 0 Then objConn.Close()
                objConn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the ADOX catalog has an entry whose Type is "TABLE" and whose name
    ''' matches. Views and system tables are not counted.
    ''' </summary>
    Private Function TableExists(ByVal strDBPath As String, ByRef strTableName As String) As Boolean
        Dim objCatalog As Object
        Dim objConn As Object = Nothing
        Dim objTable As Object

        ' An empty path returns False without opening anything.
        If Len(strDBPath) = 0 Then Exit Function

        objCatalog = CreateObject("ADOX.Catalog")
        objTable = CreateObject("ADOX.Table")
        objConn = CreateObject("ADODB.Connection")

        objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath)
        objCatalog.ActiveConnection = objConn

        ' The loop runs to the end even after a match. With no Option Compare in this file, the
        ' name comparison is binary and so case-sensitive.
        For Each objTable In objCatalog.Tables
            If objTable.Type = "TABLE" AndAlso objTable.Name = strTableName Then
                TableExists = True
            End If
        Next

        objCatalog = Nothing
        objTable = Nothing
        CloseConnection(objConn)
        objConn = Nothing
    End Function

    ''' <summary>
    ''' Checks for the column by running a SELECT of it. If the query opens, the column exists.
    ''' </summary>
    Private Function ColumnExists(ByVal strDBPath As String, ByRef strTableName As String, ByRef strColumnName As String) As Boolean
        On Error GoTo ErrHandler
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing

        ' The result starts as True, so any early exit or unrecognized error reports the column as
        ' present.
        ColumnExists = True

        ' With the Jet backend and an empty path, it returns True without checking anything.
        If ADConnectionManager.BackEndDatabase = 0 AndAlso Len(strDBPath) = 0 Then Exit Function

        objConn = CreateObject("ADODB.Connection")
        objRs = CreateObject("ADODB.Recordset")

        objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath)

        ' The names are concatenated as given, so a caller can pass bracketed names such as
        ' "[Notes]".
        objRs.Open("Select " & strColumnName & " from " & strTableName, objConn, 3, 2)

        CloseRecordset(objRs, True)
        CloseConnection(objConn)
        objConn = Nothing
        objRs = Nothing
        Exit Function
ErrHandler:
        ' Only these two error numbers mark the column as missing; any other failure keeps the
        ' result True.
        If Err.Number = -2147217904 Or Err.Number = -2147217900 Then
            ColumnExists = False
        End If

        ' The error path closes the recordset and connection only if they were created and are
        ' still open.
        If Not objRs Is Nothing Then
            If objRs.State <> 0 Then objRs.Close()
            objRs = Nothing
        End If
        If Not objConn Is Nothing Then
            If objConn.State <> 0 Then objConn.Close()
            objConn = Nothing
        End If
    End Function
#End Region

End Class
