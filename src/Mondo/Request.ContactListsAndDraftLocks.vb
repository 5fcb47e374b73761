' Builds the XML responses for the web mail contact views. The output goes through the page's
' Response, with shared state in gContactsPerPage, CurrentPage and RelativeFolderPath.
' WebRequest_ListContacts loads contacts from one of three sources: the post office directory
' (optionally cached), the global directory, or the user's contacts folder. It then sorts and
' pages them and writes an opening BASEELEMENT. For each row in the chosen range it calls
' WebPrep_Contact to write one ELEMENT block, and closes the element after the rows. ReportStatus
' writes a RESULT block, which also replaces the list when the message store cannot be read. The
' remaining helpers return the address book column option, re-encode delimited header lists and
' cache the display format in the session. The draft lock functions return fixed values.
Imports CylaTia.Administration, CylaTia.Clients.WebMail.Mondo.WebRequest
Imports CylaTia
Imports CylaTia.Messages
Imports System.Text
Imports System.Data
Imports System.Security.Cryptography
Imports CylaTia.MailboxContact
Imports System.Linq
Imports HtmlAgilityPack

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Writes one ELEMENT block for a contact row. The ID comes from MessageID and the TYPE
    ''' attribute from ObjectType. ElementList is a comma-separated list of column names; when it is
    ''' empty, a fixed set of contact columns is written instead. If no MessageID can be read,
    ''' nothing is written. The function sets no return value, so it returns 0.
    ''' </summary>
    Private Function WebPrep_Contact(ByRef Draft As DataRow, ByVal ElementList As String) As Long
        Dim ElementName As String
        Dim ObjectType As String

        ' A missing or unreadable ObjectType column is logged and becomes an empty type, so the
        ' element is still written.
        Try
            ObjectType = Draft.Item("ObjectType")
        Catch ex As Exception
            CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
            ObjectType = ""
        End Try

        Try
            ElementName = oMessages.WebPrep_String(Draft.Item("MessageID"))
        Catch ex As Exception
            CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
            ElementName = ""
        End Try

        ' An empty ID means the row cannot be addressed by the client, so the whole element is
        ' skipped.
        If Len(ElementName) > 0 Then

            Response.Write("<ELEMENT ID=" & Chr(34) & ElementName & Chr(34) & " TYPE=" & Chr(34) & oMessages.WebPrep_String(ObjectType) & Chr(34) & ">" & vbCrLf)

            Try
                Response.Write("<TYPE>" & oMessages.WebPrep_String(Draft.Item("ObjectType")) & "</TYPE>" & vbCrLf)
            Catch ex As Exception
                CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
            End Try

            Try
                Response.Write("<MODIFIEDDATE>" & oMessages.WebPrep_String(Draft.Item("ModifiedDate")) & "</MODIFIEDDATE>" & vbCrLf)
            Catch ex As Exception
                CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
            End Try

            If Len(ElementList) > 0 Then

                Dim sFieldList As String
                sFieldList = ElementList
                Dim sFields() As String
                Dim sField As String
                Dim sValue As String

                ' Each name is used both as the column to read and as the XML tag name. For
                ' example, "Email, FullName" yields an EMAIL-style tag called Email and one called
                ' FullName, with the space trimmed off by the loop.
                sFields = sFieldList.Split(",")

                If sFields.Length > 0 Then

                    sField = ""
                    sValue = ""

                    For Each sField In sFields

                        sField = Trim(sField)
                        ' A column that does not exist or cannot be read is logged and skipped, so
                        ' one bad name does not stop the remaining fields.
                        Try
                            sValue = Draft.Item(sField)

                            ' Empty values produce no tag at all rather than an empty tag.
                            If (Not sValue Is DBNull.Value And sValue <> "") Then
                                Response.Write("<" & sField & ">" & CDATA(MailMessages.WebPrep_Subject(sValue)) & "</" & sField & ">" & vbCrLf)
                            End If
                        Catch ex As Exception
                            CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                        End Try

                    Next
                End If

            Else


                ' Fallback column set used when no column list is configured. Each field is in its
                ' own Try so a missing column only drops that one tag.
                Try
                    Response.Write("<EMAIL>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("Email"))) & "</EMAIL>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    Response.Write("<FULLNAME>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("FullName"))) & "</FULLNAME>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    Response.Write("<NICKNAME>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("Nickname"))) & "</NICKNAME>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    Response.Write("<PHONEM>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("PhoneM"))) & "</PHONEM>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    Response.Write("<PHONEW>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("PhoneW"))) & "</PHONEW>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    Response.Write("<PHONEH>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("PhoneH"))) & "</PHONEH>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    ' HasPicture is written as is, without CDATA or WebPrep_Subject.
                    Response.Write("<HASPICTURE>" & Draft.Item("HasPicture") & "</HASPICTURE>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

                Try
                    Response.Write("<CATEGORIES>" & CDATA(MailMessages.WebPrep_Subject(Draft.Item("Categories"))) & "</CATEGORIES>" & vbCrLf)
                Catch ex As Exception
                    CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                End Try

            End If

            Response.Write("</ELEMENT>")


        End If



    End Function

    ''' <summary>
    ''' Answers an address book search by returning only the user's configured AddressBookFilter
    ''' column list inside a COLUMNS element. No contacts are listed here.
    ''' </summary>
    Private Function WebRequest_SearchAddressBook() As Integer

        Dim sFilter As String
        sFilter = Options.GetOptionString("AddressBookFilter", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))

        Response.Write(BaseElement.Header(MyValue("Cmd"), "COLUMNS"))
        Response.Write("<COLUMNS>" & sFilter & "</COLUMNS>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
        Return RequestResult.OK

    End Function

    ''' <summary>
    ''' Writes a RESULT block whose RETURNVALUE is the numeric RequestResult. ERROR_VALUE appears
    ''' only for a non-zero code, and the description is wrapped in CDATA.
    ''' </summary>
    Public Sub ReportStatus(ByVal iResult As RequestResult, ByVal sDescription As String, Optional ByVal iCode As Integer = 0)
        Response.Write(BaseElement.Header(MyValue("Cmd"), "RESULT"))
        Response.Write("<RETURNVALUE>" & CStr(iResult) & "</RETURNVALUE>" & vbCrLf)

        If (iCode <> 0) Then
            Response.Write("<ERROR_VALUE>" & iCode.ToString & "</ERROR_VALUE>" & vbCrLf)
        End If

        Response.Write("<ERROR_DESCRIPTION>" & CDATA(sDescription) & "</ERROR_DESCRIPTION>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub


    ''' <summary>
    ''' Lists contacts for the given source and writes them as a paged CONTACTS element. iFile picks
    ''' the source: the system directory, the global directory, or the user's contacts folder for
    ''' any other value. sFilter is passed to the source's filter, and the order arguments set the
    ''' DataView sort. In SELECT-ALL mode only IDs and emails of every row are returned.
    ''' </summary>
    Private Function WebRequest_ListContacts(ByVal iFile As Integer, ByVal sFilter As String, ByVal sOrderField As String, ByVal sOrderDirection As String, Optional ByVal iGroupMode As Integer = 0, Optional ByVal sTarget As String = "", Optional ByVal bSearchEmailAndFullName As Boolean = False) As Integer

        Dim iStart As Integer = 0
        Dim iEnd As Integer
        Dim iPageEnd As Integer
        Dim iPageStart As Integer
        Dim iItemsOnPage As Integer

        Dim sFilterParameters As String = ""


        Dim dDirectory As Directory
        Dim dView As DataView = Nothing

        ' The requested sort column and direction are kept here before sOrderField is remapped.
        ' The SORT_COLUMN attribute therefore echoes what the client asked for, not the internal
        ' column name.
        Dim sSort As String
        Dim sDir As String
        sSort = sOrderField
        sDir = sOrderDirection

        sFilterParameters = ""

        Dim iCacheMinutes As Integer = 0

        Try


            'Load
            sFilterParameters = Options.GetOptionString("AddressBookFilter", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))

            'get the cache timeout
            iCacheMinutes = Options.GetSystemOptionStatus("Cache Timeout")

            ' Page size precedence: Pagination=NONE gives 10000, then the IPP argument, then the
            ' user's WebMail-MessagesPerPage option. Outside the NONE case, 0 falls back to 10.
            If UCase(MyValue("Pagination")) = "NONE" Then
                gContactsPerPage = 10000
            Else
                If Len(MyValue("IPP")) > 0 Then
                    Try
                        gContactsPerPage = CInt(MyValue("IPP"))
                    Catch ex As Exception
                        CylaTia.Administration.modLibrary.LogException(ex, "Reading Pagination")
                    End Try

                Else

                    Dim sOption As String
                    Dim sOptionObject As String = ""
                    Dim sValue As String

                    sOption = "WebMail-MessagesPerPage"
                    sOptionObject = Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME")

                    sValue = SystemOption.GetSystemOption("2", sOptionObject, sOption)

                    If IsNumeric(sValue) Then
                        Try
                            gContactsPerPage = CInt(sValue)
                        Catch ex As Exception
                            CylaTia.Administration.modLibrary.LogException(ex, "Reading Messages Per Page")
                        End Try
                    End If
                End If


                ' Keeps the page size from being zero, which the later page count divides by.
                If gContactsPerPage = 0 Then gContactsPerPage = 10
            End If

         Catch ex As Exception

            CylaTia.Administration.modLibrary.LogException(ex, "Exception reading paramaters for AJAX_ListContacts")

        End Try


        dDirectory = New Directory

        If iFile = FileTypes.System Then
            dDirectory.Account = SelectedUser.Postoffice

            dDirectory.FilterParameters = sFilterParameters
            dDirectory.RecordsPerPage = gContactsPerPage

            ' The post office directory table is shared through the application cache under
            ' "Directory-" plus the post office name. Copies are taken both on read and on insert,
            ' so whatever FilterTable does to the table never reaches the cached copy.
            If iCacheMinutes > 0 Then

                Dim directoryTable As DataTable
                directoryTable = Cache("Directory-" & SelectedUser.Postoffice)

                If directoryTable IsNot Nothing Then
                    dView = New DataView()
                    dView.Table = directoryTable.Copy()
                End If
            End If


            If (dView Is Nothing) Then
                dView = dDirectory.ListDirectory("CYLATIA")
                If iCacheMinutes > 0 Then
                    ' The cache entry has an absolute expiry of iCacheMinutes from now. With a
                    ' timeout of 0, the directory is loaded on every request and never cached.
                    Cache.Insert("Directory-" & SelectedUser.Postoffice, dView.Table.Copy(), Nothing, System.DateTime.Now.AddMinutes(iCacheMinutes), System.Web.Caching.Cache.NoSlidingExpiration)
                End If
            End If


            If Len(sFilter) > 0 Then
                dDirectory.Filter = sFilter
            Else
                dDirectory.Filter = ""
            End If

            If (dView IsNot Nothing) Then dDirectory.FilterTable(dView.Table, dDirectory.Filter)

        ElseIf iFile = FileTypes.Global Then
            dView = dDirectory.ListDirectory(iFile)
       
        Else


            'Retrieve contacts
            'Retrieve the contacts
            Dim Contact As Contacts = New Contacts()

            Try
                If Len(sFilter) > 0 Then
                    Contact.Filter = sFilter
                Else
                    Contact.Filter = ""
                End If

                Contact.Postoffice = SelectedUser.Postoffice
                Contact.UserName = SelectedUser.Mailbox


                ' An empty or root folder path is replaced with \Contacts. This also changes the
                ' shared RelativeFolderPath for the rest of the request.
                If RelativeFolderPath = "" Or RelativeFolderPath = "/" Or RelativeFolderPath = "\" Then
                    RelativeFolderPath = "\Contacts"
                End If
                Contact.RelativeFolderPath = RelativeFolderPath

                Contact.Password = gPassword
                Contact.RecordsPerPage = gContactsPerPage

                Contact.GroupMode = iGroupMode

                Contact.FilterParameters = sFilterParameters


                dView = Contact.ListContacts(bSearchEmailAndFullName)


            Catch ex As Exception
                CylaTia.Administration.modLibrary.LogException(ex, "Exception occured when processing filter")
            End Try

            ' When the message store index cannot be read, a failure RESULT is written instead of
            ' a contact list. Returning Nothing from this Integer function returns 0.
            If Contact.IndexResult = IndexResult.IndexFailure Then
                Call ReportStatus(RequestResult.Failure, "A permission or index corruption error occured when accessing the message store. To resolve this issue you should contact your system administrator.", WebMailErrorCodes.PermissionDenied)
                Return Nothing
            End If

        End If

        Dim iMessageCount As Integer
        Dim iPageCount As Integer

        If Not IsNothing(dView) Then

            If Not sOrderField Is Nothing Then
                If sOrderField <> "" Then


                    ' Display names are sorted by their _Unicode columns, and ContactGroup sorts
                    ' by ObjectType. The client never sees these mapped names.
                    If sOrderField = "FullName" Then sOrderField = "FullName_Unicode"
                    If sOrderField = "Nickname" Then sOrderField = "Nickname_Unicode"
                    If sOrderField = "ContactGroup" Then sOrderField = "ObjectType"

                    dView.Sort = sOrderField & " " & sOrderDirection

                End If
            End If

            iMessageCount = dView.Count
            iPageCount = System.Math.Ceiling(iMessageCount / gContactsPerPage)

        Else
            iMessageCount = 0
            iPageCount = 0

        End If

        Try
            ' A Page value that is missing or 1 or less falls to the first-page branch below.
            CurrentPage = ARPDev.modStrings.SafeStringToLong(MyValue("Page"))
        Catch ex As Exception
            CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
        End Try

        If CurrentPage > 1 Then

            ' Example with 10 per page and 35 contacts on page 2: iPageStart = 10 and iPageEnd =
            ' 19, before the clamps below.
            iPageStart = (CurrentPage - 1) * gContactsPerPage
            iPageEnd = (CurrentPage * gContactsPerPage) - 1

        Else

            iPageEnd = gContactsPerPage - 1

        End If

        ' Clamps both ends to the last row index so a page past the end does not run beyond the
        ' view.
        If iPageEnd > iMessageCount - 1 Then iPageEnd = iMessageCount - 1

        If iPageStart > iMessageCount - 1 Then iPageStart = iMessageCount - 1

        'Calculate ending index (iEnd) and items on page
        iItemsOnPage = iPageEnd - iPageStart + 1

        ' Widens the written range by up to one page on each side. Continuing the example of 35
        ' contacts on page 2, iStart = 10 and iEnd = 10 (15 rows remain after row 19). That gives
        ' iPageStart = 0 and iPageEnd = 29, so rows 0 to 29 are written and TOP_INDEX reports 0.
        If CurrentPage > 1 Then

            If iPageStart >= gContactsPerPage Then
                iStart = gContactsPerPage
            Else
                iStart = iPageStart
            End If

            If (iMessageCount - 1 - iPageEnd) >= gContactsPerPage Then
                iEnd = gContactsPerPage
            Else
                iEnd = (iMessageCount - 1 - iPageEnd)
            End If

            iPageStart = iPageStart - iStart
            iPageEnd = iPageEnd + iEnd
        Else

            ' On the first page only a following page is added. With 35 contacts, rows 0 to 19 are
            ' written. With 5 contacts, iEnd stays 0 and rows 0 to 4 are written.
            If (iMessageCount - 1 - iPageEnd) >= gContactsPerPage Then
                iEnd = gContactsPerPage
            Else
                If iMessageCount > gContactsPerPage Then
                    iEnd = (iMessageCount - 1 - iPageEnd)
                Else
                    iEnd = 0
                End If
            End If

            iStart = 0

            iPageEnd = iPageEnd + iEnd

        End If
        ' Keeps the widened end inside the view so dView(i) below stays in range.
        If iPageEnd >= iMessageCount Then iPageEnd = iMessageCount - 1


        Dim sUser As String
        Dim iFileStatus As Long
        sUser = MyValue("URI")
        If Not String.IsNullOrEmpty(sUser) Then
            ' URIs starting with SF: take their access mode from the security lookup: R maps to 0
            ' and F to 1. Any other code leaves ACCESS_MODE at its default of 0.
            If sUser.ToUpperInvariant.StartsWith("SF:") Then

                Dim sStatusCodes As String
                sStatusCodes = oSecurity.GetUserAccess(sUser)

                Select Case sStatusCodes.ToUpper
                    Case "R" : iFileStatus = 0
                    Case "F" : iFileStatus = 1
                End Select


            Else
                ' A path containing .. is refused with a failure RESULT before any BASEELEMENT has
                ' been written, so that RESULT is the whole response.
                If sUser.Contains("..") Then
                    ReportStatus(RequestResult.Failure, "Invalid Path")
                    Exit Function
                Else
                    iFileStatus = 1
                End If

            End If

        Else
            iFileStatus = 1
        End If

        ' SecurityElement.Escape replaces the XML special characters, so these client-supplied
        ' strings cannot break out of the attribute quotes.
        Dim sSortAttr As String = System.Security.SecurityElement.Escape(sSort)
        Dim sDirAttr As String = System.Security.SecurityElement.Escape(sDir)
        Dim sTargetAttr As String = System.Security.SecurityElement.Escape(sTarget)

        ' The two headers differ only in the COLUMNS attribute. It is added when an
        ' AddressBookFilter column list is configured, and the same list drives which fields
        ' WebPrep_Contact writes.
        If Len(sFilterParameters) > 0 Then

            Response.Write("<BASEELEMENT SCHEMA=" & Chr(34) & "CONTACTS" & Chr(34) & " ACCESS_MODE=" & Chr(34) & iFileStatus & Chr(34) & " SORT_COLUMN=" & Chr(34) & sSortAttr & Chr(34) & " SORT_ORDER=" & Chr(34) & sDirAttr & Chr(34) & " PAGE=" & Chr(34) & CurrentPage & Chr(34) & " TOP_INDEX=" & Chr(34) & iPageStart & Chr(34) & " ITEMS_CURRENT_PAGE=" & Chr(34) & iItemsOnPage & Chr(34) & _
            " CPP=" & Chr(34) & gContactsPerPage & Chr(34) & " TOTAL_ITEMS=" & Chr(34) & iMessageCount & Chr(34) & " CONTEXT=" & Chr(34) & System.Security.SecurityElement.Escape(MyValue("Context", "", SessionValidation.ArgumentShape.lExpectString)) & Chr(34) & " METHOD=" & Chr(34) & "LIST-CONTACTS" & Chr(34) & " TARGET=" & Chr(34) & sTargetAttr & Chr(34) & " COLUMNS=" & Chr(34) & sFilterParameters & Chr(34) & ">")

        Else
            Response.Write("<BASEELEMENT SCHEMA=" & Chr(34) & "CONTACTS" & Chr(34) & " ACCESS_MODE=" & Chr(34) & iFileStatus & Chr(34) & " SORT_COLUMN=" & Chr(34) & sSortAttr & Chr(34) & " SORT_ORDER=" & Chr(34) & sDirAttr & Chr(34) & " PAGE=" & Chr(34) & CurrentPage & Chr(34) & " TOP_INDEX=" & Chr(34) & iPageStart & Chr(34) & " ITEMS_CURRENT_PAGE=" & Chr(34) & iItemsOnPage & Chr(34) & _
            " CPP=" & Chr(34) & gContactsPerPage & Chr(34) & " TOTAL_ITEMS=" & Chr(34) & iMessageCount & Chr(34) & " CONTEXT=" & Chr(34) & System.Security.SecurityElement.Escape(MyValue("Context", "", SessionValidation.ArgumentShape.lExpectString)) & Chr(34) & " METHOD=" & Chr(34) & "LIST-CONTACTS" & Chr(34) & " TARGET=" & Chr(34) & sTargetAttr & Chr(34) & ">")
        End If

        If iMessageCount > 0 Then

            Dim SelectAll As Boolean = False

            ' SELECT-ALL walks the whole sorted view, not just the page. It collects only the ID
            ' and email of each contact into SELECTED_MESSAGES, and no ELEMENT blocks are written
            ' in this mode.
            If UCase(MyValue("Mode")) = "SELECT-ALL" Then
                SelectAll = True
            End If

            Dim currentId As String = String.Empty
            Dim currentName As String = String.Empty
            Dim selectedIds As New StringBuilder()
             
            ' select all
            If SelectAll = True Then
                Dim counter As Long = 0
                For Each dRowView As DataRowView In dView
                    currentId = dRowView("MessageID")
                    counter += 1
                    selectedIds.Append("<SELECTED ID=" & Chr(34) & currentId & Chr(34) & ">")
                    selectedIds.Append("<EMAIL>")
                    Try
                        ' A missing or unreadable Email column leaves an empty EMAIL tag for that
                        ' contact rather than dropping it.
                        selectedIds.Append(CDATA(MailMessages.WebPrep_Subject(dRowView("Email"))))
                    Catch ex As Exception
                        CylaTia.Administration.modLibrary.LogException(ex, "CylaTia")
                        selectedIds.Append("")
                    End Try

                    selectedIds.Append("</EMAIL>")
                    selectedIds.Append("</SELECTED>")
                Next

            Else
                ' Writes the widened range computed above. The configured column list is passed
                ' along so each element carries the same fields named in COLUMNS.
                For i As Integer = iPageStart To iPageEnd
                    WebPrep_Contact(dView(i).Row, sFilterParameters)
                Next
            End If

            If (selectedIds.Length > 0) Then
                Response.Write("<SELECTED_MESSAGES>")
                Response.Write(selectedIds.ToString())
                Response.Write("</SELECTED_MESSAGES>")
            End If

        End If

        ' The raw URI argument is echoed back in CDATA after the contacts, just before the closing
        ' tag.
        Response.Write("<URI>" & CDATA(MyValue("URI")) & "</URI>")
        'Output end
        Response.Write("</BASEELEMENT>")

        Return RequestResult.OK

    End Function

    ''' <summary>
    ''' Splits a delimited list, MIME-encodes each trimmed item with EncodeMIMEHeader, and rejoins
    ''' the items with the same delimiter. A semicolon is chosen over a comma when both appear, and
    ''' tabs are treated as delimiters. For example, "a; b" becomes the encoded a, a semicolon, then
    ''' the encoded b, with the space dropped. With no delimiter, Split on an empty string returns
    ''' the whole input as one item, and tabs are removed. An empty input returns an empty string.
    ''' </summary>
    Private Function OptionalDecode(ByVal sRawString As String) As String


        If Len(sRawString) = 0 Then Return ""

        Dim iCounter As Integer

        Dim sDelim As String = ""
        Dim aRawArray As String()

        Dim sEachValue As String = Nothing

        Dim sReturnString As String = ""

        aRawArray = Nothing

        sEachValue = ""
        sReturnString = ""

        iCounter = Nothing


        If InStr(1, sRawString, ";", CompareMethod.Text) <> 0 Then
            sDelim = ";"
        ElseIf InStr(1, sRawString, ",", CompareMethod.Text) <> 0 Then
            sDelim = ","
        End If

        aRawArray = Split(Replace(sRawString, vbTab, sDelim), sDelim)


        For iCounter = 0 To aRawArray.Length - 1

            sEachValue = ARPDev.TransferEncoding.EncodeMIMEHeader(Trim(aRawArray.GetValue(iCounter)), , , False)

            sReturnString = sReturnString & sEachValue

            If iCounter < aRawArray.Length - 1 Then sReturnString = sReturnString & sDelim

        Next

        Return sReturnString

    End Function

    ''' <summary>
    ''' Returns the user's message display format. It is read from the session when present.
    ''' Otherwise it comes from the user option MsgFormat, defaulting to HTML, and is stored in the
    ''' session so later calls skip the option lookup.
    ''' </summary>
    Private Function GetDisplayFormat() As String

        Dim msgFormat As String = Session("MsgFormat")
        If Len(Session("MsgFormat")) > 0 Then
            msgFormat = Session("MsgFormat")
        Else
            msgFormat = Options.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "HTML")
            Session("MsgFormat") = msgFormat
        End If

        Return msgFormat

    End Function

#Region "Stubs for old code"

    ''' <summary>
    ''' The draft locking functions return constants. Acquiring or releasing a lock always reports
    ''' success and IsLocked always reports false, so callers never wait and never see a draft as
    ''' held.
    ''' </summary>
    Function Draft_WaitAndGetLock() As Boolean
        Return True
    End Function
    Function Draft_GetLock() As Boolean
        Return True
    End Function
    Function Draft_Lock() As Boolean
        Return True
    End Function
    Function Draft_UnLock() As Boolean
        Return True
    End Function
    Function Draft_IsLocked() As Boolean
        Return False
    End Function

#End Region

End Class
End Namespace
