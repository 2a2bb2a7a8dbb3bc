Imports System.DirectoryServices
Namespace ZalvaVik
''' <summary>
''' Opened by ActiveDirectory.ShowCheckNameDialog when a typed name matched no directory entry or
''' several: the user picks one match (UserDisplayName) or removes the entry (ISDeleteThisList).
''' </summary>
Public Class CheckNamesDialog
    Inherits Form

    ''' <summary>
    ''' Set only by the OK and Remove buttons; the caller reads it after ShowDialog returns OK.
    ''' </summary>
    Public Property UserDisplayName As String
    ''' <summary>
    ''' Only Remove sets this to True and OK resets it to False, so when DialogResult is OK this
    ''' flag tells the two choices apart.
    ''' </summary>
    Public Property ISDeleteThisList As Boolean
    Public Property ToAddressName As String
    ''' <summary>
    ''' Set this before the form loads, because Load reads the list count to pick the message and to
    ''' enable OK. Results without a cn value are skipped, so the list can stay empty even when the
    ''' collection is not.
    ''' </summary>
    Public WriteOnly Property SearchResultCollection As SearchResultCollection
        Set(ByVal value As SearchResultCollection)
            lstMatches.Items.Clear()
            If value Is Nothing Then Return
            For Each objResult As SearchResult In value
                If objResult.Properties("cn").Count > 0 Then lstMatches.Items.Add(CStr(objResult.Properties("cn")(0)))
            Next
        End Set
    End Property

    Private ReadOnly lblInfo As New Label With {.Dock = DockStyle.Top, .Height = 36}
    Private ReadOnly lstMatches As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
    Private WithEvents cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private WithEvents cmdOK As New Button With {.Text = "OK"}
    Private WithEvents cmdDelete As New Button With {.Text = "Remove name"}

    Public Sub New()
        Me.Text = "Check Names"
        Me.ClientSize = New Size(380, 260)
        Me.StartPosition = FormStartPosition.CenterParent
        pnlButtons.Controls.AddRange(New Control() {cmdCancel, cmdOK, cmdDelete})
        Me.Controls.AddRange(New Control() {lstMatches, lblInfo, pnlButtons})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    Private Sub CheckNamesDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' An empty list means no match and a filled one means several matches; the typed text in
        ' ToAddressName is quoted in either message.
        lblInfo.Text = If(lstMatches.Items.Count = 0, "No match was found for """ & ToAddressName & """.", "More than one name matches """ & ToAddressName & """. Select one:")
        If lstMatches.Items.Count > 0 Then lstMatches.SelectedIndex = 0
        ' With nothing to pick, only Remove or Cancel can close the dialog.
        cmdOK.Enabled = lstMatches.Items.Count > 0
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If lstMatches.SelectedItem Is Nothing Then Return
        UserDisplayName = CStr(lstMatches.SelectedItem)
        ISDeleteThisList = False
        ' cmdOK has no DialogResult of its own, so setting it here closes the modal dialog.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
        ' Clearing the name keeps a choice from an earlier OK from reaching the caller.
        UserDisplayName = String.Empty
        ISDeleteThisList = True
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
