' Collects the "Snapshots" report for Hyper-V, scoped to a domain, a host or a single VM, and
' records how the collection ended. A caller first sets connection, credential and path
' properties, then calls CollectData, which stores the report parameters and opens a progress
' dialog that holds this object as its data collector. PrepareReport reads the stored tab name and
' resource scope to pick one collector routine. It then closes the dialog and writes a completion
' status. Cancellation reaches this class only through the dialog's cancel event, which sets a
' flag that PrepareReport checks after collecting.
Imports System.Management
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Generic
Imports Hyper_V_Suite_Common

<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> _
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Module name passed to WriteToLog from both error handlers, so log entries from this
    ''' collector can be told apart from those of other collectors.
    ''' </summary>
    Private Const mstrModuleName As String = "DataCollection-VMSnapshotsInfo"
    ''' <summary>
    ''' Declared WithEvents so the cancel handler at the end of the class receives the dialog's
    ''' onReportCollectionCanceled event. It is created anew on every CollectData call.
    ''' </summary>
    Private WithEvents objProcessingDlg As HyperVCommonUtilities.ProcessingDialog

    Private mstrScanProfileName As String
    Private mobjConnectionMgrFromEnterprize As Object
    Private mlngMaxVMCount As Integer
    Private mobjMasterDBFromEnterprize As Object
    Private _EnumMode As Integer
    ''' <summary>
    ''' VMs to collect when the scope is a host. The field starts as an empty list, but the setter
    ''' can replace it with Nothing, so PrepareReport checks for both Nothing and an empty list
    ''' before looping.
    ''' </summary>
    Private mScheduleVMCollection As New List(Of String)

    Public Property EnumMode() As Integer
        Get
            EnumMode = _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only, so the caller's list object is kept as is. A non-empty list makes host-scoped
    ''' collection run the per-VM routine once for each name instead of the whole-host routine.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mScheduleVMCollection = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mobjConnectionMgrFromEnterprize = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the path also copies it into mGlob.gstrAppPath, so the two values only stay in step
    ''' while changes go through this setter.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            mGlob.gstrAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' These write-only setters only store values. They must be set before CollectData, because
    ''' collection starts inside that call.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property

    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    Public Function CurrentPath(ByRef strFileName As String) As String
        ' Adds a backslash only when the path lacks one. "C:\App" with "x.mdb" gives
        ' "C:\App\x.mdb", and "C:\App\" gives the same result. An empty AppPath gives "\x.mdb".
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    'Collect Report Data
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, _
                               ByVal strTabName As String, ByVal strDatabaseName As String, _
                               ByVal iScanOption As Int16, ByVal blnRefreshData As Boolean, _
                                  ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        ' Any error while setting up or showing the dialog jumps to the handler, which logs it and
        ' ends the call without rethrowing.
        On Error GoTo ErrHandlerDataCollection

        ' These values must be stored before the dialog opens, because PrepareReport reads the tab
        ' name, scope option and database name from fields, not from parameters.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        ' The domain collectors read the profile name as mstrScanProfileName or mstrProfileName.
        mstrProfileName = strScanProfileName

        ' A fresh dialog on each call keeps cancel state from earlier runs off this event
        ' subscription.
        objProcessingDlg = New HyperVCommonUtilities.ProcessingDialog

        Dim objDialog As New HyperVCommonUtilities.frmProgressDialog
        objProcessingDlg.ProgressDialog = objDialog

        ' Hands this collector to the dialog. PrepareReport later uses the same dialog object for
        ' its cancel button, its description text and CloseDialog.
        objProcessingDlg.DataCollectorObject = Me

        ' A zero window handle means no client window, so the dialog runs in schedule mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True

        ' PrepareReport closes this dialog through CloseDialog once collection finishes.
        objProcessingDlg.ShowDialog()

        Exit Sub

