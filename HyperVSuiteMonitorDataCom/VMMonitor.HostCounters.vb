' Gathers one round of performance counter samples from a Hyper-V host through PowerShell, sorts
' them into per-category buffers, and then hands the buffers to the category store methods.
' CollectCountersFromHost runs Get-Counter, either in a plain local runspace or after opening a
' credentialed session to a remote host, and passes each sample it can match to a category on to
' StoreCounterValue. StoreCounterValue appends an AnalyzerCounter to the host or VM list chosen by
' the category value, and records instances the first time it sees them. StoreAllCounters has to
' run last: it writes every non-empty list and then clears them all, so each round starts from
' empty class-level buffers.
Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Security
Imports Hyper_V_Suite_Common

Partial Public Class VMMonitor
    Inherits DataCollectionBase

    ''' <summary>
    ''' Collects and saves one batch of counters from the host named in InothstNmValue.
    ''' InothstCountr holds the counter paths to request. InothstNetAdptr maps a category name (key)
    ''' to a category value such as "Host Memory" (value), which tells StoreCounterValue where to
    ''' file the sample. Failures are logged, not thrown. A failed Get-Counter just leaves the
    ''' output empty. Any other exception skips StoreAllCounters, so samples already buffered wait
    ''' for the next call's StoreAllCounters.
    ''' </summary>
    Private Sub CollectCountersFromHost(ByVal InothstNmValue As String, ByVal InothstCountr As List(Of String), ByVal InresultCounterInstance As List(Of CounterInstance), ByVal IsinothstTrueorFalse As Boolean, ByVal InothstDmName As String, ByVal InothstPassword As String, ByVal InothstBNameValue As List(Of String), ByVal InothstNetAdptr As Dictionary(Of String, String), ByVal InChartOBJcategory As String)
        Dim opwnd As PSCredential
        Dim orun As Runspaces.Runspace = Nothing
        Dim oPSOutput As Collection(Of PSObject)
        Dim ocmd As PSCommand
        Dim opowerShell As PowerShell
        Dim oSessions As Collection(Of PSSession)
        oSessions = New Collection(Of PSSession)()
        Dim opass As SecureString = New SecureString()
        oPSOutput = New Collection(Of PSObject)()
        opowerShell = Nothing
        Try
            Try

                ' The machine's own name, or the flag set to True, takes this local path, where
                ' Get-Counter runs under the current process identity with no credentials. Every
                ' other host goes through the credentialed branch below.
                If (InothstNmValue = System.Environment.MachineName Or CBool(IsinothstTrueorFalse) = True) Then
                    orun = RunspaceFactory.CreateRunspace()
                    opowerShell = PowerShell.Create()
                    ocmd = New PSCommand()
                    orun.Open()
                    ocmd.AddCommand("Get-Counter")
                    ocmd.AddParameter("ComputerName", InothstNmValue)
                    ocmd.AddParameter("Counter", InothstCountr)
                    opowerShell.Commands = ocmd
                    opowerShell.Runspace = orun
                    Try
                        ' An Invoke failure is logged and oPSOutput keeps its empty collection, so
                        ' the loop below then does nothing.
                        oPSOutput = opowerShell.Invoke()
                    Catch ex As Exception
                        WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetcounterFromHost-PowerShell Invoke", "")
                    End Try

                    ' Each output object is one Get-Counter sample set. Its TimeStamp becomes the
                    ' GeneratedDateTime of every counter stored from it, and its CounterSamples
                    ' array is read late-bound.
                    For Each result In oPSOutput
                        Dim OGeneratedDateTime = result.Properties("TimeStamp").Value
                        Dim counterSamples = result.Properties("CounterSamples").Value
                        If (counterSamples.Length > 0) Then
                            For Each item In counterSamples
                                ' GetCounterName returns the performance object without its
                                ' instance. For example, "\\hv01\processor(0)\% processor time"
                                ' gives "processor", and a path with no host part gives an empty
                                ' string.
                                Dim InstanceName As String = GetCounterName(item.Path)
                                ' The first dictionary entry that matches claims the sample and
                                ' Exit For ends the search. A sample is therefore stored at most
                                ' once, samples matching no key are dropped, and dictionary order
                                ' decides between overlapping keys.
                                For Each Ocouners In InothstNetAdptr
                                    If String.IsNullOrEmpty(InstanceName) Then
                                        Dim icounternames As String = item.Path
                                        ' With no parsed object name, the fallback is a
                                        ' case-insensitive substring test of the key against the
                                        ' whole path. This is looser than the test below: a key
                                        ' "memory" matches any path containing that word anywhere.
                                        If icounternames.ToLower.Contains(Ocouners.Key.ToLower) Then
                                            ' The arguments are the full path, the sample's own
                                            ' instance name, its cooked value, the category value
                                            ' that picks the buffer, and the key, which is stored
                                            ' as the category name.
                                            StoreCounterValue(item.Path, item.InstanceName, item.CookedValue, Ocouners.Value, Ocouners.Key, OGeneratedDateTime)
                                            Exit For
                                        End If
                                    Else
                                        ' With a parsed name, the key must equal it apart from
                                        ' case. So "processor" matches a key "Processor" but not
                                        ' "Processor Information".
                                        If String.Equals(InstanceName, Ocouners.Key, StringComparison.InvariantCultureIgnoreCase) Then
                                            StoreCounterValue(item.Path, item.InstanceName, item.CookedValue, Ocouners.Value, Ocouners.Key, OGeneratedDateTime)
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                Else

                    ' The plain-text password is copied one character at a time into a
                    ' SecureString, because PSCredential takes the password only in that form.
                    For Each cha In InothstPassword
                        opass.AppendChar(cha)
                    Next

                    opwnd = New PSCredential(InothstDmName, CType(opass, SecureString))
                    orun = RunspaceFactory.CreateRunspace()
                    opowerShell = PowerShell.Create()
                    ocmd = New PSCommand()
                    ' New-PSSession opens a session to the host with these credentials in the same
                    ' runspace. Its result is kept in oSessions, while the Get-Counter call that
                    ' follows addresses the host by ComputerName.
                    ocmd.AddCommand("New-PSSession")
                    ocmd.AddParameter("ComputerName", InothstNmValue)
                    ocmd.AddParameter("Credential", opwnd)
                    opowerShell.Commands = ocmd
                    orun.Open()
                    opowerShell.Runspace = orun
                    ' This Invoke has no local Try. A failed session goes straight to the catch
                    ' that logs "GetcounterFromHost-PowerShell", and StoreAllCounters is not
                    ' called.
                    oSessions = opowerShell.Invoke(Of PSSession)()

                    ' A new PSCommand replaces the session command on the same PowerShell object,
                    ' so the runspace and the error stream are shared by both calls.
                    ocmd = New PSCommand()
                    ocmd.AddCommand("Get-Counter")
                    ocmd.AddParameter("ComputerName", InothstNmValue)
                    ocmd.AddParameter("Counter", InothstCountr)
                    opowerShell.Commands = ocmd
                    Try
                        oPSOutput = opowerShell.Invoke()
                    Catch ex As Exception
                        WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetcounterFromHost-PowerShell Invoke", "")

                    End Try

                    ' Non-terminating errors, such as a counter path the host does not know, land
                    ' in the Error stream instead of throwing. This stream also holds errors from
                    ' New-PSSession, since both commands ran on this object. Each record is
                    ' logged, and the samples that did come back are still processed.
                    If opowerShell.Streams.[Error].Count > 0 Then
                        For Each o As ErrorRecord In opowerShell.Streams.[Error]

                            WriteToLogFile(ErrorLogFilePath, Err.Number, o.Exception.Message, "DataCollection-MonitorInfo", "GetcounterFromHost-PowerShell Stream error", "")
                        Next
                    End If

                    ' The matching is the same as in the local branch, except that the empty-name
                    ' test goes through ISEmpty.
                    For Each result In oPSOutput
                        Dim OGeneratedDateTime = result.Properties("TimeStamp").Value
                        Dim counterSamples = result.Properties("CounterSamples").Value
                        If (counterSamples.Length > 0) Then
                            For Each item In counterSamples
                                Dim InstanceName As String = GetCounterName(item.Path)
                                For Each Ocouners In InothstNetAdptr
                                    If ISEmpty(InstanceName) Then
                                        Dim icounternames As String = item.Path
                                        If icounternames.ToLower.Contains(Ocouners.Key.ToLower) Then
                                            StoreCounterValue(item.Path, item.InstanceName, item.CookedValue, Ocouners.Value, Ocouners.Key, OGeneratedDateTime)
                                            Exit For
                                        End If
                                    Else
                                        If String.Equals(InstanceName, Ocouners.Key, StringComparison.InvariantCultureIgnoreCase) Then
                                            StoreCounterValue(item.Path, item.InstanceName, item.CookedValue, Ocouners.Value, Ocouners.Key, OGeneratedDateTime)
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
                ' Save to DB
                StoreAllCounters(InChartOBJcategory)
            Catch ex As Exception
                ' This catches failures inside either branch, such as a failed New-PSSession or a
                ' late-bound property that is missing from an output object.
                WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetcounterFromHost-PowerShell", "")
            End Try
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetcounterFromHost", "")

        Finally
            ' Cleanup of the runspace and the PowerShell object created by whichever branch ran.
            ' Clearing oPSOutput drops the sample objects from this round.
            orun.Close()
            orun.Dispose()
            ocmd = Nothing
            opowerShell.Dispose()
            oPSOutput.Clear()
            oPSOutput = Nothing
            oSessions = Nothing
            orun = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Extracts the performance object name, without its instance, from a counter path.
    ''' CollectCountersFromHost compares the result against its category keys.
    ''' </summary>
    Private Function GetCounterName(ByVal ImyCounterName As String) As String
        Dim oPosition As Integer
        Dim oRawCounterName As String
        Dim oDecodedCounterName As String = ""
        Try

            ' The regex keeps only the root of the path. For "\\hv01\processor(0)\% processor
            ' time" it matches "\\hv01\processor(0)". For a path with no host, such as
            ' "\processor(0)\% processor time", only the second alternative matches, giving just
            ' "\".
            Dim ystr As String
            ' The root of the sample path as a network path, as Windows' Path.GetPathRoot gives it
            ' (Mono on Linux does not split at backslashes), so the root keeps the host and the
            ' object with its instance.
            oRawCounterName = Text.RegularExpressions.Regex.Match(ImyCounterName, "^\\\\[^\\]*(\\[^\\]*)?|^\\").Value 'Eg: \Processor(0)\% Processor Time
            ' Removing the double backslash leaves "hv01\processor(0)", or a lone "\" in the
            ' host-less case.
            oRawCounterName = oRawCounterName.Replace("\\", "")
            oPosition = oRawCounterName.IndexOf("\")
            ' Takes the text after the first backslash, e.g. "processor(0)". For the lone "\" the
            ' position is 0 and the length is 0, so the result is empty and the caller switches to
            ' substring matching. With no backslash at all (a bare "\\hv01"), IndexOf gives -1 and
            ' the whole "hv01" is kept.
            ystr = oRawCounterName.Substring(oPosition + 1, oRawCounterName.Length - oPosition - 1) 'Eg: Processor(0)

            ' Cuts at the first parenthesis to drop the instance, so "processor(0)" becomes
            ' "processor". Names with no instance are kept whole.
            If ystr.Contains("(") Then
                oPosition = ystr.IndexOf("(")
                oDecodedCounterName = ystr.Substring(0, oPosition)
            Else
                oDecodedCounterName = ystr
            End If

        Catch ex As Exception
            ' On any exception the error is logged and oDecodedCounterName is returned as it
            ' stands, initially empty. An empty result sends the caller to path matching.
            WriteToLog(Err.Number, ex.Message, "DataCollection-MonitorInfo", "GetCounterName")
        End Try
        Return oDecodedCounterName
    End Function

    ''' <summary>
    ''' Builds one AnalyzerCounter from a sample and appends it to the class-level list chosen by
    ''' tmpCategoryValue. When the sample has an instance name, that instance is also recorded once
    ''' in the matching instance list or map. StoreAllCounters later reads and clears all of these.
    ''' </summary>
    Private Sub StoreCounterValue(ByVal tmpCounterName As String, ByVal tmpInstanceName As String, ByVal tmpCounterValue As Double, ByVal tmpCategoryValue As String, ByVal tmpCategoryname As String, ByVal tmpGeneratedOn As Date)
        ' matchContext carries the instance and category into IsSameCounter. That method is used
        ' below as a Where predicate to check whether an instance list already holds this
        ' instance.
        Dim matchContext As New CounterMatchContext()
        matchContext.TargetInstance = tmpInstanceName
        matchContext.CategoryName = tmpCategoryname
        Dim imperfDets As New AnalyzerCounter
        Try
            ' The stored counter name is the last path segment, e.g. "\\hv01\memory\available
            ' mbytes" gives "available mbytes".
            Dim dataPos As Integer = tmpCounterName.LastIndexOf("\")
            Dim tmpInstanceCounterName As String = tmpCounterName.Substring(dataPos + 1)

            ' Dots are removed, so "avg. disk queue length" is stored as "avg disk queue length".
            If (tmpInstanceCounterName.Contains(".")) Then
                tmpInstanceCounterName = tmpInstanceCounterName.Replace(".", "")
            End If

            ' The category value from the caller's dictionary picks the list. Any value outside
            ' these eight cases stores nothing.
            Select Case tmpCategoryValue
                Case "Host Memory"
                    'MEMORY
                    imperfDets.CounterName = tmpInstanceCounterName
                    imperfDets.CounterValue = tmpCounterValue
                    imperfDets.HostName = HostName
                    imperfDets.InstanceName = tmpInstanceName
                    imperfDets.GeneratedDateTime = tmpGeneratedOn
                    imperfDets.CounterCategory = tmpCategoryname
                    HostMemoryCounters.Add(imperfDets)
                    If Not (IsNothing(tmpInstanceName)) Then
                        Exit Sub
                    End If

                Case "Host Processor"
                    'PROCESOR(s)
                    imperfDets.CounterName = tmpInstanceCounterName
                    imperfDets.CounterValue = tmpCounterValue
                    imperfDets.HostName = HostName
                    imperfDets.InstanceName = tmpInstanceName
                    imperfDets.GeneratedDateTime = tmpGeneratedOn
                    imperfDets.CounterCategory = tmpCategoryname
                    HostProcessorCounters.Add(imperfDets)
                    'Added for Getting Recommendation Details
                    If Not (IsNothing(tmpInstanceName)) Then
                        ' Host processor instances are added to CounterInstances once per pair
                        ' that IsSameCounter treats as the same. A sample with a Nothing instance
                        ' name is still kept as a counter but not recorded as an instance.
                        Dim locHostCounter = CounterInstances.Where(AddressOf matchContext.IsSameCounter).ToList()

                        If locHostCounter.Count <= 0 Then
                            CounterInstances.Add(New CounterInstance With {.InstanceName = tmpInstanceName, .CounterCategory = tmpCategoryname})
                        End If

                        Exit Sub
                    End If
                Case "Host Network"
                    'NIC CARDS
                    imperfDets.CounterName = tmpInstanceCounterName
                    imperfDets.CounterValue = tmpCounterValue
                    imperfDets.HostName = HostName
                    imperfDets.InstanceName = tmpInstanceName
                    imperfDets.GeneratedDateTime = tmpGeneratedOn
                    imperfDets.CounterCategory = tmpCategoryname
                    HostNetworkCounters.Add(imperfDets)
                    'Added for Getting Recommendation Details
                    If Not (IsNothing(tmpInstanceName)) Then
                        ' Each instance reports several counters per round. The ContainsKey check
                        ' keeps Add from throwing on the second one, and the stored value here is
                        ' always "Host Network".
                        If Not HostNetworkInstanceMap.ContainsKey(tmpInstanceName) Then
                            HostNetworkInstanceMap.Add(tmpInstanceName, tmpCategoryValue)
                        End If
                        Exit Sub
                    End If
                Case "Host Storage"
                    'HDD (Storage)
                    imperfDets.CounterName = tmpInstanceCounterName
                    imperfDets.CounterValue = tmpCounterValue
                    imperfDets.HostName = HostName
                    imperfDets.InstanceName = tmpInstanceName
                    imperfDets.GeneratedDateTime = tmpGeneratedOn
                    imperfDets.CounterCategory = tmpCategoryname
                    HostStorageCounters.Add(imperfDets)
                    'Added for Getting Recommendation Details
                    If Not (IsNothing(tmpInstanceName)) Then
                        ' Storage instances go the same way into HostCounterVariables, keyed by
                        ' instance name with the value "Host Storage".
                        If Not HostCounterVariables.ContainsKey(tmpInstanceName) Then
                            HostCounterVariables.Add(tmpInstanceName, tmpCategoryValue)
                        End If
                        Exit Sub
                    End If
                Case "VM Memory"
                    ' A VM sample goes to the first name in _vmNames that appears anywhere in the
                    ' path, ignoring case. A name contained in another (say "web" and "web2") can
                    ' claim the other's samples, so list order matters. A path naming no known VM
                    ' is dropped.
                    For Each str As String In _vmNames
                        'VM Memory
                        If (tmpCounterName.ToLower.Contains(str.ToLower)) Then
                            imperfDets.VMName = str
                            imperfDets.CounterName = tmpInstanceCounterName
                            imperfDets.CounterValue = tmpCounterValue
                            imperfDets.HostName = HostName
                            imperfDets.InstanceName = tmpInstanceName
                            imperfDets.GeneratedDateTime = tmpGeneratedOn
                            imperfDets.CounterCategory = tmpCategoryname
                            VMMemoryCounters.Add(imperfDets)
                            'Added for Getting Recommendation Details
                            If Not (IsNothing(tmpInstanceName)) Then
                                ' Instances of VM memory samples are recorded in
                                ' HostMemoryInstances, once per pair that IsSameCounter treats as
                                ' the same.
                                Dim locVMCounter = HostMemoryInstances.Where(AddressOf matchContext.IsSameCounter).ToList()

                                If locVMCounter.Count <= 0 Then
                                    HostMemoryInstances.Add(New CounterInstance With {.InstanceName = tmpInstanceName, .CounterCategory = tmpCategoryname})
                                End If
                            End If

                            ' Leaving the loop after the first match keeps a sample from being
                            ' stored under a second VM name.
                            Exit For
                        End If
                    Next

                Case "VM Processor"
                    For Each str As String In _vmNames
                        'VM Processor
                        If (tmpCounterName.ToLower.Contains(str.ToLower)) Then
                            imperfDets.VMName = str
                            imperfDets.CounterName = tmpInstanceCounterName
                            imperfDets.CounterValue = tmpCounterValue
                            imperfDets.HostName = HostName
                            imperfDets.InstanceName = tmpInstanceName
                            imperfDets.GeneratedDateTime = tmpGeneratedOn
                            imperfDets.CounterCategory = tmpCategoryname
                            VMProcessorCounters.Add(imperfDets)
                            'Added for Getting Recommendation Details
                            If Not (IsNothing(tmpInstanceName)) Then
                                ' Instances of VM processor samples are recorded in
                                ' HostProcessorInstances.
                                Dim locVMCounter = HostProcessorInstances.Where(AddressOf matchContext.IsSameCounter).ToList()
                                If locVMCounter.Count <= 0 Then

                                    HostProcessorInstances.Add(New CounterInstance With {.InstanceName = tmpInstanceName, .CounterCategory = tmpCategoryname})
                                End If
                            End If

                            Exit For
                        End If
                    Next
                Case "VM Network"
                    For Each str As String In _vmNames
                        'VM Network
                        If (tmpCounterName.ToLower.Contains(str.ToLower)) Then
                            imperfDets.VMName = str
                            imperfDets.CounterName = tmpInstanceCounterName
                            imperfDets.CounterValue = tmpCounterValue
                            imperfDets.HostName = HostName
                            imperfDets.InstanceName = tmpInstanceName
                            imperfDets.GeneratedDateTime = tmpGeneratedOn
                            imperfDets.CounterCategory = tmpCategoryname
                            VMNetworkCounters.Add(imperfDets)
                            'Added for Getting Recommendation Details
                            If Not (IsNothing(tmpInstanceName)) Then
                                ' Instances of VM network samples are recorded in
                                ' HostNetworkInstances.
                                Dim locVMCounter = HostNetworkInstances.Where(AddressOf matchContext.IsSameCounter).ToList()
                                If locVMCounter.Count <= 0 Then

                                    HostNetworkInstances.Add(New CounterInstance With {.InstanceName = tmpInstanceName, .CounterCategory = tmpCategoryname})
                                End If
                            End If

                            Exit For
                        End If
                    Next
                Case "VM Storage"
                    For Each str As String In _vmNames
                        'VM Storage
                        If (tmpCounterName.ToLower.Contains(str.ToLower)) Then
                            imperfDets.VMName = str
                            imperfDets.CounterName = tmpInstanceCounterName
                            imperfDets.CounterValue = tmpCounterValue
                            imperfDets.HostName = HostName
                            imperfDets.InstanceName = tmpInstanceName
                            imperfDets.GeneratedDateTime = tmpGeneratedOn
                            imperfDets.CounterCategory = tmpCategoryname
                            VMStorageCounters.Add(imperfDets)
                            'Added for Getting Recommendation Details
                            If Not (IsNothing(tmpInstanceName)) Then
                                ' Instances of VM storage samples are recorded in
                                ' VMStorageInstances.
                                Dim locVMCounter = VMStorageInstances.Where(AddressOf matchContext.IsSameCounter).ToList()
                                If locVMCounter.Count <= 0 Then

                                    VMStorageInstances.Add(New CounterInstance With {.InstanceName = tmpInstanceName, .CounterCategory = tmpCategoryname})
                                End If
                            End If

                            ' Exit Sub ends the method here and has the same effect as Exit For in
                            ' the other VM cases, since nothing follows the Select.
                            Exit Sub
                        End If
                    Next
            End Select

        Catch ex As Exception
            ' A failure is logged and only this sample is lost. The caller goes on with the next
            ' sample.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "SaveCounterValueToChartCollection", "")
        Finally
            ' Clearing the local reference does not affect the object already added to a list.
            imperfDets = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes each buffered category through its own store method, passing the caller's category
    ''' string on. It then empties every buffer so the next round starts clean.
    ''' </summary>
    Private Sub StoreAllCounters(ByVal ochartType As String)
        Try
            'MEMORY
            If HostMemoryCounters.Count > 0 Then
                ' Each store method runs only when its list has samples, so a category that
                ' matched nothing in this round is skipped.
                StoreMemoryPerformanceCounterForHost(ochartType)
            End If
            'PROCESSOR
            If HostProcessorCounters.Count > 0 Then
                StoreProcessorPerformanceCounterForHost(ochartType)
            End If
            'NIC CARDS
            If HostNetworkCounters.Count > 0 Then
                StoreNetworkPerformanceCounterForHost(ochartType)
            End If
            'HDD (STORAGE)
            If HostStorageCounters.Count > 0 Then
                StoreStoragePerformanceCounterForHost(ochartType)
            End If
            ' The VM store methods run only while VM names are known. With no names,
            ' StoreCounterValue could not have filled these lists anyway.
            If _vmNames.Count > 0 Then
                'VM MEMORY
                If VMMemoryCounters.Count > 0 Then
                    StoreMemoryCounters(ochartType)
                End If
                'VM PROCESSOR
                If VMProcessorCounters.Count > 0 Then
                    StoreProcessorCounters(ochartType)
                End If
                'VM NETWORK
                If VMNetworkCounters.Count > 0 Then
                    StoreNetworkCounters(ochartType)
                End If
                'VM STORAGE
                If VMStorageCounters.Count > 0 Then
                    StoreStorageCounters(ochartType)
                End If

            End If
        Catch ex As Exception
            ' A failure in one store method skips the ones after it, and their samples are then
            ' lost when the Finally clears the lists.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, "DataCollection-MonitorInfo", "StoreAllPerformanceCounterIntoDatabase", "")
        Finally
            ' The Finally clears every buffer even after a failure, so a failed write is not
            ' repeated next round. HostInstanceMap is cleared here, although this file never fills
            ' it.
            HostMemoryCounters.Clear()
            HostInstanceMap.Clear()
            HostProcessorCounters.Clear()
            CounterInstances.Clear()
            HostNetworkCounters.Clear()
            HostNetworkInstanceMap.Clear()
            HostStorageCounters.Clear()
            HostCounterVariables.Clear()
            VMMemoryCounters.Clear()
            HostMemoryInstances.Clear()
            VMProcessorCounters.Clear()
            HostProcessorInstances.Clear()
            VMNetworkCounters.Clear()
            HostNetworkInstances.Clear()
            VMStorageCounters.Clear()
            VMStorageInstances.Clear()
        End Try
    End Sub
End Class
