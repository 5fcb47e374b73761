' Answers the mail-filter requests for the signed-in mailbox: it lists the filters with their
' criteria and actions as an XML result, creates a filter from request values, and deletes one.
' Each handler writes a BaseElement header, then a RETURNVALUE of 1 or 0, or the store's own code
' on delete, and closes with </BASEELEMENT>. A filter, its criteria rows and its task are linked
' by IDs. The criteria ID is "CRT" plus an identifier and the filter entry ID is "FLT" plus the
' same identifier, and tasks carry the criteria ID as their ActionID. Deletion rebuilds the
' criteria ID from the filter ID on that basis. Filter and Task records are walked with
' FindFirst/FindNext loops that reset the object's fields before each next call and end with
' FindClose.
Imports HtmlAgilityPack

Imports System.Drawing
Imports CylaTia.Administration
Imports MEWebMail.WebMail.InboxBaseItem
Imports CylaTia.Messages
Imports CylaTia.Framework.Search
Imports System.Web



Imports CylaTia.Administration.Groups
Imports System.Web.UI.WebControls

Imports MEWebMail.WebMail

Imports CylaTia.MIME.MimeDecoder
Imports CylaTia.MIME


Imports Newtonsoft.Json


Namespace Mondo

Partial Public Class Request
    Inherits System.Web.UI.Page


#Region "Form Data"

    ' Forms data


    'Common objects

