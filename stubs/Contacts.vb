' Stand-in for the host's contacts (CylaTia.MailboxContact) and address directory: contacts are
' the items of a mailbox's contacts folder (see StoreItem), listed as rows with the columns the
' client reads; the directory lists the mailboxes of a postoffice from the store's logins.
Imports System.Data
Imports CylaTia.HostStandIn
Imports CylaTia.Store

Namespace CylaTia.MailboxContact

    ''' <summary>
    ''' A contact's fields as the client posts them (Email, FullName, FirstName ...): a field the
    ''' request does not hold stays Nothing.
    ''' </summary>
    Public Class ContactProperties
        Public sEmail, sEmailWork, sEmailOther, sTitle, sFullName, sFirstName, sMiddleName, sLastName, sNickName As String
        Public sPhoneW, sPhoneM, sPhoneH, sPhoneF, sPhoneP, sDepartment, sJobTitle, sBusiness, sPhotoFileName, sNote As String
        Public sStreetAddress, sPostalCode, sLocality, sProvince, sCountry As String
        Public sHomeStreetAddress, sHomePostalCode, sHomeLocality, sHomeProvince, sHomeCountry As String
        Public sOtherStreetAddress, sOtherPostalCode, sOtherLocality, sOtherProvince, sOtherCountry As String
        Public sIM, sAssistant, sHomePage, sBirthday, sPublish As String

        ''' <summary>Each field and the item property it is kept in.</summary>
        Friend Shared ReadOnly Fields As New Dictionary(Of String, String) From {
            {"Email", "PR_EMAIL_ADDRESS"}, {"EmailWork", "PR_BNP_Email2Address"}, {"EmailOther", "PR_BNP_Email3Address"},
            {"Title", "PR_DISPLAY_NAME_PREFIX"}, {"FullName", "PR_DISPLAY_NAME"}, {"FirstName", "PR_GIVEN_NAME"}, {"MiddleName", "PR_MIDDLE_NAME"},
            {"LastName", "PR_SURNAME"}, {"NickName", "PR_NICKNAME"}, {"PhoneW", "PR_OFFICE_TELEPHONE_NUMBER"}, {"PhoneM", "PR_CELLULAR_TELEPHONE_NUMBER"},
            {"PhoneH", "PR_HOME_TELEPHONE_NUMBER"}, {"PhoneF", "PR_BUSINESS_FAX_NUMBER"}, {"PhoneP", "PR_PAGER_TELEPHONE_NUMBER"},
            {"Department", "PR_DEPARTMENT_NAME"}, {"JobTitle", "PR_TITLE"}, {"Business", "PR_COMPANY_NAME"}, {"Note", "PR_NOTE"},
            {"StreetAddress", "PR_STREET_ADDRESS"}, {"PostalCode", "PR_POSTAL_CODE"}, {"Locality", "PR_LOCALITY"}, _
            {"Province", "PR_STATE_OR_PROVINCE"}, {"Country", "PR_COUNTRY"},
            {"HomeStreetAddress", "PR_HOME_STREET_ADDRESS"}, {"HomePostalCode", "PR_HOME_POSTAL_CODE"}, {"HomeLocality", "PR_HOME_LOCALITY"}, _
            {"HomeProvince", "PR_HOME_STATE_OR_PROVINCE"}, {"HomeCountry", "PR_HOME_COUNTRY"},
            {"OtherStreetAddress", "PR_OTHER_STREET_ADDRESS"}, {"OtherPostalCode", "PR_OTHER_POSTAL_CODE"}, {"OtherLocality", "PR_OTHER_LOCALITY"}, _
            {"OtherProvince", "PR_OTHER_STATE_OR_PROVINCE"}, {"OtherCountry", "PR_OTHER_COUNTRY"},
            {"IM", "PR_MSMESSENGER"}, {"Assistant", "PR_ASSISTANT"}, {"HomePage", "PR_BUSINESS_HOME_PAGE"}, {"Birthday", "PR_BIRTHDAY"}, _
            {"PhotoFileName", "PR_ATTACHMENT_CONTACTPHOTO"}}

        Public Sub SetFromCollection(ByVal oValues As Specialized.NameValueCollection)
            Dim aFields As New List(Of String)(Fields.Keys)
            aFields.Add("Publish")
            For Each sField As String In aFields
                If oValues(sField) IsNot Nothing Then GetType(ContactProperties).GetField("s" & sField).SetValue(Me, oValues(sField))
            Next
        End Sub

        Friend Function Value(ByVal sField As String) As String
            Return CStr(GetType(ContactProperties).GetField("s" & sField).GetValue(Me))
        End Function
    End Class

    Partial Public Class Contacts
        ''' <summary>The list's columns and the item property each is read from.</summary>
        Friend Shared ReadOnly Columns As New Dictionary(Of String, String) From {
            {"Email", "PR_EMAIL_ADDRESS"}, {"FullName", "PR_DISPLAY_NAME"}, {"Nickname", "PR_NICKNAME"},
            {"PhoneM", "PR_CELLULAR_TELEPHONE_NUMBER"}, {"PhoneW", "PR_OFFICE_TELEPHONE_NUMBER"}, {"PhoneH", "PR_HOME_TELEPHONE_NUMBER"},
            {"Categories", "PR_CATEGORIES"}, {"ObjectType", "PR_OBJECT_TYPE"}, {"ModifiedDate", "ME_MODIFIED_DATE"}}

        ''' <summary>1 when the last list read its folder, 0 (IndexFailure) when it could not.</summary>
        Public Property IndexResult As Integer

        ''' <summary>
        ''' Writes the fields the request held into the item: the note MIME-encoded, the photo as
        ''' the data of the uploaded picture it names.
        ''' </summary>
        Public Shared Sub SetContactProperties(ByVal oItem As StoreItem, ByVal sID As String, ByVal oCp As ContactProperties, _
            Optional ByVal sAccount As Object = Nothing, Optional ByVal sMailbox As Object = Nothing)
            For Each oField In ContactProperties.Fields
                Dim sValue As String = oCp.Value(oField.Key)
                If sValue Is Nothing Then Continue For
                If oField.Key = "Note" Then sValue = ARPDev.TransferEncoding.EncodeMIMEHeader(sValue, "UTF-8", False, False)
                If oField.Key = "PhotoFileName" Then sValue = GetPhotoData(If(sAccount, oItem.Postoffice), If(sMailbox, oItem.Mailbox), sValue, True)
                oItem.SetProperty(sID, oField.Value, sValue, -1)
            Next
            If oCp.sFullName IsNot Nothing Then oItem.SetProperty(sID, "PR_SUBJECT", oCp.sFullName, -1)
        End Sub

        ''' <summary>The picture uploaded to the mailbox's My Files under that name, base64; with bRemove the upload is then removed.</summary>
        Public Shared Function GetPhotoData(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sFileName As Object, _
            ByVal bRemove As Boolean) As String
            Dim sFile As String = HostStore.StorePath("Postoffices", CStr(sPostoffice), "FILEROOT", CStr(sMailbox), CStr(sFileName))
            If CStr(sFileName).Contains("..") OrElse Not File.Exists(sFile) Then Return ""
            Dim sData As String = Convert.ToBase64String(File.ReadAllBytes(sFile))
            If bRemove Then File.Delete(sFile)
            Return sData
        End Function

        ''' <summary>An empty table with the list's columns.</summary>
        Friend Shared Function NewTable() As DataTable
            Dim oTable As New DataTable("Contacts")
            oTable.Columns.Add("MessageID", GetType(String))
            For Each sColumn As String In Columns.Keys
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("HasPicture", GetType(String))
            oTable.Columns.Add("FullName_Unicode", GetType(String))
            oTable.Columns.Add("Nickname_Unicode", GetType(String))
            Return oTable
        End Function

        ''' <summary>
        ''' The contacts of the folder whose FilterParameters columns (Email and FullName when
        ''' bSearchEmailAndFullName or none are named) contain the Filter text; all of them for an
        ''' empty Filter.
        ''' </summary>
        Public Function ListContacts(ByVal bSearchEmailAndFullName As Boolean) As DataView
            Dim oStore As New StoreItem With {.Postoffice = Postoffice, .Mailbox = UserName, _
                .Folder = If(String.IsNullOrEmpty(RelativeFolderPath), "\Contacts", RelativeFolderPath), .MessageClass = 1}
            Dim oTable As DataTable = NewTable()
            IndexResult = oStore.OpenFolder(1)
            If IndexResult = 0 Then Return New DataView(oTable)
            Dim aSearch As New List(Of String)
            For Each sColumn As String In If(FilterParameters, "").Split(","c)
                If Columns.ContainsKey(sColumn.Trim()) Then aSearch.Add(sColumn.Trim())
            Next
            If bSearchEmailAndFullName OrElse aSearch.Count = 0 Then aSearch = New List(Of String) From {"Email", "FullName"}
            For Each oItem In oStore.Items()
                Dim oRow As DataRow = oTable.NewRow()
                oRow("MessageID") = oItem.Key
                For Each oColumn In Columns
                    Dim sValue As String = Nothing
                    oRow(oColumn.Key) = If(oItem.Value.TryGetValue(oColumn.Value, sValue), _
                        ARPDev.TransferEncoding.DecodeMIMEHeader(sValue, "UTF-8", False, False), "")
                Next
                If CStr(oRow("ObjectType")) = "" Then oRow("ObjectType") = "CONTACT"
                oRow("HasPicture") = If(oItem.Value.ContainsKey("PR_ATTACHMENT_CONTACTPHOTO") AndAlso oItem.Value("PR_ATTACHMENT_CONTACTPHOTO") <> "", "1", "0")
                oRow("FullName_Unicode") = oRow("FullName")
                oRow("Nickname_Unicode") = oRow("Nickname")
                Dim bFound As Boolean = String.IsNullOrEmpty(Filter)
                For Each sColumn As String In aSearch
                    If Not bFound AndAlso CStr(oRow(sColumn)).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 Then bFound = True
                Next
                If bFound Then oTable.Rows.Add(oRow)
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace

