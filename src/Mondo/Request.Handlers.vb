Imports System.Text.RegularExpressions

Namespace Mondo
    ''' <summary>
    ''' Members of the request handler that its other pieces call: batch handling, request
    ''' checks and the handlers of their commands.
    ''' </summary>
    Partial Public Class Request

        Private ReadOnly listContact As New CylaTia.MailboxContact.Contacts

        ''' <summary>Loads one batch element, "name=value" pairs separated by CR, as the arguments MyValue reads.</summary>
        Private Sub ProcessBatchElement(ByVal sElement As String)
            Page_Vars_Clear()
            Page_Vars_Prepare(sElement)
        End Sub

        ''' <summary>After a batch the arguments come from the request again.</summary>
        Private Sub CompleteBatch()
            Page_Vars_Clear()
        End Sub

        ''' <summary>A command name holds letters, digits, "-" and "_" only; any other is answered as invalid.</summary>
        Private Sub ValidateShape(ByVal sCmd As String)
            If Not Regex.IsMatch(If(sCmd, ""), "^[A-Za-z0-9_\-]*$") Then
                Response.Write(WebRequest.BaseElement.Header("UNKNOWN", "ERROR", "") & vbCrLf)
                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf & "<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS>Requested method is invalid.</ERRORDETAILS>" & vbCrLf & "</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
                Response.End()
            End If
        End Sub

        ''' <summary>The key the session details are cached under.</summary>
        Private Function SessionKey(ByVal oContext As HttpContext) As String
            Return oContext.Session.SessionID
        End Function

        ''' <summary>A failed sign-in waits a second, so names and passwords cannot be tried quickly.</summary>
        Private Sub IntruderLogOutcome()
            Threading.Thread.Sleep(1000)
        End Sub

        Private Sub WriteGMT(ByVal lOffset As Long)
            Response.Write("<GMT_OFFSET>" & lOffset & "</GMT_OFFSET>")
        End Sub

        ''' <summary>True when the column list (Nothing when none was given) names the column.</summary>
        Private Function HasColumn(ByVal sColumns As String(), ByVal sColumn As String) As Boolean
            If sColumns Is Nothing Then Return False
            For Each sName As String In sColumns
                If String.Equals(sName.Trim(), sColumn, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Writes the client's timing settings as SYSOPTION elements.</summary>
        Private Sub GetSystemOptions(ByRef oSystem As SystemOption)
            Dim sbOptions As New Text.StringBuilder
            WriteSystemOption(sbOptions, "MessagePollFrequency", CStr(GetMessagePollFrequency()), OptionType.integer)
            WriteSystemOption(sbOptions, "MarkAsReadDelay", CStr(GetMarkAsReadDelay()), OptionType.integer)
            WriteSystemOption(sbOptions, "SelectNextMessage", CStr(GetSelectNextMessage()), OptionType.integer)
            WriteSystemOption(sbOptions, "AppointmentReminderPollFrequency", CStr(GetAppointmentReminderPollFrequency()), OptionType.integer)
            Response.Write(sbOptions.ToString())
        End Sub

        ''' <summary>
        ''' Counts lCount against the mailbox's quota sQuota, which allows lLimit in an hour: 1 when
        ''' it fits (it is then counted), 0 when it would go over the limit (nothing is counted).
        ''' </summary>
        Private Function QuotaCheck(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sQuota As String,
                                    ByVal lCount As Long, ByVal lLimit As Long, ByVal oOption As Object) As Integer
            Dim sKey As String = "Quota|" & sQuota & "|" & sPostoffice & "/" & sMailbox
            SyncLock Cache
                ' The hour's count and when the hour ends.
                Dim aUsed As Object() = CType(Cache(sKey), Object())
                If aUsed Is Nothing Then aUsed = New Object() {0L, Now.AddHours(1)}
                If CLng(aUsed(0)) + lCount > lLimit Then Return 0
                Cache.Insert(sKey, New Object() {CLng(aUsed(0)) + lCount, aUsed(1)}, Nothing, CDate(aUsed(1)), Caching.Cache.NoSlidingExpiration)
            End SyncLock
            Return 1
        End Function

        ''' <summary>SEND-RECEIPT: sends the read receipt the message ID asks for and answers whether it went.</summary>
        Private Sub SendReceipt()
            Dim iResult As Integer = SendReadReceipt()
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            Response.Write("<RETURNVALUE>" & If(iResult = 1, 1, 0) & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub
        ''' <summary>A posted header value on one line: its line breaks become spaces.</summary>
        Private Function StripHeaderItemValue(ByVal sValue As String) As String
            Return Regex.Replace(If(sValue, ""), "[\r\n]+", " ").Trim()
        End Function

        ''' <summary>
        ''' ADD-TASK (iMode 0, a new item) and EDIT-TASK (1, the item sID): writes the posted task
        ''' fields (Subject, StartDate, DueDate as yyyy-MM-dd[ HH:mm] in the user's time, Importance,
        ''' Status, PercComp, TotalWork, ActualWork, Mileage, Sensitivity, Notes, ReminderSet,
        ''' ReminderMinutesBeforeStart) into the folder's item and answers its UID.
        ''' </summary>
        Private Sub SaveTaskItem(ByVal sID As String, ByVal sFolder As String, ByVal iMode As Integer)
            Dim oStore As New StoreItem With {.Postoffice = SelectedUser.Postoffice, .Mailbox = SelectedUser.Mailbox, .Folder = sFolder, .MessageClass = 3}
            Dim lResult As Long = 0
            If oStore.OpenFolder(1) <> 0 AndAlso (iMode = 0 OrElse oStore.SelectItem(sID) = 1) Then
                If iMode = 0 Then
                    sID = oStore.GenerateUID()
                    oStore.CreateItem(sID)
                    oStore.SetProperty(sID, "ME_ITEM_ID", sID, -1)
                End If
                For Each aField As String() In New String()() {
                        New String() {"Subject", "PR_SUBJECT"}, New String() {"Importance", "PR_IMPORTANCE"}, New String() {"Status", "PR_BNP_Status"},
                        New String() {"PercComp", "PR_BNP_PercentComplete"}, New String() {"TotalWork", "PR_BNP_TotalWork"}, New String() {"ActualWork", "PR_BNP_ActualWork"},
                        New String() {"Mileage", "PR_BNP_Mileage"}, New String() {"Sensitivity", "PR_SENSITIVITY"}, New String() {"Notes", "PR_BODY"},
                        New String() {"ReminderSet", "PR_BNP_ReminderSet"}, New String() {"ReminderMinutesBeforeStart", "PR_BNP_ReminderMinutesBeforeStart"}}
                    Dim sValue As String = CStr(MyValue(aField(0), Nothing, SessionValidation.ArgumentShape.Unrestricted))
                    If sValue IsNot Nothing Then oStore.SetProperty(sID, aField(1), sValue, -1)
                Next
                For Each aField As String() In New String()() {New String() {"StartDate", "PR_BNP_StartDate"}, New String() {"DueDate", "PR_BNP_DueDate"}}
                    Dim dValue As Date
                    If Date.TryParse(CStr(MyValue(aField(0), "", SessionValidation.ArgumentShape.Unrestricted)), Globalization.CultureInfo.InvariantCulture,
                                     Globalization.DateTimeStyles.None, dValue) Then
                        oStore.SetProperty(sID, aField(1), dValue.AddMinutes(CDbl(Val(Session("offset")))).ToString("yyyy-MM-dd HH:mm:ss",
                                                                                                                      Globalization.CultureInfo.InvariantCulture), -1)
                    End If
                Next
                lResult = oStore.Save(1)
            End If
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            Response.Write("<RETURNVALUE>" & lResult & "</RETURNVALUE>" & vbCrLf)
            If lResult = 1 Then
                Response.Write("<UID>" & System.Security.SecurityElement.Escape(sID) & "</UID>" & vbCrLf)
                Response.Write("<MODIFIEDDATE>" & oStore.GetProperty(sID, "ME_MODIFIED_DATE") & "</MODIFIEDDATE>" & vbCrLf)
            End If
            Response.Write("</BASEELEMENT>")
            oStore.CloseFolder()
        End Sub



        ''' <summary>
        ''' Answers the message ID of the folder in the schema's element: its subject, addresses,
        ''' date, flags and body (HTML when HTMLFormat is 1, else text) and its attachments.
        ''' iMarkAsRead -1 marks it read.
        ''' </summary>
        Private Sub GetMessage(ByVal sSchema As String, ByVal iMarkAsRead As Integer)
            Dim oMessage As New CylaTia.Messages.MailMessage With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox, .Password = gPassword,
                                                                     .RelativeFolderPath = RelativeFolderPath}
            oMessage.MessageID = CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(MyValue("ID", "", SessionValidation.ArgumentShape.ItemID), True, True)
            oMessage.HTMLFormattingEnabled = MyValue("HTMLFormat", "0", SessionValidation.ArgumentShape.Number) = "1"
            oMessage.MarkAsRead = iMarkAsRead
            Response.Write(WebRequest.BaseElement.Header(Cmd, sSchema, "") & vbCrLf)
            If Not oMessage.GetMessage(True, True, True, True, True, True, Common.GetBlockRemoteImages() = 1, "") Then
                Response.Write("<RETURNVALUE>0</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]", True)) & "</ERROR_DESCRIPTION>")
                Response.Write("</BASEELEMENT>")
                Return
            End If
            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            Response.Write("<" & sSchema & " ID=""" & HttpUtility.HtmlAttributeEncode(oMessage.MessageID) & """>")
            Response.Write("<SUBJECT>" & CDATA(oMessage.Subject) & "</SUBJECT>")
            Response.Write("<FROM>" & CDATA(oMessage.FromRecipientsAlias) & "</FROM><FROM_EMAIL>" & CDATA(oMessage.FromRecipientsEmail) & "</FROM_EMAIL>")
            Response.Write("<TO>" & CDATA(oMessage.ToRecipients) & "</TO><CC>" & CDATA(oMessage.CCRecipients) & "</CC><BCC>" & CDATA(oMessage.BCCRecipients) & "</BCC>")
            Response.Write("<REPLY_TO>" & CDATA(oMessage.ReplyTo) & "</REPLY_TO><DATE>" & CDATA(oMessage.MessageDate) & "</DATE>")
            Response.Write("<IMPORTANCE>" & oMessage.Importance & "</IMPORTANCE><FLAGSTATUS>" & oMessage.FlagStatus & "</FLAGSTATUS>")
            Response.Write("<CHARSET>" & CDATA(oMessage.CharSet) & "</CHARSET><CONTENT_TYPE>" & CDATA(oMessage.HeaderContentType) & "</CONTENT_TYPE>")
            Response.Write("<BODY>" & CDATA(oMessage.Body) & "</BODY>")
            Response.Write("<ATTACHMENTS>")
            DisplayAttachments(oMessage.GetAttachments(False, False).Tables(0), Nothing)
            Response.Write("</ATTACHMENTS>")
            Response.Write("</" & sSchema & ">" & vbCrLf & "</BASEELEMENT>")
        End Sub

        ''' <summary>The iIndex-th (from 1) piece of the text split at the separator; the whole text for a text without it, "" past the end.</summary>
        Private Function GetListItem(ByVal sList As String, ByVal sSeparator As String, ByVal iIndex As Integer) As String
            Dim aItems As String() = If(sList, "").Split(New String() {sSeparator}, StringSplitOptions.None)
            Return If(iIndex >= 1 AndAlso iIndex <= aItems.Length, aItems(iIndex - 1).Trim(), "")
        End Function

        ''' <summary>The format the mailbox writes messages in (its MsgFormat option, HTML unless set).</summary>
        Private ReadOnly Property ViewMode As String
            Get
                Return GetClientCompatibilityItem()
            End Get
        End Property

        ''' <summary>The name without the characters that would break it in an address header: quotes, angle brackets, backslashes and control characters.</summary>
        Private Function StripInvalidDisplayNameCharacters(ByVal sName As String) As String
            Return Regex.Replace(If(sName, ""), "[""<>\\\p{Cc}]", "").Trim()
        End Function

        ''' <summary>
        ''' STORE-ATTACHMENT: keeps the attachment named Attachment of message MessageID in Folder as a
        ''' file of My Files, in the folder Path (the top by default), and answers where.
        ''' </summary>
        Private Sub StoreAttachment()
            Dim oAttachment As New CylaTia.Messages.Message.Attachment With {
                .Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox,
                .MessageID = MyValue("MessageID", "", SessionValidation.ArgumentShape.ID),
                .RelativeFolderPath = MyValue("Folder", "", SessionValidation.ArgumentShape.ObjectPath),
                .AttachmentFileName = MyValue("Attachment", "", SessionValidation.ArgumentShape.ItemNameOnly)}
            Dim sPath As String = MyValue("Path", "", SessionValidation.ArgumentShape.FolderPath).Replace("/", "\")
            Dim aData As Byte() = oAttachment.GetAttachmentAsBytes("")
            Dim bStored As Boolean = oAttachment.AttachmentFileName <> "" AndAlso aData.Length > 0 AndAlso Not WebPath.IllegalParentPath(sPath)
            If bStored Then
                Dim sFolder As String = Common.GetPostofficeRoot(SelectedUser.Postoffice) & "\FILEROOT\" & SelectedUser.Mailbox & sPath
                IO.Directory.CreateDirectory(sFolder)
                IO.File.WriteAllBytes(sFolder & "\" & oAttachment.AttachmentFileName, aData)
            End If
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            Response.Write("<RETURNVALUE>" & If(bStored, 1, 0) & "</RETURNVALUE>")
            Response.Write("<PATH>" & CDATA(sPath & "\" & oAttachment.AttachmentFileName) & "</PATH>")
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>The folder (a "/" or "\" path under the user's My Files) and, when it is inside it, the file of that name; "" when the name leaves it.</summary>
        Private Function FileRootPath(ByVal sFolder As String, ByVal sName As String) As String
            Dim sRoot As String = IO.Path.GetFullPath(IO.Path.Combine(Common.GetPostofficeRoot(gPostoffice), "FILEROOT", gUserName))
            Dim sPath As String = sRoot
            For Each sPart As String In If(sFolder, "").Split(New Char() {"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
                sPath = IO.Path.Combine(sPath, sPart)
            Next
            sPath = IO.Path.GetFullPath(IO.Path.Combine(sPath, ItemPathDetailsBase.SecurePath(sName, True, True)))
            Return If(sPath.StartsWith(sRoot, StringComparison.Ordinal), sPath, "")
        End Function

        ''' <summary>RENAME-FILE: renames the file ID of Folder in My Files to Name.</summary>
        Private Sub RenameFile()
            Dim sFolder As String = MyValue("Folder", "", SessionValidation.ArgumentShape.FolderPath)
            Dim sFrom As String = FileRootPath(sFolder, MyValue("ID", "", SessionValidation.ArgumentShape.ItemNameOnly))
            Dim sTo As String = FileRootPath(sFolder, MyValue("Name", "", SessionValidation.ArgumentShape.ItemNameOnly))
            Dim bDone As Boolean = sFrom <> "" AndAlso sTo <> "" AndAlso IO.File.Exists(sFrom) AndAlso Not IO.File.Exists(sTo) AndAlso Not IO.Directory.Exists(sTo)
            If bDone Then
                IO.File.Move(sFrom, sTo)
                CylaTia.Folders.MailFolder.UpdateIndexCache(gPostoffice, gUserName, gPassword, "$FILEROOT" & sFolder, "ITEM-REN", IO.Path.GetFileName(sFrom), IO.Path.GetFileName(sTo), "WEBMAIL")
            End If
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            Response.Write("<RETURNVALUE>" & If(bDone, 1, 0) & "</RETURNVALUE></BASEELEMENT>")
        End Sub

        ''' <summary>MOVE-FILES: moves the files ID (comma separated) of Folder in My Files to TargetFolder.</summary>
        Private Sub MoveFiles()
            Dim sFolder As String = MyValue("Folder", "", SessionValidation.ArgumentShape.FolderPath)
            Dim sTarget As String = MyValue("TargetFolder", "", SessionValidation.ArgumentShape.FolderPath)
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            For Each sFile As String In CStr(MyValue("ID", "", SessionValidation.ArgumentShape.Unrestricted)).Split(","c)
                If sFile = "" Then Continue For
                Dim sFrom As String = FileRootPath(sFolder, sFile)
                Dim sTo As String = FileRootPath(sTarget, sFile)
                Dim bDone As Boolean = sFrom <> "" AndAlso sTo <> "" AndAlso IO.File.Exists(sFrom) AndAlso
                    IO.Directory.Exists(IO.Path.GetDirectoryName(sTo)) AndAlso Not IO.File.Exists(sTo)
                If bDone Then
                    IO.File.Move(sFrom, sTo)
                    CylaTia.Folders.MailFolder.UpdateIndexCache(gPostoffice, gUserName, gPassword, "$FILEROOT" & sFolder, "ITEM-DEL", IO.Path.GetFileName(sFrom), "", "WEBMAIL")
                    CylaTia.Folders.MailFolder.UpdateIndexCache(gPostoffice, gUserName, gPassword, "$FILEROOT" & sTarget, "ITEM-ADD", IO.Path.GetFileName(sTo), "", "WEBMAIL")
                End If
                Response.Write("<FILE ID=""" & System.Security.SecurityElement.Escape(sFile) & """><RETURNVALUE>" & If(bDone, 1, 0) & "</RETURNVALUE></FILE>")
            Next
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>The path with "/" and "\" both as the one separator.</summary>
        Private Function NormalizePath(ByVal sPath As String, ByVal cSeparator As Char) As String
            Return If(sPath, "").Replace("/"c, cSeparator).Replace("\"c, cSeparator)
        End Function

        ''' <summary>The mailbox of the postoffice the address delivers to; "" for an outside address.</summary>
        Private Function GetNameFromEmailAddress(ByVal sAddress As String) As String
            Return If(ResolveAddress(sAddress), "")
        End Function

        ''' <summary>Answers the message ID of the folder as it is stored: its headers and MIME source.</summary>
        Private Sub GetMessageSource()
            Dim sID As String = CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(MyValue("ID", "", SessionValidation.ArgumentShape.ItemID), True, True)
            Dim sFile As String = New CylaTia.Store.StoreFolders().GetPhysicalPath(RelativeFolderPath, SelectedUser.Mailbox, SelectedUser.Postoffice) & "\" & sID
            Response.Write(WebRequest.BaseElement.Header(Cmd, "SOURCE", "") & vbCrLf)
            If sID = "" OrElse Not IO.File.Exists(sFile) Then
                Response.Write("<RETURNVALUE>0</RETURNVALUE></BASEELEMENT>")
                Return
            End If
            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            Response.Write("<SOURCE>" & CDATA(IO.File.ReadAllText(sFile)) & "</SOURCE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' The date of the occurrence a unique id names (its part after the last "|", an iCalendar
        ''' date or date-time such as 20270125T090000Z) and its day-of-week mask (1 Sunday ... 64
        ''' Saturday): False when the id holds no such date.
        ''' </summary>
        Private Function GetDateAndDayOfWeekFromUniqueId(ByVal sOccurrenceId As String, ByRef dException As Date, ByRef lDayOfWeekMask As Long) As Boolean
            Dim sDate As String = If(sOccurrenceId, "")
            Dim dDate As Date = ARPDev.modTime.VCalDateToVBDate(sDate.Substring(sDate.LastIndexOf("|"c) + 1))
            If dDate = Nothing Then Return False
            dException = dDate
            lDayOfWeekMask = 1L << CInt(dDate.DayOfWeek)
            Return True
        End Function

        Private Function GetClientCompatibilityItem() As String
            Return Options.GetSingleUserOptionValue(gPostoffice, gUserName, "MsgFormat", "HTML")
        End Function

        ''' <summary>EXPORT-APPOINTMENT: the appointment's iCalendar text as an .ics download; an answer of RETURNVALUE 0 when it is not there.</summary>
        Private Sub GetAppointmentSource(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String, ByVal sID As String)
            ' As in CheckAccess: without the sharing licence the user's own calendar is read, with
            ' it another mailbox's only when a share grants reading it.
            If Not Licensing.AllowSharing() Then
                sPostoffice = gPostoffice
                sMailbox = gUserName
            End If
            Dim oSecurity As New Security With {.CurrentPostoffice = gPostoffice, .CurrentUser = gUserName}
            Dim oStore As New StoreItem With {.Postoffice = sPostoffice, .Mailbox = sMailbox, .Folder = sFolder, .MessageClass = 2}
            Dim sCalendar As String = ""
            If oSecurity.HasAccess(Security.BuildURI(sPostoffice, sMailbox, sFolder), "R") AndAlso
                oStore.OpenFolder(1) <> 0 AndAlso oStore.SelectItem(sID) = 1 Then
                sCalendar = CStr(If(oStore.GetProperty(sID, "PR_BNP_vCalendar"), ""))
            End If
            If sCalendar = "" Then
                Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & "<RETURNVALUE>0</RETURNVALUE></BASEELEMENT>")
                Return
            End If
            Response.ContentType = "text/calendar"
            Response.AddHeader("Content-Disposition", "attachment; filename=" & sID & ".ics")
            Response.Write(sCalendar)
        End Sub

        ''' <summary>
        ''' EDIT-MBX-FILTER: replaces the filter FilterID by one made, as ADD-MBX-FILTER makes it,
        ''' from the posted description, rules and action; the answer carries the new FILTERID.
        ''' A FilterID that names no filter answers RETURNVALUE 0.
        ''' </summary>
        Private Sub EditMailboxFilter()
            Dim sFilterID As String = CStr(MyValue("FilterID", "", SessionValidation.ArgumentShape.Any))
            Using oFilter As New Administration.Filter With {.FilterEntryID = sFilterID, .CriteriaID = Replace(sFilterID, "FLT", "CRT"), .Mailbox = gUserName, .Postoffice = gPostoffice}
                If sFilterID = "" OrElse Options.IsDemoAccount(gUserName, gPostoffice) OrElse oFilter.RemoveFilter <> 1 Then
                    Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & "<RETURNVALUE>0</RETURNVALUE></BASEELEMENT>")
                    Return
                End If
            End Using
            CreateFilter()
        End Sub

        ''' <summary>The address list with each ";" inside a quoted display name written twice, so that a single ";" only separates addresses.</summary>
        Private Function DoubleUpSemiColons(ByVal sValue As String) As String
            Return Regex.Replace(If(sValue, ""), """[^""]*""", AddressOf DoubleUpQuotedSemiColons)
        End Function

        Private Shared Function DoubleUpQuotedSemiColons(ByVal oQuoted As Match) As String
            Return oQuoted.Value.Replace(";", ";;")
        End Function

        ''' <summary>The contact ID of the folder (\Contacts by default), its fields by WebRequest.ContactFields; Nothing when it is not there.</summary>
        Private Function ReadContact(ByVal sID As String) As Dictionary(Of String, String)
            Dim oItem As New StoreItem With {.Postoffice = SelectedUser.Postoffice, .Mailbox = SelectedUser.Mailbox,
                                             .Folder = MyValue("Folder", "\Contacts", SessionValidation.ArgumentShape.FolderPath), .MessageClass = 1}
            If oItem.OpenFolder(1) = 0 OrElse oItem.SelectItem(sID) = 0 Then Return Nothing
            Dim oContact As New Dictionary(Of String, String)
            For Each oField As KeyValuePair(Of String, String) In WebRequest.ContactFields
                oContact(oField.Key) = ARPDev.TransferEncoding.DecodeMIMEHeader(oItem.GetProperty(sID, oField.Value), "UTF-8")
            Next
            Return oContact
        End Function

        ''' <summary>A field of the contact as a vCard value: "\", ";" and "," escaped, line breaks as \n.</summary>
        Private Shared Function VCardValue(ByVal oContact As Dictionary(Of String, String), ByVal sField As String) As String
            Return Regex.Replace(oContact(sField), "([\\;,])", "\$1").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
        End Function

        ''' <summary>CONTACT-GETSOURCE: the contact ID as a vCard (3.0).</summary>
        Private Sub ContactGetSource(ByVal sCmd As String)
            Dim sID As String = MyValue("ID", "", SessionValidation.ArgumentShape.ItemID)
            Dim oContact As Dictionary(Of String, String) = ReadContact(sID)
            Response.Write(WebRequest.BaseElement.Header(sCmd, "SOURCE", "") & vbCrLf)
            If oContact Is Nothing Then
                Response.Write("<RETURNVALUE>0</RETURNVALUE></BASEELEMENT>")
                Return
            End If
            Dim oCard As New Text.StringBuilder("BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf)
            oCard.Append("UID:" & sID & vbCrLf & "FN:" & VCardValue(oContact, "FULLNAME") & vbCrLf)
            oCard.Append("N:" & String.Join(";", VCardValue(oContact, "LASTNAME"), VCardValue(oContact, "FIRSTNAME"), VCardValue(oContact, "MIDDLENAME"),
                                            VCardValue(oContact, "TITLE"), "") & vbCrLf)
            For Each aLine As String() In New String()() {
                    New String() {"NICKNAME", "NICKNAME"}, New String() {"EMAIL;TYPE=INTERNET", "EMAIL"}, New String() {"EMAIL;TYPE=INTERNET,WORK", "EMAILWORK"},
                    New String() {"EMAIL;TYPE=INTERNET,OTHER", "EMAILOTHER"}, New String() {"TEL;TYPE=WORK", "PHONEW"}, New String() {"TEL;TYPE=CELL", "PHONEM"},
                    New String() {"TEL;TYPE=HOME", "PHONEH"}, New String() {"TEL;TYPE=FAX", "PHONEF"}, New String() {"TEL;TYPE=PAGER", "PHONEP"},
                    New String() {"TITLE", "JOBTITLE"}, New String() {"URL", "HOMEPAGE"}, New String() {"BDAY", "BIRTHDAY"}, New String() {"NOTE", "NOTE"}}
                If oContact(aLine(1)) <> "" Then oCard.Append(aLine(0) & ":" & VCardValue(oContact, aLine(1)) & vbCrLf)
            Next
            If oContact("BUSINESS") & oContact("DEPARTMENT") <> "" Then
                oCard.Append("ORG:" & VCardValue(oContact, "BUSINESS") & ";" & VCardValue(oContact, "DEPARTMENT") & vbCrLf)
            End If
            For Each sKind As String In New String() {"", "HOME", "OTHER"}
                Dim aParts As New List(Of String)
                For Each sPart As String In New String() {"STREETADDRESS", "LOCALITY", "PROVINCE", "POSTALCODE", "COUNTRY"}
                    aParts.Add(VCardValue(oContact, sKind & sPart))
                Next
                If String.Concat(aParts) <> "" Then oCard.Append("ADR;TYPE=" & If(sKind = "", "WORK", sKind) & ":;;" & String.Join(";", aParts) & vbCrLf)
            Next
            oCard.Append("END:VCARD" & vbCrLf)
            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf & "<SOURCE>" & CDATA(oCard.ToString()) & "</SOURCE>" & vbCrLf & "</BASEELEMENT>")
        End Sub

        ''' <summary>CONTACT-GETLISTASCSV: the contacts of the folder as a CSV download, a column per field.</summary>
        Private Sub ContactGetListAsCSV(ByVal sCmd As String)
            Dim oContacts As New CylaTia.MailboxContact.Contacts With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox,
                .RelativeFolderPath = MyValue("Folder", "\Contacts", SessionValidation.ArgumentShape.FolderPath), .Filter = ""}
            Dim oCsv As New Text.StringBuilder(CsvLine(WebRequest.ContactFields.Keys))
            For Each oRow As DataRowView In oContacts.ListContacts(False)
                Dim oContact As Dictionary(Of String, String) = ReadContact(CStr(oRow("MessageID")))
                If oContact IsNot Nothing AndAlso CStr(oRow("ObjectType")) = "CONTACT" Then oCsv.Append(CsvLine(oContact.Values))
            Next
            Response.ContentType = "text/csv"
            Response.AddHeader("Content-Disposition", "attachment; filename=contacts.csv")
            Response.Write(oCsv.ToString())
        End Sub

        ''' <summary>The values as one CSV line, each quoted (a quote inside written twice).</summary>
        Private Shared Function CsvLine(ByVal aValues As IEnumerable(Of String)) As String
            Dim aQuoted As New List(Of String)
            For Each sValue As String In aValues
                aQuoted.Add("""" & sValue.Replace("""", """""") & """")
            Next
            Return String.Join(",", aQuoted) & vbCrLf
        End Function

        ''' <summary>The mailbox of the postoffice an attendee entry ("Name" &lt;mailto:address&gt;) delivers to; "" when it is no local address.</summary>
        Private Function CleanEmail(ByVal sEmail As String) As String
            Dim oMatch As Match = Regex.Match(If(sEmail, ""), "[^\s<>""':;]+@[^\s<>"";]+")
            If Not oMatch.Success Then Return ""
            Return If(ResolveAddress(oMatch.Value), "")
        End Function

        ''' <summary>True when the sender address is one of the mailbox's own.</summary>
        Private Function CanUseIdentity(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFrom As String) As Boolean
            Dim oMessage As New CylaTia.Messages.MailMessage
            Return Mailbox.MailboxHasAddress(sPostoffice, sMailbox, oMessage.StripAddressList(sFrom))
        End Function

        ''' <summary>How many items the folder holds: its tasks for "TASKS", else its messages (notes are messages of their folder).</summary>
        Private Function GetItemCount(ByVal sSchema As String) As Integer
            If sSchema = "TASKS" Then
                Dim oTaskList As New CylaTia.MailboxTaskList.TaskList With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox,
                                                                            .RelativeFolderPath = RelativeFolderPath}
                Return oTaskList.ListTasks(0).Count
            End If
            Dim oMessageList As New CylaTia.Messages.MailMessages With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox,
                                                                        .RelativeFolderPath = RelativeFolderPath}
            Return oMessageList.ListMessages(0, "").Count
        End Function

    End Class
End Namespace
