Imports System.Management

''' <summary>
''' Reads a virtual machine's summary, memory settings and virtual hard disks from a Hyper-V host's
''' virtualization namespace (root\virtualization or root\virtualization\v2), by the machine's name
''' (Msvm_ComputerSystem.ElementName). The machine's settings are those related to its current
''' Msvm_VirtualSystemSettingData (InstanceID "Microsoft:" and the machine's GUID). Only the
''' values that the callers use are read; the other ByRef arguments are left as they were. WMI
''' errors reach the caller.
''' </summary>
Public Class VMSummaryInformation

    ''' <summary>
    ''' Msvm_SummaryInformation of the first machine in strVMNames: assigned memory in MB
    ''' (MemoryUsage), available memory in percent (MemoryAvailable) and processor load in percent
    ''' (ProcessorLoad).
    ''' </summary>
    Public Shared Sub GetSummaryInformation(ByVal strVMNames As String(), ByVal scope As ManagementScope,
                                            ByRef strElementName As String, ByRef strGuestOperatingSystem As String, ByRef strNotes As String,
                                            ByRef strMemoryUsage As String, ByRef strMemoryAvailable As String, ByRef strUpTime As String,
                                            ByRef intHeartbeat As Integer, ByRef ushrtNumberOfProcessors As UShort, ByRef ushrtProcessorLoad As UShort,
                                            ByRef strCreationTime As String)
        For Each objSummary As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_SummaryInformation WHERE ElementName = " & WqlText(strVMNames(0)))
            ushrtProcessorLoad = CUShort(objSummary("ProcessorLoad"))
            strMemoryUsage = CStr(objSummary("MemoryUsage"))
            strMemoryAvailable = CStr(objSummary("MemoryAvailable"))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Msvm_MemorySettingData of the first machine in strVMNames: maximum (Limit), minimum
    ''' (Reservation) and startup (VirtualQuantity) memory in MB.
    ''' </summary>
    Public Shared Sub GetMemoryInformation(ByVal strVMNames As String(), ByVal scope As ManagementScope,
                                           ByRef ulngMaximum As ULong, ByRef ulngMinimum As ULong, ByRef ulngStartup As ULong,
                                           ByRef blnDynamicMemoryEnabled As Boolean, ByRef uintBuffer As UInteger, ByRef uintWeight As UInteger,
                                           ByRef strAllocationUnits As String)
        For Each objMemory As ManagementBaseObject In Settings(strVMNames(0), scope, "Msvm_MemorySettingData", "")
            ulngMaximum = CULng(objMemory("Limit"))
            ulngMinimum = CULng(objMemory("Reservation"))
            ulngStartup = CULng(objMemory("VirtualQuantity"))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization\v2: the paths of the machine's virtual hard disks
    ''' (Msvm_StorageAllocationSettingData.HostResource).
    ''' </summary>
    Public Shared Sub GetvirtualHardDiskPath(ByVal strVMName As String, ByVal scope As ManagementScope, ByRef lstPaths As List(Of String))
        lstPaths = New List(Of String)
        For Each objDisk As ManagementBaseObject In Settings(strVMName, scope, "Msvm_StorageAllocationSettingData", "Microsoft:Hyper-V:Virtual Hard Disk")
            lstPaths.AddRange(CType(objDisk("HostResource"), String()))
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization: the paths of the machine's virtual hard disks
    ''' (Msvm_ResourceAllocationSettingData.Connection).
    ''' </summary>
    Public Shared Sub GetVirtualHardDiskPathforV(ByVal strVMName As String, ByVal scope As ManagementScope, ByRef lstPaths As List(Of String))
        lstPaths = New List(Of String)
        For Each objDisk As ManagementBaseObject In Settings(strVMName, scope, "Msvm_ResourceAllocationSettingData", "Microsoft Virtual Hard Disk")
            lstPaths.AddRange(CType(objDisk("Connection"), String()))
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization\v2: one virtual hard disk's file name, and its maximum size and file size in
    ''' bytes (Msvm_VirtualHardDiskSettingData of that path).
    ''' </summary>
    Public Shared Sub GetVirtualHardDiskSettings(ByVal strVMName As String, ByVal scope As ManagementScope, ByVal strPath As String,
                                                 ByRef strName As String, ByRef strFormat As String, ByRef strType As String, ByRef strLocation As String,
                                                 ByRef lngMaximumSize As Long, ByRef strParentPath As String, ByRef lngFileSize As Long)
        strName = IO.Path.GetFileName(strPath.Replace("\", "/"))
        For Each objDisk As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_VirtualHardDiskSettingData WHERE Path = " & WqlText(strPath))
            lngMaximumSize = CLng(objDisk("MaxInternalSize"))
            lngFileSize = CLng(objDisk("FileSize"))
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' root\virtualization: the same facts as GetVirtualHardDiskSettings.
    ''' </summary>
    Public Shared Sub GetVirtualHardDiskInfoForV(ByVal strVMName As String, ByVal scope As ManagementScope, ByVal strPath As String,
                                                 ByRef strName As String, ByRef strFormat As String, ByRef strType As String, ByRef strLocation As String,
                                                 ByRef lngMaximumSize As Long, ByRef strParentPath As String, ByRef lngFileSize As Long)
        GetVirtualHardDiskSettings(strVMName, scope, strPath, strName, strFormat, strType, strLocation, lngMaximumSize, strParentPath, lngFileSize)
    End Sub

    ''' <summary>
    ''' The machine's current settings of one class (and resource subtype, unless empty).
    ''' </summary>
    Private Shared Function Settings(ByVal strVMName As String, ByVal scope As ManagementScope, ByVal strClass As String, ByVal strSubType As String) As List(Of ManagementBaseObject)
        Dim lstSettings As New List(Of ManagementBaseObject)
        For Each objVM As ManagementBaseObject In Query(scope, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = " & WqlText(strVMName))
            For Each objSystem As ManagementObject In Query(scope, "SELECT * FROM Msvm_VirtualSystemSettingData WHERE InstanceID = " & WqlText("Microsoft:" & CStr(objVM("Name"))))
                For Each objSetting As ManagementBaseObject In objSystem.GetRelated(strClass)
                    If strSubType = "" OrElse CStr(objSetting("ResourceSubType")) = strSubType Then lstSettings.Add(objSetting)
                Next
            Next
            Exit For
        Next
        Return lstSettings
    End Function

    Private Shared Function Query(ByVal scope As ManagementScope, ByVal strWql As String) As List(Of ManagementBaseObject)
        Dim objSearcher As New ManagementObjectSearcher(scope, New ObjectQuery(strWql))
        Return objSearcher.Get().Cast(Of ManagementBaseObject)().ToList()
    End Function

    Private Shared Function WqlText(ByVal strValue As String) As String
        Return "'" & strValue.Replace("\", "\\").Replace("'", "\'") & "'"
    End Function
End Class
