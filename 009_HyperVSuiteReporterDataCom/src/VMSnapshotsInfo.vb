Imports System.Management
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Generic
Imports Hyper_V_Suite_Common

<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> _
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    Private Const mstrModuleName As String = "DataCollection-VMSnapshotsInfo"
    Private WithEvents objProcessingDlg As Hyper_V_Suite_Reporter_DataCom.ProcDialog

    Private mstrScanProfileName As String
    Private mobjConnectionMgrFromEnterprize As Object
    Private mlngMaxVMCount As Integer
    Private mobjMasterDBFromEnterprize As Object
    Private _EnumMode As Integer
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
    ''' The list may be set to Nothing; PrepareReport checks for that before use.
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

    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            ' The path is also copied to the shared global so other code reading it stays in step.
            mstrAppPath = Value
            mGlob.gstrAppPath = Value
        End Set
    End Property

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
        ' A backslash is inserted only when the path lacks one, so "C:\App" or "C:\App\" plus
        ' "x.log" both give "C:\App\x.log".
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    'Collect Report Data
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, _
                               ByVal strTabName As String, ByVal strDatabaseName As String, _
                               ByVal iScanOption As Int16, ByVal blnRefreshData As Boolean, _
                                  ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        ' Any failure while setting up or showing the dialog jumps to the log handler below.
        On Error GoTo ErrHandlerDataCollection

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName

        ' A new dialog and progress form are created on every call, and the event handler is bound
        ' to this newest instance.
        objProcessingDlg = New Hyper_V_Suite_Reporter_DataCom.ProcDialog

        Dim objDialog As New Hyper_V_Suite_Reporter_DataCom.frmProgress
        objProcessingDlg.ProgressDialog = objDialog

        ' The dialog holds a reference back to this collector.
        objProcessingDlg.DataCollectorObject = Me

        ' A window handle of zero is taken as running without a client window, so the dialog is
        ' put in schedule mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True

        ' CollectData does not return until the dialog closes.
        objProcessingDlg.ShowDialog()

        Exit Sub

ErrHandlerDataCollection:
        ' Errors are logged and not rethrown, so the caller sees a normal return.
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
    End Sub

    Public Sub PrepareReport()

        On Error GoTo ErrHandler

        Dim strstatus As String
        Dim DateTimeCollected As String = String.Empty

        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        ' The default cursor is shown while collection runs; the wait cursor is set only on exit.
        System.Windows.Forms.Cursor.Current = Cursors.Default

        ' Tab names are matched after trimming. A name matching no case collects nothing, yet the
        ' dialog is still closed and a status is still recorded.
        Select Case mstrTabName.Trim
            Case "Summary"

                ' Only the domain-wide collectors receive the scan option; host and machine
                ' collectors take the database name alone.
                If IS_RESOURCE_DOMAIN Then

                    'VM snapshots for all hyper-v vms
                    Summary_Domain(miScanOption, mstrReportDBName)
                    'VM for host rescourcce id
                ElseIf IS_RESOURCE_HOST Then
                    ' A host report with a non-empty schedule list collects each listed machine on
                    ' its own instead of the whole host. A list that is Nothing or empty falls
                    ' back to the host-wide collection. The same pattern repeats for every tab
                    ' below.
                    If Not IsNothing(mScheduleVMCollection) Then
                        If mScheduleVMCollection.Count >= 1 Then
                            For Each itm As String In mScheduleVMCollection
                                ' Each pass overwrites mstrVMName, so after the loop it holds the
                                ' last scheduled name.
                                mstrVMName = itm
                                Summary_VM(mstrReportDBName)
                            Next

                        Else
                            Summary_Host(mstrReportDBName)
                        End If
                    Else
                        Summary_Host(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM Then
                    Summary_VM(mstrReportDBName)
                End If
            Case "Memory"

                If IS_RESOURCE_DOMAIN Then
                    Memory_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    Memory_VM(mstrReportDBName)
                                Next

                            Else
                                Memory_Host(mstrReportDBName)
                            End If
                        Else
                            Memory_Host(mstrReportDBName)
                        End If

                    ElseIf IS_RESOURCE_VM Then
                        Memory_VM(mstrReportDBName)
                    End If
                End If

            Case "Network"

                If IS_RESOURCE_DOMAIN Then
                    Network_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    Network_VM(mstrReportDBName)
                                Next
                            Else
                                Network_Host(mstrReportDBName)
                            End If
                        Else
                            Network_Host(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        Network_VM(mstrReportDBName)
                    End If
                End If

            Case "Processor"

                If IS_RESOURCE_DOMAIN Then
                    Processor_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    Processor_VM(mstrReportDBName)
                                Next
                            Else
                                Processor_Host(mstrReportDBName)
                            End If
                        Else
                            Processor_Host(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        Processor_VM(mstrReportDBName)
                    End If
                End If

            Case "Replication"

                If IS_RESOURCE_DOMAIN Then
                    Replication_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    Replication_VM(mstrReportDBName)
                                Next
                            Else
                                Replication_Host(mstrReportDBName)
                            End If
                        Else
                            Replication_Host(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        Replication_VM(mstrReportDBName)
                    End If
                End If

            Case "Integration Services"

                If IS_RESOURCE_DOMAIN Then
                    Int_Services_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    Int_Services_VM(mstrReportDBName)
                                Next
                            Else
                                Int_Services_Host(mstrReportDBName)
                            End If
                        Else
                            Int_Services_Host(mstrReportDBName)
                        End If

                    ElseIf IS_RESOURCE_VM Then
                        Int_Services_VM(mstrReportDBName)
                    End If
                End If

            Case "Management Actions"

                If IS_RESOURCE_DOMAIN Then
                    MngtActions_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then

                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    MngtActions_VM(mstrReportDBName)
                                Next
                            Else
                                MngtActions_Host(mstrReportDBName)
                            End If
                        Else
                            MngtActions_Host(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        MngtActions_VM(mstrReportDBName)
                    End If
                End If

            Case "Show All"

                If IS_RESOURCE_DOMAIN Then
                    ShowALL_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    ShowALL_VM(mstrReportDBName)
                                Next
                            Else
                                ShowALL_Host(mstrReportDBName)
                            End If
                        Else
                            ShowALL_Host(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        ShowALL_VM(mstrReportDBName)
                    End If
                End If

            Case "Permissions"

                If IS_RESOURCE_DOMAIN Then
                    Permissions_Domain(miScanOption, mstrReportDBName)
                Else
                    If IS_RESOURCE_HOST Then
                        If Not IsNothing(mScheduleVMCollection) Then
                            If mScheduleVMCollection.Count >= 1 Then
                                For Each itm As String In mScheduleVMCollection
                                    mstrVMName = itm
                                    Permissions_VM(mstrReportDBName)
                                Next
                            Else
                                Permissions_Host(mstrReportDBName)
                            End If
                        Else
                            Permissions_Host(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        Permissions_VM(mstrReportDBName)
                    End If
                End If
        End Select

        objProcessingDlg.CloseDialog()

        ' The complete flag is only set here when the cancel event has not fired; a cancelled run
        ' leaves it as it was.
        If Not mblnReportCollectionCanceled = True Then
            mblnReportCollectionComplete = True
        End If

        ' The status is "D" when collection is complete and "C" otherwise.
        strstatus = "D"

        If mblnReportCollectionComplete = False Then
            strstatus = "C"
        End If

        ' The timestamp uses a 12-hour clock with an AM/PM designator, so 14:07:09 is written as
        ' 02:07:09 PM.
        DateTimeCollected = Format(DateTime.Now(), "dd MMM, yyyy, hh:mm:ss tt")

        ' The status row is keyed by domain, host or machine name, matching the resource kind. A
        ' host run records the host name even when it collected scheduled machines one by one.
        If IS_RESOURCE_DOMAIN Then
            SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strstatus, "Snapshots", TimeStamp, DateTimeCollected)
        ElseIf IS_RESOURCE_HOST Then
            SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strstatus, "Snapshots", TimeStamp, DateTimeCollected)
        ElseIf IS_RESOURCE_VM Then
            SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strstatus, "Snapshots", TimeStamp, DateTimeCollected)
        End If

' The normal path falls through to this label too, so the wait cursor is set on both the success
' and the error exit.
ExitPoint:
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "PrepareReport")
        ' Resume clears the error and jumps to the exit. After a failure, the dialog close and the
        ' status write above are skipped.
        Resume ExitPoint
    End Sub

    ''' <summary>
    ''' This only raises the flag; PrepareReport reads it once, after all collection calls have
    ''' returned.
    ''' </summary>
    Private Sub objProcessingDlg_onBackgroundThreadCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub


End Class
