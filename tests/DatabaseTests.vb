Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Xunit

''' <summary>
''' 007's database helpers on the SQL Server stand-in (through SqlClient and through the
''' ADO stand-in with provider sqloledb).
''' </summary>
<Collection("Common")>
Public Class DatabaseTests
    ''' <summary>
    ''' The "T" makes the name start with a letter; 10 hex digits keep it short while still unique
    ''' per test.
    ''' </summary>
    Private ReadOnly m_Db As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)

    Public Sub New()
        UseNewDataFolder()
        ' After this call m_Db can be opened (467), so the table can be created in it.
        UseSqlServerStandIn(m_Db)
        Dim cn As Object = Nothing
        ' cn is passed ByRef and filled with the opened connection. It is late-bound, so Execute
        ' is resolved at run time.
        Assert.True(mGlob.OpenDBConnectionEx(cn, m_Db))
        cn.Execute("CREATE TABLE [tblHosts] ([Host Name] nvarchar(50), [Memory] Float)")
        cn.Execute("INSERT INTO [tblHosts] VALUES ('hv-lab-01', 2048)")
        cn.Execute("INSERT INTO [tblHosts] VALUES ('hv-lab-02', 4096.5)")
        mGlob.CloseDBConnectionEx(cn)
    End Sub

    ''' <summary>
    ''' Walks the recordset forward with EOF and MoveNext. Float 2048 reads back as "2048", without
    ''' a decimal part.
    ''' </summary>
    Private Function ReadHosts(ByVal rs As Object) As List(Of String)
        Dim lstRows As New List(Of String)
        Do While Not rs.EOF
            lstRows.Add(rs("Host Name").Value & "=" & rs("Memory").Value)
            rs.MoveNext()
        Loop
        Return lstRows
    End Function

    <Fact>
    Public Sub RecordsetHelpersReadWhatACommandWrote()
        Dim cn As Object = Nothing, rs As Object = Nothing
        Assert.True(mGlob.OpenDBConnectionEx(cn, m_Db))
        ' The three-part name reaches the table through the database name. The query at 490 leaves
        ' the name out and relies on the connection's default database being m_Db.
        Assert.True(mGlob.OpenRecordsetEx(cn, rs, "Select * from [" & m_Db & "].dbo.[tblHosts] order by [Host Name]"))
        Assert.Equal({"hv-lab-01=2048", "hv-lab-02=4096.5"}, ReadHosts(rs))
        Dim rs2 As Object = Nothing
        Assert.True(mGlob.OpenRecordsetExWithLocation(cn, rs2, "Select * from tblHosts where [Memory] > 3000", mGlob.CursorLocationEnum.adUseClient))
        Assert.Equal({"hv-lab-02=4096.5"}, ReadHosts(rs2))
        ' The close helpers set their ByRef argument to Nothing, as the two Null assertions show.
        mGlob.CloseRecordsetEx(rs)
        mGlob.CloseRecordsetEx(rs2)
        mGlob.CloseDBConnectionEx(cn)
        Assert.Null(rs)
        Assert.Null(cn)

        ' GetSQLRecordSet opens the connection itself.
        Assert.True(mGlob.GetSQLRecordSet(cn, rs, m_Db, "Select * from tblHosts where [Host Name]=" & mGlob.Quotes("hv-lab-01")))
        Assert.Equal({"hv-lab-01=2048"}, ReadHosts(rs))
        ' State 1 is ADO's open state, which shows that GetSQLRecordSet opened cn and left it
        ' open.
        Assert.Equal(1, cn.State)
        mGlob.CloseRecordsetEx(rs)
        mGlob.CloseDBConnectionEx(cn)

        ' A bad query is reported, not thrown.
        Assert.True(mGlob.OpenDBConnectionEx(cn, m_Db))
        ' The missing table makes the helper return False instead of raising.
        Assert.False(mGlob.OpenRecordsetEx(cn, rs, "Select * from tblMissing"))
        mGlob.CloseDBConnectionEx(cn)
    End Sub

    <Fact>
    Public Sub SqlConnectionAndDatabaseExistence()
        Dim sqlCn As SqlConnection = Nothing
        Assert.True(mGlob.OpenSQLConnection(sqlCn, m_Db))
        Assert.Equal(2, CInt(New SqlCommand("select count(*) from tblHosts", sqlCn).ExecuteScalar()))
        ' CloseSQLConnection returns True and clears the reference it was given.
        Assert.True(mGlob.CloseSQLConnection(sqlCn, True))
        Assert.Null(sqlCn)
        Assert.True(mGlob.CheckSQLdbExistence(m_Db))
        Assert.False(mGlob.CheckSQLdbExistence(m_Db & "x"))
        Assert.True(mGlob.CheckSQLExistence(ADConnectionManager.SQLServerName, m_Db, 1, "sa", "stand-in"))
        ' On the Access back end the SQL helpers do nothing.
        ADConnectionManager.BackEndDatabase = 0
        Assert.False(mGlob.OpenSQLConnection(sqlCn, m_Db))
        Assert.False(mGlob.CheckSQLdbExistence(m_Db))
    End Sub

    <Fact>
    Public Sub ZapHelpersEmptyOrDropTheTable()
        ' With a condition, ZapSQLTable deletes only the matching rows. Without one (535) it
        ' empties the table, and ZapTableSQL then drops it, as the count of 0 at 538 shows.
        Assert.True(mGlob.ZapSQLTable("tblHosts", m_Db, "[Host Name]=" & mGlob.Quotes("hv-lab-01")))
        Dim cn As Object = Nothing, rs As Object = Nothing
        Assert.True(mGlob.GetSQLRecordSet(cn, rs, m_Db, "Select * from tblHosts"))
        Assert.Equal({"hv-lab-02=4096.5"}, ReadHosts(rs))
        mGlob.CloseRecordsetEx(rs)
        mGlob.CloseDBConnectionEx(cn)
        Assert.True(mGlob.ZapSQLTable("tblHosts", m_Db))
        Assert.True(mGlob.ZapTableSQL("tblHosts", m_Db))
        Assert.True(mGlob.GetSQLRecordSet(cn, rs, m_Db, "Select count(*) from sys.objects where name='tblHosts'"))
        Assert.Equal(0, CInt(rs(0).Value))
        mGlob.CloseDBConnectionEx(cn)
    End Sub

    <Fact>
    Public Sub AddNodesFillsTheDomainFromTheServerTable()
        mGlob.VIRTUALIZATIONSQLDBNAME = m_Db
        ' AddNodes reads MainDBtblADServers from the database chosen by these two shared settings.
        ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
        Dim cn As Object = Nothing
        Assert.True(mGlob.OpenDBConnectionEx(cn, m_Db))
        cn.Execute("CREATE TABLE [MainDBtblADServers] ([Domain Name] nvarchar(50), [Host Name] nvarchar(50), [Server Type] nvarchar(10))")
        cn.Execute("INSERT INTO [MainDBtblADServers] VALUES ('LAB', 'hv-lab-01', 'DC')")
        cn.Execute("INSERT INTO [MainDBtblADServers] VALUES ('LAB', 'hv-lab-02', 'Server')")
        cn.Execute("INSERT INTO [MainDBtblADServers] VALUES ('OTHER', 'pc-9', 'Server')")
        mGlob.CloseDBConnectionEx(cn)

        Dim tv As New TreeView()
        Dim nodeDomain As TreeNode = tv.Nodes.Add("LAB", "LAB")
        ' A placeholder child like the one the tree shows before a domain is expanded; the
        ' assertion at 560 checks it is removed.
        nodeDomain.Nodes.Add("Loading...")
        ' Servers of type DC go under "Domain Controllers". pc-9 is in domain OTHER, so it does
        ' not appear under LAB.
        mGlob.AddNodes(tv, nodeDomain, False, "server", "", True)
        Dim lstNodes = nodeDomain.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text & ":" & String.Join(",", n.Nodes.Cast(Of TreeNode)().Select(Function(c) c.Text))).ToList()
        Assert.Contains("Domain Controllers:hv-lab-01", lstNodes)
        Assert.DoesNotContain(lstNodes, Function(n) n.Contains("pc-9") OrElse n.Contains("Loading"))
        Assert.Contains(lstNodes, Function(n) n.EndsWith(":hv-lab-02"))
    End Sub

    <Fact>
    Public Sub MissingDatabaseOrServerIsReported()
        Dim cn As Object = Nothing
        Assert.False(mGlob.OpenDBConnectionEx(cn, m_Db & "missing"))
        Dim sqlCn As SqlConnection = Nothing
        Assert.False(mGlob.OpenSQLConnection(sqlCn, m_Db & "missing"))
        ' No server on that port: CheckSQLExistence tells the user.
        Dim blnFound As Boolean = True
        Dim lstMessages = AnswerMessageBoxes(Sub() blnFound = mGlob.CheckSQLExistence("127.0.0.1,1", m_Db, 1, "sa", "x"))
        Assert.False(blnFound)
        Assert.Contains(lstMessages, Function(m) m.Contains("Error occured while opening connection"))
        ' The failure is also written to the log file under the name of the helper that failed.
        Assert.Contains("OpenDBConnectionEx", IO.File.ReadAllText(mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log")))
    End Sub
End Class
