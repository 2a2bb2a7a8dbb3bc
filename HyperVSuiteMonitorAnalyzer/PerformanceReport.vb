' Wraps the data-access PerformanceReport from Hyper_V_Suite_Monitor_DataCom behind a
' COM-creatable class that callers fill through properties. The order of calls is: set
' GObj_DataHandler, set the host, VM, counter and list properties, then call Collect. Collect
' writes host, task and path into the shared DataHandler and works out the two database names. It
' then copies every setting onto a new data-access object, runs CollectData and copies Valuelist
' and CounterInstance back. A new data-access object is made on each call, so nothing carries over
' between collections except what this class's properties keep.
Imports Hyper_V_Suite_Common
Imports VMMonitor_NET


<System.Runtime.InteropServices.ProgId("PerformanceReports_NET.PerformanceReports")> _
Public Class PerformanceReport
    ''' <summary>
    ''' Passed to WriteToLog as the caller type, so errors logged from Collect are filed under this
    ''' class name.
    ''' </summary>
    Private Const cs_CallerTypeName As String = "PerformanceReports"
    ''' <summary>
    ''' Hands this report's settings to the data-access PerformanceReport and runs its collection
    ''' for the given report, compare field, instance, type and date range. It then copies the
    ''' values and counter instances back. GObj_DataHandler must be set first. With no handler, the
    ''' first handler access throws, the Catch logs it, Valuelist keeps its old value and Collect
    ''' returns False.
    ''' </summary>
    Public Function Collect(ByVal strReportName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal strReportType As String, ByVal StartDate As Date, ByVal EndDate As Date) As Boolean


        Dim objPerformanceReports As Hyper_V_Suite_Monitor_DataCom.PerformanceReport
        Dim strPerformanceReportsDbName As String = ""
        Dim strDataCollectorDbName As String = ""
        Try
            objPerformanceReports = New Hyper_V_Suite_Monitor_DataCom.PerformanceReport
            ' The handler keeps the host, task and path values after Collect returns, so any other
            ' code sharing the same DataHandler sees them too.
            With objDataHandler
                objDataHandler.GStr_Host = Me.HostName
                objDataHandler.GstrTaskName = Me.TaskName
                objDataHandler.GStr_Path = CurrentPath()
                ' IIf evaluates both branches before choosing, so DbName and SingleSQLDbName are
                ' both called on every run, and an exception from either ends Collect. The Access
                ' backend keeps the DbName result and any other backend keeps the SingleSQLDbName
                ' result.
                strPerformanceReportsDbName = IIf(BackEndDatabase = eBackEndDatabase.eAccess, objDataHandler.DbName("PerformanceReports"), objDataHandler.SingleSQLDbName("PerformanceReports"))
                strDataCollectorDbName = IIf(BackEndDatabase = eBackEndDatabase.eAccess, objDataHandler.DbName("DataCollector"), objDataHandler.SingleSQLDbName("DataCollector"))
            End With
            ' Every setting must be copied before CollectData runs, because the data-access object
            ' is new and starts with none of this object's state.
            objPerformanceReports.HostName = Me.HostName
            objPerformanceReports.VMName = Me.VMName
            objPerformanceReports.ISFromVM = Me.ISFromVM
            objPerformanceReports.Counters = Me.Counters
            objPerformanceReports.CounterInstance = Me.CounterInstance
            objPerformanceReports.TaskName = Me.TaskName
            objPerformanceReports.lstHost = Me.lstHost
            objPerformanceReports.lstVM = Me.lstVM
            objPerformanceReports.lstReport = Me.lstReport
            objPerformanceReports.SelectedCounterCategory = Me.SelectedCounterCategory
            ' Both database names go in with the date range, so one call can read the stored
            ' report data and the collected counter data.
            objPerformanceReports.CollectData(strReportName, strCompareField, strInstanceName, strReportType, strPerformanceReportsDbName, strDataCollectorDbName, StartDate, EndDate)
            ' Results are read back only after CollectData returns. They replace this object's
            ' Valuelist and CounterInstance, so callers read the outcome from these properties.
            Me.Valuelist = objPerformanceReports.Valuelist
            Me.CounterInstance = objPerformanceReports.CounterInstance
            ' True: the report was collected; False: the user cancelled it, or it failed.
            Collect = Not objPerformanceReports.ReportCollectionCanceled
        Catch ex As Exception
            ' Inside a Catch, Err.Number still reflects the caught exception. The function's
            ' return value is never assigned on this path, so it keeps its default of False.
            WriteToLog(Err.Number, ex.Message, cs_CallerTypeName, "Collect")
        End Try
    End Function
    ''' <summary>
    ''' Passed straight through to the data-access object's lstReport during Collect. Nothing in
    ''' this class reads it otherwise.
    ''' </summary>
    Public Property lstReport() As Dictionary(Of String, String)
        Get
            Return lstRep
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            lstRep = value

        End Set
    End Property

    Private lstRep As Dictionary(Of String, String)

    ''' <summary>
    ''' Write-only. CType throws InvalidCastException if the value is not a DataHandler, and then
    ''' objDataHandler keeps its previous value.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            objDataHandler = CType(value, DataHandler)
        End Set
    End Property

    ' HOST VALUE TO COMPARE
    Public Property Valuelist() As List(Of KeyValuePair(Of String, Double))
        Get
            ' Holds one string label paired with a Double for each value, as returned by the last
            ' successful Collect.
            Return objValuelist
        End Get
        Set(ByVal value As List(Of KeyValuePair(Of String, Double)))
            objValuelist = value
        End Set
    End Property

    Public Property HostName() As String
        Get
            Return mstrHostName
        End Get
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    Public Property VMName() As String
        Get
            Return mstrVMName
        End Get
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property


    Public Property ISFromVM() As Boolean
        Get
            Return mblnISFromVM
        End Get

        Set(ByVal value As Boolean)
            mblnISFromVM = value
        End Set
    End Property

    Public Property Counters() As Dictionary(Of String, String)
        Get
            Return mdictIndividualCounters

        End Get
        Set(ByVal value As Dictionary(Of String, String))

            mdictIndividualCounters = value
        End Set
    End Property

    ''' <summary>
    ''' Goes into Collect and is replaced on the way out, so the list a caller set may not be the
    ''' one it gets back.
    ''' </summary>
    Public Property CounterInstance() As List(Of Hyper_V_Suite_Common.CounterInstance)
        Get
            Return mcounterinstance
        End Get
        Set(ByVal value As List(Of Hyper_V_Suite_Common.CounterInstance))
            mcounterinstance = value
        End Set
    End Property

    Public Property TaskName() As String

        Get
            Return mstrTaskName
        End Get
        Set(ByVal value As String)
            mstrTaskName = value
        End Set
    End Property

    Public Property lstHost() As List(Of Hyper_V_Suite_Common.PerformanceCollection)
        Get
            Return mlsthosts

        End Get
        Set(ByVal value As List(Of Hyper_V_Suite_Common.PerformanceCollection))

            mlsthosts = value
        End Set
    End Property

    Public Property lstVM() As List(Of Hyper_V_Suite_Common.PerformanceCollection)
        Get
            Return mlstVM

        End Get
        Set(ByVal value As List(Of Hyper_V_Suite_Common.PerformanceCollection))

            mlstVM = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented, with no backing field of its own, and forwarded unchanged to the
    ''' data-access object.
    ''' </summary>
    Public Property SelectedCounterCategory() As String


    ''' <summary>
    ''' Assigned only through GObj_DataHandler. It stays Nothing until that setter runs.
    ''' </summary>
    Private objDataHandler As DataHandler
    Private objValuelist As List(Of KeyValuePair(Of String, Double))
    Private mstrHostName As String
    Private mstrVMName As String
    Private mblnISFromVM As Boolean
    Private mdictIndividualCounters As Dictionary(Of String, String)
    Private mcounterinstance As List(Of Hyper_V_Suite_Common.CounterInstance)

    Private mstrTaskName As String
    Private mlsthosts As List(Of Hyper_V_Suite_Common.PerformanceCollection)
    Private mlstVM As List(Of Hyper_V_Suite_Common.PerformanceCollection)
End Class
