Imports Activation
Namespace ZalvaVik
''' <summary>
''' Address book of ActiveDirectory.ShowAddressBookDialog: finds mail recipients by the start of
''' their name and adds the selected ones to the To, CC or BCC box it was handed (a box left
''' Nothing has its button disabled).
''' </summary>
Public Class FindNamesDialog
    Inherits Form

    ''' <summary>
    ''' A box left Nothing disables its button at load, so these must be set before the dialog is
    ''' shown.
    ''' </summary>
    Public Property ToAddressBox As RichTextBox
    Public Property CCAddressBox As RichTextBox
    Public Property BCCAddressBox As RichTextBox

    Private ReadOnly txtSearch As New TextBox With {.Dock = DockStyle.Fill}
    Private WithEvents cmdFind As New Button With {.Text = "Find", .Dock = DockStyle.Right}
    Private ReadOnly pnlSearch As New Panel With {.Dock = DockStyle.Top, .Height = 26}
    Private ReadOnly lvNames As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
    Private WithEvents cmdTo As New Button With {.Text = "To ->"}
    Private WithEvents cmdCC As New Button With {.Text = "Cc ->"}
    Private WithEvents cmdBCC As New Button With {.Text = "Bcc ->"}
    Private WithEvents cmdClose As New Button With {.Text = "Close", .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.Text = "Address Book"
        Me.ClientSize = New Size(460, 340)
        Me.StartPosition = FormStartPosition.CenterParent
        lvNames.Columns.Add("Name", 200)
        lvNames.Columns.Add("E-mail", 220)
        pnlSearch.Controls.AddRange(New Control() {txtSearch, cmdFind})
        pnlButtons.Controls.AddRange(New Control() {cmdTo, cmdCC, cmdBCC, cmdClose})
        Me.Controls.AddRange(New Control() {lvNames, pnlSearch, pnlButtons})
        ' Enter runs the search instead of closing the dialog.
        Me.AcceptButton = cmdFind
        Me.CancelButton = cmdClose
    End Sub

    Private Sub FindNamesDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        cmdTo.Enabled = ToAddressBox IsNot Nothing
        cmdCC.Enabled = CCAddressBox IsNot Nothing
        cmdBCC.Enabled = BCCAddressBox IsNot Nothing
    End Sub

    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFind.Click
        ' The LDAP filter's special characters are escaped as \hex codes, backslash first so the
        ' backslashes added by later replacements are not escaped again; e.g. "a(b" becomes
        ' "a\28b".
        Dim strName As String = txtSearch.Text.Trim().Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29")
        ' Each search replaces the earlier results.
        lvNames.Items.Clear()
        ' This matches names or mail addresses that start with the text: "smi" gives
        ' (|(cn=smi*)(mail=smi*)) inside the recipient-class filter, while empty text gives cn=*
        ' and lists every recipient. It uses the default naming context with empty credentials.
        For Each objInfo As RecipientSelectionInfo In RecipientSelectionInfo.FindRecipients(LicenseManager.GetDefalutNamingContext(""), "", "", "(&" & LicenseManager.GetLDAPFilterString("") & "(|(cn=" & strName & "*)(mail=" & strName & "*)))")
            lvNames.Items.Add(objInfo.DisplayName).SubItems.Add(objInfo.EmailAddress)
        Next
    End Sub

    Private Sub AddSelected(ByVal objBox As RichTextBox)
        For Each lvItem As ListViewItem In lvNames.SelectedItems
            ' A separator is added only when the box holds text that does not already end in ";";
            ' e.g. "Ann" becomes "Ann; Bob; ".
            If objBox.Text.Trim().Length > 0 AndAlso Not objBox.Text.TrimEnd().EndsWith(";") Then objBox.AppendText("; ")
            ' The display name from the first column is added, not the e-mail address.
            objBox.AppendText(lvItem.Text & "; ")
        Next
    End Sub

    Private Sub cmdTo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTo.Click
        AddSelected(ToAddressBox)
    End Sub

    Private Sub cmdCC_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCC.Click
        AddSelected(CCAddressBox)
    End Sub

    Private Sub cmdBCC_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBCC.Click
        AddSelected(BCCAddressBox)
    End Sub
End Class
End Namespace
