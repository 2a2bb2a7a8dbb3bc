Imports System.Management
Imports Hyper_V_Suite_Common
Imports Xunit

''' <summary>
''' 007's Hyper-V queries against the lab hosts of stubs/HyperVLab.xml (WMI stand-in):
''' hv-lab-01 runs Windows 6.1 (root\virtualization), hv-lab-02 Windows 6.3 (root\virtualization\v2),
''' hv-lab-09 answers ping but no WMI.
''' </summary>
<Collection("Common")>
Public Class HyperVQueryTests
    Private Const USER As String = "LAB\hvadmin", PWD As String = "Lab!Pass1"

    Public Sub New()
        UseNewDataFolder()
    End Sub

    <Fact>
    Public Sub WindowsVersionChoosesTheVirtualizationNamespace()
        Assert.Equal("6.1.7601", mGlob.GetWindowsVersion("hv-lab-01", USER, PWD))
        Assert.Equal("6.3.9600", mGlob.GetWindowsVersion("hv-lab-02", USER, PWD))
        ' Wrong password or an unreachable host: no version, and the failure is logged.
        Assert.Equal("", mGlob.GetWindowsVersion("hv-lab-01", USER, "wrong"))
        Assert.Equal("", mGlob.GetWindowsVersion("hv-lab-09", USER, PWD))
        ' The callers pick the namespace from the version: each host only has its own one.
        Assert.Equal({"lab-dc01", "lab-sql01"}, mGlob.GetVMList("hv-lab-01", USER, PWD).OrderBy(Function(v) v))
        Assert.Equal({"lab-web01", "lab-web02"}, mGlob.GetVMList("hv-lab-02", USER, PWD).OrderBy(Function(v) v))
        Assert.Empty(mGlob.GetVMList("hv-lab-09", USER, PWD))
    End Sub

    <Fact>
    Public Sub HostingComputerSystemIsTrueOnlyForAHyperVHost()
        Assert.True(mGlob.IsHostingComputerSystem("hv-lab-01", USER, PWD))
        Assert.True(mGlob.IsHostingComputerSystem("hv-lab-02", USER, PWD))
        ' A VM's name is not a hosting computer system, nor is a host that does not answer.
        Assert.False(mGlob.IsHostingComputerSystem("lab-web01", USER, PWD))
        Assert.False(mGlob.IsHostingComputerSystem("hv-lab-09", USER, PWD))
    End Sub

    <Fact>
    Public Sub VirtualMachineGuidAndNameMapBothWays()
        Dim scope As New ManagementScope(New ManagementPath("\\hv-lab-02\root\virtualization\v2"), New ConnectionOptions With {.Username = USER, .Password = PWD})
        scope.Connect()
        Dim strGuid As String = mGlob.VirtualMachineGUID("lab-web01", scope)
        Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12}$", strGuid)
        Assert.Equal("lab-web01", mGlob.GetVirtualMachineNameFromGUID(strGuid, scope))
        Assert.NotEqual(strGuid, mGlob.VirtualMachineGUID("lab-web02", scope))
        Assert.Equal("", mGlob.VirtualMachineGUID("no-such-vm", scope))
        Assert.Equal("", mGlob.GetVirtualMachineNameFromGUID("00000000-0000-0000-0000-000000000000", scope))
    End Sub
End Class
