Imports System.DirectoryServices
Imports Activation
Namespace ZalvaVik
''' <summary>
''' One recipient picked in RecipientBrowseDialog or FindNamesDialog: its display name (cn), mail
''' address and directory path.
''' </summary>
Public Class RecipientSelectionInfo
    Public Property DisplayName As String
    Public Property EmailAddress As String
    Public Property ADsPath As String

    ''' <summary>
    ''' Lists the recipients under a directory path that match an LDAP filter. A failure is logged
    ''' and shown the way LicenseManager's directory helpers do, and gives an empty list.
    ''' </summary>
    Friend Shared Function FindRecipients(ByVal strADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strFilter As String) As List(Of RecipientSelectionInfo)
        Dim lstFound As New List(Of RecipientSelectionInfo)
        Dim objEntry As DirectoryEntry = Nothing
        Dim objSearcher As DirectorySearcher = Nothing
        Try
            If LicenseManager.OpenDirectoryEntryObject(strADsPath, strUserName, strPassword, AuthenticationTypes.Secure, objEntry) AndAlso _
               LicenseManager.OpenDirectorySearcher(objEntry, SearchScope.Subtree, New String() {"cn", "mail"}, strFilter, objSearcher) Then
                For Each objResult As SearchResult In objSearcher.FindAll()
                    Dim objInfo As New RecipientSelectionInfo With {.ADsPath = objResult.Path}
                    If objResult.Properties("cn").Count > 0 Then objInfo.DisplayName = CStr(objResult.Properties("cn")(0))
                    If objResult.Properties("mail").Count > 0 Then objInfo.EmailAddress = CStr(objResult.Properties("mail")(0))
                    lstFound.Add(objInfo)
                Next
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, "RecipientSelectionInfo", "FindRecipients")
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName & " - FR", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
        Return lstFound
    End Function
End Class
End Namespace
