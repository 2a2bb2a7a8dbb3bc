Imports VMMonitor_NET
Imports Hyper_V_Suite_Common

''' <summary>
''' Builds report queries over the processor, NUMA topology and configuration tables for the tab
''' named in the handler. It also passes host and performance-counter collection to the data-access
''' VMMonitor. Set GObj_DataHandler before reading any query property, since they all read from it.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmMonitor_NET.VmMonitorInfo")> _
Public Class VMMonitor

    ''' <summary>
    ''' This variable hold the Application Name
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cs_CallerTypeName As String = "VMMonitor"
    Private objDataHandler As DataHandler
    'VmMonitor_NET.ConnectionMng removed dependency to otherdll invoking through connection mng conversion object
    Private objcon As Object
    Private mstrUserName As String
    Private mstrPassword As String
    Private mstrHostListSelected As List(Of String)

    Private mblnISFromVM As Integer
    Private mstrReportName As String
    Private mVmLst As List(Of String)
    Private mblnFlag As Boolean
    ''' <summary>
    ''' Starts with an empty VM list, so the list is not Nothing unless SelectedReport is given
    ''' Nothing.
    ''' </summary>
    Public Sub New()

        mVmLst = New List(Of String)()
        mblnFlag = False
    End Sub
    Public WriteOnly Property SelectedReport() As List(Of String)
        Set(ByVal value As List(Of String))

            mVmLst = value
        End Set
    End Property

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mstrHostListSelected = value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            Return mblnISFromVM
        End Get
        Set(ByVal value As Integer)
            mblnISFromVM = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the value for the Username
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ConnectAsUserName() As String
        Get
            Return mstrUserName
        End Get
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the value for the Password
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ConnectAsUserPassword() As String
        Get
            Return mstrPassword
        End Get
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            objcon = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the Handler object
    ''' </summary>
    ''' <value></value>
    ''' <remarks>This is a Write only property</remarks>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            objDataHandler = CType(value, DataHandler)
        End Set
    End Property

    ''' <summary>
    ''' Report Name ..
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReportName() As String
        Get
            Return mstrReportName
        End Get
        Set(ByVal value As String)
            mstrReportName = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieve the list of categories in the report.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Categories() As String()
        Get
            ' A fresh one-element array is built on each call, so a caller that changes the result
            ' affects no other caller.
            Dim strCategories As String() = New String(0) {"Summary"}
            Return CType(strCategories.Clone(), String())
        End Get
    End Property

    ''' <summary>
    ''' Collect date ..
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Host present date is collected as the ReportGenerated date</remarks>
    Public Property ReportGenerated() As Date

    Private ReadOnly Property TabQuery() As String
        Get
            On Error GoTo ErrHandler

            Dim strTab As String

            ' Only the text after the first dash names the tab, trimmed, so "CPU-Summary" gives
            ' "Summary". With no dash, InStr returns 0 and the whole string is used. The result
            ' must equal one of the three tab names below.
            strTab = Mid(objDataHandler.GStr_Tab, (InStr(objDataHandler.GStr_Tab, "-") + 1))
            Dim tb As String = strTab.Trim


            If tb = "Summary" Then
                ' Access uses the bare table name, while SQL Server needs the database name and
                ' the timestamped Processor table prefix. Both forms end in a Where on the domain,
                ' which Query extends with And.
                If BackEndDatabase = eBackEndDatabase.eAccess Then

                    Return "From tblProcessorInfo Where [Domain Name]=" + g.Quotes(objDataHandler.GStr_Domain)
                Else
                    Return " From [" + GetSQLDBName() + "]" + ".dbo." + "[" & GetSQLTablesPrefixName("Processor", objDataHandler.Gstr_TableTimeStamp) & "tblProcessorInfo] Where [Domain Name]=" & g.Quotes(objDataHandler.GStr_Domain)
                End If
            ElseIf tb = "NUMA Topology" Then
                If BackEndDatabase = eBackEndDatabase.eAccess Then
                    Return "From tblNUMATopology Where [Domain Name]=" + g.Quotes(objDataHandler.GStr_Domain)


                Else
                    Return " From [" + GetSQLDBName() + "]" + ".dbo." + "[" & GetSQLTablesPrefixName("Processor", objDataHandler.Gstr_TableTimeStamp) & "tblNUMATopology] Where [Domain Name]=" & g.Quotes(objDataHandler.GStr_Domain)


                End If

            ElseIf tb = "Configuration" Then
                If BackEndDatabase = eBackEndDatabase.eAccess Then
                    Return "From tblConfiguration Where [Domain Name]=" + g.Quotes(objDataHandler.GStr_Domain)

                Else
                    Return " From [" + GetSQLDBName() + "]" + ".dbo." + "[" & GetSQLTablesPrefixName("Processor", objDataHandler.Gstr_TableTimeStamp) & "tblConfiguration] Where [Domain Name]=" & g.Quotes(objDataHandler.GStr_Domain)

                End If

            End If

            ' An unknown tab gives an empty clause. This Return also keeps the normal path from
            ' running into the log call. After an error, the property logs and returns Nothing.
            Return ""

ErrHandler:
            WriteToLog(Err.Number, Err.Description, cs_CallerTypeName, "From")
        End Get
    End Property

    ''' <summary>
    ''' Default fields to be selected from the table tblHostSCM for generating the report
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This fields are set in the defualt query</remarks>
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrHandler


            Dim strTab As String

            strTab = Mid(objDataHandler.GStr_Tab, (InStr(objDataHandler.GStr_Tab, "-") + 1))
            Dim tb As String = strTab.Trim


            ' Each tab's list names only columns of that tab's table. Query falls back to this
            ' list when the user has chosen no custom columns.
            If tb = "Summary" Then
                Return "[Host Name], [VM Name], [State], [Number of Processors],  [Characteristics], [Status], [LoadPercentage],  [Virtual machine reserve (Percentage)], [Virtual machine limit (Percentage)], [Relative weight], [Status Recorded as on]"

            ElseIf tb = "NUMA Topology" Then
                Return "[Host Name], [VM Name], [State], [MaxProcessorsPerNumaNode], [MaxMemoryPerNumaNode], [MaxNumaNodesPerSocket], [Status Recorded as on]"
            ElseIf tb = "Configuration" Then
                Return "[Host Name] , [VM Name] , [State] , [Number of Processors] , [Number of NUMA nodes] , [Number of Sockets] , [Processor Compatibility] , [Status Recorded as on]"

            End If


            Return ""

ErrHandler:
            WriteToLog(Err.Number, Err.Description, cs_CallerTypeName, "Fields")
        End Get
    End Property

    ''' <summary>
    ''' Default table names from which data has to be collected for generating the report 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrHandler

            Dim strTables As String()
            Dim strTab As String

            strTab = Mid(objDataHandler.GStr_Tab, (InStr(objDataHandler.GStr_Tab, "-") + 1))
            Dim tb As String = strTab.Trim


            If tb = "Summary" Then

                strTables = New String(0) {}
                strTables(0) = "[" & GetSQLTablesPrefixName("Processor", objDataHandler.Gstr_TableTimeStamp) & "tblProcessorInfo]"


            ElseIf tb = "NUMA Topology" Then
                strTables = New String(0) {}
                strTables(0) = "[" & GetSQLTablesPrefixName("Processor", objDataHandler.Gstr_TableTimeStamp) & "tblNUMATopology]"


            ElseIf tb = "Configuration" Then
                strTables = New String(0) {}
                strTables(0) = "[" & GetSQLTablesPrefixName("Processor", objDataHandler.Gstr_TableTimeStamp) & "tblConfiguration]"

            End If

            ' For a tab other than these three, strTables stays Nothing and Clone raises. The
            ' error is logged and the property returns Nothing.
            Return CType(strTables.Clone(), String())

ErrHandler:
            WriteToLog(Err.Number, Err.Description, cs_CallerTypeName, "Tables")
        End Get
    End Property


    ''' <summary>
    ''' Property to check whether the report can be customized
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property Select_Statement() As String
        Get
            Return g.GetCustom(objDataHandler)
        End Get
    End Property
    ''' <summary>
    ''' This property determine whether the report is being filtered by the user by selecting 
    ''' "Filter In" or "Filter Out" option available in tree
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Private ReadOnly Property Where_By() As String
        Get
            Return g.GetFilter(objDataHandler)

        End Get
    End Property
    ''' <summary>
    ''' Property to retrieve the default query for generating the report 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DefaultQuery() As String

        Get
            ' User columns and filters are ignored here; this is the query before any
            ' customization.
            Return "Select  " & Fields & TabQuery


        End Get
    End Property

    ''' <summary>
    ''' Property to retrieve the final modified query 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Query() As String

        Get

            ' An empty custom column list means the tab's default Fields are used.
            Dim strFields As String = Select_Statement
            Dim strFilter As String


            If Len(strFields) = 0 Then
                strFields = Fields
            End If

            strFilter = Where_By

            If Len(strFilter) <> 0 Then
                ' The filter is joined with And because TabQuery already ends in a Where on the
                ' domain.
                strFilter = " And " + strFilter
            End If


            Dim strQuery As String
            ' Domain is checked before host, and host before VM. When no resource flag is set, the
            ' query matches the domain form.
            If IS_RESOURCE_DOMAIN Then

                Return "Select  " & strFields & TabQuery & strFilter

            ElseIf IS_RESOURCE_HOST Then
                ' Narrows the domain query to the host selected in the handler.
                strQuery = "Select  " & strFields & TabQuery & strFilter & "And " & "[Host Name]=" & g.Quotes(objDataHandler.GStrHost)
                Return (strQuery)
            Else
                If IS_RESOURCE_VM Then
                    strQuery = "Select  " & strFields & TabQuery & strFilter & "And " & "[VM Name]=" & g.Quotes(objDataHandler.GstrVM)
                    Return (strQuery)
                Else
                    Return "Select  " & strFields & TabQuery & strFilter
                End If
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the value that determines whether the generated report has been modified / not modified by user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String
            strFilter = Where_By

            ' Filter text of only whitespace counts as no filter.
            If Len(Trim(strFilter)) <> 0 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            'Function returns String if fields are selected or not
            Dim strField As String
            strField = Select_Statement

            ' Column text of only whitespace counts as not customized.
            If Len(Trim(strField)) <> 0 Then
                Return True
            Else
                Return False
            End If


        End Get
    End Property

    ''' <summary>
    ''' variable for setting the value .. which holds the errorlog path ..
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Private mstrErrorLogFilePath As String
    Public Property ErrorLogFilePath() As String
        Get
            Return mstrErrorLogFilePath
        End Get
        Set(ByVal value As String)
            mstrErrorLogFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' This is the implementing code for the interface published here 
    ''' </summary>
    ''' <param name="strStatus"></param>
    ''' <param name="blnRefreshData"></param>
    ''' <param name="lngWndHandle"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strDomainName"></param>
    ''' <param name="strReportName"></param>
    ''' <param name="blnFormClosed"></param>
    ''' <param name="strUserName"> </param>
    ''' <param name="strPassWord"> </param>
    ''' <param name="lstVM"></param>
    ''' <param name="blnHostResources"></param>
    ''' <param name="strTaskName"></param>
    ''' <param name="iScanOption"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, ByVal strHostName As String, ByVal strDomainName As String, ByVal strReportName As String, ByRef blnFormClosed As Boolean, ByVal strUserName As String, ByVal strPassWord As String, ByVal lstVM As List(Of String), ByVal blnHostResources As Boolean, ByVal strTaskName As String, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        'new parameter added as strScanProfileName

        ' Code run on error
        On Error GoTo ErrHandlerClause
        Dim vMonitor As Hyper_V_Suite_Monitor_DataCom.VMMonitor
        Dim strConnection As String = ""
        Dim strResource As String
        Dim strCollectionKey As String
        Dim strSchFile As String = ""

        ' If the handler block below raises, the function returns this value. Once that block
        ' completes, Collect is set to True regardless of the handle.
        If lngWndHandle > 0 Then
            Collect = True 'continue with data collection
        Else
            Collect = False 'do not continue if the background problem collection is stopped by the user
        End If

        With objDataHandler
            strResource = objDataHandler.GStr_Resource
            ' An empty resource falls back to the DataCollector database.
            If String.IsNullOrEmpty(strResource) Then
                strResource = "DataCollector"
            End If
            strCollectionKey = objDataHandler.CollectionKey
            ' Access reads the schedule from ScheduleMonitor.lst in the current path. SQL Server
            ' uses the MonitorSchedule database and a connection for the resource. Any other
            ' backend leaves both strings empty.
            If BackEndDatabase = eBackEndDatabase.eAccess Then
                strSchFile = CurrentPath("ScheduleMonitor.lst")
            ElseIf BackEndDatabase = eBackEndDatabase.eSQL Then
                strConnection = objDataHandler.SingleSQLDbName(strResource)
                strSchFile = objDataHandler.SingleSQLDbName("MonitorSchedule")
            End If

        End With
        Collect = True

        vMonitor = New Hyper_V_Suite_Monitor_DataCom.VMMonitor
        vMonitor.ErrorLogFilePath = Me.ErrorLogFilePath
        vMonitor.CollectData(strCollectionKey, strResource, strCollectionKey, strConnection, iScanOption, blnRefreshData, lngWndHandle, strHostName, strDomainName, strReportName, blnFormClosed, strUserName, strPassWord, strSchFile, blnHostResources, lstVM, strTaskName, strScanProfileName)
        vMonitor = Nothing

