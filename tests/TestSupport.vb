Imports System.IO
Imports System.Threading

' The suite keeps its settings in shared (module) state, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared test plumbing: a fresh temporary folder, and an answerer for the message boxes that the
''' code under test shows (it records each box's caption and text and closes it).
''' </summary>
Public Module TestSupport
    Public Function NewTempFolder() As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "hvs-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ''' <summary>
    ''' Runs the action on the calling thread while a timer closes every message box it opens.
    ''' Returns "caption: text" of each box, in order, and "Unhandled: message" of each exception that
    ''' reaches the message loop (without a handler Mono's WinForms would exit the application).
    ''' </summary>
    Public Function AnswerMessageBoxes(ByVal action As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim lstSeen As New List(Of String)
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                     If frm.GetType().Name = "MessageBoxForm" Then
                                         Dim fld = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                         lstSeen.Add(frm.Text & ": " & CStr(fld?.GetValue(frm)))
                                         frm.DialogResult = answer
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        Dim onUnhandled As New Threading.ThreadExceptionEventHandler(Sub(sender, e) lstSeen.Add("Unhandled: " & e.Exception.Message))
        AddHandler Application.ThreadException, onUnhandled
        tmr.Start()
        Try
            action()
        Finally
            tmr.Stop()
            tmr.Dispose()
            RemoveHandler Application.ThreadException, onUnhandled
        End Try
        Return lstSeen
    End Function

    ''' <summary>
    ''' Raises a shown form's Activated event, as the window manager does. Mono's X11 driver raises it
    ''' only when a window manager reports the active window, and Xvfb runs none.
    ''' </summary>
    Public Sub RaiseActivated(ByVal frm As Form)
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Points 007's connection settings at the SQL Server stand-in that tests/run starts
    ''' (SQLSTUB_PORT, default 14330), with SQL authentication, and creates the database when a name
    ''' is given.
    ''' </summary>
    Public Sub UseSqlServerStandIn(Optional ByVal strDatabase As String = "")
        Dim strPort As String = If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")
        Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1
        Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = 1
        Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = "127.0.0.1," & strPort
        Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName = "sa"
        Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = "stand-in"
        If strDatabase <> "" Then
            Using cn As New SqlClient.SqlConnection("Data Source=127.0.0.1," & strPort & ";Initial Catalog=master;User ID=sa;Password=stand-in")
                cn.Open()
                Call New SqlClient.SqlCommand("CREATE DATABASE [" & strDatabase & "]", cn).ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Puts the suite's data folder (mGlob.CurrentPath) under a new temporary folder through the
    ''' suite's own configuration file, creates it and returns it.
    ''' </summary>
    Public Function UseNewDataFolder() As String
        Dim strFolder As String = NewTempFolder()
        Hyper_V_Suite_Common.mGlob.CommonAppDataPath = strFolder
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = Path.Combine(strFolder, "Data")
        ProductConfiguration.ConfigurationManager.Serialize()
        Directory.CreateDirectory(Hyper_V_Suite_Common.mGlob.CurrentPath())
        Return strFolder
    End Function

    ''' <summary>
    ''' Runs a query on a database of the SQL Server stand-in, with @p0, @p1, ... bound to the
    ''' values, and returns its rows as "col|col|..." (invariant culture).
    ''' </summary>
    Public Function SqlRows(ByVal strDb As String, ByVal strQuery As String, ParamArray arrValues As Object()) As List(Of String)
        Dim lstRows As New List(Of String)
        Using objConn As New SqlClient.SqlConnection("Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330") & ";Initial Catalog=" & strDb & ";User ID=sa;Password=stand-in")
            objConn.Open()
            Dim objCommand As New SqlClient.SqlCommand(strQuery, objConn)
            For i As Integer = 0 To arrValues.Length - 1
                objCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            Using objReader As SqlClient.SqlDataReader = objCommand.ExecuteReader()
                Do While objReader.Read()
                    lstRows.Add(String.Join("|", Enumerable.Range(0, objReader.FieldCount).Select(Function(i) Convert.ToString(objReader.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                Loop
            End Using
        End Using
        Return lstRows
    End Function
End Module
