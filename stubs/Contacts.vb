' Stand-in for the host's contacts (CylaTia.MailboxContact) and address directory: contacts are
' the items of a mailbox's contacts folder (see StoreItem), listed as rows with the columns the
' client reads; the directory lists the mailboxes of a postoffice from the store's logins.
Imports System.Data
Imports CylaTia.HostStandIn
Imports CylaTia.Store

Namespace CylaTia.MailboxContact

    Partial Public Class Contacts
        ''' <summary>The list's columns and the item property each is read from.</summary>
        Friend Shared ReadOnly Columns As New Dictionary(Of String, String) From {
            {"Email", "PR_EMAIL_ADDRESS"}, {"FullName", "PR_DISPLAY_NAME"}, {"Nickname", "PR_NICKNAME"},
            {"PhoneM", "PR_MOBILE_TELEPHONE_NUMBER"}, {"PhoneW", "PR_BUSINESS_TELEPHONE_NUMBER"}, {"PhoneH", "PR_HOME_TELEPHONE_NUMBER"},
            {"Categories", "PR_CATEGORIES"}, {"HasPicture", "PR_HAS_PICTURE"}, {"ObjectType", "PR_OBJECT_TYPE"}, {"ModifiedDate", "ME_MODIFIED_DATE"}}

        ''' <summary>1 when the last list read its folder, 0 (IndexFailure) when it could not.</summary>
        Public Property IndexResult As Integer

        ''' <summary>An empty table with the list's columns.</summary>
        Friend Shared Function NewTable() As DataTable
            Dim oTable As New DataTable("Contacts")
            oTable.Columns.Add("MessageID", GetType(String))
            For Each sColumn As String In Columns.Keys
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("FullName_Unicode", GetType(String))
            oTable.Columns.Add("Nickname_Unicode", GetType(String))
            Return oTable
        End Function

        ''' <summary>
        ''' The contacts of the folder whose FilterParameters columns (Email and FullName when
        ''' bSearchEmailAndFullName) contain the Filter text; all of them for an empty Filter.
        ''' </summary>
        Public Function ListContacts(ByVal bSearchEmailAndFullName As Boolean) As DataView
            Dim oStore As New StoreItem With {.Postoffice = Postoffice, .Mailbox = UserName, .Folder = If(String.IsNullOrEmpty(RelativeFolderPath), "\Contacts", RelativeFolderPath), .MessageClass = 1}
            Dim oTable As DataTable = NewTable()
            IndexResult = oStore.OpenFolder(1)
            If IndexResult = 0 Then Return New DataView(oTable)
            Dim aSearch As String() = If(bSearchEmailAndFullName, {"Email", "FullName"}, If(FilterParameters, "").Split(","c).Select(Function(s) s.Trim()).Where(Function(s) Columns.ContainsKey(s)).ToArray())
            For Each oItem In oStore.Items()
                Dim oRow As DataRow = oTable.NewRow()
                oRow("MessageID") = oItem.Key
                For Each oColumn In Columns
                    Dim sValue As String = Nothing
                    oRow(oColumn.Key) = If(oItem.Value.TryGetValue(oColumn.Value, sValue), ARPDev.TransferEncoding.DecodeMIMEHeader(sValue, "UTF-8", False, False), "")
                Next
                If CStr(oRow("ObjectType")) = "" Then oRow("ObjectType") = "CONTACT"
                oRow("FullName_Unicode") = oRow("FullName")
                oRow("Nickname_Unicode") = oRow("Nickname")
                If String.IsNullOrEmpty(Filter) OrElse aSearch.Any(Function(c) CStr(oRow(c)).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0) Then oTable.Rows.Add(oRow)
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace

Namespace CylaTia.Administration

    Partial Public Class Directory
        ''' <summary>The mailboxes of the Account postoffice, as contact rows (Email, FullName ...).</summary>
        Public Function ListDirectory(ByVal oSource As Object) As DataView
            Dim oTable As DataTable = CylaTia.MailboxContact.Contacts.NewTable()
            For Each oLogin In HostStore.ReadIni("Logins.ini")
                Dim sAccount As String = Nothing
                If Not oLogin.Value.TryGetValue("Account", sAccount) OrElse Not String.Equals(sAccount, Account, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim oRow As DataRow = oTable.NewRow()
                For Each oColumn As DataColumn In oTable.Columns
                    oRow(oColumn) = ""
                Next
                oRow("MessageID") = oLogin.Key
                oRow("Email") = oLogin.Key
                Dim sName As String = Nothing
                oLogin.Value.TryGetValue("Description", sName)
                oRow("FullName") = If(sName, "")
                oRow("FullName_Unicode") = oRow("FullName")
                oRow("ObjectType") = "CONTACT"
                If String.IsNullOrEmpty(Filter) OrElse CStr(oRow("Email")).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 OrElse CStr(oRow("FullName")).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 Then oTable.Rows.Add(oRow)
            Next
            Return New DataView(oTable)
        End Function
    End Class

End Namespace
