' Collects snapshot details for every virtual machine on one Hyper-V host and stores them as rows
' in a database table. The method first checks that the host answers a ping and hosts
' virtualization. It picks the WMI namespace from the Windows version, connects, and reads a
' dictionary of VM names and states. It then opens an empty recordset on the snapshot table and
' adds one row per snapshot, or one blank row per VM whose snapshot query returned nothing,
' advancing the progress dialog once per dictionary entry. The recordset and connection are closed
' in the normal path and again in the Finally block.
Imports System.IO
Imports System.Management
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.Hyper_V_Suite_Exception
Imports Hyper_V_Suite_Common.ConfigurationMgr
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' strConnectionString is passed to whichever open helper matches the configured back-end
    ''' database. Host, domain, user and password come from class fields, not parameters.
    ''' </summary>
    Private Sub GetSnapshotsReportForHost(ByVal strConnectionString As String)
        Dim blnStauts As Boolean
        Dim intCntr As Integer
        Dim intFilesCount As Integer
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim rs1 As Object = Nothing
        Dim blnRecordSetOpen As Boolean = False

        ' Set only when the host is not on version 6.0 or 6.1. It later selects the v2
        ' snapshot-root lookup.
        Dim blnIsWMI2 As Boolean

        Dim objFolder As Object

        Try
            Dim strVMName As String = String.Empty
            Dim strSnapshotPath As String = String.Empty

            Dim strHostName, strDomainName, strHypervVersion As String
            Dim dctVMInfo As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim mConnectionTime As Long
            Dim objScopeCimV2 As ManagementPath
            Dim objScopeVirtualization As ManagementScope

            Dim result As NativeMethods.ConMGRConnectionStatus = NativeMethods.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            objScopeVirtualization = Nothing
            objScopeCimV2 = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName

            mConnectionTime = 0


            ' If the ping fails, the method logs and exits. If the ping succeeds but the host
            ' check or the WMI connect fails, execution continues with an empty dictionary and
            ' intFilesCount of zero, so no rows are written.
            If WMIHelper.IsHostPinging(strHostName, mConnectionTime) Then
                If WMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strHypervVersion = WMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    ' Example: a version string of "6.1.7601" selects root\virtualization, while
                    ' "10.0.17763" selects root\virtualization\v2 and sets blnIsWMI2.
                    If strHypervVersion.StartsWith("6.0") Or strHypervVersion.StartsWith("6.1") Then
                        objScopeVirtualization = New ManagementScope("\\" & strHostName & "\root\virtualization")
                    Else
                        objScopeVirtualization = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsWMI2 = True
                    End If
                    ' Explicit credentials are applied only when both user name and password are
                    ' non-empty and the target is not the local machine (case-insensitive name
                    ' compare). Otherwise the connection uses the current identity.
                    If Not (String.IsNullOrEmpty(mstrUserName)) And Not (String.IsNullOrEmpty(mstrPassword)) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objScopeVirtualization.Options.Username = mstrUserName
                        objScopeVirtualization.Options.Password = mstrPassword
                    End If

                    objScopeVirtualization.Connect()


                    If objScopeVirtualization.IsConnected Then

                        ' strVMName is still empty here. The returned dictionary's values are
                        ' written to the State column, and its count becomes the progress maximum.
                        dctVMInfo = WMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strHypervVersion, strVMName, Nothing)
                        If Not dctVMInfo Is Nothing AndAlso dctVMInfo.Count > 0 Then
                            intFilesCount = dctVMInfo.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
                Exit Sub
            End If

            ' intCntr starts at zero, so the bar begins empty with a maximum of one step per
            ' dictionary entry.
            objProcessingDlg.SetMaxProgressBarValue(intFilesCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(intCntr, intFilesCount)

            ' Each back end has its own open/close helper pair, and the same pair must be used
            ' when closing. The "where 1=2" filter returns no rows, so the recordset only supplies
            ' the column layout for AddNew. The table name is prefixed via GetSQLTablesPrefixName
            ' with TimeStamp.
            If ADConnectionManager.BackEndDatabase = DataUtil.SupportedDatabase.MsSQLServer Then
                blnStauts = OpenConnection(cn, strConnectionString)
                blnRecordSetOpen = OpenRecordSet(rs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnStauts = OpenDBConnectionEx(cn, strConnectionString)
                blnRecordSetOpen = OpenRecordsetEx(cn, rs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")
            End If


            ' Rows are written only if both the connection and the recordset opened. An exception
            ' inside this inner Try stops the remaining VMs but still reaches the close calls
            ' below.
            If blnStauts = True Then
                If blnRecordSetOpen = True Then
                    Try
                        ' Pending input is pumped once before the loop, not per VM.
                        If NativeMethods.GetInputState <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        Dim oAdditionalSummaryInfo As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))
                        For Each item In dctVMInfo

                            strVMName = item.Key
                            ' An entry whose key equals the host name, ignoring case, produces no
                            ' row but still advances the progress counter.
                            If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then



                                Dim SnapshotsCollection As ManagementBaseObject() = Nothing
                                strSnapshotPath = ""

                                ' Errors are caught per VM, so a failed query leaves
                                ' SnapshotsCollection as Nothing. That VM then gets the blank row
                                ' in the Else branch instead of aborting the loop.
                                Try

                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objScopeVirtualization, SnapshotsCollection)
                                Catch exp As Exception
                                    WriteToLog(Err.Number, exp.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                End Try

                                If Not IsNothing(SnapshotsCollection) Then
                                    For Each objSnapshot In SnapshotsCollection
                                        rs.AddNew()
                                        rs("Domain Name") = strDomainName
                                        rs("Host Name") = strHostName
                                        rs("VM Name") = strVMName
                                        rs("State") = item.Value
                                        rs("Snapshot Name") = objSnapshot("ElementName")
                                        ' An empty creation time, or one that converts to
                                        ' 1/1/1601, is stored as an empty string rather than a
                                        ' date.
                                        If String.IsNullOrWhiteSpace(objSnapshot("CreationTime")) Or WMIHelper.WMIDateToString(objSnapshot("CreationTime")) = CDate("#1/1/1601#") Then
                                            rs("Creation Time") = ""
                                        Else
                                            rs("Creation Time") = WMIHelper.WMIDateToString(objSnapshot("CreationTime"))
                                        End If

                                        ' The snapshot root belongs to the VM, not the snapshot,
                                        ' yet it is looked up again for each snapshot row.
                                        ' strSnapshotPath was reset to an empty string per VM
                                        ' above.
                                        If blnIsWMI2 = True Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strVMName, objScopeVirtualization, strSnapshotPath)
                                        Else
                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strVMName, objScopeVirtualization, strSnapshotPath)
                                        End If
                                        rs("Snapshot Path") = strSnapshotPath
                                        ' Local time at the moment each row is written, so rows
                                        ' from one run can differ slightly.
                                        rs("Status Recorded as on") = Date.Now
                                        rs.Update()
                                    Next
                                Else
                                    ' A VM with no snapshot collection still gets one row with
                                    ' empty snapshot columns, so every VM appears in the report.
                                    rs.AddNew()
                                    rs("Domain Name") = strDomainName
                                    rs("Host Name") = strHostName
                                    rs("VM Name") = strVMName
                                    rs("State") = item.Value
                                    rs("Snapshot Name") = ""
                                    rs("Creation Time") = ""
                                    rs("Snapshot Path") = ""
                                    rs("Status Recorded as on") = Date.Now
                                    rs.Update()
                                End If
                            End If
                            ' Counted for every dictionary entry, including the skipped host
                            ' entry, so the bar reaches intFilesCount at the end.
                            intCntr = intCntr + 1
                            objProcessingDlg.SetProgress(intCntr, intFilesCount)

                        Next

                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
                    End Try
                    ' Closes with the helper that matches the back end chosen when the recordset
                    ' was opened.
                    If ADConnectionManager.BackEndDatabase = DataUtil.SupportedDatabase.MsSQLServer Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DataUtil.SupportedDatabase.MsSQLServer Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If
            End If

        Catch exp As Exception
            WriteToLog(Err.Number, exp.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
        Finally
            ' Runs on every exit, including the early Exit Sub paths, where rs and cn were never
            ' opened and are still Nothing.
            If ADConnectionManager.BackEndDatabase = DataUtil.SupportedDatabase.MsSQLServer Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
            If ADConnectionManager.BackEndDatabase = DataUtil.SupportedDatabase.MsSQLServer Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End Try
    End Sub

End Class
