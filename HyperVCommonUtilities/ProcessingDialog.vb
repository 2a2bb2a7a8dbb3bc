Imports System.Threading

''' <summary>
''' Runs a data collector's PrepareReport on a background thread while frmProgressDialog shows its
''' progress; the collector reports through SetReportDescription, SetMaxProgressBarValue and
''' SetProgress and ends with CloseDialog. Cancel raises onReportCollectionCanceled. In schedule
''' mode, or without a form, PrepareReport runs on the calling thread and nothing is shown.
''' </summary>
Public Class ProcessingDialog
    Public Event onReportCollectionCanceled()

    Private WithEvents mfrmDialog As frmProgressDialog
    Private mobjCollectorError As Exception
    Private mobjWorker As Thread

    ''' <summary>The object whose public PrepareReport() is run (late bound).</summary>
    Public Property DataCollectorObject As Object
    Public Property IsScheduleMode As Boolean

    Public Property ProgressDialog As frmProgressDialog
        Get
            Return mfrmDialog
        End Get
        Set(ByVal value As frmProgressDialog)
            mfrmDialog = value
        End Set
    End Property

    Public Property CancelButtonEnabled As Boolean
        Get
            Return mfrmDialog IsNot Nothing AndAlso mfrmDialog.btnCancel.Enabled
        End Get
        Set(ByVal value As Boolean)
            OnForm(Sub(f) f.btnCancel.Enabled = value)
        End Set
    End Property

    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        OnForm(Sub(f) f.btnCancel.Visible = blnShow)
    End Sub

    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        CancelButtonEnabled = blnEnable
    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        OnForm(Sub(f) f.lblDescription.Text = strDescription)
    End Sub

    Public Sub SetMaxProgressBarValue(ByVal intMax As Integer)
        OnForm(Sub(f) f.pbProgress.Maximum = Math.Max(intMax, 0))
    End Sub

    Public Sub SetProgress(ByVal intCurrent As Integer, ByVal intMax As Integer)
        OnForm(Sub(f)
                   f.pbProgress.Maximum = Math.Max(intMax, 0)
                   f.pbProgress.Value = Math.Max(0, Math.Min(intCurrent, f.pbProgress.Maximum))
               End Sub)
    End Sub

    Public Sub CloseDialog()
        OnForm(Sub(f) f.Close())
    End Sub

    ''' <summary>
    ''' Returns when PrepareReport has returned and the dialog is closed; an error of PrepareReport
    ''' is raised here, on the caller's thread.
    ''' </summary>
    Public Sub ShowDialog()
        If IsScheduleMode OrElse mfrmDialog Is Nothing Then
            RunCollector()
        Else
            mobjCollectorError = Nothing
            mfrmDialog.ShowDialog()
            ' The collector may close the dialog before it has finished (e.g. its status write).
            If mobjWorker IsNot Nothing Then mobjWorker.Join()
            If mobjCollectorError IsNot Nothing Then Throw mobjCollectorError
        End If
    End Sub

    Private Sub RunCollector()
        CallByName(DataCollectorObject, "PrepareReport", CallType.Method)
    End Sub

    Private Sub mfrmDialog_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles mfrmDialog.Shown
        mobjWorker = New Thread(Sub()
                                        Try
                                            RunCollector()
                                        Catch ex As Exception
                                            mobjCollectorError = ex
                                        Finally
                                            CloseDialog()
                                        End Try
                                    End Sub)
        mobjWorker.IsBackground = True
        mobjWorker.Start()
    End Sub

    Private Sub mfrmDialog_CancelClicked(ByVal sender As Object, ByVal e As EventArgs) Handles mfrmDialog.CancelClicked
        mfrmDialog.btnCancel.Enabled = False
        RaiseEvent onReportCollectionCanceled()
    End Sub

    ''' <summary>
    ''' Runs the change on the form's thread; once the form is closed there is nothing to change.
    ''' </summary>
    Private Sub OnForm(ByVal change As Action(Of frmProgressDialog))
        Dim f As frmProgressDialog = mfrmDialog
        If IsScheduleMode OrElse f Is Nothing OrElse f.IsDisposed Then Exit Sub
        If f.InvokeRequired Then
            If f.IsHandleCreated Then f.BeginInvoke(change, f)
        Else
            change(f)
        End If
    End Sub
End Class
