' Example: one tab of the Snapshots report for the lab host hv-lab-02, as the suite's reporter runs
' it: 006's DataHandler makes the report's tables on the SQL Server stand-in (port SQLSTUB_PORT,
' default 14330), 009's VMSnapshotsInfo collects the tab into them, and the rows are printed.
' Run (with the stand-in started): MONO_IOMAP=all xvfb-run -a mono bin/Debug/net48/SnapshotsReport.exe [tab]
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Reporter_DataCom

Module Program
    Sub Main(ByVal args As String())
        Dim strTab As String = If(args.Length > 0, args(0), "Summary")
        Dim strDb As String = "SnapshotsExample"
        ADConnectionManager.BackEndDatabase = 1
        ADConnectionManager.CurrentAuthMode = 1
        ADConnectionManager.SQLServerName = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")
        ADConnectionManager.SQLServerUserName = "sa"
        ADConnectionManager.SQLServerUserPassword = "sa"
        mGlob.VIRTUALIZATIONSQLDBNAME = strDb
        Call New DataHandler().CheckSQLDBTables("Snapshots")

        Dim objReport As New VMSnapshotsInfo With {.HostName = "hv-lab-02", .DomainName = "LAB", .ConnectAsUser = "LAB\hvadmin", .ConnectAsPassword = "Lab!Pass1",
                                                   .IS_RESOURCE_HOST = True, .ScheduleVMCollection = Nothing}
        objReport.CollectData("Snapshots", "Snapshots", strTab, strDb, 0, False, 0)

        Using objConn As New SqlConnection("Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDb & ";User ID=sa;Password=sa")
            objConn.Open()
            For Each strTable As String In {"tblStatus", "tblError", "tblSnapshotsInfo", "tblSnapshotsACLInfo", "tblSnapshotMemoryInfo", "tblSnapshotNetworkInfo", "tblSnapshotProcessorInfo",
                                            "tblSnapshotReplicationInfo", "tblSnapshotIntegrationInfo", "tblSnapshotManagementInfo", "tblSnapshotAllInfo"}
                Using objReader As SqlDataReader = New SqlCommand("SELECT * FROM VMSnapshotsInfo" & strTable, objConn).ExecuteReader()
                    Do While objReader.Read()
                        Console.WriteLine(strTable & ": " & String.Join(" | ", Enumerable.Range(0, objReader.FieldCount).Select(Function(i) objReader.GetValue(i))))
                    Loop
                End Using
            Next
        End Using
    End Sub
End Module
