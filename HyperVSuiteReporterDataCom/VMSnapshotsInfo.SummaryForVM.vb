' Collects snapshot details for one VM on one Hyper-V host and saves them as rows in a snapshot
' table. The method pings the host and checks that it is a hosting computer system. It picks the
' WMI virtualization namespace from the Windows version, connects, and reads the VM state
' dictionary. It then opens a database connection and an empty recordset shaped like the table,
' and adds one row per snapshot, or one placeholder row when the snapshot array stays Nothing.
' Recordset and connection are closed on the normal path and again in Finally; the progress dialog
' counts the single VM as one step.
Option Strict Off
Option Explicit On
Imports System.Management
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.IO
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Collection Snapshot Report for VM"
    ''' <summary>
    ''' Collects the Snapshot details
    ''' </summary>
    Private Sub GetSnapshotsReportForVM(ByVal strMachinePathName As String)

        ' Success flags for opening the connection and the recordset; rows are written only when
        ' both are True.
        Dim blnRet As Boolean = False
        Dim blnOpenRecordset As Boolean = False
        Dim strComputerName As String
        Dim strVMName As String = String.Empty
        Dim strDomainName As String
        Dim strSnapshotPath As String = String.Empty
        Dim strWinVersion As String
        Dim dictVMState As New Dictionary(Of String, String)
        Dim blnIsWin2012HyperV As Boolean
        Dim lngRoundtripTime As Long

        Dim connectionHyperV As ManagementScope

        Dim objConnection As Object = Nothing
        Dim lngCurrentHost As Integer

        Dim objHostRecordset As Object = Nothing

        Try

            connectionHyperV = Nothing

            strComputerName = mstrHostName
            strDomainName = mstrDomainName

            'HyperV
            strVMName = mstrVMName

            ' Assigning Nothing to an Integer gives 0, so progress starts at zero of one.
            lngCurrentHost = Nothing

            ' Stays 0 unless a non-empty VM state dictionary is read. The paths where the host is
            ' not a hosting system, or the connection does not report connected, skip setting it
            ' without returning, and the check below catches them.
            Dim lngDistributionHost As Integer

            lngRoundtripTime = 0
            If WMIHelper.IsHostPinging(strComputerName, lngRoundtripTime) Then

                If WMIHelper.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strDomainName) Then

                    strWinVersion = WMIHelper.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                    ' Versions starting with 6.0 or 6.1 use root\virtualization. Any other
                    ' version, for example "6.2.9200", uses root\virtualization\v2 and sets
                    ' blnIsWin2012HyperV, which later chooses the v2 snapshot-root lookup.
                    If (strWinVersion.StartsWith("6.0") Or strWinVersion.StartsWith("6.1")) Then

                        connectionHyperV = New ManagementScope("\\" & strComputerName & "\root\virtualization")

                    Else

                        connectionHyperV = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                        blnIsWin2012HyperV = True

                    End If

                    ' Credentials are applied only when both user name and password are non-empty
                    ' and the target is not the local machine, because WMI rejects explicit
                    ' credentials on local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        connectionHyperV.Options.Username = mstrUserName
                        connectionHyperV.Options.Password = mstrPassword
                    End If

                    connectionHyperV.Connect()
                    If connectionHyperV.IsConnected Then
                        ' The dictionary is keyed by VM name and read later with mstrVMName. A
                        ' missing key makes Item throw; that happens inside the inner Try, so it
                        ' is logged there.
                        dictVMState = WMIHelper.GetVMState(strComputerName, mstrUserName, mstrPassword, strWinVersion, "", Nothing)
                        If dictVMState IsNot Nothing AndAlso dictVMState.Count > 0 Then
                            lngDistributionHost = 1
                        Else
                            Call WriteToLog(Err.Number, "Unable to get VM for -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                            Return
                        End If
                    End If
                End If
            Else
                Call WriteToLog(Err.Number, "Unable to Bind to computer -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                Return
            End If


            ' Single exit for every route that reached no usable Hyper-V connection or VM list.
            If lngDistributionHost = 0 Then
                Call WriteToLog(Err.Number, "Unable to connect to Hyper-V on -" & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                Return
            End If

            ' The maximum is 1 because only one VM is processed.
            objProcessingDlg.SetMaxProgressBarValue(lngDistributionHost)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")

            objProcessingDlg.SetProgress(lngCurrentHost, lngDistributionHost)

            'Open Database Connection
            If ADConnectionManager.BackEndDatabase = HVSCommon.DatabaseType.MSSqlServer Then
                blnRet = OpenConnection(objConnection, strMachinePathName)
                ' The condition 1=2 returns no rows. The recordset serves only to carry the
                ' table's columns for AddNew. The table name gets a prefix built from "Snapshots"
                ' and TimeStamp.
                blnOpenRecordset = OpenRecordSet(objHostRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRet = OpenDBConnectionEx(objConnection, strMachinePathName)
                blnOpenRecordset = OpenRecordsetEx(objConnection, objHostRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")
            End If


            If (blnRet = True) Then

                If (blnOpenRecordset = True) Then

                    Try ' Open recordset

                        ' Pumps pending input messages so the progress dialog stays responsive
                        ' before the WMI calls.
                        If (NativeMethods.GetInputState()) Then

                            Application.DoEvents()

                        End If

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))


                        ' Skips when the VM name equals the host name (case-sensitive) or the user
                        ' canceled. The next check repeats the comparison ignoring case, so
                        ' "HOST01" against "host01" passes here but stops there.
                        If Not String.Equals(mstrVMName, strComputerName) And mblnReportCollectionCanceled = False Then

                            strVMName = mstrVMName

                            If Not String.Equals(strVMName, strComputerName, StringComparison.InvariantCultureIgnoreCase) Then

                                Dim arrSnapshots() As ManagementBaseObject = Nothing
                                strSnapshotPath = ""

                                Try
                                    ' If this throws before the array is filled, arrSnapshots
                                    ' stays Nothing and the Else branch below writes a placeholder
                                    ' row.
                                    VMSummaryInformation.GetSnapshotsInformation(strVMName, connectionHyperV, arrSnapshots)

                                Catch ex As Exception
                                    Call WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                End Try

                                If Not (IsNothing(arrSnapshots)) Then

                                    For Each ObjectGroup As ManagementBaseObject In arrSnapshots

                                        objHostRecordset.AddNew()

                                        objHostRecordset("Domain Name") = strDomainName
                                        objHostRecordset("Host Name") = strComputerName
                                        objHostRecordset("VM Name") = strVMName
                                        objHostRecordset("State") = dictVMState.Item(mstrVMName).ToString
                                        objHostRecordset("Snapshot Name") = ObjectGroup("ElementName")

                                        ' OrElse keeps a blank value away from CDate. A converted
                                        ' date of 1/1/1601, the Windows file-time epoch that a
                                        ' zero WMI datetime yields, is also stored as an empty
                                        ' string.
                                        If String.IsNullOrWhiteSpace(CStr(ObjectGroup("CreationTime"))) = True OrElse CDate(WMIHelper.WMIDateToString(ObjectGroup("CreationTime"))) = CDate("#1/1/1601#") Then
                                            objHostRecordset("Creation Time") = ""
                                        Else
                                            objHostRecordset("Creation Time") = WMIHelper.WMIDateToString(ObjectGroup("CreationTime"))
                                        End If

                                        ' The root lookup fills strSnapshotPath by reference and
                                        ' depends only on the VM. Every snapshot row for this VM
                                        ' therefore gets the same path, queried again on each
                                        ' pass.
                                        If blnIsWin2012HyperV Then
                                            VMSummaryInformation.GetVMSnapshotRootForV2(strVMName, connectionHyperV, strSnapshotPath)
                                        Else
                                            VMSummaryInformation.GetVMSnapshotRoot(strVMName, connectionHyperV, strSnapshotPath)
                                        End If

                                        objHostRecordset("Snapshot Path") = strSnapshotPath
                                        ' Each row gets its own capture time at the moment it is
                                        ' written.
                                        objHostRecordset("Status Recorded as on") = Date.Now
                                        objHostRecordset.Update()
                                    Next
                                Else
                                    ' With no snapshot array, one row still records the VM and its
                                    ' state, with empty snapshot columns, so the VM appears in the
                                    ' report.
                                    objHostRecordset.AddNew()

                                    objHostRecordset("Domain Name") = strDomainName
                                    objHostRecordset("Host Name") = strComputerName
                                    objHostRecordset("VM Name") = strVMName
                                    objHostRecordset("State") = dictVMState.Item(mstrVMName).ToString
                                    objHostRecordset("Snapshot Name") = ""
                                    objHostRecordset("Creation Time") = ""
                                    objHostRecordset("Snapshot Path") = ""
                                    objHostRecordset("Status Recorded as on") = Date.Now
                                    objHostRecordset.Update()

                                End If

                            End If
                        End If

                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")

                    End Try
                    ' Progress moves to 1 of 1 even when the inner Try caught an error.
                    lngCurrentHost = lngCurrentHost + 1
                    objProcessingDlg.SetProgress(lngCurrentHost, lngDistributionHost)

                    ' On the normal path the recordset and connection are closed here, and Finally
                    ' calls the same close helpers again.
                    If ADConnectionManager.BackEndDatabase = HVSCommon.DatabaseType.MSSqlServer Then
                        Call CloseRecordset(objHostRecordset, True)
                    Else
                        Call CloseRecordsetEx(objHostRecordset)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = HVSCommon.DatabaseType.MSSqlServer Then
                    Call CloseConnection(objConnection)
                Else
                    Call CloseDBConnectionEx(objConnection)
                End If

            End If

        Catch ex As Exception
            ' Catches failures outside the inner Try, such as WMI connection errors, and logs
            ' them.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
        Finally

            ' Finally also runs after the early Returns, when objHostRecordset and objConnection
            ' are still Nothing.
            If ADConnectionManager.BackEndDatabase = HVSCommon.DatabaseType.MSSqlServer Then
                Call CloseRecordset(objHostRecordset, True)
            Else
                Call CloseRecordsetEx(objHostRecordset)
            End If

            If ADConnectionManager.BackEndDatabase = HVSCommon.DatabaseType.MSSqlServer Then
                Call CloseConnection(objConnection)
            Else
                Call CloseDBConnectionEx(objConnection)
            End If
        End Try

    End Sub


#End Region

End Class
