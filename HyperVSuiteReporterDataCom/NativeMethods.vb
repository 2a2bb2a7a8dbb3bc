''' <summary>
''' Windows API entries of the Snapshots collector. The files also reach this module as modConMgr,
''' Win32API, UserInput and InputState (project imports). Under Mono user32's GetInputState comes from
''' the native stand-in libwinapi.so (stubs/WinApi/winapi.c), mapped in HyperVSuiteReporterDataCom.dll.config.
''' </summary>
Friend Module NativeMethods
    ''' <summary>
    ''' Nonzero when mouse or keyboard input is waiting in the calling thread's queue.
    ''' </summary>
    Public Declare Function GetInputState Lib "user32" () As Integer

    ''' <summary>
    ''' The state of a connection-manager connection.
    ''' </summary>
    Public Enum ConMGRConnectionStatus
        ConMGRConnectionStatusUnknown = -1
        ConMGRConnectionStatusNotConnected = 0
        ConMGRConnectionStatusConnected = 1
        ConMGRConnectionStatusCancelled = 2
    End Enum
End Module
