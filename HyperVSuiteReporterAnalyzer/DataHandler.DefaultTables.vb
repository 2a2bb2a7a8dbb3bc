' Maps resource names to the storage files the reporter reads and writes, and seeds and upgrades
' the tables inside them. DbName and CollectionKey read the shared globals GStr_Resource,
' GStr_Path and GStr_Tab to pick a file or a collection key. ConversionModule and
' MakeDefaultTables work on a connection the caller has already opened.
' UpgradeDefaultSQLTablesWithRes runs only against SQL Server. It relies on CheckTable and
' CheckColumn, and each of those opens and closes its own connection to the same server for every
' probe.
Imports Hyper_V_Suite_Common

Partial Public Class DataHandler

    ''' <summary>
    ''' Returns the storage file for a resource by appending a fixed file name to GStr_Path, with no
    ''' separator added. For example, "Memory" with GStr_Path "D:\Data\" gives
    ''' "D:\Data\VMMemConfig.ark". Several resources share one file: Filter, CustomView,
    ''' CustomReport, Favorites and Schedule all map to HyperVInfo.src. EvalSettings and any
    ''' unlisted name return an empty string.
    ''' </summary>
    Public Function DbName(ByVal AStr_Resource As String) As String

        ' "." stands for the current resource, so callers can ask for the active file without
        ' knowing which resource is selected.
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If

        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                DbName = GStr_Path & "HyperVInfo.src"
            Case "DomainList", "ServerList"
                DbName = GStr_Path & "HyperVMain.lst"
            Case "Domains"
                DbName = GStr_Path & "HyperVDom.ark"
            Case "Applications"
                DbName = GStr_Path & "HyperVApplication.ark"
            Case "TempScheduleInfo"
                DbName = GStr_Path & "tmpSchduleInfo.ark"
            Case "Enumerator"
                DbName = GStr_Path & "Enumeration.ark"
            Case "HyperVMonitor"
                DbName = GStr_Path & "HyperVMonitor.lst"
            Case "NetworkConfigurations"
                DbName = GStr_Path & "VMNetConfig.ark"
            Case "Memory"
                DbName = GStr_Path & "VMMemConfig.ark"
            Case "Summary"
                DbName = GStr_Path & "VMSummaryInfo.ark"
            Case "Processor"
                DbName = GStr_Path & "VMProcessorInfo.ark"
            Case "CurrentStatus"
                DbName = GStr_Path & "VMCurrentStatus.ark"
            Case "DVDDrive"
                DbName = GStr_Path & "VMDVDDriveInfo.ark"
            Case "IntegrationServices"
                DbName = GStr_Path & "VMIntegerationServices.ark"
            Case "HardDisk"
                DbName = GStr_Path & "VMHardDiskInfo.ark"
            Case "Snapshots"
                DbName = GStr_Path & "VMSnapshotsInfo.ark"
            Case "Replication"
                DbName = GStr_Path & "VMReplicationInfo.ark"
            Case "Networking"
                DbName = GStr_Path & "VMNetworkingStatus.ark"
            Case "VMSettings"
                DbName = GStr_Path & "VMSettingsInfo.ark"
            Case "EvalSettings"
                DbName = ""
            Case "SavedProfiles"
                DbName = GStr_Path & "SavedProfiles.dat"
            Case "MonitorSchedule"
                DbName = GStr_Path & "ScheduleMonitor.lst"
            Case "DataCollector"
                ' The task's collector file, the one the monitor collection writes.
                DbName = GStr_Path & GstrTaskName & "_HyperVCollector.lst"
            Case "PerformanceReports"
                DbName = GStr_Path & "PerformanceReports.ark"
            Case Else
                DbName = ""
        End Select

    End Function

    ''' <summary>
    ''' Seeds default settings rows into tblTipSetting and tblCustomPropertySettings when those
    ''' tables are empty.
    ''' </summary>
    Private Sub ConversionModule(ByRef AObj_Cn As Object)

        Dim LObj_Rs As Object = Nothing

        ' On Access the recordset is created and opened directly, forward-only. Other back ends go
        ' through mGlob.OpenRecordsetEx.
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DatabaseType.MSAccess Then

            LObj_Rs = CreateObject("ADODB.Recordset")

            LObj_Rs.Open("Select * from [tblTipSetting]", AObj_Cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)

        Else

            mGlob.OpenRecordsetEx(AObj_Cn, LObj_Rs, "Select * from [tblTipSetting]")

        End If

        ' EOF and BOF are both true only on an empty result, so the single 'Y' row is inserted
        ' just once. Option 128 (adExecuteNoRecords) tells ADO that no rows come back.
        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Cn.execute("insert into [tblTipSetting] values ('Y')", , 128S)
        End If

        LObj_Rs.Close()


        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DatabaseType.MSAccess Then

            ' Reuses the recordset object that was created in the first Access branch, now closed,
            ' for the second query.
            LObj_Rs.Open("Select * from [tblCustomPropertySettings]", AObj_Cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)

        Else

            mGlob.OpenRecordsetEx(AObj_Cn, LObj_Rs, "Select * from tblCustomPropertySettings")

        End If

        ' The recordset is not requeried after each insert, so all five checks see the same empty
        ' state. An empty table therefore receives all five default rows, and a table with any
        ' rows receives none.
        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('ShowActionPane','Y')", , 128S)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('AutoHideMode','Y')", , 128S)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('ActionPaneAlertMSG','Y')", , 128S)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('ShowConfigPane','Y')", , 128S)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('Startup','Y')", , 128S)
        End If
        LObj_Rs.Close()

        LObj_Rs = Nothing

    End Sub

    ''' <summary>
    ''' Creates the three working tables for errors, report status and side-by-side comparison,
    ''' using Access DDL types (Text, Long, Memo). tblComparison holds up to six compared values per
    ''' Category and Property, and Sno keeps their order.
    ''' </summary>
    Public Sub MakeDefaultTables(ByRef AObj_Cn As Object)

        AObj_Cn.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , 128S)
        AObj_Cn.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , 128S)
        AObj_Cn.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , 128S)

    End Sub

    ''' <summary>
    ''' Derives the collection key from the current resource and tab.
    ''' </summary>
    Public Function CollectionKey() As String

        If GStr_Resource = "Services" Then
            CollectionKey = "Services"
        ElseIf GStr_Resource = "Applications" Then
            ' Side effect: selecting Applications also switches the shared GStr_Tab to the
            ' installed-applications tab.
            GStr_Tab = "Applications-Installed"
            CollectionKey = "Applications"
        Else
            Select Case GStr_Tab
                Case "Users-General", "Users-Status", "Users-Logon"
                    CollectionKey = "General"
                Case "Users-User-Groups"
                    CollectionKey = "User-Groups"
                Case "Users-Group-Members"
                    CollectionKey = "Group-Members"
                Case "Resources-Shares", "Resources-Disks", "Resources-Others"
                    CollectionKey = "Resources"
                Case "SystemInfos-Components-Audio Codecs", "SystemInfos-Components-Video Codecs"
                    CollectionKey = "Components-Codecs"
                Case Else
                    ' Default key is everything after the first hyphen. For example,
                    ' "SystemInfos-Components-Drivers" gives "Components-Drivers". With no hyphen,
                    ' InStr returns 0 and Mid(…, 1) returns the whole tab name.
                    CollectionKey = Mid(GStr_Tab, InStr(GStr_Tab, "-") + 1)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Brings existing SQL Server tables for one resource up to the current schema. Every table
    ''' name is built as GetSQLTablesName() plus the resource identifier plus the base name. Each
    ''' change is guarded by CheckTable or CheckColumn, so running it again makes no further
    ''' changes.
    ''' </summary>
    Private Sub UpgradeDefaultSQLTablesWithRes(ByRef AStr_Server As String, ByRef AStr_ObjectName As String)

        Dim LObj_Cn As Object = Nothing
        Dim LStr_Identifier As String = String.Empty

        Try

            LStr_Identifier = GetTableResName(AStr_ObjectName)

            ' Resources without a table identifier have no SQL tables to upgrade.
            If String.IsNullOrEmpty(LStr_Identifier) Then
                Exit Sub
            End If

            ' Nothing happens for non-SQL Server back ends; Access files are not touched here.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DatabaseType.MSSQL Then
                If Not mGlob.OpenDBConnectionEx(LObj_Cn, AStr_Server) Then
                    Exit Sub
                End If

                ' Adds the IsHost column to the domain and server tables when they exist without
                ' it, and creates tblHosts if absent. ServerList below performs the same steps, so
                ' either resource leaves the schema identical.
                If AStr_ObjectName = "DomainList" Then
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADDomains") Then
                        If Not CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADDomains", "IsHost") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADDomains] add [IsHost] nvarchar(5)", , 128S)
                        End If
                    End If
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADServers") Then
                        If Not CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADServers", "IsHost") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADServers] add [IsHost] nvarchar(5)", , 128S)
                        End If
                    End If
                    If Not CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHosts") Then
                        LObj_Cn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHosts] ([Host Name] nvarchar(255),[Domain Name] nvarchar(255))", , 128S)
                    End If
                End If

                If AStr_ObjectName = "ServerList" Then
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADDomains") Then
                        If Not CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADDomains", "IsHost") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADDomains] add [IsHost] nvarchar(5)", , 128S)
                        End If
                    End If
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADServers") Then
                        If Not CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADServers", "IsHost") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblADServers] add [IsHost] nvarchar(5)", , 128S)
                        End If
                    End If
                    If Not CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHosts") Then
                        LObj_Cn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHosts] ([Host Name] nvarchar(255),[Domain Name] nvarchar(255))", , 128S)
                    End If
                End If

                ' Changes the "Status Recorded as on" column to DateTime on both ACL tables. The
                ' column name is passed with its brackets, because CheckColumn puts it into the
                ' query as given.
                If AStr_ObjectName = "Schedule" Then
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblSnapshotsACLInfo") Then
                        If CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblSnapshotsACLInfo", "[Status Recorded as on]") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblSnapshotsACLInfo] ALTER COLUMN [Status Recorded as on] DateTime", , 128S)
                        End If
                    End If

                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHardDiskACL") Then
                        If CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHardDiskACL", "[Status Recorded as on]") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHardDiskACL] ALTER COLUMN [Status Recorded as on] DateTime", , 128S)
                        End If
                    End If
                End If

                ' HardDisk upgrades only its own ACL table. The snapshot ACL table is handled
                ' under Schedule.
                If AStr_ObjectName = "HardDisk" Then
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHardDiskACL") Then
                        If CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHardDiskACL", "[Status Recorded as on]") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblHardDiskACL] ALTER COLUMN [Status Recorded as on] DateTime", , 128S)
                        End If
                    End If
                End If

                ' Sets the Notes column of the summary table to nvarchar(255) whenever the table
                ' and column exist.
                If AStr_ObjectName = "Summary" Then
                    If CheckTable(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblSummaryInfo") Then
                        If CheckColumn(AStr_Server, ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblSummaryInfo", "[Notes]") Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName() & LStr_Identifier & "tblSummaryInfo] ALTER COLUMN [Notes] nvarchar(255)", , 128S)
                        End If
                    End If
                End If

                LObj_Cn.Close()
                LObj_Cn = Nothing
            End If

        Catch ex As Exception
            ' Any error is logged and swallowed, so the caller continues whether or not the
            ' upgrade finished.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTablesSQL")
        Finally
            mGlob.CloseDBConnectionEx(LObj_Cn)
            LObj_Cn = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the database on AStr_Server has a user table named exactly AStr_Table. It
    ''' enumerates the ADOX catalog over a connection of its own.
    ''' </summary>
    Private Function CheckTable(ByVal AStr_Server As String, ByRef AStr_Table As String) As Boolean

        Dim LObj_Catelog As Object
        Dim LObj_Cn As Object = Nothing
        Dim LObj_Table As Object
        Dim LBln_Table As Boolean = False

        ' An empty server name returns False without opening anything.
        If Len(AStr_Server) = 0 Then
            Exit Function
        End If

        LObj_Catelog = CreateObject("ADOX.Catalog")
        LObj_Table = CreateObject("ADOX.Table")

        If mGlob.OpenDBConnectionEx(LObj_Cn, AStr_Server) Then

            LObj_Catelog.ActiveConnection = LObj_Cn
            For Each LObj_Table In LObj_Catelog.Tables
                ' Only entries of type "TABLE" count, so a view or system table with the same name
                ' gives False.
                If LObj_Table.Type = "TABLE" Then
                    If LObj_Table.Name = AStr_Table Then
                        LBln_Table = True
                    End If
                End If
            Next LObj_Table

            LObj_Catelog = Nothing
            LObj_Table = Nothing
            mGlob.CloseDBConnectionEx(LObj_Cn)
            LObj_Cn = Nothing

        End If

        mGlob.CloseDBConnectionEx(LObj_Cn)

        CheckTable = LBln_Table

    End Function

    ''' <summary>
    ''' SQL Server twin of ColumnExists: True when a query of the column on the table opens in the
    ''' database AStr_Server. A missing column, table or connection gives False.
    ''' </summary>
    Private Function CheckColumn(ByVal AStr_Server As String, ByVal AStr_Table As String, ByVal AStr_Column As String) As Boolean

        ' Any open failure or query error leaves the result at its default of False.
        Dim LObj_Cn As Object = Nothing
        Dim LObj_Rs As Object = Nothing

        If mGlob.OpenDBConnectionEx(LObj_Cn, AStr_Server) Then
            ' The column text goes into the SELECT unchanged, so names with spaces must arrive
            ' already bracketed. A query that opens means the column exists; the rows are not
            ' read.
            CheckColumn = mGlob.OpenRecordsetEx(LObj_Cn, LObj_Rs, "Select " & AStr_Column & " from [" & AStr_Table & "]")
            mGlob.CloseRecordsetEx(LObj_Rs)
        End If
        mGlob.CloseDBConnectionEx(LObj_Cn)

    End Function

End Class