#End Region


    ''' <summary>
    ''' Writes one FILTER element per stored filter of the current mailbox. FindFirstFilter loads
    ''' the first match into oFilter. For each filter, the seven user-editable criteria are read by
    ''' RuleID from the filter's CriteriaID, then every task whose ActionID equals that criteria ID
    ''' is written as an ACTION element. A LIMITREACHED flag follows the list, using the same limit
    ''' rule as HasReachedFilterLimit.
    ''' </summary>
    Private Sub RetrieveFiltersList()
        Using oFilter As New Administration.Filter

            ' Before the search the descriptive fields are blanked and Status is set to -1,
            ' leaving Mailbox and Postoffice as the only fields with values. The same reset is
            ' repeated before each FindNextFilter call further down.
            oFilter.ActionID = ""
            oFilter.CriteriaID = ""
            oFilter.FilterEntryID = ""
            oFilter.Description = ""
            oFilter.Note = ""
            oFilter.Status = -1
            oFilter.Mailbox = gUserName
            oFilter.Postoffice = gPostoffice

            ' The header is written before the demo-account check, so both branches share the one
            ' envelope that is closed after the Using block.
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

            ' Demo accounts get RETURNVALUE 0 and a localized error, and no filter is read.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERRORMESSAGE>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERRORMESSAGE>" & vbCrLf)
            Else

                ' Counts the FILTER elements written, which is compared with the filter limit
                ' after the loop.
                Dim lCount As Integer
                lCount = 0

                Try

                    ' FindFirstFilter returns 1 when a filter was found and loaded. Otherwise the
                    ' loop is skipped and the response carries no RETURNVALUE, only LIMITREACHED.
                    If (oFilter.FindFirstFilter = 1) Then

                        ' RETURNVALUE 1 is written once, ahead of the first FILTER element.
                        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)

                        Do

                            Response.Write("<FILTER ID=""" & oFilter.FilterEntryID & """>" & vbCrLf)
                            Response.Write("<DESCRIPTION>" & WebRequest.CDATA(oFilter.Description) & "</DESCRIPTION>" & vbCrLf)

                            Response.Write("<DEFAULTOPERATOR>" & WebRequest.CDATA(oFilter.DefaultOperator) & "</DEFAULTOPERATOR>" & vbCrLf)

                            ' One Criteria object serves all seven lookups. CriteriaID is set once
                            ' and kept, while RuleID changes per lookup, so each GetCriteria reads
                            ' the row for one rule of this filter. The rule numbers match
                            ' CreateFilter: 7 From, 3 To, 4 CC, 5 To or CC, 9 attachments, 1
                            ' subject, 2 body. Rules 6, 8, 10 and 11 are created but not listed
                            ' here.
                            Using oCriteria As New Administration.Criteria

                                oCriteria.CriteriaID = oFilter.CriteriaID
                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "7"

                                oCriteria.GetCriteria()
                                ' STATUS is "1" for any nonzero Status and "0" only for exactly 0.
                                ' The stored Values text goes inside a CDATA section.
                                Response.Write("<MESSAGEFROM STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGEFROM>" & vbCrLf)

                                ' The other fields are cleared before each GetCriteria so that
                                ' text and status from the previous rule do not remain on the
                                ' object for the next one. ResetCriteria performs the same
                                ' clearing but does not touch Mailbox, Postoffice or RuleID.
                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "3"

                                oCriteria.GetCriteria()
                                Response.Write("<MESSAGETO STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGETO>" & vbCrLf)

                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "4"

                                oCriteria.GetCriteria()
                                Response.Write("<MESSAGECC STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGECC>" & vbCrLf)

                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "5"

                                oCriteria.GetCriteria()
                                Response.Write("<MESSAGETOORCC STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGETOORCC>" & vbCrLf)

                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "9"

                                oCriteria.GetCriteria()
                                Response.Write("<MESSAGEATTACHMENTS STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGEATTACHMENTS>" & vbCrLf)

                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "1"

                                oCriteria.GetCriteria()
                                Response.Write("<MESSAGESUBJECT STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGESUBJECT>" & vbCrLf)

                                oCriteria.CriteriaType = ""
                                oCriteria.Description = ""
                                oCriteria.Frequency = -1
                                oCriteria.Mailbox = gUserName
                                oCriteria.Postoffice = gPostoffice
                                oCriteria.Status = -1
                                oCriteria.Values = ""
                                oCriteria.RuleID = "2"

                                oCriteria.GetCriteria()
                                Response.Write("<MESSAGECONTAINS STATUS=" & Chr(34) & IIf(oCriteria.Status <> 0, "1", "0") & Chr(34) & ">" & WebRequest.CDATA(oCriteria.Values) & "</MESSAGECONTAINS>" & vbCrLf)

                                ' Tasks are found by ActionID equal to the criteria ID, which is
                                ' the link CreateFilter writes when it adds a task.
                                Using oTask As New Administration.Task

                                    oTask.Mailbox = gUserName
                                    oTask.Postoffice = gPostoffice
                                    oTask.ActionID = oCriteria.CriteriaID
                                    oTask.TaskID = ""
                                    oTask.Status = -1
                                    oTask.Description = ""
                                    oTask.Values = ""
                                    oTask.TaskType = ""

                                    If (oTask.FindFirstTask() = 1) Then
                                        Do

                                            ' TaskType goes into an attribute, so it is
                                            ' XML-escaped rather than CDATA-wrapped.
                                            Response.Write("<ACTION TYPE=" & Chr(34) & System.Security.SecurityElement.Escape(oTask.TaskType) & Chr(34) & ">")

                                            ' MOVE and COPY are matched case-insensitively. Their
                                            ' folder path has forward slashes turned into
                                            ' backslashes, e.g. "Inbox/Work" becomes "Inbox\Work".
                                            ' FOLDER_NAME carries that CDATA-wrapped path after
                                            ' Mailbox.RFC3501_DecodeMailbox, alongside the raw
                                            ' FOLDER value.
                                            If String.Compare(oTask.TaskType, "MOVE", True) = 0 Or String.Compare(oTask.TaskType, "COPY", True) = 0 Then
                                                Dim sValue As String = ""

                                                sValue = oTask.Values
                                                sValue = sValue.Replace("/", "\")

                                                Response.Write("<FOLDER>" & WebRequest.CDATA(sValue) & "</FOLDER>")
                                                Response.Write("<FOLDER_NAME>" & Mailbox.RFC3501_DecodeMailbox(WebRequest.CDATA(sValue)) & "</FOLDER_NAME>")
                                            Else
                                                ' For FORWARD_TO_ADDRESS the ACTION holds two CDATA
                                                ' sections: the result of modConfig.GetSMTPAddress
                                                ' and then the raw stored Values. Every other
                                                ' non-folder task type writes only the raw Values.
                                                If String.Compare(oTask.TaskType, "FORWARD_TO_ADDRESS", True) = 0 Then

                                                    Response.Write(WebRequest.CDATA(modConfig.GetSMTPAddress(oTask.Values)))
                                                End If
                                                Response.Write(WebRequest.CDATA(oTask.Values))
                                            End If

                                            Response.Write("</ACTION>" & vbCrLf)

                                            ' Resets the search fields before FindNextTask,
                                            ' mirroring the setup done before FindFirstTask.
                                            oTask.Mailbox = gUserName
                                            oTask.Postoffice = gPostoffice
                                            oTask.TaskID = ""
                                            oTask.ActionID = oCriteria.CriteriaID
                                            oTask.Status = -1
                                            oTask.Description = ""
                                            oTask.Values = ""
                                            oTask.TaskType = ""
                                        Loop Until oTask.FindNextTask <> 1
                                    End If

                                    ' FindClose runs whether or not any task was found.
                                    oTask.FindClose()

                                End Using

                                ' The FILTER element closes after its criteria and tasks, and the
                                ' counter rises by one per filter written.
                                Response.Write("</FILTER>" & vbCrLf)
                                lCount = lCount + 1

                                oFilter.ActionID = ""
                                oFilter.CriteriaID = ""
                                oFilter.FilterEntryID = ""
                                oFilter.Description = ""
                                oFilter.Note = ""
                                oFilter.Status = -1
                                oFilter.Mailbox = gUserName
                                oFilter.Postoffice = gPostoffice

                            End Using

                        Loop Until oFilter.FindNextFilter <> 1
                    End If

                    ' Ends the filter search once FindNextFilter stops returning 1, or immediately
                    ' when nothing was found.
                    oFilter.FindClose()

                    Dim lFilterLimit As Integer

                    ' Reads the "Filter Limit" option of the WebMail section. A value of 0 falls
                    ' back to 5, e.g. with no option set and five filters listed, 5 >= 5 gives
                    ' LIMITREACHED 1.
                    lFilterLimit = Options.GetOptionValue("Filter Limit", "", "", 0L, "WebMail", -1L, Nothing)
                    If lFilterLimit = 0 Then lFilterLimit = 5

                    Response.Write("<LIMITREACHED>" & IIf(lCount >= lFilterLimit, 1, 0) & "</LIMITREACHED>" & vbCrLf)

                Catch e As Exception

                    ' An exception anywhere in the listing writes RETURNVALUE 0. Elements already
                    ' written stay in the response, and LIMITREACHED is not written on this path.
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                End Try
            End If

            ' Closes the envelope opened by the header on every path, including the demo and
            ' exception paths.
            Response.Write("</BASEELEMENT>")

        End Using

    End Sub


    ''' <summary>
    ''' Tells CreateFilter whether another filter may be added. Demo accounts return True without a
    ''' search. Otherwise it counts the mailbox's filters with the same FindFirst/FindNext walk as
    ''' the listing and compares the count with the configured limit.
    ''' </summary>
    Private Function HasReachedFilterLimit() As Boolean
        Dim bReached As Boolean

        bReached = False

        Using oFilter As New Administration.Filter

            oFilter.ActionID = ""
            oFilter.CriteriaID = ""
            oFilter.FilterEntryID = ""
            oFilter.Description = ""
            oFilter.Note = ""
            oFilter.Status = -1
            oFilter.Mailbox = gUserName
            oFilter.Postoffice = gPostoffice


            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                bReached = True
            Else
                Dim lCount As Integer

                lCount = 0
                If (oFilter.FindFirstFilter = 1) Then
                    Do
                        ' One increment per successful Find. The fields are reset before
                        ' FindNextFilter exactly as in the listing.
                        lCount = lCount + 1

                        oFilter.ActionID = ""
                        oFilter.CriteriaID = ""
                        oFilter.FilterEntryID = ""
                        oFilter.Description = ""
                        oFilter.Note = ""
                        oFilter.Status = -1
                        oFilter.Mailbox = gUserName
                        oFilter.Postoffice = gPostoffice
                    Loop Until oFilter.FindNextFilter <> 1
                End If

                ' Closes the search in both cases, whether filters were found or not.
                oFilter.FindClose()

                Dim lFilterLimit As Integer

                ' The same default applies here: 0 means 5. With 4 filters the result is False and
                ' with 5 it is True. A negative option value makes any count, including 0, meet
                ' the limit.
                lFilterLimit = Options.GetOptionValue("Filter Limit", "", "", 0L, "WebMail", -1L, Nothing)
                If lFilterLimit = 0 Then lFilterLimit = 5

                bReached = lCount >= lFilterLimit

            End If

        End Using

        Return bReached

    End Function

    ''' <summary>
    ''' Reads the filter form values into the ByRef arguments and validates them. It returns True
    ''' only when a description is present and none of the seven criteria texts contains extended
    ''' characters. On False, sReturnMessage holds the localized reason. Despite their "s" prefix,
    ''' the seven status arguments are Booleans.
    ''' </summary>
    Private Function RetrieveInstruments(ByRef sFilterDescription As String, _
                                    ByRef sFilterFromStatus As Boolean, _
                                    ByRef sFilterToStatus As Boolean, _
                                    ByRef sFilterCCStatus As Boolean, _
                                    ByRef sFilterToOrCCStatus As Boolean, _
                                    ByRef sFilterAttachmentStatus As Boolean, _
                                    ByRef sFilterSubjectContainsStatus As Boolean, _
                                    ByRef sFilterContainsStatus As Boolean, _
                                    ByRef sFilterFrom As String, _
                                    ByRef sFilterTo As String, _
                                    ByRef sFilterCC As String, _
                                    ByRef sFilterToOrCC As String, _
                                    ByRef sFilterAttachment As String, _
                                    ByRef sFilterSubjectContains As String, _
                                    ByRef sFilterContains As String, _
                                    ByRef sFilterAction As String, _
                                    ByRef sFilterFolder As String, _
                                    ByRef sReturnMessage As String, _
                                    ByRef sFilterOperator As String _
                                    ) As Boolean

        sFilterDescription = MyValue("Description", Nothing, SessionValidation.ArgumentShape.Any)
        ' Each status flag is True only for the exact string "1". A missing value, "true" or "on"
        ' all give False, unlike GetInteger, which also accepts "true".
        sFilterFromStatus = MyValue("MessageFromStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterToStatus = MyValue("MessageToStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterCCStatus = MyValue("MessageCCStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterToOrCCStatus = MyValue("MessageToOrCCStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterAttachmentStatus = MyValue("MessageAttachmentsStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterSubjectContainsStatus = MyValue("MessageSubjectContainsStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterContainsStatus = MyValue("MessageContainsStatus", Nothing, SessionValidation.ArgumentShape.Any) = "1"
        sFilterFrom = MyValue("MessageFrom", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterTo = MyValue("MessageTo", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterCC = MyValue("MessageCC", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterToOrCC = MyValue("MessageToOrCC", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterAttachment = MyValue("MessageAttachments", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterSubjectContains = MyValue("MessageSubjectContains", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterContains = MyValue("MessageContains", Nothing, SessionValidation.ArgumentShape.Any)
        sFilterOperator = MyValue("DefaultOperator", Nothing, SessionValidation.ArgumentShape.Any)

        ' The action is upper-cased so CreateFilter's checks for "SYSTEMDEFINED" and the action
        ' names match whatever case the request used. A missing or empty action becomes "".
        If String.IsNullOrEmpty(MyValue("Action", Nothing, SessionValidation.ArgumentShape.Any)) Then
            sFilterAction = ""
        Else
            sFilterAction = MyValue("Action", Nothing, SessionValidation.ArgumentShape.Any).ToString.ToUpper
        End If

        ' Folder is read with the Folder argument shape rather than Any. CreateFilter later stores
        ' this same value as a folder, a forwarding address or header and prefix text, depending
        ' on the action.
        sFilterFolder = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.Folder)

        Dim bOk As Boolean = True

        sReturnMessage = String.Empty
        ' An empty description fails at once, and the extended-character checks are then skipped,
        ' so only this message is returned.
        If String.IsNullOrEmpty(sFilterDescription) Then
            bOk = False
            sReturnMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouMustSpecifyAFilterDescription.]", True)
        Else
            ' Validate each of the fields again
            ' We are disabling extended characters in the search options
            Dim sErrorToken As String = String.Empty
            ' No extended characters allowed
            If ARPDev.TransferEncoding.HasExtendedChars(sFilterFrom) Then
                ' The ElseIf chain stops at the first field that has extended characters, in the
                ' order From, To, CC, To or CC, Attachments, Subject, Body. If both To and Subject
                ' fail, only To is named. The description and folder values are not checked here.
                sErrorToken = "[ME_TXT-MessageFrom]"
            ElseIf ARPDev.TransferEncoding.HasExtendedChars(sFilterTo) Then
                sErrorToken = "[ME_TXT-MessageTo]"
            ElseIf ARPDev.TransferEncoding.HasExtendedChars(sFilterCC) Then
                sErrorToken = "[ME_TXT-MessageCc]"
            ElseIf ARPDev.TransferEncoding.HasExtendedChars(sFilterToOrCC) Then
                sErrorToken = "[ME_TXT-MessageToOrCc]"
            ElseIf ARPDev.TransferEncoding.HasExtendedChars(sFilterAttachment) Then
                sErrorToken = "[ME_TXT-Attachments]"
            ElseIf ARPDev.TransferEncoding.HasExtendedChars(sFilterSubjectContains) Then
                sErrorToken = "[ME_TXT-MessageSubjectContains]"
            ElseIf ARPDev.TransferEncoding.HasExtendedChars(sFilterContains) Then
                sErrorToken = "[ME_TXT-MessageContains]"
            End If

            If Not String.IsNullOrEmpty(sErrorToken) Then
                ' Show an error
                bOk = False
                ' The message is the localized general error, a space, then the localized label of
                ' the offending field.
                sReturnMessage = String.Format("{0} {1}", oLanguageTokens.GetTokenValue("[ME_TXT-FilterCriteriaCannotContainExtendedCharacters]", True), oLanguageTokens.GetTokenValue(sErrorToken, True))
            End If

        End If

        Return bOk
    End Function

    ''' <summary>
    ''' Converts a form flag into the 1/0 Status value stored on a Criteria row.
    ''' </summary>
    Private Function GetStatus(ByVal bIsEnabled As Boolean) As Long
        If bIsEnabled Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Creates a filter in a fixed order. Demo accounts are refused first, then the filter limit is
    ''' checked, and only then are the request values read and validated. Only when all three pass
    ''' are the filter row, eleven criteria rows and an optional task row written, all sharing one
    ''' generated identifier.
    ''' </summary>
    Private Sub CreateFilter()
        Dim sFilterDescription As String = String.Empty
        Dim bFilterFromStatus As Boolean = False
        Dim bFilterToStatus As Boolean = False
        Dim bFilterCCStatus As Boolean
        Dim bFilterToOrCCStatus As Boolean
        Dim bFilterAttachmentStatus As Boolean
        Dim bFilterSubjectContainsStatus As Boolean
        Dim bFilterContainsStatus As Boolean
        Dim sFilterFrom, sFilterTo, sFilterCC, sFilterToOrCC, _
            sFilterAttachment, sFilterSubjectContains, sFilterContains As String
        Dim sFilterAction As String
        Dim sFilterFolder As String
        Dim sFilterOperator As String
        Dim sReturnMessage As String

        bFilterCCStatus = False
        bFilterToOrCCStatus = False
        bFilterAttachmentStatus = False
        bFilterSubjectContainsStatus = False
        bFilterContainsStatus = False
        sFilterFrom = String.Empty
        sFilterTo = String.Empty
        sFilterCC = String.Empty
        sFilterToOrCC = String.Empty
        sFilterAttachment = String.Empty
        sFilterSubjectContains = String.Empty
        sFilterContains = String.Empty
        sFilterAction = String.Empty
        sFilterFolder = String.Empty
        sFilterOperator = String.Empty
        sReturnMessage = String.Empty

        Dim bOK As Boolean = False

        ' Because the limit is checked before RetrieveInstruments, a user at the limit gets the
        ' limit message even if the submitted form is also invalid.
        If Options.IsDemoAccount(gUserName, gPostoffice) Then
            bOK = False
            sReturnMessage = oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)
            ' Does the user already have 5 filters enabled? If so, don't add it
        ElseIf (HasReachedFilterLimit()) Then
            bOK = False
            sReturnMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YouHaveReachedTheMaxNumberOfFiltersEnabled...]", True)
        Else
            bOK = RetrieveInstruments(sFilterDescription, _
                bFilterFromStatus, _
                bFilterToStatus, _
                bFilterCCStatus, _
                bFilterToOrCCStatus, _
                bFilterAttachmentStatus, _
                bFilterSubjectContainsStatus, _
                bFilterContainsStatus, _
                sFilterFrom, _
                sFilterTo, _
                sFilterCC, _
                sFilterToOrCC, _
                sFilterAttachment, _
                sFilterSubjectContains, _
                sFilterContains, _
                sFilterAction, _
                sFilterFolder, _
                sReturnMessage, _
                sFilterOperator)

        End If
        ' The header and RETURNVALUE are written after validation. RETURNVALUE is 1 exactly when
        ' every check passed.
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
        Response.Write("<RETURNVALUE>" & IIf(bOK, "1", "0") & "</RETURNVALUE>" & vbCrLf)
        If bOK Then
            Dim sCriteriaID As String
            Dim sIdentifier As String
            Dim lRetVal As Integer
            Dim oCriteria As Administration.Criteria
            Dim oFilter As Administration.Filter
            Dim oMessage As MailMessage
            Dim oTask As Administration.Task

            oMessage = New MailMessage
            ' Builds the shared identifier from a unique message ID, upper-cased, with ".MAI" and
            ' dashes removed. For example, "ab-12.mai" would give "AB12", making the criteria ID
            ' "CRTAB12" and the filter ID "FLTAB12".
            sIdentifier = UCase(MailMessage.GetUniqueMessageID)
            sIdentifier = Replace(Replace(sIdentifier, ".MAI", ""), "-", "")
            sCriteriaID = "CRT" & sIdentifier
            oMessage = Nothing

            oFilter = New Administration.Filter

            oFilter.ActionID = ""
            oFilter.CriteriaID = sCriteriaID
            ' Using the same identifier after both prefixes is what lets DeleteFilter derive the
            ' criteria ID by swapping "FLT" for "CRT".
            oFilter.FilterEntryID = "FLT" & sIdentifier
            oFilter.Description = sFilterDescription
            oFilter.Note = ""
            ' New filters are stored with Status 1.
            oFilter.Status = 1
            oFilter.Mailbox = gUserName
            oFilter.Postoffice = gPostoffice

            ' Only the exact string "1" selects operator 1, and any other value, including empty,
            ' stores 0.
            If (sFilterOperator = "1") Then
                oFilter.DefaultOperator = 1
            Else
                oFilter.DefaultOperator = 0
            End If

            lRetVal = oFilter.AddFilter

            ' One Criteria object is reused for all eleven rules. CriteriaID, Mailbox and
            ' Postoffice stay fixed, while Description, RuleID, Status and Values are set before
            ' each AddCriteria. Every rule from 1 to 11 gets a row, so the listing's lookup by
            ' RuleID can find each of the seven it reads.
            oCriteria = New Administration.Criteria

            oCriteria.CriteriaID = sCriteriaID
            oCriteria.CriteriaType = ""
            ' This initial Status and Values are overwritten by each rule block below.
            oCriteria.Status = 0
            oCriteria.Values = ""
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostoffice

            oCriteria.Description = "Where the Subject header line contains specific words"
            oCriteria.RuleID = "1"
            oCriteria.Status = GetStatus(bFilterSubjectContainsStatus)
            oCriteria.Values = sFilterSubjectContains

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the message body contains specific words"
            oCriteria.RuleID = "2"
            oCriteria.Status = GetStatus(bFilterContainsStatus)
            oCriteria.Values = sFilterContains

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the To header line contains specific words"
            oCriteria.RuleID = "3"
            oCriteria.Status = GetStatus(bFilterToStatus)
            oCriteria.Values = sFilterTo

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the CC header line contains specific words"
            oCriteria.RuleID = "4"
            oCriteria.Status = GetStatus(bFilterCCStatus)
            oCriteria.Values = sFilterCC

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the To or CC header line contains specific words"
            oCriteria.RuleID = "5"
            oCriteria.Status = GetStatus(bFilterToOrCCStatus)
            oCriteria.Values = sFilterToOrCC

            oCriteria.AddCriteria()

            ' Rules 6, 8, 10 and 11 are always stored disabled with empty Values, since the form
            ' supplies nothing for them.
            oCriteria.Description = "Where the message is marked as priority"
            oCriteria.Status = 0
            oCriteria.RuleID = "6"
            oCriteria.Values = ""

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the From header line contains specific words"
            oCriteria.RuleID = "7"
            oCriteria.Status = GetStatus(bFilterFromStatus)
            oCriteria.Values = sFilterFrom

            oCriteria.AddCriteria()


            oCriteria.Description = "Where the message size is more than limit"
            oCriteria.RuleID = "8"
            oCriteria.Status = 0
            oCriteria.Values = ""

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the message has attachments"
            oCriteria.RuleID = "9"
            oCriteria.Status = GetStatus(bFilterAttachmentStatus)
            oCriteria.Values = sFilterAttachment

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the message has an attachment"
            oCriteria.Status = 0
            oCriteria.RuleID = "10"
            oCriteria.Values = ""

            oCriteria.AddCriteria()

            oCriteria.Description = "Where the message is secure"
            oCriteria.RuleID = "11"
            oCriteria.Status = 0
            oCriteria.Values = ""

            oCriteria.AddCriteria()
            ' Disposed explicitly because it is not held in a Using block.
            oCriteria.Dispose()

            ' No task row is written when the action is empty or "SYSTEMDEFINED".
            If Not String.IsNullOrEmpty(sFilterAction) Then
                If sFilterAction <> "SYSTEMDEFINED" Then
                    oTask = New Administration.Task()

                    oTask.Mailbox = gUserName
                    oTask.Postoffice = gPostoffice
                    ' ActionID is the criteria ID, which is how the listing finds this task again.
                    oTask.ActionID = sCriteriaID
                    ' Each task gets a fresh GUID as its TaskID.
                    oTask.TaskID = StoreLibrary.getGUID()
                    oTask.Status = 1
                    oTask.TaskType = sFilterAction
                    oTask.Description = GetActionDescription(sFilterAction)

                    ' Values depends on the action. MOVE, COPY, ADD_HEADER and ADD_SUBJECT_PREFIX
                    ' store the Folder value as given. FORWARD_TO_ADDRESS stores it in "[SMTP:…]"
                    ' form. Any other action, such as DELETE, JUNK or QUARANTINE, stores "".
                    Select Case sFilterAction.ToUpper
                        Case "MOVE", "COPY", "ADD_HEADER", "ADD_SUBJECT_PREFIX"
                            oTask.Values = sFilterFolder
                        Case "FORWARD_TO_ADDRESS"

                            ' A bare value x is stored as "[SMTP:x]", and a value that already
                            ' starts with "[SMTP:" is kept as is. The prefix check is
                            ' case-sensitive, so "[smtp:x]" would be wrapped again.
                            If Not sFilterFolder.StartsWith("[SMTP:") Then
                                ' Just an email address
                                oTask.Values = "[SMTP:" & sFilterFolder & "]"
                            Else
                                oTask.Values = sFilterFolder
                            End If
                        Case Else
                            oTask.Values = ""
                    End Select

                    oTask.AddTask()
                    oTask.Dispose()
                End If
            End If
            ' The response echoes the new filter ID and its description so the client can show the
            ' new entry.
            Response.Write("<FILTERID>" & oFilter.FilterEntryID & "</FILTERID>" & vbCrLf)
            Response.Write("<DESCRIPTION>" & WebRequest.CDATA(oFilter.Description) & "</DESCRIPTION>" & vbCrLf)
            oFilter.Dispose()
        Else
            ' The message comes from the demo or limit branch or from RetrieveInstruments,
            ' whichever failed.
            Response.Write("<ERRORMESSAGE>" & WebRequest.CDATA(sReturnMessage) & "</ERRORMESSAGE>" & vbCrLf)
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Maps an action name, in any case, to its localized description. MOVE and COPY get "..."
    ''' appended, and unknown names, including "SYSTEMDEFINED", return an empty string.
    ''' </summary>
    Private Function GetActionDescription(ByVal sFilterAction As String) As String
        Dim sDescription As String = String.Empty
        Select Case sFilterAction.ToUpper
            Case "DELETE"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-DeletetheMessage]", True)
            Case "MOVE"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-MoveMessagetoFolder]", True) & "..."
            Case "COPY"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-CopyMessagetoFolder]", True) & "..."
            Case "JUNK"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-MoveMessageToJunkMailFolder]", True)
            Case "QUARANTINE"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-MoveMessageToQuarantineFolder]", True)
            Case "FORWARD_TO_ADDRESS"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-ForwardToAddress]", True)
            Case "ADD_HEADER"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-AddMessageHeader]", True)
            Case "ADD_SUBJECT_PREFIX"
                sDescription = oLanguageTokens.GetTokenValue("[ME_TXT-AddPrefixtoSubject]", True)
        End Select
        Return sDescription
    End Function

    ''' <summary>
    ''' Deletes the filter named by the FilterID request value. Demo accounts get RETURNVALUE 0 and
    ''' the localized error instead.
    ''' </summary>
    Private Sub DeleteFilter()
        Dim sCriteriaID, sFilterID As String

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

        If Options.IsDemoAccount(gUserName, gPostoffice) Then
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERRORMESSAGE>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERRORMESSAGE>" & vbCrLf)
        Else
            Dim lRetVal As Integer
            sFilterID = MyValue("FilterID", Nothing, SessionValidation.ArgumentShape.Any)
            ' The criteria ID is derived rather than read from the request. VB Replace changes
            ' every "FLT", case-sensitively by default, so "FLTAB12" becomes "CRTAB12".
            sCriteriaID = sFilterID
            sCriteriaID = Replace(sCriteriaID, "FLT", "CRT")

            Using oFilter As New Administration.Filter

                oFilter.CriteriaID = sCriteriaID
                oFilter.ActionID = ""
                oFilter.FilterEntryID = sFilterID
                oFilter.Description = ""
                oFilter.Note = ""
                oFilter.Status = -1
                oFilter.Mailbox = gUserName
                oFilter.Postoffice = gPostoffice

                ' Whatever RemoveFilter returns is written as RETURNVALUE unchanged, unlike the
                ' other handlers, which write only 0 or 1.
                lRetVal = oFilter.RemoveFilter

                Response.Write("<RETURNVALUE>" & lRetVal & "</RETURNVALUE>" & vbCrLf)
                ' Echoes the requested ID in CDATA so the client can remove the matching entry.
                Response.Write("<FILTERID>" & WebRequest.CDATA(sFilterID) & "</FILTERID>" & vbCrLf)

            End Using
        End If

        Response.Write("</BASEELEMENT>")
    End Sub


    ''' <summary>
    ''' Converts a request flag to 1 or 0. "1" and any casing of "true" give 1, while null, empty or
    ''' anything else gives 0, e.g. "TRUE" gives 1 and "2" gives 0.
    ''' </summary>
    Private Function GetInteger(ByVal sValue As String) As Integer
        Dim lInt As Integer = 0
        If String.IsNullOrEmpty(sValue) Then
            lInt = 0
        ElseIf sValue = "1" Or sValue.ToLowerInvariant() = "true" Then
            lInt = 1
        End If
        Return lInt
    End Function

    ''' <summary>
    ''' Clears the per-rule fields of a Criteria object before reuse. CriteriaID, RuleID, Mailbox
    ''' and Postoffice are left unchanged.
    ''' </summary>
    Private Sub ResetCriteria(ByRef oCriteria As Administration.Criteria)
        oCriteria.CriteriaType = ""
        oCriteria.Status = -1
        oCriteria.Values = ""
        oCriteria.Description = ""
        oCriteria.Frequency = -1
    End Sub
End Class

End Namespace
