Imports System.Web
Imports CylaTia.Administration
Imports System.Web.UI.WebControls
Imports System.Text
Imports CylaTia.Clients.Web

Namespace Mondo
    Partial Public Class Request
        Inherits System.Web.UI.Page

#Region "Variables"

        ' Global messages class

#End Region

#Region "Address Book"

        ''' <summary>
        ''' Writes the address book as XML. Source 0 reads a mailbox contact folder, and Source 1
        ''' reads the postoffice directory, which may come from the cache. The rows are then sorted,
        ''' and one ELEMENT is written per row with only the requested columns. Failures reply with
        ''' RETURNVALUE 0 and an ERROR_VALUE.
        ''' </summary>
        Private Sub ListAddressBook()
            ' Copy of the contact list
            Dim oViewToSort As DataView = Nothing

            Dim oContacts As MailboxContact.Contacts
            Dim iGroups As Integer
            Dim MaxContacts As Integer = 0
            Dim AddressFilter As String = ""

            Dim AddressSearch As String = ""
            Dim AddressColumns As String = ""
            Dim AddressSortField As String = ""
            Dim AddressSortOrder As String = ""

            Dim Folder As String

            Dim odirectory As Directory
            Dim oContactsCSV As System.Data.DataTable
            Dim oSecurityEx As Security

            Dim oContactColumns As String()

            Dim PushPhoneM As Boolean
            Dim PushPhoneW As Boolean
            Dim PushPhoneH As Boolean
            Dim MobileView As Boolean

            Folder = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderOnlySanitized)
            iGroups = 1

            Dim Source As Integer = 0
            Dim AddressView As String = ""
            Dim oPathInfo As ItemPathDetailsBase = Nothing
            Dim Entries As Integer

            oSecurityEx = New Security()

            ' A value that cannot be converted to Integer is logged and the default of 1 is kept.
            Try
                iGroups = MyValue("Groups", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Catch ex As Exception
                LogException(ex, "CylaTia", "Exception occurred reading the contact groups parameter")
                iGroups = 1
            End Try

            ' A non-numeric Source is logged and falls back to 0, the mailbox contact folder.
            Try
                Source = MyValue("Source", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Catch ex As Exception
                LogException(ex, "CylaTia", "Exception occurred reading the contact Source parameter")
                Source = 0
            End Try

            ' All five fields are read in one Try block, so a failure part-way leaves the
            ' remaining fields at their "" defaults.
            Try
                AddressColumns = MyValue("Columns", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                AddressSearch = MyValue("Filter", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                AddressSortField = MyValue("SortField", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                AddressSortOrder = MyValue("SortOrder", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                AddressView = MyValue("View", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Catch ex As Exception
                LogException(ex, "CylaTia", "Exception occurred reading page parameters")
            End Try

            ' Columns is split on commas without trimming, so the names must match exactly what
            ' HasColumn compares. A missing field leaves oContactColumns Nothing.
            If (AddressColumns IsNot Nothing) Then
                oContactColumns = AddressColumns.Split(","c)
            Else
                oContactColumns = Nothing
            End If

            ' Both FullName and an empty or missing field sort on the Unicode name column. The
            ' check uses the non-short-circuit Or, and Nothing compares equal to "".
            If (AddressSortField = "" Or AddressSortField = "FullName") Then
                AddressSortField = "FullName_Unicode"
            End If

            If (AddressSortField = "Nickname") Then
                AddressSortField = "Nickname_Unicode"
            End If

            If (AddressSortOrder = "") Then
                AddressSortOrder = "Asc"
            End If

            oContacts = New MailboxContact.Contacts()
            oContacts.Postoffice = CStr(Session("AUTH_ACCOUNT"))
            oContacts.UserName = CStr(Session("AUTH_USERNAME"))

            Try
                ' Reads the per-user contact limit and the stored filter. A failure is logged and
                ' leaves 0 and "", which gives the 300-record page size below.
                MaxContacts = Options.GetOptionValue("Max Contacts", oContacts.Postoffice, oContacts.UserName, 0, "WebMail", -1, Nothing)
                AddressFilter = Options.GetOptionString("AddressBookFilter", CStr(Session("AUTH_ACCOUNT")), CStr(Session("AUTH_USERNAME")), "WebMail")
            Catch ex As Exception
                LogException(ex, "CylaTia", "Exception occurred reading contact filtering parameters")
            End Try

            ' A positive limit becomes the page size, and anything else uses 300. For Source 1 the
            ' same limit also triggers the "too large" check further down.
            If (MaxContacts > 0) Then
                oContacts.RecordsPerPage = MaxContacts
            Else
                oContacts.RecordsPerPage = 300
            End If

            ' This web request can handle either internal (Mailbox Contact DB) or external (General Address Book) sources
            If (Source = 0) Then
                ' Internal "Mailbox Contact DB"....
                If (Not String.IsNullOrEmpty(Folder)) Then

                    ' A folder starting with "SF:" in any case is a shared folder. Its owner
                    ' postoffice, mailbox and relative path are parsed from it, and "R" access is
                    ' checked against the full folder URI.
                    If (Folder.ToUpperInvariant.StartsWith("SF:")) Then
                        'Shared folder
                        oPathInfo = New ItemPathDetailsBase(Folder)

                        oSecurityEx.CurrentPostoffice = oPathInfo.Postoffice
                        oSecurityEx.CurrentUser = oPathInfo.Mailbox

                        If (Not (oSecurityEx.HasAccess(Folder, "R"))) Then
                            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""LIST-ADDRESSBOOK""><SOURCE>0</SOURCE><RETURNVALUE>0</RETURNVALUE></BASEELEMENT>")
                            ' Response.End stops the request here by aborting the thread, so
                            ' nothing below runs after this fixed RETURNVALUE 0 element.
                            Response.End()
                        Else
                            oContacts.Postoffice = oPathInfo.Postoffice
                            oContacts.UserName = oPathInfo.Mailbox
                            ' The shared path's forward slashes become backslashes, for the same
                            ' form as the other folder paths.
                            oContacts.RelativeFolderPath = oPathInfo.RelativePath.Replace("/", "\")
                        End If
                    Else
                        ' A plain folder name gets a leading backslash, so "Friends" becomes
                        ' "\Friends". No folder at all reads "\Contacts".
                        oContacts.RelativeFolderPath = "\" & Folder
                    End If

                Else
                    oContacts.RelativeFolderPath = "\Contacts"
                End If

                ' The root path kept in the session from an earlier listing is handed in when it
                ' is non-empty. The line after ListContacts stores whatever value the contact list
                ' left, for the next request.
                If (Len(Session("POSTOFFICE_ROOT_PATH")) > 0) Then
                    oContacts.PostofficeRootPath = CStr(Session("POSTOFFICE_ROOT_PATH"))
                End If

                ' The stored option filter is set only when it is non-empty, while the user's
                ' search text is always set.
                oContacts.GroupMode = 1
                If (AddressFilter.Length > 0) Then
                    oContacts.FilterParameters = AddressFilter
                End If

                oContacts.Filter = AddressSearch

                oViewToSort = oContacts.ListContacts(False)
                Session("POSTOFFICE_ROOT_PATH") = oContacts.PostofficeRootPath

                ' An IndexResult of 0 is reported as error 7 and the method returns without
                ' writing any rows.
                If (oContacts.IndexResult = 0) Then

                    ' The index used to access the contact is in error
                    Response.Write(CylaTia.Clients.WebMail.Mondo.WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR_VALUE>7</ERROR_VALUE>" & vbCrLf)
                    Response.Write("<ERROR_DESCRIPTION>A permission or index corruption error occured when accessing the message store. To resolve this issue you should contact your system administrator.</ERROR_DESCRIPTION>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")

                    Exit Sub
                End If

            ElseIf (Source = 1) Then
                ' External Address book source
                odirectory = New Directory()
                ' The cache lifetime is in minutes. A value of 0 or less turns caching off, so the
                ' directory is read on every request.
                Dim CachePeriod As Integer = 0
                CachePeriod = Options.GetSystemOptionStatus("Cache Timeout", "", "", "WebMail")

                odirectory.Account = SelectedUser.Postoffice
                odirectory.FilterParameters = AddressFilter
                odirectory.RecordsPerPage = gContactsPerPage

                If (CachePeriod > 0) Then
                    ' Check cache...
                    oContactsCSV = CType(Cache("Directory-" & SelectedUser.Postoffice), System.Data.DataTable)
                    If (Not oContactsCSV Is Nothing) Then
                        ' Got a copy...
                        oViewToSort = New DataView
                        oViewToSort.Table = oContactsCSV.Copy()
                    End If
                End If

                If (oViewToSort Is Nothing) Then
                    oViewToSort = odirectory.ListDirectory("CYLATIA")
                    ' The entry expires at an absolute time, CachePeriod minutes after insertion,
                    ' with no sliding renewal. A period of 15 drops it 15 minutes later however
                    ' often it is read.
                    If (CachePeriod > 0) AndAlso oViewToSort IsNot Nothing Then
                        ' Add to cache...
                        Cache.Insert("Directory-" & SelectedUser.Postoffice, oViewToSort.Table.Copy(), Nothing, System.DateTime.Now.AddMinutes(CachePeriod), System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, Nothing)
                    End If
                End If

                ' The search text, or "" when there is none, is applied to the view's own table
                ' copy by FilterTable.
                If (Len(AddressSearch) > 0) Then
                    odirectory.Filter = AddressSearch
                Else
                    odirectory.Filter = ""
                End If

                If (Not oViewToSort Is Nothing) Then
                    odirectory.FilterTable(oViewToSort.Table, odirectory.Filter)
                End If
            End If

            If (Not IsNothing(oViewToSort)) Then

                ' The row limit is enforced here only for Source 1; Source 0 is bounded by
                ' RecordsPerPage instead. With MaxContacts 100 and 150 rows, the reply is error 3
                ' and no rows are written.
                If (Not (Source = 0) And MaxContacts > 0 And oViewToSort.Count > MaxContacts) Then
                    Response.Write(CylaTia.Clients.WebMail.Mondo.WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR_VALUE>3</ERROR_VALUE>" & vbCrLf)
                    Response.Write("<ERROR_DESCRIPTION>Record set is too large.</ERROR_DESCRIPTION>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")
                    Exit Sub
                End If

                ' Sorting by ContactGroup maps to the ObjectType column only for mailbox contacts.
                If (AddressSortField = "ContactGroup" And Source = 0) Then AddressSortField = "ObjectType"

                ' The sort string is built as "<field> <order>", for example "FullName_Unicode
                ' Asc". A field that is not a column of the table makes the DataView throw.
                oViewToSort.Sort = AddressSortField & " " & AddressSortOrder

                Dim oBuilder As System.Text.StringBuilder
                Dim sPhoneM As String
                Dim oRowView As DataRowView

                oBuilder = New System.Text.StringBuilder()

                ' The mobile view always includes the PhoneM column and keeps only rows whose
                ' mobile number is non-empty.
                MobileView = (AddressView = "Mobile")
                PushPhoneM = MobileView Or Me.HasColumn(oContactColumns, "PhoneM")
                PushPhoneH = Me.HasColumn(oContactColumns, "PhoneH")
                PushPhoneW = Me.HasColumn(oContactColumns, "PhoneW")
                sPhoneM = ""

                For Each oRowView In oViewToSort

                    ' Entries is zeroed for every row, including rows that are skipped. COLUMNS
                    ' therefore reports the count from the last row in the view: 0 when that row
                    ' was skipped or the view is empty, and 2 for Columns "Email,FullName".
                    Entries = 0

                    If (PushPhoneM) Then
                        Try
                            ' A missing column or a DBNull value makes CStr throw, which gives ""
                            ' without logging. In the mobile view such a row is then left out.
                            sPhoneM = Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("PhoneM")))
                        Catch ex As Exception
                            sPhoneM = ""
                        End Try
                    End If

                    If (Not MobileView Or (MobileView And Not String.IsNullOrEmpty(sPhoneM))) Then

                        oBuilder.Append("<ELEMENT ID=""" & oRowView.Row("MessageID") & """>")

                        ' Each optional column follows the same pattern. The element is written
                        ' only when the column was requested, and a read or conversion failure is
                        ' logged and leaves the element empty.
                        If (Me.HasColumn(oContactColumns, "Email")) Then
                            oBuilder.Append("<EMAIL>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("Email")))))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</EMAIL>")
                            Entries += 1
                        End If

                        If (Me.HasColumn(oContactColumns, "FullName")) Then
                            oBuilder.Append("<FULLNAME>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("FullName")))))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</FULLNAME>")
                            Entries += 1
                        End If

                        If (Me.HasColumn(oContactColumns, "Nickname")) Then
                            oBuilder.Append("<NICKNAME>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("Nickname")))))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</NICKNAME>")
                            Entries += 1
                        End If

                        If (Me.HasColumn(oContactColumns, "Business")) Then
                            oBuilder.Append("<BUSINESS>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("Business")))))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</BUSINESS>")
                            Entries += 1
                        End If

                        ' The mobile number was already prepared for this row above, so it is
                        ' written without being read again.
                        If (PushPhoneM) Then
                            oBuilder.Append("<PHONEM>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(sPhoneM))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</PHONEM>")
                            Entries += 1
                        End If

                        If (PushPhoneW) Then
                            oBuilder.Append("<PHONEW>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("PhoneW")))))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</PHONEW>")
                            Entries += 1
                        End If

                        If (PushPhoneH) Then
                            oBuilder.Append("<PHONEH>")
                            Try
                                oBuilder.Append(WebRequest.CDATA(Messages.MailMessages.WebPrep_Subject(CStr(oRowView.Row("PhoneH")))))
                            Catch ex As Exception
                                LogException(ex, "CylaTia", "")
                                oBuilder.Append("")
                            End Try
                            oBuilder.Append("</PHONEH>")
                            Entries += 1
                        End If

                        ' TYPE is written for every row, is not counted in Entries, and goes
                        ' through WebPrep_String without CDATA.
                        oBuilder.Append("<TYPE>")
                        Try
                            oBuilder.Append(oMessages.WebPrep_String(CStr(oRowView.Row("ObjectType"))))
                        Catch ex As Exception
                            LogException(ex, "CylaTia", "")
                            oBuilder.Append("")
                        End Try
                        oBuilder.Append("</TYPE>")

                        oBuilder.Append("</ELEMENT>")
                    End If
                Next

                ' The header is written after the loop because it carries the COLUMNS count. That
                ' is why the rows were buffered in oBuilder first.
                Response.Write(CylaTia.Clients.WebMail.Mondo.WebRequest.BaseElement.Header(Cmd, "RESULT", "COLUMNS=""" & Entries & """"))
                Response.Write(oBuilder.ToString())

                Response.Write("</BASEELEMENT>")

                oViewToSort = Nothing

            Else
                ' A Nothing view, whether from the directory or the contact list, is reported as
                ' error 7.
                Response.Write(CylaTia.Clients.WebMail.Mondo.WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR_VALUE>7</ERROR_VALUE>" & vbCrLf)
                Response.Write("<ERROR_DESCRIPTION>Unable to access server contacts because the dataset returned is empty. To resolve this issue you should contact your system administrator.</ERROR_DESCRIPTION>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
            End If

        End Sub

#Region "Contact Pictures"

        Public Function GetContactPicture() As Long

            Dim result As Long

            Dim postOffice As String = CStr(Session("AUTH_ACCOUNT"))
            Dim mailbox As String = CStr(Session("AUTH_USERNAME"))

            Return result
        End Function

        ''' <summary>
        ''' Takes the first uploaded file when its content type mentions jpeg, gif or png. The image
        ''' is scaled down to fit 125 by 125 keeping its shape and saved as a JPEG under the
        ''' mailbox's FILEROOT folder. The reply is an HTML page whose script calls the parent
        ''' window's OnSubmitComplete with the result, file name and message.
        ''' </summary>
        Public Function ProcessUploadedFile() As Long
            Dim result As Long = 0

            Dim FileName As String = MyValue("FileName", Nothing, SessionValidation.ArgumentShape.ItemNameOnly)

            Dim FolderPath As String
            Dim folder As String

            Dim errMessage As String = String.Empty

            Dim postOffice As String = CStr(Session("AUTH_ACCOUNT"))
            Dim mailbox As String = CStr(Session("AUTH_USERNAME"))

            Request.ContentType = "multipart/form-data"
            Dim i As Long = Request.Files.Count
            If (i > 0) Then
                Dim vFile As System.Web.HttpPostedFile = Request.Files.Item(0)

                If Not (IsNothing(vFile.ContentType)) Then
                    ' The type test lowercases the content type and matches substrings, so
                    ' "image/JPEG" passes. Any other type sets the unsupported-format message and
                    ' leaves result at 0.
                    If LCase(vFile.ContentType).Contains("jpeg") Or LCase(vFile.ContentType).Contains("gif") Or LCase(vFile.ContentType).Contains("png") Then
                        folder = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderOnlySanitized)

                        If (folder Is Nothing) Then folder = ""

                        ' With no FileName the image gets "_" followed by 32 hex digits of a new
                        ' GUID. That name is echoed back to the client.
                        If (FileName Is Nothing) Then
                            'save with temp name
                            Dim sDummyName As String = "_" & Guid.NewGuid.ToString("N")
                            FileName = sDummyName

                        End If

                        ' A folder or file name containing ".." gives result 0 with an empty
                        ' message, and nothing is written.
                        If (folder.Contains("..") Or FileName.Contains("..")) Then
                            result = 0
                        Else
                            ' For example, folder "/pics" becomes "<postoffice
                            ' root>\FILEROOT\<mailbox>\pics". The folder's forward slashes are
                            ' turned into backslashes before joining.
                            FolderPath = Common.GetPostofficeRoot(postOffice) & "\FILEROOT\" & mailbox & Replace(folder, "/", "\")

                            Try
                                IO.Directory.CreateDirectory(FolderPath)
                                ' Path.Combine over the pieces rejoins them with the platform's
                                ' separator, and the file name is appended after "/".
                                Dim filePath = IO.Path.Combine(FolderPath.Split("\"c)) & "/" & FileName

                                Dim image As Drawing.Image = Drawing.Image.FromStream(vFile.InputStream)

                                Dim l As Long = image.Width
                                Dim h As Long = image.Height

                                Dim maxw As Integer = 125
                                Dim maxh As Integer = 125

                                ' Wide images are fitted to the width and tall ones to the height.
                                ' For 500x250, rfinal 2 exceeds rinit 1, so l is 125 and h is
                                ' CLng(62.5), which rounds half to even and gives 62. For 250x500
                                ' the result is 62x125. Images within 125x125 keep their size but
                                ' are still re-encoded.
                                If (image.Width > maxw Or image.Height > maxh) Then

                                    Dim rinit = CSng(maxw / maxh)
                                    Dim rfinal = CSng(image.Width / image.Height)

                                    If (rfinal > rinit) Then
                                        l = maxw
                                        h = CLng(image.Height / (image.Width / maxw))
                                    Else
                                        h = maxh
                                        l = CLng(image.Width / (image.Height / maxh))
                                    End If

                                Else
                                    l = image.Width
                                    h = image.Height
                                End If

                                Dim thumbnail As Drawing.Image = image.GetThumbnailImage(l, h, Nothing, IntPtr.Zero)
                                ' The file is always saved as JPEG, whatever the uploaded format
                                ' or the extension in FileName.
                                thumbnail.Save(filePath, System.Drawing.Imaging.ImageFormat.Jpeg)
                                thumbnail.Dispose()
                                image.Dispose()

                                result = 1
                            Catch ex As Exception
                                ' Any failure while creating the folder, decoding the image or
                                ' saving it is logged and reported to the client as result 0.
                                LogException(ex, "CylaTia", "")
                                result = 0
                            End Try
                        End If
                    Else
                        errMessage = oLanguageTokens.GetTokenValue("[ME_TXT-UnsupportedContactImageFormat]", True)
                    End If
                End If
            End If

            Dim jsReturnScript As String = "<html><head><script type=""text/javascript"">"
            ' The file name and message are JavaScript-string-encoded because they are placed
            ' inside single-quoted literals. The result is written as a bare number.
            jsReturnScript = jsReturnScript & "window.parent.OnSubmitComplete(" & result & ",'" & HttpUtility.JavaScriptStringEncode(FileName) & "','" & HttpUtility.JavaScriptStringEncode(errMessage) & "');"
            jsReturnScript += "</script></head><body></body></html>"

            Response.ContentType = "text/html"
            Response.Write(jsReturnScript)

            Return result

        End Function

#End Region

        Public Sub ListContacts()
            ' List the available contacts
            Dim iMaxContacts As Integer = 0
            Dim Source As Integer

            ' A value that cannot be converted is logged and leaves iMaxContacts at 0.
            Try
                iMaxContacts = MyValue("Groups", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Catch ex As Exception
                LogException(ex, "CylaTia", "")
            End Try

            Try
                ' A Source that cannot be converted is logged and leaves Source at its default of
                ' 0.
                Source = MyValue("Source", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Catch ex As Exception
                LogException(ex, "CylaTia", "")
            End Try

            Dim sFilter As String = MyValue("Filter", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Dim sSortField As String = MyValue("SortField", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Dim sSortOrder As String = MyValue("SortOrder", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Dim sTarget As String = MyValue("Target", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            ' CheckPicture is passed as True unless the field is present with a value other than
            ' "1".
            WebRequest_ListContacts(Source, sFilter, sSortField, sSortOrder, iMaxContacts, sTarget, MyValue("CheckPicture", "1", SessionValidation.ArgumentShape.Unrestricted) = "1")
        End Sub


#End Region

#Region "Contact Groups"

        ''' <summary>
        ''' Updates a contact group's name and members in the selected user's folder, after checking
        ''' "F" access on it. On success it fetches the group again so the reply can include its new
        ''' modified date.
        ''' </summary>
        Public Sub EditContactGroup()
            'Update the contact group passed in the parameters
            Dim oGroupID As String
            Dim sGroupName As String

            Dim sMembers As String

            Dim oContactGroups As MailboxContact.ContactGroups
            Dim sFolder As String

            oGroupID = MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemNameOnly)
            sGroupName = MyValue("GroupName", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            sMembers = MyValue("Members", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            sFolder = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderOnlySanitized)

            ' Only a missing folder defaults to "\Contacts". An empty string is kept as it is.
            If (IsNothing(sFolder)) Then
                sFolder = "\" & "Contacts"
            End If

            oContactGroups = New MailboxContact.ContactGroups()
            oContactGroups.Postoffice = SelectedUser.Postoffice
            oContactGroups.UserName = SelectedUser.Mailbox

            oContactGroups.RelativeFolderPath = sFolder

            ' The header, with the group ID as an attribute, is written before the access check.
            ' Every outcome therefore sits inside the same element, which is closed at the end of
            ' the method.
            Response.Write(CylaTia.Clients.WebMail.Mondo.WebRequest.BaseElement.Header(Cmd, "RESULT", " ID=""" & oGroupID & """"))

            If (oSecurity.HasAccess(Security.BuildURI(SelectedUser.Postoffice, SelectedUser.Mailbox, sFolder), "F")) Then
                If (oContactGroups.UpdateGroup(oGroupID, sGroupName, sMembers)) Then
                    Response.Write("<UID>" & oGroupID & "</UID>" & vbCrLf)

                    ' MODIFIEDDATE
                    Dim oCG As MailboxContact.ContactGroup = New MailboxContact.ContactGroup()
                    oCG.Postoffice = Me.gPostoffice
                    oCG.UserName = Me.gUserName

                    oCG.RelativeFolderPath = sFolder
                    oCG.ListID = oGroupID
                    ' Fetch reads the group back after the update so that ModifiedDate reflects
                    ' the save just made.
                    oCG.Fetch()

                    Response.Write("<MODIFIEDDATE>" & oCG.ModifiedDate & "</MODIFIEDDATE>" & vbCrLf)

                    Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                Else
                    ' A failed update reports RETURNVALUE 0 with no error description, unlike the
                    ' access-denied branch.
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                End If
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>")
            End If
            Response.Write("</BASEELEMENT>")
        End Sub

#End Region

    End Class
End Namespace