Namespace CylaTia.Administration

    Partial Public Class Directory
        ''' <summary>Removes the rows whose Email and FullName both lack the filter text; an empty filter keeps all.</summary>
        Public Sub FilterTable(ByVal oTable As DataTable, ByVal sFilter As Object)
            If String.IsNullOrEmpty(CStr(sFilter)) Then Return
            For i As Integer = oTable.Rows.Count - 1 To 0 Step -1
                Dim oRow As DataRow = oTable.Rows(i)
                Dim bFound As Boolean = False
                For Each sColumn As String In New String() {"Email", "FullName"}
                    If CStr(If(IsDBNull(oRow(sColumn)), "", oRow(sColumn))).IndexOf(CStr(sFilter), StringComparison.OrdinalIgnoreCase) >= 0 Then bFound = True
                Next
                If Not bFound Then oTable.Rows.Remove(oRow)
            Next
        End Sub
        ''' <summary>
        ''' The mailboxes of the Account postoffice (of every postoffice when no Account is set), as
        ''' contact rows (Email, FullName ...): the fields of a mailbox's own directory entry, else
        ''' its address and description; a mailbox whose entry is unpublished is left out.
        ''' </summary>
        Public Function ListDirectory(ByVal oSource As Object) As DataView
            Dim oTable As DataTable = CylaTia.MailboxContact.Contacts.NewTable()
            Dim oEntries = HostStore.ReadIni(EntriesFile)
            For Each oLogin In HostStore.ReadIni("Logins.ini")
                Dim sAccount As String = Nothing
                If Not oLogin.Value.TryGetValue("Account", sAccount) OrElse _
                    Not (String.IsNullOrEmpty(Account) OrElse String.Equals(sAccount, Account, StringComparison.OrdinalIgnoreCase)) Then Continue For
                Dim oEntry As Dictionary(Of String, String) = Nothing
                oEntries.TryGetValue(sAccount & "/" & oLogin.Key.Split("@"c)(0), oEntry)
                If oEntry IsNot Nothing AndAlso oEntry.ContainsKey("Unpublished") Then Continue For
                Dim oRow As DataRow = oTable.NewRow()
                For Each oColumn As DataColumn In oTable.Columns
                    oRow(oColumn) = ""
                Next
                oRow("MessageID") = oLogin.Key
                oRow("Email") = oLogin.Key
                Dim sName As String = Nothing
                oLogin.Value.TryGetValue("Description", sName)
                oRow("FullName") = If(sName, "")
                If oEntry IsNot Nothing Then
                    For Each oColumn As KeyValuePair(Of String, String) In CylaTia.MailboxContact.Contacts.Columns
                        Dim sValue As String = Nothing
                        If oEntry.TryGetValue(oColumn.Value, sValue) AndAlso sValue <> "" Then oRow(oColumn.Key) = sValue
                    Next
                End If
                oRow("FullName_Unicode") = oRow("FullName")
                oRow("ObjectType") = "CONTACT"
                If String.IsNullOrEmpty(Filter) OrElse CStr(oRow("Email")).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
                    CStr(oRow("FullName")).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 Then oTable.Rows.Add(oRow)
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace

