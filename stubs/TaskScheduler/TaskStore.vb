' Stand-in for the task store of the Windows Task Scheduler: each task is one XML file in a folder
' (environment variable HVS_TASKS_DIR, by default "HyperVSuite\Tasks" under the user's local
' application data). Main is the "run now" command: TaskScheduler.exe "<task>" starts the task's
' application with its parameters (as the current user), records the process id in the task file,
' so that the task's State is Running while that process runs, and waits for it to end (the Task
' Scheduler service, too, is the parent of the processes it starts).
Imports System.IO
Imports System.Xml.Serialization

Public Module TaskStore
    Public Function Folder() As String
        Dim strFolder As String = Environment.GetEnvironmentVariable("HVS_TASKS_DIR")
        If String.IsNullOrEmpty(strFolder) Then
            strFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HyperVSuite", "Tasks")
        End If
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>The file of a task; a path from the root folder ("\name") names the same task.</summary>
    Private Function FileOf(ByVal strName As String) As String
        Return Path.Combine(Folder(), strName.TrimStart("\"c) & ".xml")
    End Function

    ''' <summary>The task of that name, or Nothing when there is none.</summary>
    Public Function Load(ByVal strName As String) As ScheduledTask
        If Not File.Exists(FileOf(strName)) Then Return Nothing
        Using objReader As New StreamReader(FileOf(strName))
            Return CType(New XmlSerializer(GetType(ScheduledTask)).Deserialize(objReader), ScheduledTask)
        End Using
    End Function

    ''' <summary>
    ''' Writes the task beside its file and then moves it over the file, so a reader in another
    ''' process (the "run now" process records its pid while others read) never sees it half written.
    ''' </summary>
    Public Sub Save(ByVal objTask As ScheduledTask)
        Dim strFile As String = FileOf(objTask.Name)
        Using objWriter As New StreamWriter(strFile & ".tmp")
            Dim objSerializer As New XmlSerializer(GetType(ScheduledTask))
            objSerializer.Serialize(objWriter, objTask)
        End Using
        If File.Exists(strFile) Then
            File.Replace(strFile & ".tmp", strFile, Nothing)
        Else
            File.Move(strFile & ".tmp", strFile)
        End If
    End Sub

    Public Sub Delete(ByVal strName As String)
        File.Delete(FileOf(strName))
    End Sub

    ''' <summary>True while the process that "run now" started for the task runs.</summary>
    Public Function IsRunning(ByVal objTask As ScheduledTask) As Boolean
        If objTask.Pid = 0 Then Return False
        Try
            Return Not Process.GetProcessById(objTask.Pid).HasExited
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Public Function Main(ByVal args As String()) As Integer
        Dim objTask As ScheduledTask = If(args.Length = 1, Load(args(0)), Nothing)
        If objTask Is Nothing Then
            Console.Error.WriteLine("usage: TaskScheduler.exe ""<task name>"" (an existing task)")
            Return 1
        ElseIf Not objTask.Enabled Then
            Console.Error.WriteLine("The task """ & objTask.Name & """ is disabled.")
            Return 1
        End If
        ' The task holds a Windows path; here it runs from the same folder with "/" separators.
        Dim objStart As New ProcessStartInfo(objTask.ApplicationName.Replace("\"c, Path.DirectorySeparatorChar), objTask.Parameters)
        objStart.UseShellExecute = False
        Using objProcess As Process = Process.Start(objStart)
            objTask.Pid = objProcess.Id
            Save(objTask)
            Console.WriteLine("Started """ & objTask.Name & """, process " & objTask.Pid)
            objProcess.WaitForExit()
            Return objProcess.ExitCode
        End Using
    End Function
End Module
