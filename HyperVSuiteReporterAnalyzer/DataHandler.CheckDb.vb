' Makes sure the Access database file behind a named resource exists and has its tables, creating
' both when needed. The resource name picks the file through DbName. For the settings resources,
' an existing file is opened and passed through OpenDb and ConversionModule, and the function
' returns without creating anything. For every other path, CreateMDB makes the file and a Select
' Case runs the CREATE TABLE statements for that resource over a late-bound ADO connection. One On
' Error handler covers the whole method and resumes at the statement after any failure, so a
' failed step lets the rest of the sequence go on.
Imports Microsoft.Win32.Registry
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.IO
Imports System.runtime.interopservices
Imports Pelvera.Common.Win.Events
Imports Pelvera.Common.Logger
Imports DD = Pelvera.Common.DynamicDictionary

Partial Public Class DataHandler

    ''' <summary>
    ''' Returns True when an existing settings file was opened and converted, or when the creation
    ''' sequence reaches its end. Returns False only when CreateMDB returns False. A name that
    ''' matches no case below still gets a database file from CreateMDB but no tables, and the call
    ''' returns True.
    ''' </summary>
    Public Function CheckDb(ByVal AStr_Resource As String) As Boolean
        ' Any runtime error jumps to Err_Handle, which records the message and resumes at the
        ' statement after the one that failed. A failed CREATE TABLE therefore skips only that
        ' table and lets the following statements run.
        On Error GoTo Err_Handle
        ' Declared as Object, so the ADODB connection is late bound and its members are resolved
        ' at run time. That is why both execute and Execute spellings below reach the same COM
        ' method.
        Dim con As Object
        ' Receives Err.Description in the error handler at the end of the method.
        Dim str As String

        'If AStr_Resource is ".", then taking the current resource

        If AStr_Resource = "." Then
            ' The shared GStr_Resource must be set before a "." call. For example, if it holds
            ' "Snapshots", CheckDb(".") behaves exactly like CheckDb("Snapshots"), and every later
            ' test uses the substituted name.
            AStr_Resource = GStr_Resource
        End If

        ' Preset to True so that the early Exit Function for an existing settings file returns
        ' success without another assignment.
        CheckDb = True
        Dim DbNameVal As String
        ' The same path is used for the existence test, both connection strings and CreateMDB.
        ' DbName therefore decides which file every step works on.
        DbNameVal = DbName(AStr_Resource)

        ' Only these seven resources have their existing file checked and reused. All the report
        ' resources such as Domains, Snapshots or HyperVMonitor skip this block and go straight to
        ' CreateMDB on every call.
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList"

                ' Dir returns the matching file name, or an empty string when nothing matches. The
                ' length is used as a Boolean: a 10-character name gives Len 10, which is True,
                ' and a missing file gives Len 0, which is False and skips to the creation step.
                If Len(Trim(Dir(DbNameVal, FileAttribute.Normal))) Then
                    ' Creates the ADO connection from its ProgID, so no compile-time reference to
                    ' the ADO library is needed.
                    con = CreateObject("ADODB.Connection")
                    ' Opens the file through the Jet 4.0 OLE DB provider, which reads Access .mdb
                    ' databases.
                    con.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbNameVal)

                    ' OpenDb runs with the file path and resource name while the connection opened
                    ' above stays open.
                    OpenDb(DbNameVal, AStr_Resource)

                    ' Splits the five settings resources, which end here, from DomainList and
                    ' ServerList, which continue past the outer block.
                    Select Case AStr_Resource
                        Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                            ' Tests the file's presence again after OpenDb has run.
                            ' ConversionModule is only reached if the file is still there;
                            ' otherwise control falls to the close below and then to the creation
                            ' step.
                            If Len(Trim(Dir(DbNameVal, FileAttribute.Normal))) Then
                                ' Passes the open connection to ConversionModule. The same routine
                                ' also runs inside the creation sequence, so existing and newly
                                ' created settings files both go through it.
                                ConversionModule(con)
                                con.Close()
                                con = Nothing
                                ' Leaves with the True set earlier, and no tables are created for
                                ' an existing settings file.
                                Exit Function
                            End If
                    End Select
                    ' DomainList and ServerList arrive here even when their file exists. After
                    ' closing, they fall through to CreateMDB and the table creation below. A
                    ' CREATE TABLE that fails on that file is passed over by the error handler.
                    con.Close()
                    con = Nothing
                End If
        End Select
        ' From here the result stays False until the end, so the early exit below reports failure
        ' to the caller.
        CheckDb = False

        ' Stops only when CreateMDB returns False. If CreateMDB raises an error instead, the
        ' handler resumes at the next statement and the sequence continues.
        If g_objSupportTools.CreateMDB(DbNameVal) = False Then Exit Function

        ' Opens a fresh connection on the file CreateMDB just produced. Any connection from the
        ' existing-file check was already closed.
        con = CreateObject("ADODB.Connection")
        ' If this Open fails, each Execute below raises on the unopened connection and is passed
        ' over by the handler, and the method still ends by setting True.
        con.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbNameVal)

        ' Each case creates the full table set one resource file needs. Several cases repeat the
        ' same tblServers, tblDomainSummaryHostsList, tblProfileComputerList and tblADServers
        ' statements, so each report file carries its own copy of those lists.
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                ' In this call the 128 sits in the Options position, which is ADO's
                ' adExecuteNoRecords flag: the statement returns no rowset. Conditions is a Memo
                ' column so a filter's condition text is not capped at 255 characters.
                con.execute("Create Table [" & "tblFilter" & "] " & _
                        "       ([RLevel] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [STab] Text(255), [Sno] Integer, [Conditions] Memo)", , 128S)


                ' Stores the chosen field list per level, domain, host and tab. SFields is Memo,
                ' so long field lists fit.
                con.execute("Create Table [" & "tblCustomView" & "] " & _
                        "    ([RLevel] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [STab] Text(255), [SFields] Memo )", , 128S)

                ' Favorites keep domain and host names in 25-character columns, shorter than the
                ' 255 used for the same columns in most other tables.
                con.execute("Create Table [" & "tblFavorites" & "] " & _
                        "     ([Domain Name] Text(25), [Host Name] Text(25))", , 128S)

                ' Flag columns such as Export and Print are one-character text, and Email and Is
                ' Zip are six-character text rather than Yes/No columns. Any code that writes them
                ' must use matching text values.
                con.execute("Create Table [" & "tblScheduleMast" & "] " & _
                        "  ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)", , 128S)

                'PPIController - CustomPropertySettings
                con.execute("Create Table" & " [" & "tblCustomPropertySettings" & "]" & _
                            "       ([Property Name] Text(50), [Property Value] Text(50))", , 128S)

                ' A single-column list of key names.
                con.execute("create table [" & "tblUsefulKeys" & "] ([Key Name] Text(255))", , 128S)

                ' This and the next three tables key each row by TaskName and ReportID, so a
                ' task's criteria and custom list can be read back per report.
                con.execute("Create table tblCriteria1 (TaskName Text(255), ReportID Text(50), [Criteria1] Text (255))", , 128S)
                con.execute("Create table tblCriteria2 (TaskName Text(255), ReportID Text(50), [Criteria2] Text (255))", , 128S)
                con.execute("Create table tbltCustomList (TaskName Text(255), ReportID Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , 128S)
                ' Kept alongside the wider tblDomainSummaryHostsList created below. The two tables
                ' differ in name, column widths and the Report Name column, and both end up in the
                ' file.
                con.execute("Create table tblDomSummaryHostsList (TaskName Text(255),[Domain Name] Text(25), [Host Name] Text(25))", , 128S)
                con.execute("Create table tblDomScanOption (TaskName Text(255),[Domain Name] Text(25), [Option Number] Integer)", , 128S)
                'Summary report domains filter criteria for task
                con.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80),[Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Like tblDomScanOption above but keyed by TaskName and Report Name, with a
                ' 255-character domain column.
                con.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), [Domain Name] Text(255), [Scan Option] Integer)", , 128S)
                'PPI UI consolidate
                con.execute("Create Table [" & "tblHostsListForObjectEnum" & "] " & _
                            "([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128S)

                ' Lists account names per task, report and server.
                con.execute("Create Table [" & "tblAccountsList" & "] " & _
                           "       ([TaskName] Text(255), ReportID Text(50), ServerName TEXT(255),  [Account Name] TEXT(255))", , 128S)

                'Report host task details
                con.execute("Create table [tblReportHostInputSettings] ([Domain Name] Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128S)

                ' Runs after the schedule and host-setting tables above exist and before the
                ' primary key, archive, config and schedule-detail tables below are created.
                ' ConversionModule therefore works on the file with only the first group of tables
                ' present.
                ConversionModule(con)

                ' Holds up to seven key column names per report and category, one per Key column.
                con.execute("Create table [" & "tblPrimaryKeyList" & "] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255))", , 128S)

                ' Archive entries keep their date and time as text columns, not Date columns.
                con.execute("Create table [" & "tblArchiveList" & "] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , 128S)

                ' Same archive identity columns as tblArchiveList, without the date and time.
                con.execute("Create table [" & "tblArchiveHistory" & "] ([ArchiveName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255))", , 128S)

                ' One server name and email address pair per row.
                con.execute("Create table [" & "tblConfigSettings" & "] ([Server Name] Text(255),[Email Address] Text(255))", , 128S)

                ' Per-report copy of the tblScheduleMast mail and export settings, plus the Vald
                ' columns, which hold a second SMTP server, subject, body and address set.
                con.execute("Create Table [" & "tblScheduledReports" & "] " & _
                        " ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128S)

                ' One row per task source, with the level, tab and option text and a numeric host
                ' input option.
                con.execute("Create Table [" & "tblSchedules" & "] " & _
                        "    ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)", , 128S)

                ' IsHostResource and IsScanProfile are five-character text flags.
                con.execute("Create Table [" & "tblScheduleTaskDetails" & "] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [IsHostResource] Text(5), [IsScanProfile] Text(5))", , 128S)

                ' Credentials are stored per task, report and domain, with IsLocal as a
                ' two-character text flag.
                con.execute("Create Table [" & "tblHostsCredential" & "] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255),[User Name] Text(255),[Password] Text(255), [IsLocal] Text(2))", , 128S)

                ' Links each task and report to a scan profile name.
                con.execute("Create Table [" & "tblScanProfile" & "] ([TaskName] Text(255), [Report Name] Text(100),[ScanProfileName] Text(255))", , 128S)

                ' One row per task name; the same layout is created for MonitorSchedule below.
                con.execute("Create Table [" & "tblScheduleMain" & "] " & _
                        " ([TaskName] Text(255))", , 128S)

            ' The list resources reach here both for a new file and, through the fall-through
            ' above, for an existing one.
            Case "DomainList", "ServerList"

                ' Domain names are limited to 25 characters in this file.
                con.execute("Create Table [" & "tblDomains" & "] " & _
                            "       ([Domain Name] Text(25))", , 128S)

                ' Host names are capped at 65 characters and the server type at 15.
                con.execute("Create Table [" & "tblServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
                'ADPPI
                con.execute("Create Table [" & "tblADDomains" & "] " & _
                            "       ([Domain Name] Text(25),[Forest Name] Text(100),[IsHost] Text(5))", , 128S)

                ' Same layout as tblServers plus an IsHost text flag.
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15), [IsHost] Text(5))", , 128S)

                ' Host and domain pairs, both 255 characters wide.
                con.execute("Create Table [" & "tblHosts" & "] " & _
                            "([Host Name] Text(255),[Domain Name] Text(255))", , 128S)

            ' Unlike the report cases below, Domains calls MakeDefaultTables before creating its
            ' own tables.
            Case "Domains"
                MakeDefaultTables(con)

                ' One row per domain, host and attribute text.
                con.execute("Create Table [" & "tblDomainSummary" & "] " & _
                            "([Domain Name] Text(255), [Host Name] Text(255), [Attribute] Text(255))", , 128S)
                ' Two-column version of the host list; the settings file's version of this table
                ' also carries TaskName and Report Name.
                con.execute("Create table tblDomainSummaryHostsList ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)

                ' Uses the 25/65/15 widths of the list file, while the report cases below create
                ' tblServers with a 255-character domain and host.
                con.execute("Create Table [" & "tblServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)

            ' Creates the two tables that hold domain and server names for this resource.
            Case "EvalSettings" 'PPIV2Changes

                ' Keeps the short domain name in 32 characters next to its 255-character DNS form.
                con.execute("Create Table [" & "tblEvalInfo" & "] " & _
                            "([Domain Name] Text(32), [Domain DNS Name] Text(255))", , 128S)

                ' Domain and server name pairs.
                con.execute("Create Table [" & "tblEvalComputerInfo" & "] " & _
                            "([Domain Name] Text(255), [Server Name] Text(255))", , 128S)

            ' This case and the single-report cases after it follow one pattern: the report
            ' tables, then tblServers, tblDomainSummaryHostsList and tblProfileComputerList, then
            ' MakeDefaultTables, and tblADServers last.
            Case "CurrentStatus"
                ' CPU and memory figures are Double so they can be compared and sorted as numbers,
                ' and each row carries a Date for when the status was recorded.
                con.execute("Create table [" & "tblCurrentStatus" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [CPU Usage (%)] Double, [Memory Usage (MB)] Double, [Up Time] Text(100), [Currently Logged on User] Text(100), [User Logged on Since] Text(100),  [Replication Health] Text(255), [Status Recorded as on] Date)", 128S)
                ' The 255-character widths match the other report files, not the list file.
                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Here MakeDefaultTables runs after the report's own tables; the Domains case
                ' calls it first.
                MakeDefaultTables(con)
                ' Unlike the ADPPI table in the list file, this copy has no IsHost column.
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the DVD drive report table and the shared host and profile lists.
            Case "DVDDrive"
                ' One row per VM drive, with controller, location and mounted media, stamped with
                ' a recorded date.
                con.execute("Create table [" & "tblVMDVDDriveInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Controller] Text(50), [Location] Text(50), [Mounted Media] Text(255), [Status Recorded as on] Date)", 128S)


                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)

                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)

                ' Same default tables and position in the sequence as in CurrentStatus.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the integration services table and the shared lists.
            Case "IntegrationServices"

                ' Each integration service (shutdown, time sync, data exchange, heartbeat, backup)
                ' is a 50-character text column, not a Yes/No field.
                con.execute("Create table [" & "tblIntegerationServices" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)
                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Default tables follow the report tables, as in the other report cases.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the disk table, its ACL table and the shared lists.
            Case "HardDisk"

                ' Disk sizes are Double values in GB, so fractional sizes keep their precision.
                con.execute("Create table [" & "tblHardDiskInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(50), [Hard Disk Name] Text(255), [Format] Text(20), [Type] Text(20), [Location] Text(255), [Maximum Disk Size (GB)] Double, [Current File Size (GB)] Double, [Parent Path] Text(255), [Status Recorded as on] Date)", 128S)
                'New ACL Module
                con.execute("Create table [" & "tblHardDiskACL" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(50),[Hard Disk Name] Text(255), [Location] Text(255), [User Name] Text(255), [Access Type] Text(10), [Permission] Text(255), [Is Inherited] Text(10), [Apply To] Text(50) , [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)

                ' Default tables after the disk and ACL tables.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the base snapshot tables, one table per advanced-settings area, a combined
            ' table and the shared lists.
            Case "Snapshots"
                ' Snapshot creation time is kept as text, while the recorded-on column is a Date.
                con.execute("Create table [" & "tblSnapshotsInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Creation Time] Text(50), [Snapshot Path] Text(100), [Status Recorded as on] Date)", 128S)
                'New ACL Module
                con.execute("Create table [" & "tblSnapshotsACLInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Snapshot Path] Text(100), [User Name] Text(255), [Access Type] Text(10), [Permission] Text(255), [Is Inherited] Text(10), [Apply To] Text(50) , [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)

                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)

                'Modified for adding Advanced Settings in Snapshot Report
                con.execute("Create Table [" & "tblSnapshotMemoryInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255), [Startup Memory] Text(50), [Dynamic Memory Enabled] Text(50),[Minimum Memory] Text(50), [Maximum Memory] Text(50), [Memory Buffer] Text(50), [Memory Weight] Text(50), [Status Recorded as on] Date)", , 128S)

                ' Network security options per snapshot adapter are text columns.
                con.execute("Create Table [" & "tblSnapshotNetworkInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255),[Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [MAC Address Spoofing] Text(50) , [DHCP Guard] Text(50) , [Router Guard] Text(50) , [Port Mirroring Mode] Text(100), [NIC Teaming] Text(50), [Status Recorded as on] Date)", 128S)

                ' Same replication columns as tblReplicationInfo, with Snapshot Name in place of
                ' State.
                con.execute("Create Table [" & "tblSnapshotReplicationInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)

                ' Processor reserve, limit and weight per snapshot are stored as text.
                con.execute("Create Table [" & "tblSnapshotProcessorInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Number of Processors] Text(50), [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Status Recorded as on] Date)", 128S)

                ' Same service columns as tblIntegerationServices, keyed by snapshot.
                con.execute("Create Table [" & "tblSnapshotIntegrationInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)

                ' Start and stop actions and paging location for each snapshot.
                con.execute("Create Table [" & "tblSnapshotManagementInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255) , [VM Name] Text(255), [Snapshot Name] Text(255),[Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", , 128S)

                ' Memory, processor, integration and management details are Memo columns, so each
                ' can hold a long combined text per snapshot.
                con.execute("Create Table [" & "tblSnapshotAllInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Memory] memo, [Processor] memo,[Integration Services] memo,[Management Actions] memo,[Status Recorded as on] Date)", , 128S)

                ' Default tables after all the snapshot tables.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the replication table and the shared lists.
            Case "Replication"
                ' Primary and replica servers and the last sync time are text columns.
                con.execute("Create table [" & "tblReplicationInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(100), [Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)
                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Default tables after the replication table.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the adapter status and advanced feature tables and the shared lists.
            Case "Networking"
                'Modified for adding Advanced Settings in Networking Report
                con.execute("Create table [" & "tblVMNetworkingStatus" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [IP Addresses] Text(255), [Status] Text(50), [Status Recorded as on] Date)", 128S)
                ' One row per VM, holding its spoofing, guard, mirroring and teaming settings.
                con.execute("Create table [" & "tblAdvancedFeatures" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [MAC address spoofing] Text(20), [DHCP guard] Text(20), [Router guard] Text(20), [Mirroring Mode] Text(50), [NIC Teaming] Text(20), [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Default tables after the networking tables.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the memory status table and the shared lists.
            Case "Memory"
                ' Memory sizes are Double megabyte values and the buffer is a Double percentage,
                ' while Dynamic Memory Enabled is text.
                con.execute("Create table [" & "tblMemoryStatus" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] DOUBLE, [Dynamic Memory Enabled] Text(10),[Minimum Memory (MB)] DOUBLE, [Maximum Memory (MB)] DOUBLE, [Assigned Memory (MB)] DOUBLE, [Memory Demand (MB)] DOUBLE, [Status] Text(50), [Memory Buffer (%)] DOUBLE, [Memory Weight] DOUBLE, [Status Recorded as on] Date)", 128S)
                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Default tables after the memory table.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the summary and management tables and the shared lists.
            Case "Summary"
                ' Notes is 255 characters here, while the HyperVMonitor copy of this table below
                ' uses 50.
                con.execute("Create table [" & "tblSummaryInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Created Date] Text(50), [Clustered] Text(50), [Notes] Text(255),[Heartbeat] Text(50),[Number of Processors] Text(50), [Guest Operating System] Text(50), [DNS Name] Text(255),[Status Recorded as on] Date)", 128S)
                ' Management settings per VM, including both the smart paging and snapshot file
                ' locations.
                con.execute("Create table [" & "tblManagementInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255),[Snapshot File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", 128S)


                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Default tables after the summary tables.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Creates the processor, NUMA and configuration tables and the shared lists.
            Case "Processor"
                ' Processor counts, load and clock speeds are text columns, so any numeric use
                ' needs a conversion.
                con.execute("Create table [" & "tblProcessorInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Number of Processors] Text(50), [Role] Text(30), [Characteristics] Text(20), [Status] Text(50), [LoadPercentage] Text(20), [CurrentClockSpeed] Text(20), [ExternalBusClockSpeed] Text(20),  [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50),[Status Recorded as on] Date)", 128S)
                'PPIV4Changes. TO add NUMA configuration details
                con.execute("Create table [" & "tblNUMATopology" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [MaxProcessorsPerNumaNode] Text(30), [MaxNumaNodesPerSocket] Text(30), [MaxMemoryPerNumaNode] Text(30),[Status Recorded as on] Date)", 128S)
                ' Shares processor, NUMA and socket counts with tblProcessorInfo and adds the
                ' compatibility setting.
                con.execute("Create table [" & "tblConfiguration" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255),[Number of Processors] Text(50), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50), [Processor Compatibility] Text(30),[Status Recorded as on] Date)", 128S)


                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                ' Default tables after the processor tables.
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' VM settings get only the shared lists and default tables, with no report table of
            ' their own here.
            Case "VMSettings"

                con.execute("Create Table [" & "tblServers" & "]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128S)
                con.execute("Create table [" & "tblDomainSummaryHostsList" & "] ([Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                'PPIV4Changes 
                con.execute("Create Table [" & "tblProfileComputerList" & "] " & _
                            "([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , 128S)
                MakeDefaultTables(con)
                con.execute("Create Table [" & "tblADServers" & "] " & _
                            "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)


            ' These two statements run with no Options argument, unlike the rest of the method.
            Case "SavedProfiles" 'PPIV4Changes

                ' Obsolete is a Yes/No column, the only Boolean type in this method.
                con.Execute("Create table [" & "tblSavedProfiles" & "] ([Profile Name] Text(150), [Profile Type] Number, [Version] Text(20), [Obsolete] YesNo)")

                ' One row per machine in a profile. OS Type Mask is numeric, and the IP address
                ' and data source are stored with each entry.
                con.Execute("Create table [" & "tblSavedProfileDetails" & "] ([Profile Name] Text(150), [Profile Type] Number, [OS Type Mask] Number, [Domain Name] Text(255), [Host Name] Text(255), [IP Address] Text(100), [Data Source] Text(255))")


            ' The monitor schedule: its tasks, hosts and VMs, credentials, interval and the counters
            ' each task collects.
            Case "MonitorSchedule"
                ' These table layouts repeat the schedule tables of the settings file, so the
                ' monitor schedule file reads the same task, host and credential columns.
                con.execute("Create Table [tblScheduleMain] ([TaskName] Text(255))", , 128S)
                con.execute("Create Table [tblScheduleTaskDetails] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [IsHostResource] Text(5), [IsScanProfile] Text(5))", , 128S)
                con.execute("Create Table [tblHostsCredential] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255),[User Name] Text(255),[Password] Text(255), [IsLocal] Text(2))", , 128S)
                ' Interval is an integer count and Unit a text label giving what it counts.
                con.execute("Create Table [tblScheduleInterval] ([TaskName] Text(255), [Interval] Integer, [Unit] Text(50))", , 128S)
                ' Its task column is [Task Name] with a space, unlike the [TaskName] used by the
                ' other schedule tables.
                con.execute("Create Table [tblSelectedCounters] ([Task Name] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Counter Name] Text(255), [Counter Variable] Text(255), [Counter Path] Text(255), [Counters] Text(255))", , 128S)

            ' Collects every report table from the single-report cases into one file, without the
            ' shared host, profile and default tables.
            Case "HyperVMonitor"

                con.execute("Create table [" & "tblCurrentStatus" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [CPU Usage (%)] Double, [Memory Usage (MB)] Double, [Up Time] Text(100), [Currently Logged on User] Text(100), [User Logged on Since] Text(100),  [Replication Health] Text(255), [Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblVMDVDDriveInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Controller] Text(50), [Location] Text(50), [Mounted Media] Text(255), [Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblIntegerationServices" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)
                ' State is 255 characters here, while the HardDisk report file uses 50.
                con.execute("Create table [" & "tblHardDiskInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Hard Disk Name] Text(255), [Format] Text(20), [Type] Text(20), [Location] Text(255), [Maximum Disk Size (GB)] Double, [Current File Size (GB)] Double, [Parent Path] Text(255), [Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblSnapshotsInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Creation Time] Text(50), [Snapshot Path] Text(100), [Status Recorded as on] Date)", 128S)

                ' Same snapshot detail tables as the Snapshots case, without its ACL and combined
                ' tables.
                con.execute("Create Table [" & "tblSnapshotMemoryInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255), [Startup Memory] Text(50), [Dynamic Memory Enabled] Text(50),[Minimum Memory] Text(50), [Maximum Memory] Text(50), [Memory Buffer] Text(50), [Memory Weight] Text(50), [Status Recorded as on] Date)", , 128S)
                con.execute("Create Table [" & "tblSnapshotNetworkInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255),[Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [MAC Address Spoofing] Text(50) , [DHCP Guard] Text(50) , [Router Guard] Text(50) , [Port Mirroring Mode] Text(100), [NIC Teaming] Text(50), [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblSnapshotReplicationInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblSnapshotProcessorInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Number of Processors] Text(50), [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblSnapshotIntegrationInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)

                con.execute("Create Table [" & "tblSnapshotManagementInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255) , [VM Name] Text(255), [Snapshot Name] Text(255),[Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", , 128S)

                ' Replication, networking, memory, summary, management and processor tables follow
                ' with their report-file layouts.
                con.execute("Create table [" & "tblReplicationInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(100), [Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblVMNetworkingStatus" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [IP Addresses] Text(255), [Status] Text(50), [Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblAdvancedFeatures" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [MAC address spoofing] Text(20), [DHCP guard] Text(20), [Router guard] Text(20), [Mirroring Mode] Text(50), [NIC Teaming] Text(20), [Status Recorded as on] Date)", 128S)

                con.execute("Create table [" & "tblMemoryStatus" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] DOUBLE, [Dynamic Memory Enabled] Text(10),[Minimum Memory (MB)] DOUBLE, [Maximum Memory (MB)] DOUBLE, [Assigned Memory (MB)] DOUBLE, [Memory Demand (MB)] DOUBLE, [Status] Text(50), [Memory Buffer (%)] DOUBLE, [Memory Weight] DOUBLE, [Status Recorded as on] Date)", 128S)

                ' Notes is 50 characters here, against 255 in the Summary file.
                con.execute("Create table [" & "tblSummaryInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Created Date] Text(50), [Clustered] Text(50), [Notes] Text(50),[Heartbeat] Text(50),[Number of Processors] Text(50), [Guest Operating System] Text(50), [DNS Name] Text(255),[Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblManagementInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255),[Snapshot File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblProcessorInfo" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Number of Processors] Text(50), [Role] Text(30), [Characteristics] Text(20), [Status] Text(50), [LoadPercentage] Text(20), [CurrentClockSpeed] Text(20), [ExternalBusClockSpeed] Text(20),  [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50),[Status Recorded as on] Date)", 128S)

                ' NUMA and configuration tables complete the processor data for this file.
                con.execute("Create table [" & "tblNUMATopology" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [MaxProcessorsPerNumaNode] Text(30), [MaxNumaNodesPerSocket] Text(30), [MaxMemoryPerNumaNode] Text(30),[Status Recorded as on] Date)", 128S)
                con.execute("Create table [" & "tblConfiguration" & "] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255),[Number of Processors] Text(50), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50), [Processor Compatibility] Text(30),[Status Recorded as on] Date)", 128S)


        End Select

        ' Closes the connection whether or not every CREATE TABLE succeeded.
        con.Close()
        ' Reached after any errors passed over by the handler, so True means the sequence ran to
        ' its end, not that every table was created.
        CheckDb = True
        Exit Function
' Handler for the whole method: keeps the last error text and carries on.
Err_Handle:
        str = Err.Description
        Resume Next
        Exit Function
    End Function

End Class