Namespace CylaTia.MailboxContact

    ''' <summary>
    ''' A contact group: an item of the contacts folder with PR_OBJECT_TYPE GROUP, its name in
    ''' PR_DISPLAY_NAME and its members' contact IDs in PR_GROUP_MEMBERS (";" separated).
    ''' </summary>
    Public Class ContactGroup
        Public Property Postoffice As String
        Public Property UserName As String
        Public Property RelativeFolderPath As String
        Public Property ListID As String
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property ModifiedDate As String
        Private mMembers As String() = {}

        Friend Function Store() As StoreItem
            Return New StoreItem With {.Postoffice = Postoffice, .Mailbox = UserName, _
                .Folder = If(String.IsNullOrEmpty(RelativeFolderPath), "\Contacts", RelativeFolderPath), .MessageClass = 1}
        End Function

        ''' <summary>Reads the group ListID: its name, date and members (none when there is no such group).</summary>
        Public Sub Fetch()
            Dim oStore = Store()
            Dim bFound As Boolean = oStore.OpenFolder(1) = 1 AndAlso oStore.SelectItem(ListID) = 1 AndAlso _
                oStore.GetProperty(ListID, "PR_OBJECT_TYPE") = "GROUP"
            _GroupName = If(bFound, oStore.GetProperty(ListID, "PR_DISPLAY_NAME"), "")
            _ModifiedDate = If(bFound, oStore.GetProperty(ListID, "ME_MODIFIED_DATE"), "")
            mMembers = If(bFound, CStr(If(oStore.GetProperty(ListID, "PR_GROUP_MEMBERS"), "")).Split(New Char() {";"c}, _
                StringSplitOptions.RemoveEmptyEntries), {})
        End Sub

        ''' <summary>Sets the members to the contact IDs listed (";" or "," separated); bSave writes the group.</summary>
        Public Sub SetMembers(ByVal sMembers As String, ByVal bSave As Boolean)
            Dim aMembers As New List(Of String)
            For Each sMember As String In If(sMembers, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If sMember.Trim() <> "" AndAlso Not aMembers.Contains(sMember.Trim()) Then aMembers.Add(sMember.Trim())
            Next
            mMembers = aMembers.ToArray()
            If Not bSave Then Return
            Dim oStore = Store()
            If oStore.OpenFolder(1) = 0 OrElse oStore.SelectItem(ListID) = 0 Then Return
            oStore.SetProperty(ListID, "PR_GROUP_MEMBERS", String.Join(";", mMembers), -1)
            oStore.Save(1)
            _ModifiedDate = oStore.GetProperty(ListID, "ME_MODIFIED_DATE")
        End Sub

        ''' <summary>The members that are contacts of the folder, a row each with their fields.</summary>
        Public Function ListMembers(Optional ByVal sFilter As Object = Nothing, Optional ByVal iThumbnails As Long = 0) As DataView
            Dim oTable As New DataTable("Members")
            Dim aColumns As New List(Of String()) From {New String() {"ContactID", "ME_ITEM_ID"}}
            For Each sColumn As String In New String() {"Email", "LastName", "FirstName", "MiddleName", "FullName", "NickName", "Title",
                                                        "PhoneW", "PhoneH", "PhoneM", "Business", "Department"}
                aColumns.Add(New String() {sColumn, ContactProperties.Fields(sColumn)})
            Next
            For Each aColumn As String() In aColumns
                oTable.Columns.Add(aColumn(0), GetType(String))
            Next
            Dim oStore = Store()
            If oStore.OpenFolder(1) = 0 Then Return Nothing
            For Each sMember As String In mMembers
                If oStore.SelectItem(sMember) = 0 Then Continue For
                Dim oRow As DataRow = oTable.NewRow()
                For Each aColumn As String() In aColumns
                    oRow(aColumn(0)) = If(oStore.GetProperty(sMember, aColumn(1)), "")
                Next
                oRow("ContactID") = sMember
                oTable.Rows.Add(oRow)
            Next
            Return New DataView(oTable)
        End Function
    End Class

    ''' <summary>The contact groups of a contacts folder.</summary>
    Public Class ContactGroups
        Public Property Postoffice As Object
        Public Property UserName As Object
        Public Property RelativeFolderPath As String
        ''' <summary>0 after a group was made; 1 when the folder could not be opened.</summary>
        Public ReadOnly Property ErrorCode As Integer

        Private Function Store() As StoreItem
            Return New ContactGroup With {.Postoffice = CStr(Postoffice), .UserName = CStr(UserName), .RelativeFolderPath = RelativeFolderPath}.Store()
        End Function

        ''' <summary>The groups (ID, Name) whose name contains the filter.</summary>
        Public Function ListGroups(ByVal sFilter As String) As DataView
            Dim oTable As New DataTable("Groups")
            oTable.Columns.Add("ID", GetType(String))
            oTable.Columns.Add("Name", GetType(String))
            For Each oItem As KeyValuePair(Of String, Dictionary(Of String, String)) In Store().Items()
                If Not oItem.Value.ContainsKey("PR_OBJECT_TYPE") OrElse oItem.Value("PR_OBJECT_TYPE") <> "GROUP" Then Continue For
                Dim sName As String = ARPDev.TransferEncoding.DecodeMIMEHeader(If(oItem.Value.ContainsKey("PR_DISPLAY_NAME"), _
                    oItem.Value("PR_DISPLAY_NAME"), ""), "UTF-8")
                If String.IsNullOrEmpty(sFilter) OrElse sName.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) >= 0 Then oTable.Rows.Add(oItem.Key, sName)
            Next
            Return New DataView(oTable)
        End Function

        ''' <summary>Makes a group of that name with no members; Nothing when the folder cannot be opened.</summary>
        Public Function AddGroup(ByVal sName As String) As ContactGroup
            Dim oStore = Store()
            _ErrorCode = 1
            If oStore.OpenFolder(1) = 0 Then Return Nothing
            Dim sID As String = oStore.GenerateUID()
            oStore.CreateItem(sID)
            oStore.SetProperty(sID, "ME_ITEM_ID", sID, -1)
            oStore.SetProperty(sID, "PR_OBJECT_TYPE", "GROUP", -1)
            oStore.SetProperty(sID, "PR_DISPLAY_NAME", sName, -1)
            oStore.Save(1)
            _ErrorCode = 0
            Dim oGroup As New ContactGroup With {.Postoffice = CStr(Postoffice), .UserName = CStr(UserName), _
                .RelativeFolderPath = RelativeFolderPath, .ListID = sID}
            oGroup.Fetch()
            Return oGroup
        End Function

        ''' <summary>Renames the group and sets its members: True when the group was there.</summary>
        Public Function UpdateGroup(ByVal sID As String, ByVal sName As String, ByVal sMembers As String) As Boolean
            Dim oGroup As New ContactGroup With {.Postoffice = CStr(Postoffice), .UserName = CStr(UserName), _
                .RelativeFolderPath = RelativeFolderPath, .ListID = sID}
            Dim oStore = oGroup.Store()
            If oStore.OpenFolder(1) = 0 OrElse oStore.SelectItem(sID) = 0 OrElse oStore.GetProperty(sID, "PR_OBJECT_TYPE") <> "GROUP" Then Return False
            If sName IsNot Nothing Then oStore.SetProperty(sID, "PR_DISPLAY_NAME", sName, -1)
            oStore.Save(1)
            If sMembers IsNot Nothing Then oGroup.SetMembers(sMembers, True)
            Return True
        End Function

        Public Function RemoveGroup(ByVal sID As String) As Boolean
            Dim oStore = Store()
            If oStore.OpenFolder(1) = 0 OrElse oStore.GetProperty(sID, "PR_OBJECT_TYPE") <> "GROUP" OrElse oStore.DeleteItem(sID) = 0 Then Return False
            Return oStore.Save(1) = 1
        End Function
    End Class

End Namespace