ErrHandlerDataCollection:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
    End Sub

    Public Sub PrepareReport()

        ' Errors in any collector skip to ExitPoint through the handler. That path does not reach
        ' CloseDialog or SetReportCollectionStatus.
        On Error GoTo ErrHandler

        Dim strstatus As String
        Dim DateTimeCollected As String = String.Empty

        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        ' The cursor is set to Default while collecting and to WaitCursor when leaving, at
        ' ExitPoint.
        System.Windows.Forms.Cursor.Current = Cursors.Default

        ' The tab name is trimmed, so surrounding spaces still match, but the case labels compare
        ' exactly as written. An unknown tab runs no collector, yet the status is still written
        ' below.
        Select Case mstrTabName.Trim
            Case "Summary"

                ' Scope checks run in the order domain, host, VM, and the first true flag wins.
                ' Only the domain routines take the scan option; host and VM routines read the
                ' target names from fields.
                If IS_RESOURCE_DOMAIN Then

                    'VM snapshots for all hyper-v vms
                    GetSnapshotsReport(miScanOption, mstrReportDBName)
                    'VM for host rescourcce id
                ElseIf IS_RESOURCE_HOST Then
                    ' For example, with a list of "VM1" and "VM2", mstrVMName is set to each name
                    ' in turn and the per-VM routine runs twice. An empty list or Nothing falls
                    ' back to one whole-host run.
                    If Not IsNothing(mScheduleVMCollection) Then
                        If mScheduleVMCollection.Count >= 1 Then
                            For Each itm As String In mScheduleVMCollection
                                ' The VM routines read the target from mstrVMName, so it must be
                                ' assigned before each call. After the loop it still holds the
                                ' last name in the list.
                                mstrVMName = itm
                                GetSnapshotsReportForVM(mstrReportDBName)
                            Next

                        Else
                            GetSnapshotsReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsReportForHost(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM Then
                    ' A VM scope uses the mstrVMName set through the VMName property.
                    GetSnapshotsReportForVM(mstrReportDBName)
                End If
            ' The remaining tabs repeat the Summary pattern, each with its own set of domain, host
            ' and per-VM routines.
            Case "Memory"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsMemoryReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsMemoryReportForVM(mstrReportDBName)
                                Next

                            Else
                                GetSnapshotsMemoryReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsMemoryReportForHost(mstrReportDBName)
                        End If

                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsMemoryReportForVM(mstrReportDBName)
                    End If
                End If

            Case "Network"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsNetworkReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsNetworkReportForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsNetworkReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsNetworkReportForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsNetworkReportForVM(mstrReportDBName)
                    End If
                End If

            Case "Processor"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsProcessorReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsProcessorReportForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsProcessorReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsProcessorReportForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsProcessorReportForVM(mstrReportDBName)
                    End If
                End If

            Case "Replication"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsReplicationReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsReplicationReportForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsReplicationReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsReplicationReportForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsReplicationReportForVM(mstrReportDBName)
                    End If
                End If

            Case "Integration Services"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsIntegrationReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsIntegrationReportForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsIntegrationReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsIntegrationReportForHost(mstrReportDBName)
                        End If

                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsIntegrationReportForVM(mstrReportDBName)
                    End If
                End If

            Case "Management Actions"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsManagementReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then

                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsManagementReportForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsManagementReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsManagementReportForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsManagementReportForVM(mstrReportDBName)
                    End If
                End If

            ' "Show All" follows the same scope dispatch, using the AllInfo routines.
            Case "Show All"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsAllInfo(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsAllInfoForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsAllInfoForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsAllInfoForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsAllInfoForVM(mstrReportDBName)
                    End If
                End If

            ' The Permissions tab uses the ACL routines, with the same host fallback when no VM
            ' list is given.
            Case "Permissions"

                If IS_RESOURCE_DOMAIN Then
                    GetSnapshotsACLReport(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    GetSnapshotsACLReportForVM(mstrReportDBName)
                                Next
                            Else
                                GetSnapshotsACLReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetSnapshotsACLReportForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetSnapshotsACLReportForVM(mstrReportDBName)
                    End If
                End If
        End Select

        ' The dialog is closed before the status is computed, whether collection finished or was
        ' cancelled.
        objProcessingDlg.CloseDialog()

        ' A cancel leaves the complete flag unchanged rather than forcing it false. So a run is
        ' marked complete unless it was cancelled and the flag was not already true.
        If Not mblnReportCollectionCanceled = True Then
            mblnReportCollectionComplete = True
        End If

        ' The status is "D" when the complete flag is true and "C" otherwise. For example, after a
        ' cancel with the flag still false, the code at the next check yields "C".
        strstatus = "D"

        If mblnReportCollectionComplete = False Then
            strstatus = "C"
        End If

        ' The pattern gives a two-digit day, abbreviated month name, four-digit year and a 12-hour
        ' time with an AM/PM designator.
        DateTimeCollected = Format(DateTime.Now(), "dd MMM, yyyy, hh:mm:ss tt")

        ' The status is keyed by the name that matches the scope: domain, host or VM. For host
        ' scope, the host name is used even when a VM list was looped.
        If IS_RESOURCE_DOMAIN Then
            SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strstatus, "Snapshots", TimeStamp, DateTimeCollected)
        ElseIf IS_RESOURCE_HOST Then
            SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strstatus, "Snapshots", TimeStamp, DateTimeCollected)
        ElseIf IS_RESOURCE_VM Then
            SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strstatus, "Snapshots", TimeStamp, DateTimeCollected)
        End If

' Reached both after normal completion and, through Resume, after an error, so the cursor is
' always reset to WaitCursor on exit.
ExitPoint:
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "PrepareReport")
        ' Resume clears the error state and continues at ExitPoint, so PrepareReport never raises
        ' an error to its caller.
        Resume ExitPoint
    End Sub

    ''' <summary>
    ''' Runs when the dialog signals a cancel. It only sets the flag, which PrepareReport reads once
    ''' the collector routines return.
    ''' </summary>
    Private Sub objProcessingDlg_onBackgroundThreadCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub


End Class
