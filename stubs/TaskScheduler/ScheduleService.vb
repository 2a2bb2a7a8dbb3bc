' Stand-in for the Windows Task Scheduler service ("Schedule.Service"): connect, the root folder,
' look a task up, delete it, and a registered task's State and Stop. Tasks are the files of
' TaskStore, all in the root folder "\". Only the members that the suite calls are here.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Schedule.Service")>
Public Class TaskService
    Public Sub Connect()
        TaskStore.Folder()
    End Sub

    Public Function GetFolder(ByVal strPath As String) As TaskFolder
        Return New TaskFolder
    End Function
End Class

Public Class TaskFolder
    ''' <summary>The task at that path ("\name"); throws when there is none, as Windows does.</summary>
    Public Function GetTask(ByVal strPath As String) As RegisteredTask
        Dim objTask As ScheduledTask = TaskStore.Load(strPath)
        If objTask Is Nothing Then Throw New FileNotFoundException("The system cannot find the file specified.", strPath)
        Return New RegisteredTask(objTask.Name)
    End Function

    Public Sub DeleteTask(ByVal strName As String, ByVal intFlags As Integer)
        If TaskStore.Load(strName) Is Nothing Then Throw New FileNotFoundException("The system cannot find the file specified.", strName)
        TaskStore.Delete(strName)
    End Sub
End Class

Public Class RegisteredTask
    Public ReadOnly Name As String

    Public Sub New(ByVal strName As String)
        Name = strName
    End Sub

    ''' <summary>1 disabled, 3 ready, 4 running (TASK_STATE).</summary>
    Public ReadOnly Property State As Integer
        Get
            Dim objTask As ScheduledTask = TaskStore.Load(Name)
            If Not objTask.Enabled Then Return 1
            Return If(TaskStore.IsRunning(objTask), 4, 3)
        End Get
    End Property

    ''' <summary>Ends the task's running process, if any.</summary>
    Public Sub [Stop](ByVal intFlags As Integer)
        Dim objTask As ScheduledTask = TaskStore.Load(Name)
        If TaskStore.IsRunning(objTask) Then Process.GetProcessById(objTask.Pid).Kill()
    End Sub
End Class
