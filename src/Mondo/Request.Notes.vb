Imports ARPDev
Imports CylaTia.Messages
Imports Keyoti

Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports CylaTia.Administration
Imports CylaTia.Utilities.String
Imports CylaTia.Common

Imports CylaTia.Clients.WebMail.Mondo.WebRequest

Namespace Mondo
Partial Public Class Request
    Inherits Page

    ''' <summary>
    ''' Builds the XML list response for a tasks or notes folder and writes it straight to the
    ''' Response as a BASEELEMENT with one ELEMENT per row. It reads paging, sort, filter and
    ''' sensitivity options from the request, loads the folder's rows into a DataView and works out
    ''' which slice of rows to send. It returns 1 after a full listing; the early exit on a zero
    ''' IndexResult returns the Integer default of 0. With lSchema "TASKS", rows come from the task
    ''' list and List_WriteNoteElement writes each one; otherwise WriteMessageEntry writes them.
    ''' </summary>
    Private Function List_Notes(Optional ByVal lSchema As String = "MESSAGES") As Integer

        ' oMessageOptions lists nothing itself. It only carries the sort order, page size, folder
        ' path and timezone, which are later applied to the DataView and passed to
        ' WriteMessageEntry.
        Dim oMessageOptions As New Messages.MailMessages
        Dim oDataView As New DataView
        Dim iTopIndex, iBottomIndex As Integer
        Dim iItemsInCurrentPage, iItemsOnPrevButton, iItemsOnNextButton As Integer
        Dim iBottomButtonIndex, iTopButtonIndex, iItemCounter As Integer
        Dim iFoundStartIndex, iFoundEndIndex As Integer
        Dim iTotalItems, iTotalPages As Integer
        Dim iFolderCount As Integer
        Dim iSensitivity As Integer

        ' Start at the begining if we do not have a current top index
        iTopIndex = 0

        ' Writes message entries for the non-task schema. It is given this page's Response so its
        ' output lands inside the same BASEELEMENT.
        Dim myWebRequestObject As New WebRequest

        myWebRequestObject.Response = Me.Response

        iFoundStartIndex = -1
        iFoundEndIndex = -1
        iBottomButtonIndex = 0
        iTopButtonIndex = 0
        iTotalItems = 0
        iTotalPages = 0

        ' Get the top index from the calling querystring
        Dim strSortField As String
        Dim strSortOrder As String
        ' These values are read again inside the Try below, and the later reads are the ones used.
        strSortField = MyValue("SortField", Nothing, SessionValidation.ArgumentShape.Any)
        strSortOrder = MyValue("SortOrder", Nothing, SessionValidation.ArgumentShape.Any)


        Dim sSortField As String

        sSortField = ""

        Dim sTempCulture As String
        sTempCulture = ""
        ' Any failure while reading the mailbox culture is swallowed so the fallback below can
        ' apply.
        Try
            Using m As New CylaTia.Administration.Mailbox
                m.Postoffice = SelectedUser.Postoffice
                m.Mailbox = SelectedUser.Mailbox

                sTempCulture = m.GetCulture()
            End Using
        Catch ex As Exception

        End Try
        ' When the mailbox has no culture, the session language is converted instead. The result
        ' is used to format dates in every element written.
        If String.IsNullOrEmpty(sTempCulture) Then
            sTempCulture = modTime.ConvertLanguageToCulture(gLanguage)
        End If

        ' A missing or non-numeric Sensitivity becomes -1, which turns the sensitivity filter off;
        ' only the value 0 turns it on further down.
        If Not IsNumeric(Me.Request.Item("Sensitivity")) Then
            iSensitivity = -1
        Else
            iSensitivity = Me.Request.Item("Sensitivity")
        End If

        Try

            ' Page size is chosen in this order: Pagination=NONE forces 10000 so one page holds
            ' everything, then an explicit IPP value, then the stored per-user setting keyed by
            ' account and user name.
            If UCase(MyValue("Pagination", Nothing, SessionValidation.ArgumentShape.Any)) = "NONE" Then
                gItemsPerPage = 10000
            ElseIf (Not MyValue("IPP", Nothing, SessionValidation.ArgumentShape.Any) Is Nothing) And (MyValue("IPP", Nothing, SessionValidation.ArgumentShape.Any) <> "") Then
                gItemsPerPage = MyValue("IPP", Nothing, SessionValidation.ArgumentShape.Any)
            Else
                Dim strHKeyLocalMachine As String
                Dim strSubKey As String
                Dim strSettingKey As String
                Dim strValue As String
                Dim oSystemOption As SystemOption

                strHKeyLocalMachine = "2"
                strSubKey = Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME")
                strSettingKey = "WebMail-MessagesPerPage"
                oSystemOption = Nothing

                strValue = SystemOption.GetSystemOption(strHKeyLocalMachine, strSubKey, strSettingKey, "", "", oSystemOption)

                ' An empty stored setting falls back to 20 items per page.
                If Len(strValue) <= 0 Then
                    gItemsPerPage = 20  ' Error value
                Else
                    gItemsPerPage = modStrings.SafeStringToLong(strValue)
                End If
            End If


            Dim sPage As String = MyValue("Page", Nothing, SessionValidation.ArgumentShape.Any)
            strSortField = MyValue("SortField", Nothing, SessionValidation.ArgumentShape.Any)
            strSortOrder = MyValue("SortOrder", Nothing, SessionValidation.ArgumentShape.Any)


            ' A missing or non-numeric Page becomes 0, which the paging code below handles the
            ' same way as page 1.
            If Not (sPage Is Nothing) And IsNumeric(sPage) Then
                CurrentPage = modStrings.SafeStringToLong(sPage)
            Else
                CurrentPage = 0
            End If

            ' A sort field with no order defaults to descending, and strSortOrder is updated so
            ' the header reports the order actually used. With no field at all, the list sorts by
            ' DueDate descending.
            If (Not (strSortField Is Nothing) And Not (strSortField = "")) Then
                sSortField = strSortField
                oMessageOptions.SortOrder = strSortField
                If strSortOrder <> "" Then
                    oMessageOptions.SortOrder = strSortField & " " & strSortOrder
                Else
                    oMessageOptions.SortOrder = strSortField & " Desc"
                    strSortOrder = "Desc"
                End If

            Else
                sSortField = "DueDate"
                strSortOrder = "Desc"
                oMessageOptions.SortOrder = "DueDate Desc"
            End If

            ' Fields naming convention
            ' Messages use the PR_<MAPI FULL FIELD NAME> which allows us to 
            ' us a standard definition
            oMessageOptions.Postoffice = SelectedUser.Postoffice
            oMessageOptions.UserName = SelectedUser.Mailbox
            oMessageOptions.RelativeFolderPath = RelativeFolderPath

            ' Set if applicable the password cred (usually recently decyrpted)
            oMessageOptions.Password = gPassword
            oMessageOptions.RecordsPerPage = gItemsPerPage


            ' Timezeone offset
            ' Should be in a session var , however if we are synchronous across
            ' a page load then they may be passed via the url
            If IsNothing(MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any)) Then
                ' The request's offset wins over the session value, so a page loaded in one round
                ' trip can pass it directly.
                oMessageOptions.TimezoneOffset = Session("offset")
            Else
                oMessageOptions.TimezoneOffset = MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any)
            End If

            ' Set the search criteria if any
            Dim lSearchCriteria As String
            Dim lSearchField As String
            Dim iSearchField As Integer

            lSearchCriteria = MyValue("SearchCriteria", Nothing, SessionValidation.ArgumentShape.Any)
            lSearchField = MyValue("SearchField", Nothing, SessionValidation.ArgumentShape.Any)

            iSearchField = -1

            ' CInt throws on a non-numeric SearchField. The outer Catch then logs it, and the
            ' remaining steps of the Try are skipped.
            If Not (lSearchField Is Nothing) And Not (lSearchField = "") Then
                iSearchField = CInt(lSearchField)
            End If

            ' An empty or root folder path defaults to \Tasks. The options object was given the
            ' path earlier, so it must be refreshed here for the header and entry writer to match.
            If RelativeFolderPath = "" Or RelativeFolderPath = "/" Or RelativeFolderPath = "\" Then
                RelativeFolderPath = "\Tasks"
                oMessageOptions.RelativeFolderPath = RelativeFolderPath
            End If

            ' Set any filters to be applied if required
            ' Needs to be mapped against existing filters..
            Dim lFilter As String
            Dim iFilter As Integer

            iFilter = 0

            ' Only a numeric Filter is passed to the list call; anything else leaves the filter at
            ' 0.
            lFilter = MyValue("Filter", Nothing, SessionValidation.ArgumentShape.Any)
            If Not lFilter Is Nothing Then
                If IsNumeric(lFilter) Then iFilter = CInt(lFilter)
            End If

            Dim iReturnedListMessagesCount As Integer

            iReturnedListMessagesCount = 0

            ' Finally get the count
            If lSchema = "TASKS" Then
                Dim oTaskList As MailboxTaskList.TaskList

                oTaskList = New MailboxTaskList.TaskList
                oTaskList.Postoffice = SelectedUser.Postoffice
                oTaskList.UserName = SelectedUser.Mailbox
                oTaskList.RelativeFolderPath = RelativeFolderPath

                oDataView = oTaskList.ListTasks(iFilter)
                iReturnedListMessagesCount = oTaskList.IndexResult
            Else
                Dim oMessageList As Messages.MailMessages

                oMessageList = New Messages.MailMessages
                oMessageList.Postoffice = SelectedUser.Postoffice
                oMessageList.UserName = SelectedUser.Mailbox
                oMessageList.RelativeFolderPath = RelativeFolderPath

                oDataView = oMessageList.ListMessages(iFilter, "")
                iReturnedListMessagesCount = oMessageList.IndexResult
            End If

            ' An IndexResult of 0 is reported as an error document with RETURNVALUE 0. The
            ' function then exits before any list header is written.
            If iReturnedListMessagesCount = 0 Then

                Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any), "RESULT", "CONTEXT=""" & MyValue("Context", "", SessionValidation.ArgumentShape.Token) & """"))

                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)

                Response.Write("<ERROR_VALUE>7</ERROR_VALUE>" & vbCrLf)
                Response.Write("<ERROR_DESCRIPTION>A permission or index corruption error occured when accessing the message store. To resolve this issue you should contact your system administrator.</ERROR_DESCRIPTION>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
                Exit Function

            End If

            ' Sorting is applied to the view after it is loaded, using the "Field Order" string
            ' built above, e.g. "DueDate Desc".
            oDataView.Sort = oMessageOptions.SortOrder

            iTotalItems = oDataView.Count
            ' The page count rounds up: 45 items at 20 per page gives Math.Ceiling(2.25) = 3.
            iTotalPages = Math.Ceiling(iTotalItems / gItemsPerPage)

            ' Get the currently dsiplayed list
            ' The logic flow goes:
            ' 1. if the current page (ie. page <) > 1
            '      then iTopIndex = (CurrentPage - 1) * gItemsPerPage
            '      else iTopIndex = 0
            ' iBottomIndex = iTopIndex + gItemsPerPage (the absolute last index)
            ' iItemsInCurrentPage = ( iBottomIndex - iTopIndex ) (max gItems per page)
            ' iItemsOnPrevButton = iTopIndex
            ' iItemsOnNextButton = ( Actual message size - iBottomIndex ) (iTotalItems - iBottomIndex)
            If CurrentPage > 1 Then
                ' Indexes are zero-based and inclusive. Page 3 at 20 per page gives rows 40 to 59
                ' before clamping.
                iTopIndex = (CurrentPage - 1) * gItemsPerPage
                iBottomIndex = ((CurrentPage) * gItemsPerPage) - 1
            Else
                iBottomIndex = gItemsPerPage - 1
            End If

            ' Both ends are clamped to the last row. With 45 items, page 3 becomes rows 40 to 44,
            ' so iItemsInCurrentPage is 5.
            If (iBottomIndex > iTotalItems - 1) Then iBottomIndex = iTotalItems - 1
            If (iTopIndex > iTotalItems - 1) Then iTopIndex = iTotalItems - 1

            iItemsInCurrentPage = iBottomIndex - iTopIndex + 1

            ' Past page 1, the range is widened backwards by up to one page and forwards by up to
            ' one page. Tracing 45 items, page 3, 20 per page: the previous side gets 20, the next
            ' side gets 44 - 44 = 0, so rows 20 to 44 are sent and TOP_INDEX becomes 20.
            If CurrentPage > 1 Then
                If iTopIndex >= gItemsPerPage Then
                    iItemsOnPrevButton = gItemsPerPage
                Else
                    iItemsOnPrevButton = iTopIndex
                End If

                If (iTotalItems - 1 - iBottomIndex) >= gItemsPerPage Then
                    iItemsOnNextButton = gItemsPerPage
                Else
                    iItemsOnNextButton = iTotalItems - 1 - iBottomIndex
                End If

                ' New top index is the max out top index by the # of items on print the button
                ' they will go back to.
                iTopIndex = iTopIndex - iItemsOnPrevButton

                ' The bottom index is only incremented (moved forward) by the max items in the 
                ' page up to the max # of messages remaining
                iBottomIndex = iBottomIndex + iItemsOnNextButton

            Else

                ' On the first page only the forward side is widened. With 45 items, rows 0 to 19
                ' leave 25 after them, which is at least a page, so 20 are added and rows 0 to 39
                ' are sent. If less than a page remains, the rest is added while CurrentPage is
                ' below the page count; otherwise nothing is added.
                If (iTotalItems - 1 - iBottomIndex) >= gItemsPerPage Then
                    iItemsOnNextButton = gItemsPerPage
                ElseIf CurrentPage < iTotalPages Then  ' Or this is not the current page
                    iItemsOnNextButton = iTotalItems - 1 - iBottomIndex
                Else  ' iff this is the Current Page or max page no next button
                    iItemsOnNextButton = 0
                End If

                iItemsOnPrevButton = 0

                iBottomIndex = iBottomIndex + iItemsOnNextButton

            End If

            ' If we are not on the last page show next button
            If (iBottomIndex < iTotalItems - 1) Then
                ' Set when rows remain after the widened range. For example, 45 items sent up to
                ' row 39 leaves rows 40 to 44.
                iBottomButtonIndex = 1
            Else
                iBottomButtonIndex = 0
            End If

            ' If the top index is > 0, then you can move back
            If Not iTopIndex <= 0 And iTopIndex >= gItemsPerPage Then
                ' Back is flagged only when the widened range starts at least one full page in,
                ' e.g. TOP_INDEX 20 with 20 per page.
                iTopButtonIndex = 1
            Else
                iTopButtonIndex = 0
            End If


            ' Keeps the bottom index inside the view before the row loops below read by position.
            If iBottomIndex >= iTotalItems Then
                iBottomIndex = iTotalItems - 1
            End If

        Catch Ex As Exception
            ' Errors are logged and the response carries on, so the header is still written with
            ' whatever values were reached before the failure.
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try

        Dim oFolders As MailFolders

        oFolders = New MailFolders
        oFolders.Postoffice = SelectedUser.Postoffice
        oFolders.UserName = SelectedUser.Mailbox
        oFolders.RelativeFolderPath = RelativeFolderPath

        ' The unread count is reported in the header as UNREAD_MESSAGES.
        iFolderCount = oFolders.GetUnreadCount(RelativeFolderPath)

        Dim lTotalFolderSize As Long
        ' lTotalFolderSize counts the rows that pass the sensitivity filter and is reported in the
        ' TOTAL_ITEMS element. The TOTAL_ITEMS header attribute holds the unfiltered view count
        ' instead.
        lTotalFolderSize = 0

        Dim bIsNotes As Boolean
        ' Only the exact path \Notes triggers filling empty subjects from the message body below.
        bIsNotes = (RelativeFolderPath = "\Notes")

        ' Write the header info
        Response.Write("<BASEELEMENT " &
                       "SCHEMA=" & """" & lSchema & """" &
                       " SORT_COLUMN=" & """" & HttpUtility.HtmlAttributeEncode(sSortField) & """" &
                       " CONTEXT=" & """" & MyValue("Context", "", SessionValidation.ArgumentShape.Token) & """" &
                       " SORT_ORDER=" & """" & HttpUtility.HtmlAttributeEncode(strSortOrder) & """" &
                       " FOLDER_PATH=" & """" & HttpUtility.HtmlAttributeEncode(Replace(oMessageOptions.RelativeFolderPath, "\", "/")) & """" &
                       " UNREAD_MESSAGES=" & """" & iFolderCount & """" &
                       " PAGE=" & """" & CurrentPage & """" &
                       " TOP_INDEX=" & """" & iTopIndex & """" &
                       " ITEMS_CURRENT_PAGE=" & """" & iItemsInCurrentPage & """" &
                       " IPP=" & """" & gItemsPerPage & """" &
                       " TOTAL_ITEMS=" & """" & iTotalItems & """" &
                       " METHOD=" & """" & HttpUtility.HtmlAttributeEncode(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any)) & """" &
                       ">")


        ' For an empty view, only the header and the trailing MAILBOX and TOTAL_ITEMS elements are
        ' written.
        If iTotalItems > 0 Then

            Dim bSensitivityOK As Boolean
            Dim bContinue As Boolean

            bSensitivityOK = False
            bContinue = False

            ' SELECT-ALL mode walks every row so it can return all their IDs. It still writes full
            ' elements only for rows inside the computed range.
            If UCase(MyValue("Mode", Nothing, SessionValidation.ArgumentShape.Any)) = "SELECT-ALL" Then
                bContinue = True
            End If

            Dim sSelectedIDs As New StringBuilder

            If bContinue Then
                Dim lIndex As Long
                lIndex = 0
                ' Here lIndex counts only rows that pass the filter, so the range is matched
                ' against filtered positions. The other branch uses raw view positions instead.
                For Each oDataRowView As DataRowView In oDataView

                    ' When Sensitivity=0 is requested, rows whose Sensitivity column is set and
                    ' non-zero are skipped, while null and zero rows are kept. With any other
                    ' request value, every row is kept.
                    If iSensitivity = 0 Then
                        If oDataRowView.Row("Sensitivity") Is DBNull.Value Then
                            bSensitivityOK = False
                        Else
                            If oDataRowView.Row("Sensitivity") <> 0 Then
                                bSensitivityOK = True
                            Else
                                bSensitivityOK = False
                            End If
                        End If
                    Else
                        bSensitivityOK = False
                    End If

                    If Not bSensitivityOK Then
                        lTotalFolderSize = lTotalFolderSize + 1

                        If lIndex >= iTopIndex And lIndex <= iBottomIndex Then
                            Response.Write("<ELEMENT ID=""" & oDataRowView.Row("MessageID") & """>")
                            Me.List_WriteNoteElement(oDataRowView.Row, sTempCulture)
                            Response.Write("</ELEMENT>")
                        End If

                        ' IDs are joined with commas. A comma is added while the counted position
                        ' is below the view's total.
                        sSelectedIDs.Append(oDataRowView.Row("MessageID"))
                        lIndex = lIndex + 1
                        If lIndex > 0 And lIndex < iTotalItems Then
                            sSelectedIDs.Append(",")
                        End If
                    End If

                Next

            Else
                ' Reads view rows by position across the widened range; both ends were clamped
                ' above.
                For iItemCounter = iTopIndex To iBottomIndex

                    If iSensitivity = 0 Then
                        If oDataView.Item(iItemCounter).Row("Sensitivity") Is DBNull.Value Then
                            bSensitivityOK = False
                        Else
                            If oDataView.Item(iItemCounter).Row("Sensitivity") <> 0 Then
                                bSensitivityOK = True
                            Else
                                bSensitivityOK = False
                            End If
                        End If
                    Else
                        bSensitivityOK = False
                    End If

                    If Not bSensitivityOK Then
                        lTotalFolderSize = lTotalFolderSize + 1

                        ' In this branch the element writer depends on the schema, whereas the
                        ' SELECT-ALL branch always uses List_WriteNoteElement.
                        If lSchema = "TASKS" Then
                            Response.Write("<ELEMENT ID=""" & oDataView.Item(iItemCounter).Row("MessageID") & """>")
                            Me.List_WriteNoteElement(oDataView.Item(iItemCounter).Row, sTempCulture)
                            Response.Write("</ELEMENT>")
                        Else

                            ' Write <ELEMENT> </ELEMENT>
                            If bIsNotes Then

                                Dim sTempSubject As String

                                sTempSubject = ""
                                If oDataView.Item(iItemCounter).Row("Subject") Is DBNull.Value Then
                                    sTempSubject = ""
                                Else
                                    sTempSubject = oDataView.Item(iItemCounter).Row("Subject")
                                End If

                                ' A note with no subject gets the first 80 characters of its body,
                                ' fetched from the store. The text is written back into the row so
                                ' WriteMessageEntry picks it up. If GetMessage returns False, the
                                ' subject stays empty.
                                If String.IsNullOrEmpty(sTempSubject) Then
                                    Dim oMessage As New Messages.MailMessage

                                    oMessage.Postoffice = SelectedUser.Postoffice
                                    oMessage.UserName = SelectedUser.Mailbox
                                    oMessage.RelativeFolderPath = RelativeFolderPath
                                    oMessage.Password = gPassword

                                    oMessage.MessageID = oDataView.Item(iItemCounter).Row("MessageID")
                                    oMessage.HTMLFormattingEnabled = False

                                    If oMessage.GetMessage(True, True, False, False, False, False, Common.GetBlockRemoteImages() = 1, "") Then
                                        oDataView.Item(iItemCounter).Row("Subject") = Left(oMessage.Body, 80)
                                    End If
                                End If

                            End If

                            myWebRequestObject.WriteMessageEntry(oDataView.Item(iItemCounter).Row, False, oMessageOptions, sTempCulture, "")
                        End If
                    End If

                Next iItemCounter
            End If

            ' Only SELECT-ALL fills this list, so other modes leave out the SELECTED_MESSAGES
            ' element.
            If sSelectedIDs.Length > 0 Then
                Response.Write("<SELECTED_MESSAGES>")
                Response.Write(sSelectedIDs.ToString())
                Response.Write("</SELECTED_MESSAGES>")
            End If
        End If

        ' return the current mailbox label

        Response.Write("<MAILBOX>" & oFolders.UserName & "</MAILBOX>")
        ' Outside SELECT-ALL, this counts only the kept rows within the sent range, not the whole
        ' folder.
        Response.Write("<TOTAL_ITEMS>" & lTotalFolderSize & "</TOTAL_ITEMS>")

        Response.Write("</BASEELEMENT>")
        Return 1

    End Function

    ''' <summary>
    ''' Writes the child elements of one ELEMENT for a task or note row directly to the Response:
    ''' formatted and raw size, type, modified date formatted with sCulture, the escaped Name as
    ''' SUBJECT and a MIME-encoded Name as FILENAME. Each field has its own Try, so a bad or missing
    ''' column is logged and leaves that element empty without stopping the rest.
    ''' </summary>
    Private Function List_WriteNoteElement(ByRef oDataRow As DataRow, ByVal sCulture As String) As Long

        Dim oStringBuilder As New StringBuilder
        Dim strFullSubject As String

        ' Ampersands are escaped first so the &lt; and &gt; added next are not escaped again; for
        ' example, "A&B<1>" becomes "A&amp;B&lt;1&gt;". Unlike the other fields, this text is not
        ' wrapped in CDATA.
        strFullSubject = CStr(oDataRow.Item("Name")).Replace("&", "&amp;")

        strFullSubject = strFullSubject.Replace("<", "&lt;")
        strFullSubject = strFullSubject.Replace(">", "&gt;")

        oStringBuilder.Append("<SIZE>")

        Dim lBytesTransferred As Long

        Try
            ' SIZE holds the display form from WebPrep_Size, while SIZE_FULL below holds the raw
            ' number from SafeStringToLong.
            oStringBuilder.Append(WebRequest.CDATA(MailMessages.WebPrep_Size(oDataRow.Item("Size"))))

        Catch Ex As Exception
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try


        oStringBuilder.Append("</SIZE>")

        oStringBuilder.Append("<SIZE_FULL>")
        Try
            oStringBuilder.Append(WebRequest.CDATA(modStrings.SafeStringToLong(oDataRow.Item("Size"))))

        Catch Ex As Exception
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try

        oStringBuilder.Append("</SIZE_FULL>")


        oStringBuilder.Append("<TYPE>")
        Try
            oStringBuilder.Append(WebRequest.CDATA(oDataRow.Item("Type")))
        Catch Ex As Exception
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try
        oStringBuilder.Append("</TYPE>")

        oStringBuilder.Append("<MODIFIEDDATE>")
        Try
            oStringBuilder.Append(WebRequest.CDATA(oMessages.WebPrep_DateTime(oDataRow.Item("ModifiedDate"), sCulture)))
        Catch Ex As Exception
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try
        oStringBuilder.Append("</MODIFIEDDATE>")

        oStringBuilder.Append("<SUBJECT>")
        Try
            oStringBuilder.Append(strFullSubject)
        Catch Ex As Exception
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try
        oStringBuilder.Append("</SUBJECT>")

        oStringBuilder.Append("<FILENAME>")
        Try
            ' The Name is encoded as a UTF-8 MIME header word for use as a file name.
            oStringBuilder.Append(WebRequest.CDATA(ARPDev.TransferEncoding.EncodeMIMEHeader(oDataRow.Item("Name"), "UTF-8", False, False)))
        Catch Ex As Exception
            modLibrary.LogException(Ex, "CylaTia", "")
        End Try
        oStringBuilder.Append("</FILENAME>")

        ' The fields are buffered and written in one call, so the caller must write the
        ' surrounding ELEMENT tags.
        Response.Write(oStringBuilder.ToString)

        Return lBytesTransferred

    End Function

    ''' <summary>
    ''' Removes every trailing occurrence of lChar, not just one: "abc--" with "-" gives "abc", and
    ''' "---" gives "". An empty input returns "" at once.
    ''' </summary>
    Private Function TrimTrailingChar(ByVal lValue As String, ByVal lChar As Char) As String

        Dim lTempValue As String
        lTempValue = lValue

        If lValue = "" Then Return ""

        If CStr(lChar) <> "" Then
            ' Trim trailing - as required
            While (Right(lTempValue, 1) = lChar)
                ' Each pass drops one character. The loop stops as soon as the last character
                ' differs or the string is empty.
                lTempValue = Left(lTempValue, lTempValue.Length - 1)
            End While
        End If

        Return lTempValue

    End Function

End Class
End Namespace
