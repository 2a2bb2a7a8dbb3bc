Imports Hyper_V_Suite_Monitor_DataCom
Namespace Global.MonitorCounters
''' <summary>
''' Shared constants and ADO enum values used across the monitor.
''' </summary>
Module DatabaseConstants

    Public gstrAppPath As String
#Region "Module Declaration"
    Public Const DESC_ERROR_CANCELLED = "The operation was canceled by the user."
    ''' <summary>
    ''' Single-letter report status codes. These must match the values stored in the database.
    ''' </summary>
    Public Const DB_REPORT_STATUS_COLLECTED = "D"
    Public Const DB_REPORT_STATUS_CANCELLED = "C"
#End Region
#Region "Declarations that can be initialized once and used in the whole Application"
    '---------- ADO Declarations -----------
    ''' <summary>
    ''' http://msdn.microsoft.com/en-us/library/ms684402.aspx
    ''' </summary>
    ''' <remarks></remarks>
#Region "ADO Enums"
    ''' <summary>
    ''' The numbers equal ADO's CursorTypeEnum values and are passed to the COM layer as they are,
    ''' so they must not be renumbered.
    ''' </summary>
    Public Enum CursorType
        ''' <summary>
        ''' The default.  Uses a forward-only cursor.  Identical to a static cursor, 
        ''' except that you can only scroll forward through records. 
        ''' This improves performance when you need to make only one pass through a recordset.
        ''' </summary>
        ''' <remarks></remarks>
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    ''' <summary>
    ''' The numbers equal ADO's LockTypeEnum values.
    ''' </summary>
    Public Enum LockType
        ''' <summary>
        '''  Default.  Records are read-only.
        ''' </summary>
        ''' <remarks></remarks>
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum
    ''' <summary>
    ''' Database CursorLocation value
    ''' </summary>
    Public Enum CursorLocation
        ''' <summary>
        ''' The numbers equal ADO's CursorLocationEnum values; adUseClient is 3.
        ''' </summary>
        adUseNone = 1
        adUseServer = 2
        adUseClient = 3
    End Enum
    ''' <summary>
    ''' ADO's adExecuteNoRecords option, telling Execute that the command returns no rows.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128
#End Region
#End Region
    ''' <summary>
    ''' Win32 GetInputState returns nonzero when mouse or keyboard input is waiting in the calling
    ''' thread's queue.
    ''' </summary>
    Public Declare Function GetInputState Lib "user32" () As Integer
    Public Enum ConnectionStatus
        '''<summary>-1</summary>
        ConMGRConnectionStatusUnknown = -1
        '''<summary>0</summary>
        ConMGRConnectionStatusNotConnected = 0
        '''<summary>1</summary>
        ConMGRConnectionStatusConnected = 1
        '''<summary>2</summary>
        ConMGRConnectionStatusCancelled = 2
    End Enum
#Region "Enumeration"

    ''' <summary>
    '''  Scan Condition options
    ''' </summary>
    ''' <remarks>Option to Scan All or Selected or from Scan Profile</remarks>
    Public Enum ScanOption
        ''' <summary>
        ''' The stored numbers select the scan scope, so existing values must keep their meaning.
        ''' </summary>
        SCAN_OPTION_ALL = 0
        SCAN_OPTION_SELECTED = 1
        SCAN_OPTION_FROM_SCAN_PROFILE = 2
    End Enum
#End Region
End Module
End Namespace
