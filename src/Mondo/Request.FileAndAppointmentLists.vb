Imports System.IO, CylaTia.Clients.WebMail.Mondo.WebRequest
Imports System.Web
Imports CylaTia.Messages
Imports CylaTia.Administration.Utilities
Imports CylaTia.Calendar
Imports CylaTia.Calendar.AppointmentItem
Imports CylaTia.Contacts

Namespace Mondo
    Partial Public Class Request
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Lists the files in the selected user's folder as an XML response whose root carries
        ''' SCHEMA="FILES". It works out the page size and page number, sorts the file rows,
        ''' computes an index window over them, and then writes one ELEMENT per row, skipping
        ''' sensitive rows when the request asks for that. Folder metadata follows the rows. Errors
        ''' during setup are logged, and the method then exits without writing the main element.
        ''' </summary>
        Private Function ListFileItems() As Integer

            ' Used here only to carry the sort expression applied to the DataView and the folder
            ' path echoed later in FOLDER_PATH.
            Dim MailMessages As New CylaTia.Messages.MailMessages

            Dim MyDataView As New System.Data.DataView

            ' FirstIndex and LastIndex are zero-based, inclusive positions in the sorted view.
            Dim FirstIndex As Integer = 0
            Dim TopIndex As Integer = -1
            Dim Exit_TopIndex As Integer = -1
            Dim HasMoreFiles As Integer = 0
            Dim HasLessFiles As Integer = 0
            Dim LastIndex As Integer
            Dim NbrOfItem As Integer = 0
            ' Despite its name, this holds the number of pages, not a per-page count.
            Dim NbrOfItemsPerPage As Integer = 0
            Dim ItemsCurrentPage As Integer
            Dim I, J As Integer

            Dim SortField As String = MyValue("SortField", Nothing, SessionValidation.ArgumentShape.Unrestricted)
            Dim SortOrder As String = MyValue("SortOrder", Nothing, SessionValidation.ArgumentShape.Unrestricted)

            Dim sortFieldInternal As String = ""
            Dim bShowSensitive As Boolean = False
            Dim strThisSensitive As String = ""
            Dim showSensitivityItem As Integer
            ' -1 means the parameter was absent. Only the value 0 makes the loops below skip rows
            ' whose Sensitivity column is non-null and non-zero.
            If Request("Sensitivity") Is Nothing Or Request("Sensitivity") = "" Then
                showSensitivityItem = -1
            Else
                showSensitivityItem = Request("Sensitivity")
            End If

            Try
                ' Page size precedence: Pagination=NONE gives 10000, then an explicit IPP value,
                ' then the mailbox's WebMail-MessagesPerPage system option, and finally 20 when
                ' that option is empty.
                If UCase(MyValue("Pagination", Nothing, SessionValidation.ArgumentShape.Unrestricted)) = "NONE" Then
                    gItemsPerPage = 10000
                ElseIf Not MyValue("IPP", Nothing, SessionValidation.ArgumentShape.Unrestricted) Is Nothing And MyValue("IPP", Nothing, SessionValidation.ArgumentShape.Unrestricted) <> "" Then
                    gItemsPerPage = CInt(MyValue("IPP", Nothing, SessionValidation.ArgumentShape.Unrestricted))
                Else
                    Dim page As String = "2"
                    Dim pstofficetag As String = Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME")
                    Dim SysOptName As String = "WebMail-MessagesPerPage"

                    Const DefaultValue As String = ""
                    Dim Value As String
                    Dim SystemOption As CylaTia.Administration.SystemOption = Nothing
                    Value = CylaTia.Administration.SystemOption.GetSystemOption(page, pstofficetag, SysOptName, DefaultValue, "", SystemOption)

                    If Len(Value) > 0 Then
                        gItemsPerPage = ARPDev.modStrings.SafeStringToLong(Value)
                    Else
                        gItemsPerPage = 20
                    End If
                End If

                Dim page_number As String = MyValue("Page", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                SortField = MyValue("SortField", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                SortOrder = MyValue("SortOrder", Nothing, SessionValidation.ArgumentShape.Unrestricted)

                ' Non-numeric or missing page values become 0, and the index logic below treats
                ' pages 0 and 1 alike as the first page.
                If Not (page_number Is Nothing) And (IsNumeric(page_number)) Then
                    CurrentPage = ARPDev.modStrings.SafeStringToLong(page_number)
                Else
                    CurrentPage = 0
                End If

                ' With a field but no order, "Desc" is appended and echoed back. With no field at
                ' all, rows sort by DueDate descending.
                If Not SortField Is Nothing And SortField <> "" Then
                    sortFieldInternal = SortField
                    MailMessages.SortOrder = SortField

                    If SortOrder <> "" Then
                        MailMessages.SortOrder = SortField & " " & SortOrder
                    Else
                        MailMessages.SortOrder = SortField & " Desc"
                        SortOrder = "Desc"
                    End If
                Else
                    sortFieldInternal = "DueDate"
                    SortOrder = "Desc"
                    MailMessages.SortOrder = "DueDate Desc"
                End If

                ' The path is normalized to backslash separators, and doubled backslashes are
                ' collapsed before it is handed to the lookups.
                RelativeFolderPath = Me.NormalizePath(RelativeFolderPath, "\"c)
                RelativeFolderPath = RelativeFolderPath.Replace("\\", "\")

                MailMessages.Postoffice = SelectedUser.Postoffice
                MailMessages.UserName = SelectedUser.Mailbox
                ' This is set before the root substitution below, so FOLDER_PATH reports the
                ' normalized request path rather than $FILEROOT.
                MailMessages.RelativeFolderPath = RelativeFolderPath
                MailMessages.Password = gPassword
                MailMessages.RecordsPerPage = gItemsPerPage

                If IsNothing(MyValue("offset", Nothing, SessionValidation.ArgumentShape.Unrestricted)) Then
                    MailMessages.TimezoneOffset = Session("offset")
                Else
                    MailMessages.TimezoneOffset = MyValue("offset", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                End If


                Dim SearchCriteria As String = MyValue("SearchCriteria", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                Dim SearchField As String = MyValue("SearchField", Nothing, SessionValidation.ArgumentShape.Unrestricted)

                Dim SearchFieldInt As Integer = -1
                If Not SearchField Is Nothing And SearchField <> "" Then
                    SearchFieldInt = CInt(SearchField)
                End If

                Dim FileList As New CylaTia.MailboxFileList.FileList

                FileList.Postoffice = SelectedUser.Postoffice
                FileList.UserName = SelectedUser.Mailbox

                ' An empty or bare-separator path means the file root, which the file list and the
                ' unread count are both asked for as $FILEROOT.
                If RelativeFolderPath = "" Or RelativeFolderPath = "/" Or RelativeFolderPath = "\" Then
                    RelativeFolderPath = "$FILEROOT"
                End If

                FileList.RelativeFolderPath = RelativeFolderPath

                Dim FilterType As Integer = 0
                Dim filterstex As String = MyValue("Filter", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                If Not filterstex Is Nothing Then
                    If IsNumeric(filterstex) Then
                        FilterType = CInt(filterstex)
                    End If
                End If

                MyDataView = FileList.ListFiles()

                ' When IndexResult is 0, a self-contained error element is written and the method
                ' stops before any paging or row output.
                If FileList.IndexResult = 0 Then
                    Response.Write(BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted), "RESULT", "CONTEXT=""" & MyValue("Context", "", SessionValidation.ArgumentShape.Identifier) & """"))
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR_VALUE>1</ERROR_VALUE>" & vbCrLf)
                    Response.Write("<ERROR_DESCRIPTION>Could not list files</ERROR_DESCRIPTION>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")
                    Exit Function
                End If

                ' The sort string built above, for example "DueDate Desc", is applied directly as
                ' the DataView sort expression.
                MyDataView.Sort = MailMessages.SortOrder
                NbrOfItem = MyDataView.Count
                ' Floating division rounds partial pages up. For example, 45 items at 20 per page
                ' gives Ceiling(2.25) = 3 pages.
                NbrOfItemsPerPage = CInt(Math.Ceiling(NbrOfItem / gItemsPerPage))

                ' A/ Compute index of visible messages.
                If CurrentPage > 1 Then
                    ' For page 3 at 20 per page, the window is 40..59 before clamping.
                    FirstIndex = (CurrentPage - 1) * gItemsPerPage
                    LastIndex = CurrentPage * gItemsPerPage - 1
                Else
                    LastIndex = gItemsPerPage - 1
                End If

                ' Both bounds are clamped to the last row. With no rows, both become -1, and the
                ' row-writing block below is skipped because NbrOfItem is 0.
                If LastIndex > (NbrOfItem - 1) Then LastIndex = NbrOfItem - 1
                If FirstIndex > (NbrOfItem - 1) Then FirstIndex = NbrOfItem - 1

                ' This count reflects the requested page only. It is taken before the window is
                ' widened below, and it is what the response reports as ITEMS_CURRENT_PAGE.
                ItemsCurrentPage = LastIndex - FirstIndex + 1
                ' B/ Display Next or Previous button
                If CurrentPage > 1 Then
                    ' Past the first page, the window grows by up to one page on each side. For 45
                    ' items at 20 per page on page 2, the window 20..39 gets I = 20 and J = 5, so
                    ' rows 0..44 are written.
                    If FirstIndex >= gItemsPerPage Then
                        I = gItemsPerPage
                    Else
                        I = FirstIndex
                    End If

                    If (NbrOfItem - 1 - LastIndex) >= gItemsPerPage Then
                        J = gItemsPerPage
                    Else
                        J = NbrOfItem - 1 - LastIndex
                    End If

                    FirstIndex = FirstIndex - I
                    LastIndex = LastIndex + J
                Else
                    ' On the first page the window only grows forward. For 45 items, 0..19 becomes
                    ' 0..39. For 30 items, J = 10 because page 0 is below the 2 pages, so the
                    ' window becomes 0..29.
                    If (NbrOfItem - 1 - LastIndex) >= gItemsPerPage Then
                        J = gItemsPerPage
                    ElseIf CurrentPage < NbrOfItemsPerPage Then
                        J = NbrOfItem - 1 - LastIndex
                    Else
                        J = 0
                    End If

                    I = 0
                    LastIndex = LastIndex + J
                End If

                ' These flags are derived from the widened window, not from the requested page.
                If LastIndex < (NbrOfItem - 1) Then
                    HasMoreFiles = 1
                Else
                    HasMoreFiles = 0
                End If

                If FirstIndex > 0 And FirstIndex >= gItemsPerPage Then
                    HasLessFiles = 1
                Else
                    HasLessFiles = 0
                End If

                ' Fix a bug that could appear, when deleting the last message of a page.
                If LastIndex >= NbrOfItem Then
                    LastIndex = NbrOfItem - 1
                End If

            Catch ex As Exception
                ' Any failure in the setup above is logged and ends the method before the response
                ' element is opened.
                CylaTia.Administration.modLibrary.LogException(ex, "CylaTia", "")
                Exit Function
            End Try

            ' Get unread count
            Dim mailfolder As New MailFolders
            mailfolder.Postoffice = SelectedUser.Postoffice
            mailfolder.UserName = SelectedUser.Mailbox
            mailfolder.RelativeFolderPath = RelativeFolderPath

            ' The unread count uses the folder path after the $FILEROOT substitution.
            Dim UnreadCount As Integer = mailfolder.GetUnreadCount(RelativeFolderPath)

            Dim TotalNbrOfItem As Long = 0

            Dim mailboxCulture As String = ""

            Try
                ' A failed or empty culture lookup falls back to the culture derived from the
                ' session language, so row formatting always receives a culture string.
                Using mb As New CylaTia.Administration.Mailbox
                    mb.Postoffice = SelectedUser.Postoffice
                    mb.Mailbox = SelectedUser.Mailbox
                    mailboxCulture = mb.GetCulture
                End Using
            Catch ex As Exception
                ' ignore
            End Try
            If String.IsNullOrEmpty(mailboxCulture) Then
                mailboxCulture = ConvertLanguageToCulture(gLanguage)
            End If


            ' TOP_INDEX reports the widened FirstIndex, and TOTAL_ITEMS reports every row in the
            ' view. Sort, method and result-destination values are XML-escaped before they are
            ' embedded in attributes.
            Response.Write("<BASEELEMENT SCHEMA=""FILES"" SORT_COLUMN=""" & System.Security.SecurityElement.Escape(sortFieldInternal) & """ SORT_ORDER=""" & System.Security.SecurityElement.Escape(SortOrder) & """ CONTEXT=""" & MyValue("Context", "", SessionValidation.ArgumentShape.Identifier) & """ UNREAD_MESSAGES=""" & UnreadCount & """ PAGE=""" & CurrentPage & """ TOP_INDEX=""" & FirstIndex & """ ITEMS_CURRENT_PAGE=""" & ItemsCurrentPage & """ IPP=""" & gItemsPerPage & """ TOTAL_ITEMS=""" & NbrOfItem & """ METHOD=""" & System.Security.SecurityElement.Escape(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)) & """ RESULT_DEST=""" & System.Security.SecurityElement.Escape(MyValue("ResultDest", Nothing, SessionValidation.ArgumentShape.Unrestricted)) & """>")

            If NbrOfItem > 0 Then
                Dim bSelectAll As Boolean = False

                If UCase(MyValue("Mode", Nothing, SessionValidation.ArgumentShape.Unrestricted)) = "SELECT-ALL" Then
                    bSelectAll = True
                End If

                Dim sbSelectedMessages As New System.Text.StringBuilder()
                ' In select-all mode the whole view is walked. Rows are written only inside the
                ' index window, but every kept row's ID goes into SELECTED_MESSAGES.
                If bSelectAll Then
                    Dim nIndex As Int64 = 0
                    For Each drvMailBox As System.Data.DataRowView In MyDataView
                        ' The flag is reset for each row, and a true value means the row is
                        ' skipped entirely: it is neither written, counted nor selected.
                        bShowSensitive = False
                        ' if we have permission, show the sensitive items, otherwise show the rest
                        If showSensitivityItem = 0 Then
                            If drvMailBox.Row("Sensitivity") Is System.DBNull.Value Then
                                bShowSensitive = False
                            Else
                                If drvMailBox.Row("Sensitivity") <> 0 Then
                                    bShowSensitive = True
                                Else
                                    bShowSensitive = False
                                End If
                            End If
                        Else
                            bShowSensitive = False
                        End If

                        If bShowSensitive = False Then
                            ' The ampersand is replaced first so that the entities produced by the
                            ' next two replacements are not escaped a second time.
                            Dim messageId As String = CStr(drvMailBox("ID")).Replace("&", "&amp;")
                            messageId = messageId.Replace("<", "&lt;")
                            messageId = messageId.Replace(">", "&gt;")
                            ' nIndex counts only rows that were kept, so when sensitive rows are
                            ' skipped the window applies to positions among the kept rows.
                            If nIndex >= FirstIndex And nIndex <= LastIndex Then
                                Response.Write("<ELEMENT ID=""" & messageId & """>")
                                Me.List_WriteNoteElement(drvMailBox.Row, mailboxCulture)
                                Response.Write("</ELEMENT>")
                            End If
                            sbSelectedMessages.Append(messageId)
                            nIndex += 1
                            ' A comma follows each ID while the kept-row counter is below the
                            ' view's total row count.
                            If nIndex > 0 And nIndex < NbrOfItem Then sbSelectedMessages.Append(",")
                            ' In this mode the total counts every kept row in the view, not only
                            ' the rows written inside the window.
                            TotalNbrOfItem = TotalNbrOfItem + 1
                        End If
                    Next
                Else
                    ' Here the window indexes the view directly. Skipped sensitive rows still use
                    ' up positions, so a page can contain fewer elements than the window covers.
                    For I = FirstIndex To LastIndex
                        bShowSensitive = False
                        Try
                            ' if we have permission, show the sensitive items, otherwise show the rest
                            If showSensitivityItem = 0 Then
                                If MyDataView.Item(I).Row("Sensitivity") Is System.DBNull.Value Then
                                    bShowSensitive = False
                                Else
                                    If MyDataView.Item(I).Row("Sensitivity") <> 0 Then
                                        bShowSensitive = True
                                    Else
                                        bShowSensitive = False
                                    End If
                                End If
                            Else
                                bShowSensitive = False
                            End If

                            If bShowSensitive = False Then

                                Dim messageId As String = CStr(MyDataView.Item(I).Row("ID")).Replace("&", "&amp;")
                                messageId = messageId.Replace("<", "&lt;")
                                messageId = messageId.Replace(">", "&gt;")
                                Response.Write("<ELEMENT ID=""" & messageId & """>")
                                Me.List_WriteNoteElement(MyDataView.Item(I).Row, mailboxCulture)
                                Response.Write("</ELEMENT>")
                                TotalNbrOfItem = TotalNbrOfItem + 1
                            End If
                        Catch
                            ' A failure on one row is reported to the console and the loop
                            ' continues, so one bad row does not abort the listing.
                            Console.WriteLine("Error listing file")
                        End Try
                    Next
                End If

                If sbSelectedMessages.Length > 0 Then
                    Response.Write("<SELECTED_MESSAGES>")
                    Response.Write(sbSelectedMessages.ToString())
                    Response.Write("</SELECTED_MESSAGES>")
                End If

            End If

            ' Backslashes become forward slashes for the client, and the path is wrapped in CDATA.
            Response.Write("<FOLDER_PATH>" & CDATA(Replace(MailMessages.RelativeFolderPath, "\", "/")) & "</FOLDER_PATH>")
            Response.Write("<MAILBOX>" & mailfolder.UserName & "</MAILBOX>")
            ' Unlike the TOTAL_ITEMS attribute, this child counts only the rows that passed the
            ' sensitivity filter, as tallied by the chosen branch.
            Response.Write("<TOTAL_ITEMS>" & TotalNbrOfItem & "</TOTAL_ITEMS>")

            Response.Write("</BASEELEMENT>")


        End Function

        ''' <summary>
        ''' Writes every calendar appointment of the selected user as an XML element with
        ''' SCHEMA="APPOINTMENTS". It fills a locally built table through the appointment API and
        ''' emits each row's ID, modified date, subject, and start and end dates.
        ''' </summary>
        Private Function ListAppointments() As Integer

            Dim I As Integer

            ' Used only for its date formatting helpers, not for any message data.
            Dim MailMessages As New CylaTia.Messages.MailMessages

            Dim MyDataView As New System.Data.DataView
            Dim RetVal As Long

            ' Calendar CTX
            Dim AppointmentItem As New AppointmentItems
            AppointmentItem.Postoffice = SelectedUser.Postoffice
            AppointmentItem.Mailbox = SelectedUser.Mailbox

            ' This sets the page-level folder path, which the response echoes as /Calendar.
            Me.RelativeFolderPath = "\Calendar"

            Dim CalendarTable As New DataTable("Appointments")

            ' The table gets its columns from the appointment class before the view wrapping it is
            ' filled.
            AppointmentItem.AddColumnsMessagesTable(CalendarTable)

            MyDataView = New DataView(CalendarTable)

            RetVal = AppointmentItem.ListAppointmentsEx(MyDataView, SelectedUser.Postoffice, SelectedUser.Mailbox, 0, -1, #1/1/1970#, 0, #1/1/1970#, #1/1/1970#)


            Dim Count As Integer = MyDataView.Count

            ' TOTAL_ITEMS is the filled row count, taken before any row is rendered, so rows that
            ' fail below are still included in it.
            Response.Write("<BASEELEMENT SCHEMA=""APPOINTMENTS"" FOLDER_PATH=""" & Replace(Me.RelativeFolderPath, "\", "/") & """ TOTAL_ITEMS=""" & Count & """ METHOD=""" & System.Security.SecurityElement.Escape(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)) & """>")

            If Count > 0 Then
                For I = 0 To Count - 1
                    Dim ElementResponse As String = ""

                    ' Each element is assembled in a string and written only after all its fields
                    ' succeed, so a failing row leaves no partial element in the response.
                    Try
                        ElementResponse = ElementResponse & "<ELEMENT ID=""" & MyDataView.Item(I).Row("MessageID") & """>" & vbCrLf
                        ElementResponse = ElementResponse & "<MODIFIEDDATE>" & CDATA(MyDataView.Item(I).Row("ModifiedDate")) & "</MODIFIEDDATE>" & vbCrLf
                        ElementResponse = ElementResponse & "<SUBJECT>" & CDATA(CylaTia.Messages.MailMessages.WebPrep_Subject(MyDataView.Item(I).Row("Subject"))) & "</SUBJECT>" & vbCrLf

                        ' Dates are formatted with a fixed "EN" language, and each one also has a
                        ' separate DATEVAL form.
                        ElementResponse = ElementResponse & "<STARTDATE>" & MailMessages.WebPrep_ReceivedDate(MyDataView.Item(I).Row("StartDate"), "EN", Nothing) & "</STARTDATE>" & vbCrLf
                        ElementResponse = ElementResponse & "<STARTDATEVAL>" & MailMessages.WebPrep_DateVal(MyDataView.Item(I).Row("StartDate")) & "</STARTDATEVAL>" & vbCrLf

                        ElementResponse = ElementResponse & "<ENDDATE>" & MailMessages.WebPrep_ReceivedDate(MyDataView.Item(I).Row("EndDate"), "EN", Nothing) & "</ENDDATE>" & vbCrLf
                        ElementResponse = ElementResponse & "<ENDDATEVAL>" & MailMessages.WebPrep_DateVal(MyDataView.Item(I).Row("EndDate")) & "</ENDDATEVAL>" & vbCrLf
                        ElementResponse = ElementResponse & "</ELEMENT>"

                        Response.Write(ElementResponse)
                    Catch ex As Exception

                        ' The failure is logged and the row's MessageID is echoed to the console.
                        ' The loop then continues with the next row.
                        CylaTia.Administration.modLibrary.LogException(ex, "CylaTia", "")

                        Console.WriteLine(MyDataView.Item(I).Row("MessageID") + " is invalid.")
                    End Try

                Next
            End If

            Response.Write("<MAILBOX>" & SelectedUser.Mailbox & "</MAILBOX>")
            Response.Write("</BASEELEMENT>")

            ' The method returns 1 whenever it completes, whatever number of rows it wrote.
            Return 1

        End Function

    End Class
End Namespace
