Imports System.Management
Imports System.Text.RegularExpressions

''' <summary>
''' The snapshot (checkpoint) members that 009's Snapshots report calls. A snapshot is named by its
''' ElementName and is an Msvm_VirtualSystemSettingData: in root\virtualization one with SettingType 5
''' and SystemName = the machine's GUID, in root\virtualization\v2 one with VirtualSystemType
''' "Microsoft:Hyper-V:Snapshot:Realized" and VirtualSystemIdentifier = the GUID. Its memory,
''' processor, network adapter and integration component settings are its related instances.
''' Values the snapshot does not hold leave the ByRef arguments as they were.
''' </summary>
Partial Public Class VMSummaryInformation

    Private Const SNAPSHOT_TYPE_V2 As String = "Microsoft:Hyper-V:Snapshot:Realized"

    ''' <summary>
    ''' The snapshots of the machine, or Nothing when it has none.
    ''' </summary>
    Public Shared Sub GetSnapshotsInformation(ByVal strVMName As String, ByVal scope As ManagementScope, ByRef objSnapshots As ManagementBaseObject())
        Dim lstSnapshots As New List(Of ManagementBaseObject)
        For Each objVM As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = " & WqlText(strVMName))
            If IsV2(scope) Then
                lstSnapshots.AddRange(Query(scope, "SELECT * FROM Msvm_VirtualSystemSettingData WHERE VirtualSystemIdentifier = " & WqlText(CStr(objVM("Name"))) & " AND VirtualSystemType = " & WqlText(SNAPSHOT_TYPE_V2)))
            Else
                lstSnapshots.AddRange(Query(scope, "SELECT * FROM Msvm_VirtualSystemSettingData WHERE SystemName = " & WqlText(CStr(objVM("Name"))) & " AND SettingType = 5"))
            End If
            Exit For
        Next
        If lstSnapshots.Count > 0 Then objSnapshots = lstSnapshots.ToArray()
    End Sub

    ''' <summary>
    ''' root\virtualization: the machine's snapshot folder (Msvm_VirtualSystemGlobalSettingData.SnapshotDataRoot).
    ''' </summary>
    Public Shared Sub GetVMSnapshotRoot(ByVal strVMName As String, ByVal scope As ManagementScope, ByRef strPath As String)
        For Each objVM As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = " & WqlText(strVMName))
            For Each objGlobal As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_VirtualSystemGlobalSettingData WHERE SystemName = " & WqlText(CStr(objVM("Name"))))
                strPath = CStr(objGlobal("SnapshotDataRoot"))
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization\v2: the machine's snapshot folder (SnapshotDataRoot of its realized settings).
    ''' </summary>
    Public Shared Sub GetVMSnapshotRootForV2(ByVal strVMName As String, ByVal scope As ManagementScope, ByRef strPath As String)
        For Each objVM As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = " & WqlText(strVMName))
            For Each objSetting As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_VirtualSystemSettingData WHERE VirtualSystemIdentifier = " & WqlText(CStr(objVM("Name"))) & " AND VirtualSystemType = 'Microsoft:Hyper-V:System:Realized'")
                strPath = CStr(objSetting("SnapshotDataRoot"))
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The snapshot's Msvm_MemorySettingData: maximum (Limit), minimum (Reservation) and startup
    ''' (VirtualQuantity) memory, dynamic memory, buffer, weight and the allocation unit.
    ''' </summary>
    Public Shared Sub GetSnapshotMemoryInformation(ByVal strSnapshotName As String, ByVal scope As ManagementScope,
                                                   ByRef ulngMaximum As ULong, ByRef ulngMinimum As ULong, ByRef ulngStartup As ULong,
                                                   ByRef blnDynamicMemoryEnabled As Boolean, ByRef uintBuffer As UInteger, ByRef uintWeight As UInteger,
                                                   ByRef strAllocationUnits As String)
        For Each objMemory As ManagementBaseObject In SnapshotPart(strSnapshotName, scope, "Msvm_MemorySettingData")
            ulngMaximum = CULng(objMemory("Limit"))
            ulngMinimum = CULng(objMemory("Reservation"))
            ulngStartup = CULng(objMemory("VirtualQuantity"))
            blnDynamicMemoryEnabled = CBool(objMemory("DynamicMemoryEnabled"))
            uintBuffer = CUInt(objMemory("TargetMemoryBuffer"))
            uintWeight = CUInt(objMemory("Weight"))
            strAllocationUnits = CStr(objMemory("AllocationUnits"))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The snapshot's summary in the shape of GetSummaryInformation: its name, creation time and number
    ''' of processors (Msvm_ProcessorSettingData.VirtualQuantity). The other outputs are not read.
    ''' </summary>
    Public Shared Sub GetSnapshotProcessInfo(ByVal strSnapshotNames As String(), ByVal scope As ManagementScope,
                                             ByRef strElementName As String, ByRef strGuestOperatingSystem As String, ByRef strNotes As String,
                                             ByRef strMemoryUsage As String, ByRef strMemoryAvailable As String, ByRef strUpTime As String,
                                             ByRef intHeartbeat As Integer, ByRef ushrtNumberOfProcessors As UShort, ByRef ushrtProcessorLoad As UShort,
                                             ByRef strCreationTime As String)
        Dim objSnapshot As ManagementObject = Snapshot(strSnapshotNames(0), scope)
        If objSnapshot Is Nothing Then Exit Sub
        strElementName = CStr(objSnapshot("ElementName"))
        strCreationTime = CStr(objSnapshot("CreationTime"))
        For Each objProcessor As ManagementBaseObject In objSnapshot.GetRelated("Msvm_ProcessorSettingData")
            ushrtNumberOfProcessors = CUShort(objProcessor("VirtualQuantity"))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The snapshot's processor limit and reserve in percent (the settings hold thousandths of a
    ''' percent: 100000 is 100) and its relative weight.
    ''' </summary>
    Public Shared Sub GetSnapShotProcessorInformation(ByVal strSnapshotName As String, ByVal scope As ManagementScope,
                                                      ByRef ulngLimit As ULong, ByRef ulngReserve As ULong, ByRef uintWeight As UInteger)
        For Each objProcessor As ManagementBaseObject In SnapshotPart(strSnapshotName, scope, "Msvm_ProcessorSettingData")
            ulngLimit = CULng(objProcessor("Limit")) \ 1000UL
            ulngReserve = CULng(objProcessor("Reservation")) \ 1000UL
            uintWeight = CUInt(objProcessor("Weight"))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The names of the snapshot's network adapters, separated by ", ".
    ''' </summary>
    Public Shared Sub GetSnapshotNetworkAdapter(ByVal strSnapshotName As String, ByVal scope As ManagementScope, ByRef strAdapter As String)
        Dim lstNames As New List(Of String)
        For Each objAdapter As ManagementBaseObject In SnapshotPart(strSnapshotName, scope, "Msvm_SyntheticEthernetPortSettingData")
            lstNames.Add(CStr(objAdapter("ElementName")))
        Next
        If lstNames.Count > 0 Then strAdapter = String.Join(", ", lstNames)
    End Sub

    ''' <summary>
    ''' root\virtualization\v2: the port security settings of the snapshot's first network adapter,
    ''' as Get-VMNetworkAdapter shows them: On/Off, and None/Destination/Source for port mirroring.
    ''' </summary>
    Public Shared Sub GetSnapShotNetworkAdvancedFeatures(ByVal strSnapshotName As String, ByVal scope As ManagementScope,
                                                         ByRef strMacAddressSpoofing As String, ByRef strDhcpGuard As String, ByRef strRouterGuard As String,
                                                         ByRef strPortMirroringMode As String, ByRef strNicTeaming As String)
        For Each objPort As ManagementObject In AdapterPorts(strSnapshotName, scope)
            For Each objSecurity As ManagementBaseObject In objPort.GetRelated("Msvm_EthernetSwitchPortSecuritySettingData")
                strMacAddressSpoofing = OnOff(objSecurity("AllowMacSpoofing"))
                strDhcpGuard = OnOff(objSecurity("EnableDhcpGuard"))
                strRouterGuard = OnOff(objSecurity("EnableRouterGuard"))
                strPortMirroringMode = Choose(CInt(objSecurity("MonitorMode")) + 1, "None", "Destination", "Source")
                strNicTeaming = OnOff(objSecurity("AllowTeaming"))
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization: Windows Server 2008 R2 has no port security settings (MAC address spoofing,
    ''' DHCP and router guard, port mirroring, NIC teaming), so the values are left as they are.
    ''' </summary>
    Public Shared Sub GetSnapShotNetworkAdvancedFeaturesV(ByVal strSnapshotName As String, ByVal scope As ManagementScope,
                                                          ByRef strMacAddressSpoofing As String, ByRef strDhcpGuard As String, ByRef strRouterGuard As String,
                                                          ByRef strPortMirroringMode As String, ByRef strNicTeaming As String)
    End Sub

    ''' <summary>
    ''' root\virtualization\v2: the virtual switch that the snapshot's first network adapter is
    ''' connected to (its port's HostResource), looked up in the host's namespace, and its type.
    ''' </summary>
    Public Shared Sub GetSnapVirtualSwitch(ByVal strSnapshotName As String, ByVal hostScope As ManagementScope, ByVal snapshotScope As ManagementScope,
                                           ByRef strSwitchName As String, ByRef strConnectionType As String)
        For Each objPort As ManagementObject In AdapterPorts(strSnapshotName, snapshotScope)
            SwitchOf(CType(objPort("HostResource"), String()), hostScope, strSwitchName, strConnectionType)
            Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization: the virtual switch that the snapshot's first network adapter is connected
    ''' to (the adapter's Connection), and its type.
    ''' </summary>
    Public Shared Sub GetVirtualSwitchForV(ByVal strSnapshotName As String, ByVal scope As ManagementScope, ByRef strSwitchName As String, ByRef strConnectionType As String)
        For Each objAdapter As ManagementBaseObject In SnapshotPart(strSnapshotName, scope, "Msvm_SyntheticEthernetPortSettingData")
            SwitchOf(CType(objAdapter("Connection"), String()), scope, strSwitchName, strConnectionType)
            Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' The snapshot's integration services, each "Enabled" or "Disabled" (EnabledState 2 or 3).
    ''' </summary>
    Public Shared Sub GetSnapShotIntegration(ByVal strSnapshotName As String, ByVal scope As ManagementScope,
                                             ByRef strShutdown As String, ByRef strTimeSynchronization As String, ByRef strDataExchange As String,
                                             ByRef strHeartbeat As String, ByRef strBackup As String)
        Dim objSnapshot As ManagementObject = Snapshot(strSnapshotName, scope)
        If objSnapshot Is Nothing Then Exit Sub
        ComponentState(objSnapshot, "Msvm_ShutdownComponentSettingData", strShutdown)
        ComponentState(objSnapshot, "Msvm_TimeSyncComponentSettingData", strTimeSynchronization)
        ComponentState(objSnapshot, "Msvm_KvpExchangeComponentSettingData", strDataExchange)
        ComponentState(objSnapshot, "Msvm_HeartbeatComponentSettingData", strHeartbeat)
        ComponentState(objSnapshot, "Msvm_VssComponentSettingData", strBackup)
    End Sub

    ''' <summary>
    ''' The machine's automatic start action, start delay and stop action as Get-VM names them
    ''' (Nothing/StartIfRunning/Start, TurnOff/Save/ShutDown), and in root\virtualization\v2 the smart
    ''' paging file folder (SwapFileDataRoot). root\virtualization keeps these in the machine's
    ''' Msvm_VirtualSystemGlobalSettingData (values 0-2), v2 in the snapshot's own settings (2-4).
    ''' strReserved and strInheritedFrom are not read.
    ''' </summary>
    Public Shared Sub GetSnapshotManagementActionsForV(ByVal strSnapshotName As String, ByVal scope As ManagementScope,
                                                       ByRef strStartAction As String, ByRef tsStartDelay As TimeSpan, ByRef strStopAction As String,
                                                       ByRef strReserved As String, ByRef strSmartPagingFileLocation As String, ByRef strInheritedFrom As String)
        Dim objSnapshot As ManagementObject = Snapshot(strSnapshotName, scope)
        If objSnapshot Is Nothing Then Exit Sub
        Dim objActions As ManagementBaseObject = objSnapshot
        Dim intFirst As Integer = 2
        If Not IsV2(scope) Then
            objActions = Nothing
            intFirst = 0
            For Each objGlobal As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_VirtualSystemGlobalSettingData WHERE SystemName = " & WqlText(CStr(objSnapshot("SystemName"))))
                objActions = objGlobal
            Next
            If objActions Is Nothing Then Exit Sub
        Else
            strSmartPagingFileLocation = CStr(objSnapshot("SwapFileDataRoot"))
        End If
        strStartAction = Choose(CInt(objActions("AutomaticStartupAction")) - intFirst + 1, "Nothing", "StartIfRunning", "Start")
        strStopAction = Choose(CInt(objActions("AutomaticShutdownAction")) - intFirst + 1, "TurnOff", "Save", "ShutDown")
        ' A CIM interval: ddddddddhhmmss.mmmmmm:000
        Dim strDelay As String = CStr(objActions("AutomaticStartupActionDelay"))
        tsStartDelay = New TimeSpan(CInt(strDelay.Substring(0, 8)), CInt(strDelay.Substring(8, 2)), CInt(strDelay.Substring(10, 2)), CInt(strDelay.Substring(12, 2)))
    End Sub

    Private Shared Function IsV2(ByVal scope As ManagementScope) As Boolean
        Return scope.Path.NamespacePath.EndsWith("\v2", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Snapshot(ByVal strSnapshotName As String, ByVal scope As ManagementScope) As ManagementObject
        Dim strType As String = If(IsV2(scope), " AND VirtualSystemType = " & WqlText(SNAPSHOT_TYPE_V2), " AND SettingType = 5")
        For Each objSnapshot As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_VirtualSystemSettingData WHERE ElementName = " & WqlText(strSnapshotName) & strType)
            Return CType(objSnapshot, ManagementObject)
        Next
        Return Nothing
    End Function

    Private Shared Function SnapshotPart(ByVal strSnapshotName As String, ByVal scope As ManagementScope, ByVal strClass As String) As List(Of ManagementBaseObject)
        Dim objSnapshot As ManagementObject = Snapshot(strSnapshotName, scope)
        If objSnapshot Is Nothing Then Return New List(Of ManagementBaseObject)
        Return objSnapshot.GetRelated(strClass).Cast(Of ManagementBaseObject)().ToList()
    End Function

    ''' <summary>
    ''' The switch ports (Msvm_EthernetPortAllocationSettingData) of the snapshot's network adapters.
    ''' </summary>
    Private Shared Function AdapterPorts(ByVal strSnapshotName As String, ByVal scope As ManagementScope) As List(Of ManagementObject)
        Dim lstPorts As New List(Of ManagementObject)
        For Each objAdapter As ManagementObject In SnapshotPart(strSnapshotName, scope, "Msvm_SyntheticEthernetPortSettingData")
            lstPorts.AddRange(objAdapter.GetRelated("Msvm_EthernetPortAllocationSettingData").Cast(Of ManagementObject)())
        Next
        Return lstPorts
    End Function

    ''' <summary>
    ''' The switch that the first of astrPaths (Class.Key="value") names: its name, and its type:
    ''' External with an external port, Internal with an internal (host) port, else Private.
    ''' </summary>
    Private Shared Sub SwitchOf(ByVal astrPaths As String(), ByVal scope As ManagementScope, ByRef strSwitchName As String, ByRef strConnectionType As String)
        If astrPaths Is Nothing OrElse astrPaths.Length = 0 Then Exit Sub
        Dim objPath As Match = Regex.Match(astrPaths(0), "(\w+)\.(\w+)=""(.*)""$")
        If Not objPath.Success Then Exit Sub
        For Each objSwitch As ManagementObject In Query(scope, "SELECT * FROM " & objPath.Groups(1).Value & " WHERE " & objPath.Groups(2).Value & " = " & WqlText(objPath.Groups(3).Value.Replace("\""", """").Replace("\\", "\")))
            strSwitchName = CStr(objSwitch("ElementName"))
            If objSwitch.GetRelated("Msvm_ExternalEthernetPort").Count > 0 Then
                strConnectionType = "External"
            ElseIf objSwitch.GetRelated("Msvm_InternalEthernetPort").Count > 0 Then
                strConnectionType = "Internal"
            Else
                strConnectionType = "Private"
            End If
            Exit For
        Next
    End Sub

    Private Shared Sub ComponentState(ByVal objSnapshot As ManagementObject, ByVal strClass As String, ByRef strState As String)
        For Each objComponent As ManagementBaseObject In objSnapshot.GetRelated(strClass)
            strState = If(CInt(objComponent("EnabledState")) = 2, "Enabled", "Disabled")
            Exit For
        Next
    End Sub

    Private Shared Function OnOff(ByVal objValue As Object) As String
        Return If(CBool(objValue), "On", "Off")
    End Function
End Class
