Imports System.Collections.ObjectModel
Imports Activation
Namespace ZalvaVik
''' <summary>
''' Lists the directory recipients of one class (GetLDAPFilterString) under the server's naming
''' context, or under the given ADs path and filter, with a check box each. OK hands the checked
''' ones back in RecipientObjectsInfo.
''' </summary>
Public Class RecipientBrowseDialog
    Inherits Form

    ''' <summary>
    ''' Load reads it to pre-check recipients with the same ADsPath. After OK it holds only the
    ''' checked ones; after Cancel it stays as the caller set it.
    ''' </summary>
    Public Property RecipientObjectsInfo As Collection(Of RecipientSelectionInfo)

    Private ReadOnly m_Server, m_UserName, m_Password, m_ADsPath, m_Filter As String
    Private ReadOnly lblDesc As New Label With {.Dock = DockStyle.Top, .Height = 32}
    Private ReadOnly lvRecipients As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .CheckBoxes = True, .FullRowSelect = True}
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
    Private WithEvents cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private WithEvents cmdOK As New Button With {.Text = "OK"}

    Public Sub New(ByVal strServerNameWithPortNo As String, ByVal strOrganizationName As String, ByVal strRecipientObjectClassName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngHandle As Long)
        ' The short form uses the default title and the organisation name as description, with no
        ' ADs path or filter, so the server's naming context and the class filter apply.
        Me.New(strServerNameWithPortNo, strOrganizationName, strRecipientObjectClassName, strUserName, strPassword, "", "Select Recipients", "", lngHandle, Nothing, Nothing)
    End Sub

    Public Sub New(ByVal strServerNameWithPortNo As String, ByVal strOrganizationName As String, ByVal strRecipientObjectClassName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strSpecification As String, ByVal strPickerDialogText As String, ByVal strPickerDialogDesc As String, ByVal lngHandle As Long, ByVal strAdspath As String, ByVal strAdsPathFilter As String)
        m_Server = strServerNameWithPortNo
        m_UserName = strUserName
        m_Password = strPassword
        m_ADsPath = strAdspath
        ' A non-empty ADs path filter replaces the recipient-class filter entirely.
        m_Filter = If(String.IsNullOrEmpty(strAdsPathFilter), LicenseManager.GetLDAPFilterString(strRecipientObjectClassName), strAdsPathFilter)
        Me.Text = If(String.IsNullOrEmpty(strPickerDialogText), "Select Recipients", strPickerDialogText)
        ' Without a description, the organisation name is shown above the list.
        lblDesc.Text = If(String.IsNullOrEmpty(strPickerDialogDesc), strOrganizationName, strPickerDialogDesc)
        Me.ClientSize = New Size(460, 340)
        Me.StartPosition = FormStartPosition.CenterParent
        lvRecipients.Columns.Add("Name", 200)
        lvRecipients.Columns.Add("E-mail", 220)
        pnlButtons.Controls.AddRange(New Control() {cmdCancel, cmdOK})
        Me.Controls.AddRange(New Control() {lvRecipients, lblDesc, pnlButtons})
        ' No AcceptButton is set, so Enter does not confirm the selection.
        Me.CancelButton = cmdCancel
    End Sub

    Private Sub RecipientBrowseDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' An empty ADs path searches from the default naming context of the given server.
        Dim strPath As String = If(String.IsNullOrEmpty(m_ADsPath), LicenseManager.GetDefalutNamingContext(m_Server), m_ADsPath)
        For Each objInfo As RecipientSelectionInfo In RecipientSelectionInfo.FindRecipients(strPath, m_UserName, m_Password, m_Filter)
            Dim lvItem As ListViewItem = lvRecipients.Items.Add(objInfo.DisplayName)
            lvItem.SubItems.Add(objInfo.EmailAddress)
            ' The Tag keeps the whole info object, so OK can return it without another directory
            ' search.
            lvItem.Tag = objInfo
            ' Recipients are matched by ADsPath, so a preset entry that this search does not find
            ' is not carried into the result of OK.
            If RecipientObjectsInfo IsNot Nothing Then lvItem.Checked = RecipientObjectsInfo.Any(Function(r) r.ADsPath = objInfo.ADsPath)
        Next
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' A new collection replaces the preset one, so unchecking an item removes it from the
        ' result.
        RecipientObjectsInfo = New Collection(Of RecipientSelectionInfo)
        For Each lvItem As ListViewItem In lvRecipients.CheckedItems
            RecipientObjectsInfo.Add(CType(lvItem.Tag, RecipientSelectionInfo))
        Next
        ' cmdOK has no DialogResult of its own; setting it here closes the dialog with OK.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
