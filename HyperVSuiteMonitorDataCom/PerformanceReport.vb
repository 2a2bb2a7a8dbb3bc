Imports System.Security.Principal
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport : Inherits DataCollectionBase

    ''' <summary>
    ''' This has the value of ADO's adExecuteNoRecords option, which tells Execute that the command
    ''' returns no rows.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128
    Const _reportLogSource As String = "DataCollection-PerformanceReports"
    Private _valueEntries As List(Of KeyValuePair(Of String, Double))
    Private _hostNameText As String
    Private _vmNameText As String
    Private _counterMap As Dictionary(Of String, String)
    Private _counterInstanceList As List(Of CounterInstance)
    Private _taskNameText As String
    Private _hostCollections As List(Of PerformanceCollection)
    Private _vmCollections As List(Of PerformanceCollection)

    Private _reportMap As Dictionary(Of String, String)

    Public Property lstReport() As Dictionary(Of String, String)
        Get
            Return _reportMap
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _reportMap = value
        End Set
    End Property

    Public Property lstHost() As List(Of PerformanceCollection)
        Get
            Return _hostCollections
        End Get
        Set(ByVal value As List(Of PerformanceCollection))
            _hostCollections = value
        End Set
    End Property


    Public Property lstVM() As List(Of PerformanceCollection)
        Get
            Return _vmCollections
        End Get
        Set(ByVal value As List(Of PerformanceCollection))
            _vmCollections = value
        End Set
    End Property
    Public Property Valuelist() As List(Of KeyValuePair(Of String, Double))
        Get
            Return _valueEntries
        End Get
        Set(ByVal value As List(Of KeyValuePair(Of String, Double)))
            _valueEntries = value
        End Set
    End Property
    Public Property HostName() As String
        Get
            Return _hostNameText
        End Get
        Set(ByVal value As String)
            _hostNameText = value
        End Set
    End Property

    Public Property VMName() As String
        Get
            Return _vmNameText
        End Get
        Set(ByVal value As String)
            _vmNameText = value
        End Set
    End Property
    Public Property ISFromVM() As Boolean
        Get
            Return _isVmReport
        End Get
        Set(ByVal value As Boolean)
            _isVmReport = value
        End Set
    End Property
    Public Property Counters() As Dictionary(Of String, String)
        Get
            Return _counterMap
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _counterMap = value
        End Set
    End Property
    Public Property CounterInstance() As List(Of CounterInstance)
        Get
            Return _counterInstanceList
        End Get
        Set(ByVal value As List(Of CounterInstance))
            _counterInstanceList = value
        End Set
    End Property
    Public Property TaskName() As String
        Get
            Return _taskNameText
        End Get
        Set(ByVal value As String)
            _taskNameText = value
        End Set
    End Property

    Private _SelectedCounterCategory As String
    Public Property SelectedCounterCategory() As String
        Get
            Return _SelectedCounterCategory
        End Get
        Set(ByVal value As String)
            _SelectedCounterCategory = value
        End Set
    End Property

    ''' <summary>
    ''' True once the user has cancelled the collection in the progress dialog; 005's Collect reports
    ''' it to its caller.
    ''' </summary>
    Public ReadOnly Property ReportCollectionCanceled() As Boolean
        Get
            Return mblnReportCollectionCanceled
        End Get
    End Property

    Private WithEvents objProcessingDlg As ProcessingDialog
    Private _reportName As String
    Private _compareField As String
    Private _instanceName As String
    Private _reportType As String

    ''' <summary>
    ''' Stores every argument in fields before the dialog is shown, because PrepareReport reads only
    ''' these fields. strDatabaseName is kept in _connectionString and is later passed on as the
    ''' database argument.
    ''' </summary>
    Public Sub CollectData(ByVal strReportName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal strReportType As String, _
                           ByVal strDatabaseName As String, ByVal strCollectorDB As String, ByVal StartDate As DateTime, ByVal EndDate As DateTime)
        _startTime = StartDate
        _endTime = EndDate
        _collectorPath = strCollectorDB
        _connectionString = strDatabaseName
        _reportName = strReportName
        _compareField = strCompareField
        _instanceName = strInstanceName
        ' CounterInstance and Valuelist are replaced with empty lists on every call, so values
        ' from an earlier run are not kept.
        CounterInstance = New List(Of CounterInstance)
        _reportType = strReportType
        Valuelist = New List(Of KeyValuePair(Of String, Double))
        objProcessingDlg = New ProcessingDialog()
        Dim frm As New frmProgressDialog()
        objProcessingDlg.ProgressDialog = frm
        ' The dialog is given this object as its data collector, so it can reach PrepareReport.
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.IsScheduleMode = False
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        objProcessingDlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Builds the table and collects data for the current _reportType, then closes the progress
    ''' dialog. If the type matches no case, nothing is created or collected, but the dialog is
    ''' still closed.
    ''' </summary>
    Public Sub PrepareReport()

        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        ' Resets the cursor to the default while collection runs under the dialog.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Dim strTableName As String = ""
        Dim counter As String
        Select Case _reportType
            Case "Every 15 minutes of the day"
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(By Every 15 minutes of the day)")
                ' VM reports named "VM Summary", compared case-insensitively, use the summary
                ' collectors. Host reports always use lstHost.
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        CollectVMSummaryFifteenMinutesofDay(strTableName, _reportName, ISFromVM, lstVM)
                    Else
                        CollectFifteenMinutesofDay(strTableName, _reportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectFifteenMinutesofDay(strTableName, _reportName, ISFromVM, lstHost)
                End If
            Case "Every Half hour of the day"
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(By Every Half hour of the day)")
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        CollectHalfHourSummary(strTableName, _reportName, ISFromVM, lstVM)
                    Else
                        CollectHalfHourofDay(strTableName, _reportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectHalfHourofDay(strTableName, _reportName, ISFromVM, lstHost)
                End If
            Case "Every Hour of the day"
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(By Every Hour of the day)")
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        CollectVMSummaryHourOfDay(strTableName, _reportName, ISFromVM, lstVM)
                    Else
                        CollectHourOfDay(strTableName, _reportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectHourOfDay(strTableName, _reportName, ISFromVM, lstHost)
                End If
            Case "Day"
                ' Only Day and Do Not Summarize pass the compare field and instance name to their
                ' collectors.
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(By Day)")
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        AggregateVMSummaryByDaily(_reportName, _compareField, _instanceName, ISFromVM, strTableName, lstVM)
                    Else
                        AggregateByDaily(_reportName, _compareField, _instanceName, ISFromVM, strTableName, lstVM)
                    End If
                Else
                    AggregateByDaily(_reportName, _compareField, _instanceName, ISFromVM, strTableName, lstHost)
                End If
            Case "Day of week"
                ' Day of week is the only interval that builds one table per entry in lstReport.
                ' Each key becomes _reportName, and only the counters whose value equals that key
                ' become columns. After the loop, _reportName holds the last key.
                For Each counter In lstReport.Keys
                    _reportName = counter
                    ' This query is deferred, and its Where clause reads the _reportName field
                    ' each time it is enumerated. It is consumed only inside this iteration, so it
                    ' always sees the current key. If it were stored and enumerated after the
                    ' loop, every group would match only the last key.
                    Dim lstGroupWise = From kvp In Counters Where kvp.Value = _reportName Select kvp

                    CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, lstGroupWise, strTableName, "Summarize(By Day of week)")
                    If ISFromVM = True Then
                        If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                            CollectVMSummaryDayofWeekReport(strTableName, _reportName, ISFromVM, lstGroupWise, lstVM)
                        Else
                            CollectDayOfWeekReport(strTableName, _reportName, ISFromVM, lstGroupWise, lstVM)
                        End If
                    Else
                        CollectDayOfWeekReport(strTableName, _reportName, ISFromVM, lstGroupWise, lstHost)
                    End If
                Next

            Case "Week"
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(By Week)")
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        CollectVMSummaryWeeklyReport(strTableName, _reportName, ISFromVM, lstVM)
                    Else
                        CollectWeeklyReport(strTableName, _reportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectWeeklyReport(strTableName, _reportName, ISFromVM, lstHost)
                End If
            Case "Month"
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(By Month)")
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        CollectVMSummaryMonthReport(strTableName, _reportName, ISFromVM, lstVM)
                    Else
                        CollectMonthReport(strTableName, _reportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectMonthReport(strTableName, _reportName, ISFromVM, lstHost)
                End If


            Case "Do Not Summarize"
                CheckAndCreateDBForReport(_reportName, _connectionString, _reportType, Counters, strTableName, "Summarize(Raw Data)")
                If ISFromVM = True Then
                    If String.Equals(_reportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        SummarizeVmReport(_reportName, _compareField, _instanceName, ISFromVM, strTableName, lstVM)
                    Else
                        SummarizeReport(_reportName, _compareField, _instanceName, ISFromVM, strTableName, lstVM)
                    End If
                Else
                    SummarizeReport(_reportName, _compareField, _instanceName, ISFromVM, strTableName, lstHost)
                End If
        End Select
        objProcessingDlg.CloseDialog()

    End Sub


    ''' <summary>
    ''' Matches the exact report names used by the caller. Any other name returns Nothing.
    ''' </summary>
    Public Function GetTableNameForSelectedReport(ByVal strReportName As String) As String

        Select Case strReportName
            Case "Host Memory"
                GetTableNameForSelectedReport = "tblHostMemory"

            Case "Host Processor"
                GetTableNameForSelectedReport = "tblHostProcessor"

            Case "Host Network"
                GetTableNameForSelectedReport = "tblHostNetwork"

            Case "Host Storage"
                GetTableNameForSelectedReport = "tblHostStorage"


            Case "VM Memory"
                GetTableNameForSelectedReport = "tblVMMemory"

            Case "VM Processor"
                GetTableNameForSelectedReport = "tblVMProcessor"

            Case "VM Network"
                GetTableNameForSelectedReport = "tblVMNetwork"

            Case "VM Storage"
                GetTableNameForSelectedReport = "tblVMStorage"

            Case "VM Summary"
                GetTableNameForSelectedReport = "tblVMSummary"

        End Select
    End Function


    ''' <summary>
    ''' These suffixes are part of the stored table names. Changing any of them changes which table
    ''' is created and filled.
    ''' </summary>
    Public Function GetTableNameForReportType(ByVal strReportType As String) As String

        Select Case strReportType
            Case "Every 15 minutes of the day"
                GetTableNameForReportType = "FifteenMinutesofday"

            Case "Every Half hour of the day"
                GetTableNameForReportType = "HalfHourofday"

            Case "Every Hour of the day"
                GetTableNameForReportType = "Hourofday"

            Case "Day"
                GetTableNameForReportType = "Daily"

            Case "Day of week"
                GetTableNameForReportType = "DayofWeek"

            Case "Week"
                GetTableNameForReportType = "Weekly"

            Case "Month"
                GetTableNameForReportType = "Montly"

            Case "Do Not Summarize"
                GetTableNameForReportType = "Summarize"


        End Select
    End Function

    ''' <summary>
    ''' Creates the report table for one report and summary interval, and returns its name through
    ''' strTableName. The column list is built as text, and the table itself is created by
    ''' CreateTableForMdb or CreateTableForSql. Any exception is only logged, so the caller still
    ''' goes on to collect data. In that case strTableName keeps whatever value it had when passed
    ''' in.
    ''' </summary>
    Public Sub CheckAndCreateDBForReport(ByVal strReportName As String, ByVal strDatabaseName As String, ByVal strReportType As String, ByVal lstCounter As Object _
                                         , ByRef strTableName As String, ByVal ReportTypeFeild As String)
        Dim strSQL As String = ""
        Try

            ' The fixed leading columns depend on the backend and the report. VM reports add a VM
            ' Name column, and VM Summary uses Hard Disk Name where the others use Instance Name.
            ' If the backend is neither Access nor SQL, no SQL is built and strTableName is left
            ' unchanged.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                If ISFromVM = True Then
                    If String.Equals(strReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        ' ReportTypeFeild is inserted as a column name, for example "Summarize(By
                        ' Day)". The brackets are what allow the parentheses and spaces in it.
                        strSQL = "[Host Name] Text(255),[VM Name] Text(255),[" & ReportTypeFeild & "] Text(255),[Hard Disk Name] memo,"
                    Else
                        strSQL = "[Host Name] Text(255),[VM Name] Text(255),[" & ReportTypeFeild & "] Text(255),[Instance Name] memo,"
                    End If
                Else
                    strSQL = "[Host Name] Text(255), [" & ReportTypeFeild & "] Text(255),[Instance Name] memo,"
                End If
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                If ISFromVM = True Then
                    If String.Equals(strReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        strSQL = "[Host Name] nvarchar(255),[VM Name] nvarchar(255), [" & ReportTypeFeild & "] nvarchar(255) , [Hard Disk Name] nvarchar(max),"
                    Else
                        strSQL = "[Host Name] nvarchar(255),[VM Name] nvarchar(255), [" & ReportTypeFeild & "] nvarchar(255) , [Instance Name] nvarchar(max),"
                    End If
                Else
                    strSQL = "[Host Name] nvarchar(255), [" & ReportTypeFeild & "] nvarchar(255) , [Instance Name] nvarchar(max),"
                End If
            End If

            Dim kvp
            Dim strTemp As String

            ' lstCounter is late bound. It may be a Dictionary or the filtered query built for Day
            ' of week, but each item must expose a Key property.
            For Each kvp In lstCounter
                strTemp = kvp.Key
                ' Backslash, dot and slash become spaces in the column name. For example,
                ' "Memory\Available MBytes" becomes "Memory Available MBytes". Two counters that
                ' differ only in these characters would produce the same column name.
                If (strTemp.Contains("\") Or strTemp.Contains(".") Or strTemp.Contains("/")) Then
                    strTemp = strTemp.Replace("\", " ")
                    strTemp = strTemp.Replace(".", " ")
                    strTemp = strTemp.Replace("/", " ")
                End If

                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strSQL = strSQL & "[" & strTemp & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strSQL = strSQL & "[" & strTemp & "] Float,"
                End If
            Next

            ' Each column definition ends with a comma, so the last one is trimmed. With no
            ' counters, the list ends after the fixed columns.
            strSQL = strSQL.TrimEnd(",")
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                ' The name is the report part followed by the interval part. For example, "Host
                ' Memory" with "Day" gives "tblHostMemoryDaily". If the report name is not
                ' matched, only the interval part remains.
                strTableName = GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                CreateTableForMdb(strDatabaseName, strTableName, strSQL)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                ' SQL Server table names get the prefix from GetSQLTablesName; Access table names
                ' do not.
                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                CreateTableForSql(strDatabaseName, strTableName, strSQL)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, _reportLogSource, "CheckAndCreateDBForReport")
        End Try
    End Sub


End Class
