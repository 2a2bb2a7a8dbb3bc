Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports System.Runtime.InteropServices


Partial Public Class DataHandler

    ''' <summary>
    ''' Makes sure the SQL Server database for a report resource exists and that the tables for that
    ''' resource are present, creating or upgrading them as needed. The return value is not a plain
    ''' "database exists" flag. It is True only when the first block returns early: the database
    ''' already existed and either the connection could not be opened, or a Filter, CustomView,
    ''' CustomReport or Favorites table was upgraded. Every call that reaches the creation stage
    ''' returns False, because the flag is cleared before it. If an exception is thrown, the caller
    ''' gets whatever the flag held at that moment. That is the existence check result if the throw
    ''' came before the flag was cleared, and False after it.
    ''' </summary>
    Function CheckSQLDBTables(ByVal AStr_Resource As String) As Boolean

        ' Set once from CheckSQLExistence and relied on for the rest of the call. It decides
        ' whether the upgrade block runs and whether CreateSQLDatabase is tried, and its final
        ' value is what the function hands back. If the database is created or dropped elsewhere
        ' after the check, this flag does not follow.
        Dim lBln_DBExist As Boolean
        Dim lBln_Return As Boolean
        ' Declared as Object, so Close and execute on it are bound at run time. That is why the
        ' lower-case execute resolves: late binding in VB ignores case. Within this function it is
        ' passed to OpenDBConnectionEx only inside the upgrade block.
        Dim lObj_Conn As Object = Nothing
        ' A second late-bound connection for the creation stage. Every TableNotExist gate and
        ' every CheckTableExists test in the Select below is sent on it.
        Dim lObj_ConnCreate As Object = Nothing
        ' Set from SingleSQLDbName on the resolved resource. The same name goes to the existence
        ' check, CreateSQLDatabase, both OpenDBConnectionEx calls, UpgradeDefaultSQLTablesWithRes
        ' and MakeDefaultSQLTablesWithRes, so all of them work on one database for this call.
        Dim lStr_DBName As String
        ' Starts as String.Empty and is overwritten once the resource is resolved. It is the
        ' middle part of every table name built in the creation stage, except the two
        ' SavedProfiles tables, which use a fixed part instead.
        Dim lStr_ResTableName As String = String.Empty

        ' One Try wraps the whole check. An exception from any helper or Execute call jumps
        ' straight to the Catch and skips every remaining step. Control then reaches the final
        ' Return, so the exception does not leave the function.
        Try

            lBln_Return = True
            lObj_Conn = Nothing
            ' "." stands for the current resource held in GStr_Resource. AStr_Resource is ByVal,
            ' so this reassignment is only seen inside this function. Every name, case match and
            ' table prefix below uses the replaced value.
            If AStr_Resource = "." Then AStr_Resource = GStr_Resource
            ' The database name and the table-name part both come from the resolved resource. Two
            ' resources that map to the same database name share one database, and their tables
            ' are kept apart only by the resource part of each table name.
            lStr_DBName = SingleSQLDbName(AStr_Resource)
            ' CheckSQLExistence is given the derived database name, not the resource. Worked case:
            ' for a Filter call where it returns False, the upgrade block is skipped and
            ' CreateSQLDatabase is called with the same name. Tables are then created only if
            ' OpenDBConnectionEx can open that database.
            lBln_DBExist = mSQLMgmt.CheckSQLExistence(lStr_DBName)
            ' The result is used twice. In the upgrade block, TableNotExist is asked about it on
            ' the check connection. In the creation stage, it forms part of every suffixed table
            ' name.
            lStr_ResTableName = GetTableResName(AStr_Resource)
            ' This first block runs only for the listed resources and only when the database
            ' already exists. It upgrades existing tables before any creation is attempted.
            ' Resources not listed here go straight to the creation stage.
            Select Case AStr_Resource
                ' Select Case compares strings under the module's Option Compare setting, so a
                ' resource spelled with different case may not match. Domains, EvalSettings,
                ' CurrentStatus, DVDDrive, IntegrationServices, Snapshots, Replication,
                ' Networking, Memory, Processor, VMSettings, MonitorSchedule and HyperVMonitor are
                ' not in this list, so they never get the upgrade calls here.
                Case "Filter", _
                     "CustomView", _
                     "CustomReport", _
                     "Favorites", _
                     "DomainList", _
                     "ServerList", _
                     "Schedule", _
                     "SavedProfiles", _
                     "HardDisk", _
                     "Summary"
                    ' Two traces. Filter with an existing database: the open succeeds, the first
                    ' condition is met, both upgrade calls run and the call returns True.
                    ' SavedProfiles with an existing database, where TableNotExist returns False:
                    ' nothing is upgraded, and the call goes on to the creation stage and ends
                    ' with False.
                    If lBln_DBExist = True Then
                        ' When the open fails, the function returns True at once. No upgrade and
                        ' no creation is tried for this call.
                        If OpenDBConnectionEx(lObj_Conn, lStr_DBName) = False Then
                            Return lBln_DBExist
                        End If

                        ' VB's Or does not short-circuit. TableNotExist is therefore queried for
                        ' every resource in the outer list, even when the resource name alone
                        ' already satisfies the condition. Filter, DomainList, Schedule, HardDisk,
                        ' Summary and ServerList are always upgraded. CustomView, CustomReport,
                        ' Favorites and SavedProfiles are upgraded only when TableNotExist returns
                        ' True for the resource table name.
                        If AStr_Resource = "Filter" Or _
                           AStr_Resource = "DomainList" Or _
                           AStr_Resource = "Schedule" Or _
                           AStr_Resource = "HardDisk" Or _
                           AStr_Resource = "Summary" Or _
                           AStr_Resource = "ServerList" Or _
                           TableNotExist(lObj_Conn, lStr_ResTableName) = True Then
                            ' UpgradeDefaultSQLTablesWithRes is given the database name, not the
                            ' open connection. Any connection it needs is separate from lObj_Conn.
                            UpgradeDefaultSQLTablesWithRes(lStr_DBName, AStr_Resource)

                            ' Only these four resources finish inside the upgrade path. Every
                            ' other resource that reached the upgrade falls through to the
                            ' creation stage below.
                            Select Case AStr_Resource
                                ' Schedule is upgraded by the outer condition but is not in this
                                ' list, so it falls through. It meets UpgradeSinglesResTable again
                                ' at the end of its creation case, this time on the creation
                                ' connection. DomainList, ServerList, HardDisk, Summary and
                                ' SavedProfiles continue the same way, without that second
                                ' upgrade.
                                Case "Filter", _
                                     "CustomView", _
                                     "CustomReport", _
                                     "Favorites"
                                    ' lBln_DBExist has not changed since the outer test, so this
                                    ' branch is entered every time one of the four resources
                                    ' reaches it.
                                    If lBln_DBExist = True Then
                                        ' The resource table is upgraded on the same connection
                                        ' that was opened for the check. The connection is then
                                        ' closed and the function returns True, so the creation
                                        ' stage does not run for these four resources on this
                                        ' call.
                                        UpgradeSinglesResTable(lObj_Conn, lStr_ResTableName)

                                        ' The connection is closed here through the late-bound
                                        ' Close, because the Return below bypasses the closing
                                        ' calls at the end of the Try. The creation connection is
                                        ' never opened on this path.
                                        lObj_Conn.Close()
                                        lObj_Conn = Nothing


                                        ' lBln_DBExist still holds True from the existence check.
                                        ' This return therefore gives True and skips both database
                                        ' creation and the creation stage.
                                        Return lBln_DBExist
                                    End If

                                ' The other six resources that reached the upgrade leave here with
                                ' lObj_Conn still open. It stays open through the creation stage
                                ' and is closed only by CloseDBConnectionEx after it, or in the
                                ' Catch.
                                Case Else
                            End Select
                        End If


                    End If
            End Select

            ' A missing database is created here. Whether creation succeeds or not, the steps
            ' below depend only on OpenDBConnectionEx succeeding against this name.
            If lBln_DBExist = False Then
                If mSQLMgmt.CreateSQLDatabase(lStr_DBName) = True Then
                    lBln_Return = False
                End If
            End If
            ' From here on the function returns False on every normal path, whether or not the
            ' database existed at entry.
            lBln_DBExist = False


            ' A second connection is used for creation. If it cannot be opened, no tables are
            ' created and the function returns False without logging anything.
            If OpenDBConnectionEx(lObj_ConnCreate, lStr_DBName) = True Then


                ' Table names are built as the GetSQLTablesName prefix, then the resource table
                ' name, then a fixed suffix. For example, prefix "P" and resource name "R" give
                ' [PRtblDomains]. The & "" & adds nothing to the name. Neither part is escaped, so
                ' they must not contain "]". The CREATE statements run outside any transaction. If
                ' one fails, the tables before it stay, the rest are skipped, and the Catch below
                ' handles the exception.
                Select Case AStr_Resource
                    ' DomainList and ServerList share one set of five tables: domains, servers, AD
                    ' domains, AD servers and hosts. Neither gets MakeDefaultSQLTablesWithRes, nor
                    ' the tblDomainSummaryHostsList and tblProfileComputerList tables that the
                    ' report cases create.
                    Case "DomainList",
                         "ServerList"
                        ' Creation in each case below is gated on TableNotExist returning False
                        ' for the prefix plus the resource name with no suffix. The suffixed
                        ' tables themselves are not checked one by one.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then

                            ' With 128 in the Options position, ADO's Execute treats the statement
                            ' as adExecuteNoRecords, so no recordset is built for the CREATE.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomains]([Domain Name] nvarchar(255))", , 128)
                            ' In this case tblServers allows 255 characters for Server Type. Every
                            ' other case creates tblServers with only 15 characters for that
                            ' column.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , 128)
                            ' tblADDomains is created only in this case. Forest Name allows 100
                            ' characters, and IsHost is text of at most five characters rather
                            ' than a bit column.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADDomains]([Domain Name] nvarchar(255),[Forest Name] nvarchar(100),[IsHost] nvarchar(5))", , 128)
                            ' This tblADServers layout has 255-character names and an IsHost
                            ' column. Other cases create a table with the same suffix but only
                            ' three columns, with Domain Name limited to 25 characters and Host
                            ' Name to 65. Code that reads this table must know which resource
                            ' created it.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255),[IsHost] nvarchar(5))", , 128)
                            ' tblHosts lists Host Name before Domain Name, the reverse of the
                            ' column order in the other tables here. An INSERT that relies on
                            ' column position must follow this order. Only this case creates
                            ' tblHosts.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHosts] ([Host Name] nvarchar(255),[Domain Name] nvarchar(255))", , 128)

                        End If
                    ' This case creates the same tables, with the same column definitions, as the
                    ' CurrentStatus, DVDDrive, IntegrationServices, HardDisk, Snapshots,
                    ' Replication, Networking, Memory, Summary and Processor cases combined. A
                    ' column change in one of those cases has to be made here as well to keep the
                    ' layouts in step.
                    Case "Filter",
                         "CustomView",
                         "CustomReport",
                         "Favorites",
                         "Schedule"
                        ' The CheckTableExists blocks further down sit outside this gate. They
                        ' still run for these five resources when the gate fails and no report or
                        ' default table is created.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Inside the gate, the CREATE statements run one after another with no
                            ' existence test of their own. If one raises an error, for example
                            ' because a table of that name already exists, the Catch takes over.
                            ' The remaining CREATEs, MakeDefaultSQLTablesWithRes, every
                            ' CheckTableExists block and the closing UpgradeSinglesResTable are
                            ' then skipped for this call.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCurrentStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage (%)] FLOAT, [Memory Usage (MB)] FLOAT, [Up Time] nvarchar(100),  [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100),  [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' This tblServers limits Server Type to 15 characters, as the
                            ' per-resource cases do. It keeps 255 for Domain Name and Host Name,
                            ' unlike the Domains layout.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)

                            ' Once this creates a two-column tblDomainSummaryHostsList, the later
                            ' CheckTableExists block for the same name finds it present. That
                            ' block's four-column layout with TaskName and Report Name is then not
                            ' applied. Which layout a database ends up with depends on which path
                            ' created the table first.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            ' Profile Name nvarchar(150) and Profile Type Integer match the
                            ' SavedProfiles tables. Rows can therefore be matched on those two
                            ' columns without conversion.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                            ' In tblVMDVDDriveInfo, Location allows only 50 characters while
                            ' Mounted Media allows 255.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblVMDVDDriveInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' The suffix is spelled tblIntegerationServices. Readers and writers
                            ' must use that exact name, which differs in spelling from the
                            ' snapshot table tblSnapshotIntegrationInfo.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ' Sizes are FLOAT values, so a writer must pass numbers, not formatted
                            ' text that includes a unit.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHardDiskInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20),  [Location] nvarchar(255), [Maximum Disk Size (GB)] FLOAT, [Current File Size (GB)] FLOAT, [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' State allows 50 characters in tblHardDiskACL, half the 100 that
                            ' tblHardDiskInfo uses in the same set. Is Inherited is text of up to
                            ' 10 characters rather than a bit.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHardDiskACL] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(50),[Hard Disk Name] nvarchar(255), [Location] nvarchar(255), [User Name] nvarchar(255), [Access Type] nvarchar(255), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ' Creation Time is text of up to 50 characters rather than a DateTime.
                            ' Only Status Recorded as on is a real date column here.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotsInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ' In tblSnapshotsACLInfo, Access Type holds only 10 characters, while
                            ' tblHardDiskACL allows 255 for the same column. State here allows
                            ' 255.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotsACLInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(255), [Snapshot Name] nvarchar(255), [Snapshot Path] nvarchar(100), [User Name] nvarchar(255), [Access Type] nvarchar(10), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)

                            ' The snapshot memory values are nvarchar(50) text without units,
                            ' unlike the FLOAT columns of tblMemoryStatus. The two tables cannot
                            ' be compared numerically without conversion.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotMemoryInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , 128)
                            ' tblSnapshotNetworkInfo keeps the guard, spoofing and teaming
                            ' settings per adapter as text. Port Mirroring Mode allows 100
                            ' characters and the others 50.
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotNetworkInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), [Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ' tblSnapshotReplicationInfo has the same replication columns as
                            ' tblReplicationInfo, with Snapshot Name in place of State.
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotReplicationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ' Reserve, limit and weight are nvarchar(20) text, the same types
                            ' tblProcessorInfo uses for those columns.
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotProcessorInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ' Same integration-service columns as tblIntegerationServices, keyed
                            ' by Snapshot Name instead of State.
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotIntegrationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ' Unlike tblManagementInfo, this snapshot variant has no Snapshot File
                            ' Location column.
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotManagementInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' The four nvarchar(max) columns can hold far longer text than the
                            ' 255-character columns elsewhere, so a whole group of details fits in
                            ' one value.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotAllInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [State] nvarchar(100) , [Memory] nvarchar(max), [Processor] nvarchar(max), [Integration Services] nvarchar(max), [Management Actions] nvarchar(max), [Status Recorded as on] DateTime)", , 128)
                            ' tblReplicationInfo keeps Replication Health as text of up to 100
                            ' characters. tblCurrentStatus allows 255 for its column of the same
                            ' name.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblReplicationInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ' IP Addresses is a single nvarchar(255) column, so all of an
                            ' adapter's addresses share one text value per row.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblVMNetworkingStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50),  [Status Recorded as on] DateTime)", 128)
                            ' tblAdvancedFeatures has no State column, unlike most of the VM
                            ' tables in this block.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblAdvancedFeatures] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", 128)

                            ' This layout is identical to the one the Memory case creates, so data
                            ' written by either path has the same shape.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblMemoryStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Startup Memory (MB)] FLOAT, [Dynamic Memory Enabled] nvarchar(10),[Minimum Memory (MB)] FLOAT, [Maximum Memory (MB)] FLOAT, [Assigned Memory (MB)] FLOAT, [Memory Demand (MB)] FLOAT, [Status] nvarchar(50), [Memory Buffer (%)] FLOAT, [Memory Weight] FLOAT, [Status Recorded as on] DateTime)", 128)
                            ' Same layout as the Summary case, with Notes at 255 characters. Guest
                            ' Operating System allows only 50.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSummaryInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(255),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), [Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' tblManagementInfo carries both Smart Paging File Location and
                            ' Snapshot File Location, each up to 255 characters.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblManagementInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' tblProcessorInfo has 17 columns. The column names Number of NUMA
                            ' nodes and Number of Sockets also appear in tblConfiguration below.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProcessorInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20),  [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", 128)
                            ' tblNUMATopology stores the per-node maxima as text of up to 30
                            ' characters.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblNUMATopology] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            ' tblConfiguration is the last report table in this gate.
                            ' MakeDefaultSQLTablesWithRes is reached only if every CREATE above
                            ' has succeeded.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblConfiguration] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            ' MakeDefaultSQLTablesWithRes runs after the resource tables above and
                            ' inside the same gate. It is skipped whenever the TableNotExist
                            ' condition is not met.
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)

                        End If
                        'Scheduled report specific tables
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduledReports") = False Then
                            ' Flag-like values are stored as text. Export holds one character,
                            ' while Email, Email Format and Is Zip hold up to six. Report Name is
                            ' limited to 55 characters here but 100 in several of the schedule
                            ' tables below.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , 128)
                        End If
                        ' From here on, each table is tested with CheckTableExists on its full
                        ' suffixed name, so each block creates its own table independently. A
                        ' table for which CheckTableExists returns True is left as it is, with
                        ' whatever columns it already has. In tblSchedules, Host Input Option is
                        ' an Integer, the same type as in tblReportHostInputSettings.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSchedules") = False Then
                            ' The [Option] column is bracketed because OPTION is a reserved word
                            ' in T-SQL.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSchedules]     ([TaskName] nvarchar(255), [Src Name] nvarchar(255), [RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer)", , 128)
                        End If
                        ' tblScheduleTaskDetails has the same columns as the table MonitorSchedule
                        ' creates under this suffix. IsHostResource and IsScanProfile are text of
                        ' up to five characters.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleTaskDetails") = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleTaskDetails] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [IsHostResource] nvarchar(5), [IsScanProfile] nvarchar(5))", , 128)
                        End If
                        ' tblSelectedHosts shares TaskName and Report Name with
                        ' tblScheduledReports, so a host row can be tied to the scheduled report
                        ' it belongs to.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSelectedHosts") = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSelectedHosts] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255))", , 128)
                        End If
                        ' tblScanProfile links a task and report to a scan profile by name, up to
                        ' 255 characters.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScanProfile") = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScanProfile] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[ScanProfileName] nvarchar(255))", , 128)
                        End If
                        ' tblScheduleMain holds only TaskName. Every table in this run that has a
                        ' TaskName column declares it as nvarchar(255), so the same value fits
                        ' each of them.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleMain") = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleMain]  ([TaskName] nvarchar(255))", , 128)
                        End If
                        ' Credentials here are stored per TaskName, Report Name and Domain Name,
                        ' and IsLocal is text of at most two characters.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsCredential") = False Then
                            ' On a new table, this layout for tblHostsCredential is the one that
                            ' takes effect. The second check for the same name further down then
                            ' finds the table present.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Domain Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255), [IsLocal] nvarchar(2))", , 128)
                        End If
                        ' tblFilter is keyed by RLevel, Domain Name, Host Name and STab, all
                        ' nvarchar(255).
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblFilter") = False Then
                            ' Filter conditions are kept in one nvarchar(max) column per row,
                            ' ordered by the Sno integer.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblFilter]([RLevel] nvarchar(255), [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))", , 128)
                        End If

                        ' tblCustomView keeps the selected fields for a view in one nvarchar(max)
                        ' SFields value, under the same four key columns as tblFilter.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCustomView") = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCustomView] ([RLevel] nvarchar(255), [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )", , 128)
                        End If
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblFavorites") = False Then
                            ' Domain Name and Host Name here hold at most 25 characters each.
                            ' Longer names do not fit this table.
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblFavorites]([Domain Name] nvarchar(25), [Host Name] nvarchar(25))", , 128)
                        End If
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblTipSetting") = False Then
                            ' ShowTips holds a single character.
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblTipSetting] ([ShowTips] nvarchar(1))", , 128)
                        End If
                        ' The lower-case create table is accepted because T-SQL keywords are not
                        ' case-sensitive.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblUsefulKeys") = False Then
                            lObj_ConnCreate.execute("create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblUsefulKeys] ([Key Name] nvarchar(255))", , 128)
                        End If
                        ' Property Name and Property Value are each limited to 50 characters, so
                        ' longer values do not fit.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCustomPropertySettings") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), [Property Value] nvarchar(50))", , 128)
                        End If

                        ' tblCriteria1 and tblCriteria2 share one shape: TaskName, a ReportID of
                        ' up to 50 characters, and one criteria column named after the table.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCriteria1") = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCriteria1] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria1] nvarchar (255))", , 128)
                        End If
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCriteria2") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCriteria2] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria2] nvarchar (255))", , 128)
                        End If
                        ' The suffix tbltCustomList and the column Nodenvarchar are used exactly
                        ' as written. Code that reads this table must match both names character
                        ' for character.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tbltCustomList") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tbltCustomList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))", , 128)
                        End If

                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomSummaryHostsList") = False Then
                            ' Domain Name and Host Name here hold at most 25 characters each,
                            ' unlike tblDomainSummaryHostsList further down, which allows 255.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomSummaryHostsList] ([TaskName] nvarchar(255),[Domain Name] nvarchar(25), [Host Name] nvarchar(25))", , 128)
                        End If
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomScanOption") = False Then

                            ' Domain Name is limited to 25 characters. The similarly named
                            ' tblDomainScanOption below allows 255 and also carries a Report Name.
                            lObj_ConnCreate.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomScanOption] ([TaskName] nvarchar(255),[Domain Name] nvarchar(25), [Option Number] Integer)", , 128)
                        End If
                        ' Report Name here allows 80 characters. That is between the 55 of
                        ' tblScheduledReports and the 100 of tblScheduleTaskDetails, so a name
                        ' that fits one table may not fit another.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80),[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                        End If
                        ' tblDomainScanOption stores its integer under Scan Option, while
                        ' tblDomScanOption names its integer column Option Number.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainScanOption") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), [Domain Name] nvarchar(255), [Scan Option] Integer)", , 128)
                        End If
                        ' HostOption is an Integer and ProfileName allows 255 characters. Profile
                        ' Name in tblReportHostInputSettings allows only 150.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsListForObjectEnum") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))", , 128)
                        End If
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSharedFoldersList") = False Then
                            ' ServerName is the only column in these statements left unbracketed.
                            ' It works only because the name has no spaces and is not a reserved
                            ' word.
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSharedFoldersList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), ServerName nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] bit,[DomainName] nvarchar(255))", , 128)
                        End If
                        ' tblAccountsList shares TaskName, ReportID and the unbracketed ServerName
                        ' with tblSharedFoldersList, and adds Account Name.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblAccountsList") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblAccountsList]([TaskName] nvarchar(255), [ReportID] nvarchar(50), ServerName nvarchar(255),  [Account Name] nvarchar(255))", , 128)
                        End If
                        ' Report Name allows 55 characters, as in tblScheduledReports. Profile
                        ' Name nvarchar(150) and Profile Type Integer match
                        ' tblProfileComputerList.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblReportHostInputSettings") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblReportHostInputSettings] ([Domain Name] nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)", , 128)
                        End If
                        ' tblConfigSettings has two columns, Server Name and Email Address, each
                        ' up to 255 characters.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblConfigSettings") = False Then
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblConfigSettings] ([Server Name] nvarchar(255),[Email Address] nvarchar(255))", , 128)
                        End If

                        ' This checks the same table name as the earlier tblHostsCredential block,
                        ' with a different column list that has Host Name instead of Domain Name
                        ' and no IsLocal. It runs only when that table is still absent at this
                        ' point.
                        If CheckTableExists(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsCredential") = False Then
                            lObj_Conn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255))", , 128)
                        End If
                        ' The resource table is upgraded through the creation connection each time
                        ' these five resources reach this stage.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Subject to the gate above, Schedule reaches this upgrade on every
                            ' call that gets this far. Filter reaches it only when the database
                            ' was missing at entry. CustomView, CustomReport and Favorites also
                            ' reach it when the database existed but TableNotExist returned False
                            ' for the resource table name.
                            UpgradeSinglesResTable(lObj_ConnCreate, lStr_ResTableName)

                        End If
                    ' For Domains, the default tables are made before the resource tables, the
                    ' reverse of the order in the other cases.
                    Case "Domains"
                        ' Domains is not in the upgrade list, so this function never runs
                        ' UpgradeDefaultSQLTablesWithRes or UpgradeSinglesResTable for it. Because
                        ' MakeDefaultSQLTablesWithRes runs first, an exception inside it leaves
                        ' none of the four Domains tables created.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            ' tblDomainSummary stores one Attribute per Domain Name and Host Name
                            ' row, and only this case creates it.
                            lObj_ConnCreate.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummary] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Attribute] nvarchar(255))", , 128)
                            ' Same two-column tblDomainSummaryHostsList layout that the
                            ' per-resource report cases create.
                            lObj_ConnCreate.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            ' This tblServers has Domain Name limited to 25 characters and Host
                            ' Name to 65. The other cases allow 255 for both.
                            lObj_ConnCreate.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)

                        End If
                    ' EvalSettings creates only tblEvalInfo. It gets no shared tables and no
                    ' MakeDefaultSQLTablesWithRes call.
                    Case "EvalSettings"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Domain Name in tblEvalInfo holds at most 32 characters.
                            lObj_ConnCreate.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblEvalInfo] ([Domain Name] nvarchar(32), [Domain DNS Name] nvarchar(255))", , 128)
                        End If
                    ' CurrentStatus and the cases down to Processor each create their own report
                    ' tables, then the shared set, then the defaults, then tblADServers, all
                    ' without per-table checks. An exception in MakeDefaultSQLTablesWithRes
                    ' therefore leaves the report and shared tables created and tblADServers
                    ' missing.
                    Case "CurrentStatus"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' CPU and memory usage are stored as FLOAT here, under names that
                            ' carry their unit. The HyperVMonitor case creates tblCurrentStatus
                            ' with text columns named without units.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCurrentStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage (%)] FLOAT, [Memory Usage (MB)] FLOAT, [Up Time] nvarchar(100),  [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100),  [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            ' Default tables are made after the four shared tables and before
                            ' tblADServers. The same order is used in the cases that follow.
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                        End If

                    ' DVDDrive adds only tblVMDVDDriveInfo to the shared set.
                    Case "DVDDrive"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblVMDVDDriveInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)

                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                        End If

                    ' IntegrationServices adds only tblIntegerationServices to the shared set.
                    Case "IntegrationServices"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)

                        End If

                    ' HardDisk is upgraded unconditionally in the upgrade block but is not among
                    ' the four that return early. With an existing database it is upgraded on the
                    ' check connection, still runs this case, and the call returns False. It adds
                    ' tblHardDiskInfo and tblHardDiskACL.
                    Case "HardDisk"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Disk sizes are FLOAT columns in GB. The HyperVMonitor variant of
                            ' tblHardDiskInfo stores sizes as nvarchar(20) under names without the
                            ' unit.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHardDiskInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20),  [Location] nvarchar(255), [Maximum Disk Size (GB)] FLOAT, [Current File Size (GB)] FLOAT, [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHardDiskACL] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(50),[Hard Disk Name] nvarchar(255), [Location] nvarchar(255), [User Name] nvarchar(255), [Access Type] nvarchar(255), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)

                        End If
                    ' Snapshots creates nine snapshot tables: two before the shared set and seven
                    ' after it. Together with the shared set and tblADServers, that is thirteen
                    ' CREATE statements plus the defaults call.
                    Case "Snapshots"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Snapshot Path holds at most 100 characters, less than the 255 used
                            ' for the other path columns.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotsInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotsACLInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(255), [Snapshot Name] nvarchar(255), [Snapshot Path] nvarchar(100), [User Name] nvarchar(255), [Access Type] nvarchar(10), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotMemoryInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotNetworkInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), [Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotReplicationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotProcessorInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotIntegrationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotManagementInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' Per-snapshot memory, processor, integration and management details
                            ' are also kept as nvarchar(max) text in tblSnapshotAllInfo, alongside
                            ' the separate tables created above.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotAllInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [State] nvarchar(100) , [Memory] nvarchar(max), [Processor] nvarchar(max), [Integration Services] nvarchar(max), [Management Actions] nvarchar(max), [Status Recorded as on] DateTime)", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                        End If

                    ' Replication adds only tblReplicationInfo to the shared set.
                    Case "Replication"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblReplicationInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)

                        End If

                    ' Networking adds two tables before the shared set: tblVMNetworkingStatus and
                    ' tblAdvancedFeatures.
                    Case "Networking"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblVMNetworkingStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50),  [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblAdvancedFeatures] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                        End If

                    ' Memory adds only tblMemoryStatus to the shared set.
                    Case "Memory"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Memory figures are FLOAT in MB, and the buffer is FLOAT in percent.
                            ' Dynamic Memory Enabled is text of up to 10 characters.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblMemoryStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Startup Memory (MB)] FLOAT, [Dynamic Memory Enabled] nvarchar(10),[Minimum Memory (MB)] FLOAT, [Maximum Memory (MB)] FLOAT, [Assigned Memory (MB)] FLOAT, [Memory Demand (MB)] FLOAT, [Status] nvarchar(50), [Memory Buffer (%)] FLOAT, [Memory Weight] FLOAT, [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                        End If

                    ' Summary is always upgraded in the upgrade block when the database exists,
                    ' then falls through to here as HardDisk does. It adds tblSummaryInfo and
                    ' tblManagementInfo.
                    Case "Summary"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Notes allows 255 characters here. The HyperVMonitor variant of
                            ' tblSummaryInfo allows only 50.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSummaryInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(255),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), [Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblManagementInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)

                        End If
                    ' Processor adds three tables: tblProcessorInfo, tblNUMATopology and
                    ' tblConfiguration.
                    Case "Processor"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            ' Processor figures such as load and clock speeds are stored as text,
                            ' not numbers, even in this per-resource table.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProcessorInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20),  [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblNUMATopology] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblConfiguration] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", 128)

                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)
                        End If

                    ' VMSettings creates no report table of its own, only the shared set, the
                    ' defaults and tblADServers. It is not in the upgrade list.
                    Case "VMSettings"
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , 128)
                            MakeDefaultSQLTablesWithRes(lObj_ConnCreate, lStr_DBName, lStr_ResTableName)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128)

                        End If

                    ' In the upgrade block, SavedProfiles is upgraded only when TableNotExist
                    ' returns True for its resource table name, and it then continues here. Worked
                    ' name: with the prefix P, the gate tests PSCPRCOMPtblSavedProfiles.
                    Case "SavedProfiles"
                        ' Saved-profile table names use the fixed "SCPRCOMP" part in place of
                        ' lStr_ResTableName. Their names, and the gate on them, are the same
                        ' whichever resource the profiles were saved under.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles") = False Then
                            ' Called without Options, so ADO decides how to interpret and execute
                            ' the command text.
                            lObj_ConnCreate.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")
                            ' Profile details carry an Integer OS Type Mask and a Data Source of
                            ' up to 255 characters. They are keyed by the same Profile Name and
                            ' Profile Type as tblSavedProfiles.
                            lObj_ConnCreate.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")
                        End If
                    ' The monitor schedule: its tasks, hosts and VMs, credentials, interval and the
                    ' counters each task collects.
                    Case "MonitorSchedule"
                        ' MonitorSchedule creates its five tables inside one gate with no
                        ' per-table checks. If one of these names already exists, SQL Server
                        ' rejects that CREATE, and the Catch skips the rest.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleMain] ([TaskName] nvarchar(255))", , 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleTaskDetails] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [IsHostResource] nvarchar(5), [IsScanProfile] nvarchar(5))", , 128)
                            ' Same tblHostsCredential layout, with Domain Name and IsLocal, as the
                            ' first one the five-resource case tries.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Domain Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255), [IsLocal] nvarchar(2))", , 128)
                            ' tblScheduleInterval stores the interval as an Integer and its unit
                            ' as separate text. A reader must combine the two to get a duration.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblScheduleInterval] ([TaskName] nvarchar(255), [Interval] Integer, [Unit] nvarchar(50))", , 128)
                            ' [Task Name] here has a space, unlike the [TaskName] column of the
                            ' other schedule tables. A join between them must name each column as
                            ' it is spelled.
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSelectedCounters] ([Task Name] nvarchar(255), [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Counter Name] nvarchar(255), [Counter Variable] nvarchar(255), [Counter Path] nvarchar(255), [Counters] nvarchar(255))", , 128)
                        End If
                    ' HyperVMonitor creates one set of every report table, without the shared
                    ' tblServers, tblDomainSummaryHostsList, tblProfileComputerList or
                    ' tblADServers tables and without MakeDefaultSQLTablesWithRes. Several columns
                    ' here are text where the per-resource cases use FLOAT with units in the name,
                    ' so readers must not assume one layout across resources.
                    Case "HyperVMonitor"
                        ' HyperVMonitor is not in the upgrade list, so this function runs no
                        ' upgrade calls for it. It also creates no tblHardDiskACL,
                        ' tblSnapshotsACLInfo or tblSnapshotAllInfo, which the per-resource cases
                        ' do create.
                        If TableNotExist(lObj_ConnCreate, ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName) = False Then

                            ' CPU Usage allows 255 characters of text and Memory Usage allows 50.
                            ' Neither column is numeric in this variant.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblCurrentStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage] nvarchar(255), [Memory Usage] nvarchar(50), [Up Time] nvarchar(100),  [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100),  [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' The DVD, integration and snapshot tables that follow have the same
                            ' layouts as in the per-resource cases.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblVMDVDDriveInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblHardDiskInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20),  [Location] nvarchar(255), [Maximum Disk Size] nvarchar(20), [Current File Size] nvarchar(20), [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotsInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotMemoryInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotNetworkInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), [Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotReplicationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotProcessorInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotIntegrationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSnapshotManagementInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)

                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblReplicationInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblVMNetworkingStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50),  [Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblAdvancedFeatures] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", 128)

                            ' Every memory value in this variant is nvarchar(50), with no unit in
                            ' the column name.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblMemoryStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50),[Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Assigned Memory] nvarchar(50), [Memory Demand] nvarchar(50), [Status] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", 128)

                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblSummaryInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(50),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), [Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' tblManagementInfo has the same layout as the one the Summary case
                            ' creates.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblManagementInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' tblProcessorInfo, tblNUMATopology and tblConfiguration match the
                            ' Processor case column for column. Among the tables both variants
                            ' create, only tblCurrentStatus, tblHardDiskInfo, tblMemoryStatus and
                            ' tblSummaryInfo differ.
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblProcessorInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20),  [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblNUMATopology] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            lObj_ConnCreate.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "" & lStr_ResTableName & "tblConfiguration] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                        End If

                End Select


            End If

            ' The check connection and the creation connection are both closed here.
            CloseDBConnectionEx(lObj_Conn)
            ' Both variables are passed to CloseDBConnectionEx whatever happened above. lObj_Conn
            ' is still Nothing unless the upgrade block passed it to OpenDBConnectionEx, and
            ' lObj_ConnCreate may never have been opened.
            CloseDBConnectionEx(lObj_ConnCreate)
        Catch ex As Exception
            ' In a VB Catch block, Err is filled from the caught exception, so its number and
            ' description describe the failing statement.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLDBTables")
            ' Closes the creation connection on the failure path too. Any tables created before
            ' the failure are left in place.
            CloseDBConnectionEx(lObj_Conn)
            ' These closes run after the log entry, so the error is recorded even if a close
            ' throws. An exception raised here would leave the Catch and the function without
            ' reaching the Return.
            CloseDBConnectionEx(lObj_ConnCreate)
        End Try

        ' Returns False after any normal pass through the creation stage. True only comes from the
        ' early returns above.
        Return lBln_DBExist

    End Function

End Class