' This label is reached both by falling through after a normal run and by Resume after an error.
' Resume also clears the error state.
ErrHandler:
        vMonitor = Nothing
        Exit Function

ErrHandlerClause:
        ' After logging, the error is not raised to the caller, and the function returns whatever
        ' Collect held when the error occurred.
        WriteToLogFile(Me.ErrorLogFilePath, Err.Number, Err.Description, cs_CallerTypeName, "Collect", "")
        'vs19453 on (file scheduled in windows ) get error and status not visible on vxrail host hence resuming logging and continueing the program
        Resume ErrHandler

    End Function


    ''' <summary>
    ''' Collects performance counters for a host and its VMs through the data-access VMMonitor.
    ''' Unlike Collect, the resource here is always DataCollector, and errors are only logged, never
    ''' raised to the caller.
    ''' </summary>
    Public Sub CollectDataofPerformanceCounter(ByVal strTaskName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lstVM As List(Of String), ByVal lstCounterPath As List(Of String), ByVal lstCounterInstance As List(Of Hyper_V_Suite_Common.CounterInstance), ByVal CounterCategory As Dictionary(Of String, String), ByVal lstVMSummaryCounter As List(Of String))
        Dim strConnection As String = ""
        Dim strResource As String = ""
        Dim strSchFile As String = ""
        Dim objVMMonitor As Hyper_V_Suite_Monitor_DataCom.VMMonitor = Nothing
        Try
            strResource = "DataCollector"
            If BackEndDatabase = eBackEndDatabase.eAccess Then
                strSchFile = CurrentPath("ScheduleMonitor.lst")
            ElseIf BackEndDatabase = eBackEndDatabase.eSQL Then
                strConnection = objDataHandler.SingleSQLDbName(strResource)
                strSchFile = objDataHandler.SingleSQLDbName("MonitorSchedule")
            End If

            objVMMonitor = New Hyper_V_Suite_Monitor_DataCom.VMMonitor
            objVMMonitor.ErrorLogFilePath = Me.ErrorLogFilePath
            objVMMonitor.CollectPerformanceCounterforHost(strTaskName, strDomainName, strConnection, strHostName, strUserName, strPassword, lstVM, lstCounterPath, lstCounterInstance, CounterCategory, lstVMSummaryCounter)
            objVMMonitor = Nothing
        Catch ex As Exception
            WriteToLogFile(Me.ErrorLogFilePath, Err.Number, ex.Message, cs_CallerTypeName, "Collect", "")
        Finally
            If Not IsNothing(objVMMonitor) Then
                objVMMonitor = Nothing
            End If
        End Try
    End Sub

End Class
