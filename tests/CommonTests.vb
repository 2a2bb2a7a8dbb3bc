Imports System.IO
Imports Hyper_V_Suite_Common
Imports ProductConfiguration
Imports Xunit

''' <summary>
''' The jobs of 007's mGlob (paths, logging, settings files, string helpers). The data
''' folder is put under a temporary folder through the suite's own configuration file.
''' </summary>
<Collection("Common")>
Public Class CommonTests
    ''' <summary>
    ''' This is the folder name that CurrentPath adds under the data folder and, without a
    ''' configuration file, under Documents.
    ''' </summary>
    Private Const APP_FOLDER As String = "Pelvera Virtualization Management Suite"
    Private ReadOnly m_Folder As String
    Private ReadOnly m_DataFolder As String

    Public Sub New()
        ' UseNewDataFolder returns the temporary folder, which holds the configuration file that
        ' points the data folder into it.
        m_Folder = UseNewDataFolder()
        ' The path is read once, while the configuration file still exists; the first test deletes
        ' that file.
        m_DataFolder = mGlob.CurrentPath()
        ' Back end 0 is the Access back end, where GetSQLTablesPrefixName returns an empty prefix
        ' (443).
        ADConnectionManager.BackEndDatabase = 0
        mGlob.IsSchedule = False
    End Sub

    <Fact>
    Public Sub CurrentPathFollowsConfigurationFileElseDocumentsFolder()
        Assert.Equal(Path.Combine(m_Folder, mGlob.CONFIG_FILE), mGlob.ConfigurationFilePath)
        ' CurrentPath joins the folder and file name with a literal "\", not Path.Combine, and the
        ' expected value is built the same way.
        Assert.Equal(Path.Combine(m_Folder, "Data", APP_FOLDER) & "\HyperVMain.lst", mGlob.CurrentPath("HyperVMain.lst"))
        Assert.Equal(Path.Combine(m_Folder, "Data", APP_FOLDER) & "\", m_DataFolder)
        ' Without the configuration file the path falls back to the Documents folder.
        File.Delete(mGlob.ConfigurationFilePath)
        Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), APP_FOLDER) & "\x.lst", mGlob.CurrentPath("x.lst"))
    End Sub

    <Fact>
    Public Sub WriteToLogAppendsEntriesUnderOneHeader()
        mGlob.WriteToLog(5, "Schedule Start -Task1", "MonitorSchedule", "frmMonitorExport_Load")
        mGlob.WriteToLogFile(mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log"), 7, "Timed out", "DataCollection", "IsHostPinging", "hv-lab-01")
        Dim lstLines As String() = File.ReadAllLines(mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log"))
        Assert.Single(lstLines, Function(l) l.Contains("Pelvera Virtualization Management Suite v2.0"))
        ' Each entry holds a timestamp, three spaces, "module-procedure", a tab, the host (empty
        ' here, hence two tabs), a tab, the number, a tab and the message.
        Assert.Matches("^\d\d-\d\d-\d{4} \d\d:\d\d:\d\d   MonitorSchedule-frmMonitorExport_Load" & vbTab & vbTab & "5" & vbTab & "Schedule Start -Task1$", lstLines(lstLines.Length - 2))
        Assert.EndsWith("DataCollection-IsHostPinging" & vbTab & "hv-lab-01" & vbTab & "7" & vbTab & "Timed out", lstLines(lstLines.Length - 1))
    End Sub

    <Fact>
    Public Sub SettingsFilesReadBackAsTheScheduleReadsThem()
        Dim strDbFile As String = Path.Combine(m_DataFolder, "SQLServerDetails.xml")
        mGlob.CheckandCreateDatabaseSettings(strDbFile, "SQL", False, "127.0.0.1", "sa", 0, True)
        ' As 003's FindDatabase reads it.
        Dim dsDb As New DataSet("DATABASEPROFILE")
        dsDb.ReadXml(strDbFile)
        ' Only the row with a non-empty DATABASE field counts, which is the same choice the reader
        ' makes.
        Dim dRow As DataRow = dsDb.Tables("Database Details").Select("[DATABASE]<>" & mGlob.Quotes(""))(0)
        Assert.Equal({"SQL", "127.0.0.1", "sa"}, {dRow("DATABASE").ToString, dRow("SQLServerName").ToString, dRow("SQLServerUserName").ToString})
        ' Iswindows holds the False passed as the third argument.
        Assert.False(CBool(dRow("Iswindows").ToString))

        Dim strTaskFile As String = mGlob.CurrentPath(mGlob.MONITOR_SCHEDULE_DETAILS)
        mGlob.CheckandCreateTaskSettings(strTaskFile, "Task1", "MDB", False, 0)
        mGlob.CheckandCreateTaskSettings(strTaskFile, "Task2", "SQL", False, 0)
        ' Task1 is written a second time; the single-row assertion at 430 shows it replaces the
        ' first entry rather than adding a second one.
        mGlob.CheckandCreateTaskSettings(strTaskFile, "Task1", "SQL", True, 1)
        mGlob.RemoveFromTaskXML(strTaskFile, "Task2")
        ' As 003's FindJobBackEndDB reads it.
        Dim dsTasks As New DataSet("Schedules")
        dsTasks.ReadXml(strTaskFile)
        Dim tbl As DataTable = dsTasks.Tables("Database Details")
        Assert.Empty(tbl.Select("[TaskName]=" & mGlob.Quotes("Task2")))
        Dim rowTask As DataRow = Assert.Single(tbl.Select("[TaskName]=" & mGlob.Quotes("Task1")))
        Assert.Equal("SQL", rowTask("BackEnd").ToString)
        Assert.True(CBool(rowTask("IsSingleDatabaseSupported").ToString))
    End Sub

    <Fact>
    Public Sub StringHelpersBuildSqlTextAndTableNames()
        ' Quotes doubles each single quote and wraps the text in quotes, so "O'Brien" becomes
        ' 'O''Brien'.
        Assert.Equal("'O''Brien'", mGlob.Quotes("O'Brien"))
        Assert.True(mGlob.ISEmpty("   "))
        Assert.False(mGlob.ISEmpty(" a "))
        Assert.Equal("none", mGlob.Nvl(DBNull.Value, "none"))
        ' Pad pads on the right or cuts the text to the given length.
        Assert.Equal("ab   ", mGlob.Pad("ab", 5))
        Assert.Equal("abcde", mGlob.Pad("abcdefgh", 5))
        Assert.Equal("", mGlob.GetSQLTablesPrefixName("Snapshots", "T1"))
        ADConnectionManager.BackEndDatabase = 1
        ' On the SQL back end the prefix is the task name followed by "VMSnapshotsInfo". When
        ' IsSchedule is on, it is the task name followed by "Info".
        Assert.Equal("T1VMSnapshotsInfo", mGlob.GetSQLTablesPrefixName("Snapshots", "T1"))
        mGlob.IsSchedule = True
        Assert.Equal("T1Info", mGlob.GetSQLTablesPrefixName("Snapshots", "T1"))
    End Sub
End Class
