' Resolves recipient text typed into rich text boxes against the directory, and opens picker
' dialogs for choosing recipients. GetDisplayNames is the entry point for an address box. It
' splits the text on semicolons and underlines in red the entries that fail the mail-address
' check. It then passes each such entry to ShowCheckNameDialog, which runs the private
' SearchUserNames prefix query and either takes the single match's cn or lets CheckNamesDialog
' choose. The lookup methods each open their own DirectoryEntry and DirectorySearcher at the
' default naming context through LicenseManager, filter to mail-enabled users and groups, and read
' only cn and mail. Caught errors are logged and shown in a message box rather than rethrown.
Imports System.DirectoryServices
Imports System.Collections.ObjectModel
Imports Activation
Namespace ZalvaVik
Public Class ActiveDirectory
    ''' <summary>
    ''' Class name passed to LicenseManager.WriteToLogFile so log entries identify their source;
    ''' each method passes its own name alongside it.
    ''' </summary>
    Private Const kn As String = "ActiveDirectory"

    ''' <summary>
    ''' Returns the string form of a Boolean, "True" or "False". The value comes from whichever
    ''' entry the second loop last handled without deleting it: True when that entry was a valid
    ''' address or resolved to a name, False when it resolved to nothing. A deleted entry leaves the
    ''' previous value, and empty text returns "False".
    ''' </summary>
    Public Function GetDisplayNames(ByRef AddressTextBox As System.Windows.Forms.RichTextBox) As String
        Dim strStringed As String = String.Empty
        Dim strSingleDisplayName As String = String.Empty
        Dim blnIsInvalidEmailorUserName As Boolean = False

        Dim bln_IsDeleteEntryCheck As Boolean = False
        Dim strSplitCharacters() As String = Nothing
        Dim I, finds As Integer

        Try

            If Not String.IsNullOrEmpty(AddressTextBox.Text) Then
                ' Splitting on ';' keeps empty pieces, so "a;;b" or a trailing ';' yields empty
                ' entries; the first loop skips them, but the second loop does not.
                strSplitCharacters = AddressTextBox.Text.Split(";")
                finds = 0

                ' The first pass only marks entries: those rejected by
                ' LicenseManager.IsValidMailAddress are underlined in red, with no directory
                ' lookup yet.
                For I = 0 To strSplitCharacters.Length - 1
                    If ((Not String.IsNullOrEmpty(strSplitCharacters(I))) = True) Then
                        If LicenseManager.IsValidMailAddress(strSplitCharacters(I)) = False Then
                            Dim fontNonValidDisplayName As Font = New Font(Control.DefaultFont, FontStyle.Underline)
                            ' Searching from finds, the end of the last marked entry, makes
                            ' repeated text mark its next occurrence. For "ann;ann", the first
                            ' search finds 0 and sets finds to 3, so the second search starts at 3
                            ' and finds 4.
                            AddressTextBox.Select(AddressTextBox.Text.IndexOf(strSplitCharacters(I), finds), strSplitCharacters(I).Length)
                            finds = AddressTextBox.SelectionStart + AddressTextBox.SelectionLength
                            AddressTextBox.SelectionColor = System.Drawing.Color.Red
                            AddressTextBox.SelectionFont = fontNonValidDisplayName
                            ' The fonts are not disposed: Mono's RichTextBox keeps the Font it is given and draws with it.
                        End If
                    End If 'If ((Not String.IsNullOrEmpty(strSplitCharacters(I))) = True) Then
                Next
                ' Reset because the second pass walks the text from the start again, and the
                ' replacements below change its length.
                finds = 0

                'Iterate the Email address list to check EMail address or Display name
                For I = 0 To strSplitCharacters.Length - 1
                    strSingleDisplayName = String.Empty
                    bln_IsDeleteEntryCheck = False

                    ' Invalid entries are trimmed before lookup, and ShowCheckNameDialog fills
                    ' strSingleDisplayName and may set the delete flag through its ByRef
                    ' parameters. Valid addresses are kept as their own display text.
                    If (LicenseManager.IsValidMailAddress(strSplitCharacters(I)) = False) Then
                        ShowCheckNameDialog(strSplitCharacters(I).Trim(), strSingleDisplayName, bln_IsDeleteEntryCheck)
                    Else
                        strSingleDisplayName = strSplitCharacters(I)
                        blnIsInvalidEmailorUserName = True
                    End If

                    If (bln_IsDeleteEntryCheck = True) Then
                        ' Deletion locates the entry with IndexOf from the start of the text
                        ' rather than from finds, and removes only the entry text, leaving its ';'
                        ' separator in place.
                        AddressTextBox.Select(AddressTextBox.Text.IndexOf(strSplitCharacters(I)), strSplitCharacters(I).Length)
                        finds = AddressTextBox.SelectionStart
                        AddressTextBox.SelectedText = String.Empty
                    Else
                        If String.IsNullOrEmpty(strSingleDisplayName) = False Then
                            Dim fontValidDisplayName As Font = New Font(Control.DefaultFont, FontStyle.Underline)

                            ' The untrimmed entry is replaced by the display name, and finds moves
                            ' to the end of the inserted name so the next search begins after it.
                            ' Example: entry "jo" at 0 replaced by "John Smith" gives finds 10,
                            ' although the entry was 2 characters long.
                            AddressTextBox.Select(AddressTextBox.Text.IndexOf(strSplitCharacters(I), finds), strSplitCharacters(I).Length)
                            finds = AddressTextBox.SelectionStart + strSingleDisplayName.Length
                            AddressTextBox.SelectedText = strSingleDisplayName
                            ' The name is reselected with IndexOf from the start of the text, so
                            ' the first occurrence of that name receives the window text colour
                            ' and the underline.
                            AddressTextBox.SelectionStart = AddressTextBox.Text.IndexOf(strSingleDisplayName)
                            AddressTextBox.SelectionLength = strSingleDisplayName.Length
                            AddressTextBox.SelectionColor = SystemColors.WindowText
                            AddressTextBox.SelectionFont = fontValidDisplayName

                            ' Collapsing the selection at the end and setting a regular font makes
                            ' text typed afterwards plain instead of inheriting the underline.
                            AddressTextBox.SelectionStart = AddressTextBox.Text.Length
                            fontValidDisplayName = New Font(Control.DefaultFont, FontStyle.Regular)
                            AddressTextBox.SelectionFont = fontValidDisplayName

                            blnIsInvalidEmailorUserName = True
                        Else
                            blnIsInvalidEmailorUserName = False
                        End If 'If String.IsNullOrEmpty(strSingleDisplayName) = False Then
                    End If
                Next
            End If

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "GetDisplayNames")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - GDN", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' Set in Finally so the flag is still returned when an exception was caught and
            ' reported.
            GetDisplayNames = CStr(blnIsInvalidEmailorUserName)
        End Try
    End Function
    ''' <summary>
    ''' Resolves one typed name. Zero or several prefix matches open CheckNamesDialog, seeded with
    ''' the current ByRef values and the search results; its name and delete flag are copied back
    ''' unless it was cancelled, and the method returns True. Exactly one match sets DisplayName to
    ''' that entry's cn and returns False. A failed search clears DisplayName, and an empty name
    ''' returns False with nothing changed.
    ''' </summary>
    Public Function ShowCheckNameDialog(ByVal ToAddressName As String, ByRef DisplayName As String, ByRef ISDeleteThisList As Boolean) As Boolean
        Dim m_SearchResults As SearchResult

        Dim searchResultsColl As SearchResultCollection = Nothing
        Dim sn As CheckNamesDialog = Nothing

        Dim blnUserNameTyped As Boolean = False

        Try
            If (String.IsNullOrEmpty(ToAddressName) = True) Then
                Return False
            End If

            If (SearchUserNames(searchResultsColl, ToAddressName) = True) Then
                If (searchResultsColl.Count = 0) Or (searchResultsColl.Count > 1) Then
                    sn = New CheckNamesDialog
                    sn.UserDisplayName = DisplayName
                    sn.ISDeleteThisList = ISDeleteThisList
                    sn.SearchResultCollection = searchResultsColl
                    sn.ToAddressName = ToAddressName
                    sn.ShowDialog()

                    If sn.DialogResult <> DialogResult.Cancel Then
                        DisplayName = sn.UserDisplayName
                        ISDeleteThisList = sn.ISDeleteThisList
                    End If

                    blnUserNameTyped = True
                ElseIf (searchResultsColl.Count = 1) Then
                    For Each m_SearchResults In searchResultsColl
                        ' Only the first value of the single result's cn property is taken as the
                        ' display name.
                        DisplayName = CStr(m_SearchResults.Properties("cn").Item(0))
                        Exit For
                    Next
                End If
            Else
                DisplayName = String.Empty
            End If

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "ShowCheckNameDialog")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - SCND", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ShowCheckNameDialog = blnUserNameTyped
            sn = Nothing
        End Try
    End Function
    ' This function is used for Sending single Selected recipent link.
    Public Function ShowBrowseForReceipientsDialog(ByVal strServerNameWithPortNo As String, ByVal strOrganizationName As String, ByVal strRecipientObjectClassName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngHandle As Long, ByRef objRecipientSelectionInfo As Collection(Of RecipientSelectionInfo)) As Boolean

        Dim obj_RecipientsSearch As RecipientBrowseDialog = Nothing
        Try
            obj_RecipientsSearch = New RecipientBrowseDialog(strServerNameWithPortNo, strOrganizationName, strRecipientObjectClassName, strUserName, strPassword, lngHandle)
            ' The caller's collection is handed to the dialog as the starting selection. It is
            ' replaced by the dialog's collection only when the dialog closes with OK; any other
            ' result leaves the ByRef argument as it was and returns False.
            obj_RecipientsSearch.RecipientObjectsInfo = objRecipientSelectionInfo
            obj_RecipientsSearch.ShowDialog()

            If (obj_RecipientsSearch.DialogResult = DialogResult.OK) Then
                objRecipientSelectionInfo = obj_RecipientsSearch.RecipientObjectsInfo
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "ShowBrowseForReceipients")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - SBFRD", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Finally

        End Try
    End Function

    Public Function ShowBrowseForReceipientsDialog(ByVal strServerNameWithPortNo As String, ByVal strOrganizationName As String, ByVal strRecipientObjectClassName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngHandle As Long, ByRef strSpecification As String, ByRef strPickerDialogText As String, ByRef strPickerDialogDesc As String, ByRef objRecipientSelectionInfo As Collection(Of RecipientSelectionInfo), Optional ByVal strAdspath As String = Nothing, Optional ByVal strAdsPathFilter As String = Nothing) As Boolean

        Dim obj_RecipientsSearch As RecipientBrowseDialog = Nothing
        Try
            ' Same flow as the shorter overload, but the picker specification, dialog text,
            ' description and the optional ADsPath and path filter are also passed to the dialog
            ' constructor.
            obj_RecipientsSearch = New RecipientBrowseDialog(strServerNameWithPortNo, strOrganizationName, strRecipientObjectClassName, strUserName, strPassword, strSpecification, strPickerDialogText, strPickerDialogDesc, lngHandle, strAdspath, strAdsPathFilter)
            obj_RecipientsSearch.RecipientObjectsInfo = objRecipientSelectionInfo
            obj_RecipientsSearch.ShowDialog()

            If (obj_RecipientsSearch.DialogResult = DialogResult.OK) Then
                objRecipientSelectionInfo = obj_RecipientsSearch.RecipientObjectsInfo
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "ShowBrowseForReceipientsDialog")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - SBRD", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Finally

        End Try
    End Function

    ' This function for complete if object having mail enabled
    ' it will return the email address 

    Public Function GetEMailAddressForADObjects(ByVal ADObjectDisplayName As String, ByRef ADObjectEmailAddress As String) As Boolean
        ' Wraps the single name in a one-element array for the array overload and returns the
        ' first address that overload found. When the name matches several objects, this is
        ' whichever one the directory returned first.
        Dim arrDisplayNames(0) As String
        Dim arrEmailAddresses(-1) As String
        Dim blnEmailFound As Boolean = False
        Dim blnEFA As Boolean

        Try
            arrDisplayNames(0) = ADObjectDisplayName
            blnEFA = GetEMailAddressForADObjects(arrDisplayNames, arrEmailAddresses)
            If (blnEFA = True) Then
                ADObjectDisplayName = arrDisplayNames(0)
                ADObjectEmailAddress = arrEmailAddresses(0)
                blnEmailFound = True
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "GetEMailAddressForADObjects")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - GEMADO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            blnEmailFound = False
        End Try
        Return blnEmailFound
    End Function

    ''' <summary>
    ''' Looks up mail addresses for a list of cn values in one query. The result array is resized to
    ''' the number of directory hits and filled in result order, so its length and order need not
    ''' match the input; no hits set it to Nothing and return False.
    ''' </summary>
    Public Function GetEMailAddressForADObjects(ByVal ListofADObjectDisplayName() As String, ByRef ListofADObjectEmailAddress() As String) As Boolean
        Dim I As Integer
        Dim strSearchFilter As String = String.Empty
        Dim strDisplayNames As String = String.Empty
        Dim strEmailAddress As String = String.Empty
        Dim strNamingContext As String = String.Empty
        Dim blnEmailFound As Boolean = False

        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearch As DirectorySearcher = Nothing
        Dim objSearchResult As SearchResult
        Dim objSearchResultCollection As SearchResultCollection


        Try
            If (ListofADObjectDisplayName.Length > 0) Then
                For I = 0 To ListofADObjectDisplayName.GetUpperBound(0)
                    ' Each name becomes an escaped exact cn term, and the terms are OR-ed
                    ' together: ["Ann", "Bo"] gives "(|(cn=Ann)(cn=Bo))".
                    strDisplayNames = strDisplayNames + "(cn=" + EscapeLdapFilterValue(ListofADObjectDisplayName(I)) + ")"
                Next
                strDisplayNames = "(|" & strDisplayNames & ")"
            End If

            If (String.IsNullOrEmpty(strDisplayNames) = False) Then
                ' The fixed clause admits three kinds of object: users with homeMDB or
                ' msExchHomeServerName, users with mailnickname but neither of those, and groups
                ' with mailnickname but neither of those. The name list is AND-ed onto it.
                strSearchFilter = "(&(|" & "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))" & "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))" & "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*))))))" & "(" + strDisplayNames + "))"
            Else
                ' With an empty input array no name restriction is added, so the query returns
                ' every object the recipient clause admits.
                strSearchFilter = "(|" & "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))" & "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))" & "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*))))))"
            End If

            strNamingContext = LicenseManager.GetDefalutNamingContext("")

            ' Binds at the default naming context and searches the whole subtree below it, loading
            ' only cn and mail.
            If (LicenseManager.OpenDirectoryEntryObject(strNamingContext, String.Empty, String.Empty, AuthenticationTypes.Secure, objDirectoryEntry) = True) Then
                If (LicenseManager.OpenDirectorySearcher(objDirectoryEntry, SearchScope.Subtree, New String() {"cn", "mail"}, strSearchFilter, objDirectorySearch) = True) Then
                    objSearchResultCollection = objDirectorySearch.FindAll()
                    If (objSearchResultCollection.Count > 0) Then
                        ReDim ListofADObjectEmailAddress(objSearchResultCollection.Count - 1)

                        I = 0

                        For Each objSearchResult In objSearchResultCollection
                            ' Only the first value of each result's mail property is taken.
                            strEmailAddress = objSearchResult.Properties("mail").Item(0).ToString()
                            ListofADObjectEmailAddress(I) = strEmailAddress
                            strEmailAddress = String.Empty

                            I = I + 1
                        Next

                        blnEmailFound = True
                    Else
                        ListofADObjectEmailAddress = Nothing
                    End If
                End If
                objDirectorySearch.Dispose()
            End If

            objDirectoryEntry.Close()
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "GetEMailAddressForADObjects")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - GMADO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            blnEmailFound = False
        Finally
            objDirectorySearch = Nothing
            objDirectoryEntry = Nothing
            objSearchResultCollection = Nothing

            GetEMailAddressForADObjects = blnEmailFound
        End Try
    End Function

    ''' <summary>
    ''' Exact-match lookup on mail within the same recipient clause, returning the cn of the first
    ''' hit. An empty input, no hit or a caught error all yield an empty string.
    ''' </summary>
    Public Function GetDisplayNameofEmailAddress(ByVal EmailAddress As String) As String
        Dim strSearchFilter As String = String.Empty
        Dim strTempSearchFilter As String = String.Empty
        Dim strNamingContext As String = String.Empty
        Dim blnUserDisplayNameFound As Boolean = False

        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearch As DirectorySearcher = Nothing
        Dim objSearchResult As SearchResult = Nothing
        Dim gdn As String = ""

        Dim objSearchResultCollection As SearchResultCollection

        Try
            If String.IsNullOrEmpty(EmailAddress) Then
                Return ""
            End If

            ' The escaped address becomes a single-term OR, so a value such as "a)b" stays inside
            ' its term as "a\29b".
            strTempSearchFilter = "(|(mail=" + EscapeLdapFilterValue(EmailAddress) + "))"
            strSearchFilter = "(&" + "(|" + "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))" + "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))" + "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*))))))" + "(" + strTempSearchFilter + "))"
            strNamingContext = LicenseManager.GetDefalutNamingContext("")

            If (LicenseManager.OpenDirectoryEntryObject(strNamingContext, String.Empty, String.Empty, AuthenticationTypes.Secure, objDirectoryEntry) = True) Then
                If (LicenseManager.OpenDirectorySearcher(objDirectoryEntry, SearchScope.Subtree, New String() {"cn", "mail"}, strSearchFilter, objDirectorySearch) = True) Then
                    objSearchResultCollection = objDirectorySearch.FindAll()

                    If (objSearchResultCollection.Count > 0) Then
                        objSearchResult = objSearchResultCollection.Item(0)
                        gdn = objSearchResult.Properties("cn").Item(0).ToString()

                        blnUserDisplayNameFound = True
                    End If
                End If
                objDirectorySearch.Dispose()
            End If

            objDirectoryEntry.Close()
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "GetDisplayNameofEmailAddress")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - GDNEA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            blnUserDisplayNameFound = False
        Finally
            objDirectorySearch = Nothing
            objDirectoryEntry = Nothing
            objSearchResultCollection = Nothing
        End Try
        Return gdn
    End Function

    Public Sub ShowAddressBookDialog(ByRef ToAddressBox As System.Windows.Forms.RichTextBox, ByRef Parent As Object)
        ' The shorter overloads pass Nothing for the CC and BCC boxes they lack, so the dialog
        ' receives only the boxes the caller supplied.
        ShowAddressBookDialog(ToAddressBox, Nothing, Nothing, Parent)
    End Sub

    Public Sub ShowAddressBookDialog(ByRef ToAddressBox As System.Windows.Forms.RichTextBox, ByRef CCAddressBox As System.Windows.Forms.RichTextBox, ByRef Parent As Object)
        ShowAddressBookDialog(ToAddressBox, CCAddressBox, Nothing, Parent)
    End Sub

    Public Sub ShowAddressBookDialog(ByRef ToAddressBox As System.Windows.Forms.RichTextBox, ByRef CCAddressBox As System.Windows.Forms.RichTextBox, ByRef BCCAddressBox As System.Windows.Forms.RichTextBox, ByRef Parent As Object)
        Try
            Dim sn As FindNamesDialog = New FindNamesDialog
            sn.ToAddressBox = ToAddressBox
            sn.CCAddressBox = CCAddressBox
            sn.BCCAddressBox = BCCAddressBox

            ' With no parent the dialog is shown without an explicit owner. Otherwise Parent must
            ' implement IWin32Window, or the cast throws and the error is reported below.
            If Parent Is Nothing Then
                sn.ShowDialog()
            Else
                sn.ShowDialog(CType(Parent, IWin32Window))
            End If
            sn = Nothing

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "ShowAddressBookDialog")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - SABD", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub


    ''' <summary>
    ''' Prefix search on cn or mail. The trailing * is appended after escaping, so "jo" matches
    ''' "John" or an address starting with "jo", while a '*' typed by the user is searched
    ''' literally. Returns True whenever FindAll ran, including with zero hits, and leaves the
    ''' collection to the caller, which reads its Count.
    ''' </summary>
    Private Function SearchUserNames(ByRef objSearchResultCollection As SearchResultCollection, ByVal SearchString As String) As Boolean
        Dim strUserDisplayName As String = String.Empty
        Dim strNamingContext As String = String.Empty
        Dim strSearchFilter As String = String.Empty
        Dim blnSearchProcessed As Boolean = False

        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearch As DirectorySearcher = Nothing

        Try
            strSearchFilter = "(&(|" + "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))" + "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))" + "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*))))))" + "(|(cn=" + EscapeLdapFilterValue(SearchString) + "*)(mail=" + EscapeLdapFilterValue(SearchString) + "*)))"
            strNamingContext = LicenseManager.GetDefalutNamingContext("")

            If (LicenseManager.OpenDirectoryEntryObject(strNamingContext, String.Empty, String.Empty, AuthenticationTypes.Secure, objDirectoryEntry) = True) Then
                If (LicenseManager.OpenDirectorySearcher(objDirectoryEntry, SearchScope.Subtree, New String() {"cn", "mail"}, strSearchFilter, objDirectorySearch) = True) Then
                    objSearchResultCollection = objDirectorySearch.FindAll
                    blnSearchProcessed = True
                End If

                objDirectorySearch.Dispose()
            End If

            objDirectoryEntry.Close()
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, kn, "SearchNames")
            Windows.Forms.MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " - SN", MessageBoxButtons.OK, MessageBoxIcon.Information)
            blnSearchProcessed = False
        Finally
            objDirectorySearch = Nothing
            objDirectoryEntry = Nothing

            SearchUserNames = blnSearchProcessed
        End Try
    End Function

    ''' <summary>
    ''' Escapes the characters that are special in an LDAP filter value as a backslash plus two hex
    ''' digits. The backslash is replaced first so the backslashes added by later replacements are
    ''' not escaped again: "a*(b)" becomes "a\2a\28b\29". Null or empty input is returned unchanged.
    ''' </summary>
    Private Function EscapeLdapFilterValue(ByVal Value As String) As String
        If String.IsNullOrEmpty(Value) Then
            Return Value
        End If
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0).ToString(), "\00")
    End Function

End Class
End Namespace
