Imports System.Web.Caching
Imports System.Web.SessionState

Namespace Mondo
    ''' <summary>
    ''' Session checks shared by the pages and the request handler, the XML pieces of the
    ''' handler's answers, and the handler's work on the signed-in user's session. ME_SID and
    ''' ME_VALIDATIONTOKEN are made at sign-in; the browser keeps ME_SID in the
    ''' CylaTia-SessionId cookie and posts both with its forms.
    ''' </summary>
    Public Class WebRequest

        Public Const SessionKeyCookie As String = "CylaTia-SessionId"

        Public Request As HttpRequest
        Public Response As HttpResponse
        Public Application As HttpApplicationState
        Public Cache As Cache
        Public oLanguageTokens As LanguageTokens
        Public RelativeFolderPath As String = "\Inbox"
        Public SelectedUser As New CylaTia.Clients.Web.User
        Public Session As SessionDetails
        ''' <summary>The command being answered: in a BATCH, the element's own.</summary>
        Public Cmd As String

        Public Enum RequestResult
            Failure = 0
            OK = 1
            Success = 1
            AccessDenied = 2
        End Enum

        Public Enum FileTypes
            [System] = 1
            [Global] = 2
        End Enum

        Public Enum WebMailErrorCodes
            PermissionDenied = 1
        End Enum

        ''' <summary>The root element of every answer: &lt;BASEELEMENT SCHEMA="..." METHOD="..." attributes&gt;.</summary>
        Public Class BaseElement
            Public Shared Function Header(ByVal Method As String, Optional ByVal Schema As String = "", Optional ByVal Attributes As String = "") As String
                Dim sHeader As String = "<BASEELEMENT SCHEMA=""" & HttpUtility.HtmlAttributeEncode(Schema) & """ METHOD=""" & HttpUtility.HtmlAttributeEncode(Method) & """"
                If Not String.IsNullOrEmpty(Attributes) AndAlso Attributes.Trim().Length > 0 Then sHeader &= " " & Attributes.Trim()
                Return sHeader & ">"
            End Function
        End Class

        ''' <summary>The signed-in session's details, cached under its session ID.</summary>
        Public Class SessionDetails
            Public Postoffice As String
            Public Username As String
            Public GMT_Offset As Long
            Public PostofficeRootPath As String
            Public Language As String
            Public SkinName As String
            Public TimeOut As Double
            Public SortOrder As String
            Public MsgSearchCriteria As String
            Public MsgSearchField As String
            Public ValidationToken As String
        End Class

        Public Class SortFields
            Public SortField As String = ""
            Public SortOrder As String = ""
            Public bSelectAll As Boolean

            ''' <summary>Reads SortField and SortOrder; a sort order given with the command is kept in the session details.</summary>
            Public Sub SetSortFields(ByVal oRequest As WebRequest, ByVal sFolder As String)
                SortField = If(oRequest.Request("SortField"), "")
                SortOrder = If(oRequest.Request("SortOrder"), "")
                If oRequest.Session IsNot Nothing Then
                    If SortOrder = "" Then SortOrder = If(oRequest.Session.SortOrder, "") Else oRequest.Session.SortOrder = SortOrder
                End If
            End Sub
        End Class

        Public Class WebFolderItemPath
            Public Postoffice As String
            Public Mailbox As String
            Public RelativePath As String

            Public Sub New(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sRelativePath As String)
                Postoffice = CStr(sPostoffice)
                Mailbox = CStr(sMailbox)
                RelativePath = sRelativePath
            End Sub

            ''' <summary>The folder of a parsed resource path (GetFolder's answer).</summary>
            Public Shared Widening Operator CType(ByVal oPath As CylaTia.Clients.Web.ItemPathDetailsBase) As WebFolderItemPath
                Return New WebFolderItemPath(oPath.Postoffice, oPath.Mailbox, oPath.RelativePath)
            End Operator
        End Class

        ''' <summary>An appointment's vCalendar properties as the handler reads and writes them.</summary>
        Public Class VCalendarProps
            Public ItemID As Object
            Public UID As String
            Public Method As String
            Public Summary As String
            Public Location As String
            Public Description As String
            Public sEncodedSummary As String
            Public sEncodedLocation As String
            Public sEncodedDescription As String
            Public StartTime As String
            Public EndTime As String
            Public oLocalStartTime As Date
            Public oLocalFinishTime As Date
            Public TimeZone As String
            Public TZInfo As Object
            Public GMTOffset As Double
            Public bAllDayEvent As Boolean
            Public sCDOAllDayEvent As String
            Public sCDOBusyStatus As String
            Public sCDOImportance As String
            Public sSensitivity As String
            Public OrganizerEMail As String
            Public SenderDisplayName As String
            Public sAttendees As String
            Public sAttendeesList As String
            Public sOptionalAttendees As String
            Public ReminderSet As String
            Public sReminderMinutesBeforeStart As String
            Public sVAlarmTrigger As String
            Public sRRule As String
            Public IsRecurring As Integer
            Public sLastModified As String
            Public GetUnicode As Boolean

            Public Function Clone() As VCalendarProps
                Return CType(MemberwiseClone(), VCalendarProps)
            End Function
        End Class

        Public Sub New(Optional ByVal oContext As HttpContext = Nothing)
            If oContext IsNot Nothing Then
                Request = oContext.Request
                Response = oContext.Response
                Application = oContext.Application
                Cache = oContext.Cache
            End If
        End Sub

        ''' <summary>Text inside a CDATA section; a "]]&gt;" in the text is split over two sections.</summary>
        Public Shared Function CDATA(ByVal sText As String) As String
            Return "<![CDATA[" & If(sText, "").Replace("]]>", "]]]]><![CDATA[>") & "]]>"
        End Function

        Public Shared Function WriteAttribute(ByVal sName As String, ByVal sValue As String) As String
            Return " " & sName & "=""" & HttpUtility.HtmlAttributeEncode(sValue) & """"
        End Function

        Public Shared Sub SetSessionKey(ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse, ByVal oSession As HttpSessionState, ByVal bSecure As Boolean)
            oResponse.Cookies.Add(New HttpCookie(SessionKeyCookie, CStr(oSession("ME_SID"))) With {.HttpOnly = True, .Secure = bSecure})
        End Sub

        ''' <summary>
        ''' True when the session has an ME_SID and the request does not carry it, as an argument or
        ''' in its cookie. A session signed in by the command itself has none.
        ''' </summary>
        Public Shared Function RequestValidationFailed(ByVal oRequest As HttpRequest, ByVal sSessionID As String) As Boolean
            If String.IsNullOrEmpty(sSessionID) Then Return False
            Dim sSent As String = oRequest.QueryString("ME_SID")
            If String.IsNullOrEmpty(sSent) Then sSent = oRequest.Form("ME_SID")
            If String.IsNullOrEmpty(sSent) AndAlso oRequest.Cookies(SessionKeyCookie) IsNot Nothing Then sSent = oRequest.Cookies(SessionKeyCookie).Value
            Return sSent <> sSessionID
        End Function

        ''' <summary>True unless the request posts both the session's ME_SID and ME_VALIDATIONTOKEN.</summary>
        Public Shared Function FormValidationFailed(ByVal oRequest As HttpRequest, ByVal sSessionID As Object, ByVal sToken As Object) As Boolean
            If String.IsNullOrEmpty(CStr(sSessionID)) OrElse String.IsNullOrEmpty(CStr(sToken)) Then Return True
            Return oRequest.Item("ME_SID") <> CStr(sSessionID) OrElse oRequest.Item("ME_VALIDATIONTOKEN") <> CStr(sToken)
        End Function

        ''' <summary>Loads the session details cached under the key; 0 when there are none.</summary>
        Public Function LoadFromCache(ByVal sKey As Object) As Long
            Session = TryCast(Cache(CStr(sKey)), SessionDetails)
            Return If(Session Is Nothing, 0, 1)
        End Function

        Public Sub UpdateFromSession(ByVal oSession As HttpSessionState)
            If Session Is Nothing Then Session = New SessionDetails
            Session.Postoffice = CStr(oSession("AUTH_ACCOUNT"))
            Session.Username = CStr(oSession("AUTH_USERNAME"))
            Session.PostofficeRootPath = CStr(oSession("POSTOFFICE_ROOT_PATH"))
            Session.Language = CStr(oSession("lang"))
            Session.SkinName = CStr(oSession("SkinName"))
            Session.ValidationToken = CStr(oSession("ME_VALIDATIONTOKEN"))
            SelectedUser.Postoffice = Session.Postoffice
            SelectedUser.Mailbox = Session.Username
        End Sub

        ''' <summary>The public folders may be changed only where the system option allows it for the mailbox.</summary>
        Public Shared Function PublicFoldersModificationPermitted(ByVal sPostoffice As Object, ByVal sMailbox As Object) As Boolean
            If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Public Folders Modification Permitted") = 0 Then Return False
            Return Options.GetOptionValue("Public Folders Modification Permitted", CStr(sPostoffice), CStr(sMailbox), 0, "WebMail") = 1
        End Function

        Public Shared Function TryParseDate(ByRef dResult As Date, ByVal sDate As String, ByVal oCulture As Globalization.CultureInfo) As Boolean
            Return ARPDev.modTime.TryParseDate(dResult, sDate, oCulture)
        End Function

        ''' <summary>A list that holds [MOBILE:number] entries, ";" or "," separated, as those entries joined by ",".</summary>
        Public Shared Function FormatMobileRecipientList(ByVal sRecipients As String) As String
            Dim aEntries As New List(Of String)
            For Each oEntry As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sRecipients, "\[MOBILE:[^\]]*\]",
                                                                                                   Text.RegularExpressions.RegexOptions.IgnoreCase)
                aEntries.Add(oEntry.Value)
            Next
            Return String.Join(",", aEntries)
        End Function

        ''' <summary>A text as an iCalendar value: trimmed, its "\", ";", "," and line breaks escaped.</summary>
        Private Shared Function VCalText(ByVal sText As String) As String
            Return modCalendar.EncodeDataString(If(sText, "").Trim(), "UTF-8", True)
        End Function

        ''' <summary>A property of the stored item, "" when it has none.</summary>
        Private Shared Function StoredValue(ByVal oStoreItem As StoreItem, ByVal sID As String, ByVal sName As String) As String
            Return CStr(If(oStoreItem.GetProperty(sID, sName), ""))
        End Function

        ''' <summary>
        ''' The appointment as iCalendar text: the VEVENT of the properties (times in UTC, or
        ''' dates for an all-day event), with its organizer, attendees (required and optional),
        ''' busy status, class, alarm and recurrence rule; the recurrence pattern stored on the item
        ''' gives the rule when the properties have none.
        ''' </summary>
        Public Shared Function GetAppointmentAsVCal(ByVal oProps As VCalendarProps, ByVal oStoreItem As StoreItem, ByVal bUnicode As Boolean) As String
            Dim oText As New Text.StringBuilder("BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "PRODID:-//CylaTia//WebMail//EN" & vbCrLf)
            If Not String.IsNullOrEmpty(oProps.Method) Then oText.Append("METHOD:" & oProps.Method & vbCrLf)
            oText.Append("BEGIN:VEVENT" & vbCrLf & "UID:" & If(oProps.UID, CStr(oProps.ItemID)) & vbCrLf)
            oText.Append("DTSTAMP:" & If(String.IsNullOrEmpty(oProps.sLastModified), modCalendar.GetVCalTimeString(Date.UtcNow, True, "Z"), oProps.sLastModified) & vbCrLf)
            If oProps.bAllDayEvent Then
                Dim dFinish As Date = If(oProps.oLocalFinishTime > oProps.oLocalStartTime.Date, oProps.oLocalFinishTime, oProps.oLocalStartTime.AddDays(1))
                oText.Append("DTSTART;VALUE=DATE:" & modCalendar.GetVCalTimeString(oProps.oLocalStartTime, False, "") & vbCrLf)
                oText.Append("DTEND;VALUE=DATE:" & modCalendar.GetVCalTimeString(dFinish, False, "") & vbCrLf)
            Else
                oText.Append("DTSTART:" & modCalendar.GetVCalTimeString(oProps.oLocalStartTime, True, "Z") & vbCrLf)
                oText.Append("DTEND:" & modCalendar.GetVCalTimeString(oProps.oLocalFinishTime, True, "Z") & vbCrLf)
            End If
            oText.Append("SUMMARY:" & VCalText(oProps.Summary) & vbCrLf)
            If Not String.IsNullOrEmpty(oProps.Location) Then oText.Append("LOCATION:" & VCalText(oProps.Location) & vbCrLf)
            If Not String.IsNullOrEmpty(oProps.Description) Then oText.Append("DESCRIPTION:" & VCalText(oProps.Description) & vbCrLf)
            If Not String.IsNullOrEmpty(oProps.OrganizerEMail) Then
                Dim sName As String = If(String.IsNullOrEmpty(oProps.SenderDisplayName), "", ";CN=""" & oProps.SenderDisplayName.Replace("""", "") & """")
                oText.Append("ORGANIZER" & sName & ":mailto:" & oProps.OrganizerEMail & vbCrLf)
            End If
            For Each aAttendees As String() In New String()() {New String() {oProps.sAttendees, "REQ-PARTICIPANT"}, New String() {oProps.sOptionalAttendees, "OPT-PARTICIPANT"}}
                Dim oWritten As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each oAddress As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(If(aAttendees(0), ""), "[^\s;,<>""]+@[^\s;,<>""]+")
                    If oWritten.Add(oAddress.Value) Then oText.Append("ATTENDEE;ROLE=" & aAttendees(1) & ";PARTSTAT=NEEDS-ACTION;RSVP=TRUE:mailto:" & oAddress.Value & vbCrLf)
                Next
            Next
            If Not String.IsNullOrEmpty(oProps.sCDOBusyStatus) Then oText.Append("X-MICROSOFT-CDO-BUSYSTATUS:" & oProps.sCDOBusyStatus & vbCrLf)
            oText.Append("CLASS:" & If(oProps.sSensitivity = "2" OrElse oProps.sSensitivity = "3", "PRIVATE", "PUBLIC") & vbCrLf)
            Dim sRule As String = oProps.sRRule
            If String.IsNullOrEmpty(sRule) AndAlso oStoreItem IsNot Nothing AndAlso CStr(oStoreItem.GetProperty(CStr(oProps.ItemID), "PR_BNP_IsRecurring")) = "True" Then
                Dim sID As String = CStr(oProps.ItemID)
                Dim aFrequencies As String() = {"DAILY", "WEEKLY", "MONTHLY", "MONTHLY", "YEARLY", "YEARLY", "YEARLY"}
                sRule = "FREQ=" & aFrequencies(Math.Max(0, Math.Min(6, CInt(Val(StoredValue(oStoreItem, sID, "PR_BNP_RecurrenceType")))))) &
                    ";INTERVAL=" & Math.Max(1, CInt(Val(StoredValue(oStoreItem, sID, "PR_BNP_RecurrenceInterval"))))
                If Val(StoredValue(oStoreItem, sID, "PR_BNP_Occurrences")) > 0 Then
                    sRule &= ";COUNT=" & CInt(Val(StoredValue(oStoreItem, sID, "PR_BNP_Occurrences")))
                ElseIf StoredValue(oStoreItem, sID, "PR_BNP_NoEndDate") <> "True" AndAlso IsDate(StoredValue(oStoreItem, sID, "PR_BNP_PatternEndDate")) Then
                    sRule &= ";UNTIL=" & modCalendar.GetVCalTimeString(CDate(StoredValue(oStoreItem, sID, "PR_BNP_PatternEndDate")), True, "Z")
                End If
            End If
            If Not String.IsNullOrEmpty(sRule) Then oText.Append("RRULE:" & sRule & vbCrLf)
            If oProps.ReminderSet = "1" OrElse String.Equals(oProps.ReminderSet, "True", StringComparison.OrdinalIgnoreCase) Then
                oText.Append("BEGIN:VALARM" & vbCrLf & "ACTION:DISPLAY" & vbCrLf & "TRIGGER:-PT" & CInt(Math.Abs(Val(oProps.sReminderMinutesBeforeStart))) & "M" & vbCrLf & "END:VALARM" & vbCrLf)
            End If
            oText.Append("END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf)
            Return oText.ToString()
        End Function

        ''' <summary>
        ''' TOKEN-GRANT: when persistent logins are allowed, gives the browser a token that signs
        ''' the mailbox in again (the AuthenticationToken cookie; see VerifyAccessToken).
        ''' </summary>
        Public Shared Sub GrantAccessToken(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse)
            Dim bAllowed As Boolean = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "WebMail-Allow Persistent Logins", 0, "") = 1
            If bAllowed Then Global.WebSecurityTokenRepository.PersistLogin(HttpContext.Current, sMailbox & "@" & sPostoffice, CStr(sPostoffice), CStr(sMailbox))
            oResponse.Write(BaseElement.Header(oRequest("Cmd"), "VALUE", "") & "<RETURNVALUE>" & If(bAllowed, 1, 0) & "</RETURNVALUE></BASEELEMENT>")
        End Sub

        ''' <summary>Keeps the token an outside sign-in service (sProvider) issued for the mailbox, with its account ID and lifetime, among the mailbox's options.</summary>
        Public Shared Sub GrantAccessToken(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sAuthId As String, ByVal sProvider As String,
                                           ByVal sToken As String, ByVal sExpiresIn As String)
            Dim sExpires As String = If(IsNumeric(sExpiresIn), Date.UtcNow.AddSeconds(CDbl(sExpiresIn)).ToString("o"), "")
            SystemOption.SetSystemOption(2, sPostoffice & "/" & sMailbox, "AccessToken-" & sProvider, String.Join("|", sAuthId, sToken, sExpires))
        End Sub

        ''' <summary>TOKEN-REVOKE: forgets the browser's persistent-login token and clears its cookie.</summary>
        Public Shared Sub RemoveAccessToken(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse, ByVal oSession As HttpSessionState)
            Global.WebSecurityTokenRepository.ClearPeristentLogin(HttpContext.Current, True)
            oResponse.Write(BaseElement.Header(oRequest("Cmd"), "VALUE", "") & "<RETURNVALUE>1</RETURNVALUE></BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Answers whether the browser's persistent-login token (the AuthenticationToken cookie) is
        ''' valid for its mailbox, within sAccount when one is given. A valid token signs the session in
        ''' and the answer carries its ME_VALIDATIONTOKEN and ME_SID.
        ''' </summary>
        Public Shared Sub VerifyAccessToken(ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse, ByVal sAccount As String, ByVal oSession As HttpSessionState)
            Dim oCookie As HttpCookie = oRequest.Cookies("AuthenticationToken")
            Dim iResult As Integer = 0
            If oCookie IsNot Nothing AndAlso (String.IsNullOrEmpty(sAccount) OrElse String.Equals(sAccount, oCookie("Postoffice"), StringComparison.OrdinalIgnoreCase)) _
                AndAlso New WebSecurityTokenRepository().ValidateToken(oCookie("Token"), oCookie("Mailbox"), oCookie("Postoffice"), oRequest.UserHostAddress) Then
                Using oLogin As New CylaTia.Login
                    oLogin.UserName = oCookie("Mailbox") & "@" & oCookie("Postoffice")
                    If oLogin.GetLogin() = 1 AndAlso oLogin.Status = 1 Then
                        oSession("AUTH_USERNAME") = oCookie("Mailbox")
                        oSession("AUTH_PASSWORD") = oLogin.Password
                        oSession("AUTH_ACCOUNT") = oLogin.Account
                        oSession("POSTOFFICE") = oLogin.Account
                        oSession("VALID") = True
                        oSession("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString()
                        oSession("ME_SID") = Guid.NewGuid().ToString()
                        SetSessionKey(oRequest, oResponse, oSession, False)
                        iResult = 1
                    End If
                End Using
            End If
            oResponse.Write(BaseElement.Header("TOKEN-VERIFY", "VALUE", "") & vbCrLf)
            oResponse.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>" & vbCrLf)
            If iResult = 1 Then
                oResponse.Write("<ME_VALIDATIONTOKEN>" & oSession("ME_VALIDATIONTOKEN") & "</ME_VALIDATIONTOKEN>" & vbCrLf)
                oResponse.Write("<ME_SID>" & oSession("ME_SID") & "</ME_SID>" & vbCrLf)
            End If
            oResponse.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Answers the mailbox's connections to others' shared folders (with bShared only those
        ''' whose share still grants it access), each with its URI, mailbox, folder and rights; the
        ''' request ID is echoed as RID.
        ''' </summary>
        Public Shared Sub ListConnections(ByVal oResponse As HttpResponse, ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sCmd As String,
                                          ByVal sRequestID As Object, ByVal bShared As Boolean)
            Dim oSecurity As New Security With {.CurrentPostoffice = CStr(sPostoffice), .CurrentUser = CStr(sMailbox)}
            oResponse.Write(BaseElement.Header(sCmd, "CONNECTIONS", "RID=""" & System.Security.SecurityElement.Escape(CStr(If(sRequestID, ""))) & """") & "<RETURNVALUE>1</RETURNVALUE>")
            For Each sURI As String In oSecurity.GetConnections()
                Dim sAccess As String = oSecurity.GetUserAccess(sURI)
                If bShared AndAlso sAccess = "" Then Continue For
                oResponse.Write("<CONNECTION><URI>" & CDATA(sURI) & "</URI><MAILBOX>" & CDATA(Security.GetMailboxFromURI(sURI)) & "</MAILBOX>")
                oResponse.Write("<FOLDER>" & CDATA(Security.GetResourceFromURI(sURI)) & "</FOLDER><ACCESS>" & sAccess & "</ACCESS></CONNECTION>")
            Next
            oResponse.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>Takes the request's context; bFull answers a contact with all its fields, else its summary.</summary>
        Public Sub ConfigureContext(ByVal oContext As HttpContext, ByVal bFull As Boolean)
            Request = oContext.Request
            Response = oContext.Response
            mFullContact = bFull
        End Sub
        Private mFullContact As Boolean = True

        ''' <summary>A contact's fields: the element each is answered in and the item property it is kept in.</summary>
        Public Shared ReadOnly ContactFields As New Dictionary(Of String, String) From {
            {"EMAIL", "PR_EMAIL_ADDRESS"}, {"FULLNAME", "PR_DISPLAY_NAME"}, {"FIRSTNAME", "PR_GIVEN_NAME"}, {"MIDDLENAME", "PR_MIDDLE_NAME"},
            {"LASTNAME", "PR_SURNAME"}, {"NICKNAME", "PR_NICKNAME"}, {"TITLE", "PR_DISPLAY_NAME_PREFIX"}, {"PHONEW", "PR_OFFICE_TELEPHONE_NUMBER"},
            {"PHONEH", "PR_HOME_TELEPHONE_NUMBER"}, {"PHONEM", "PR_CELLULAR_TELEPHONE_NUMBER"}, {"BUSINESS", "PR_COMPANY_NAME"}, {"DEPARTMENT", "PR_DEPARTMENT_NAME"},
            {"EMAILWORK", "PR_BNP_Email2Address"}, {"EMAILOTHER", "PR_BNP_Email3Address"}, {"JOBTITLE", "PR_TITLE"}, {"PHONEF", "PR_BUSINESS_FAX_NUMBER"},
            {"PHONEP", "PR_PAGER_TELEPHONE_NUMBER"}, {"STREETADDRESS", "PR_STREET_ADDRESS"}, {"POSTALCODE", "PR_POSTAL_CODE"}, {"LOCALITY", "PR_LOCALITY"},
            {"PROVINCE", "PR_STATE_OR_PROVINCE"}, {"COUNTRY", "PR_COUNTRY"}, {"HOMESTREETADDRESS", "PR_HOME_STREET_ADDRESS"}, {"HOMEPOSTALCODE", "PR_HOME_POSTAL_CODE"},
            {"HOMELOCALITY", "PR_HOME_LOCALITY"}, {"HOMEPROVINCE", "PR_HOME_STATE_OR_PROVINCE"}, {"HOMECOUNTRY", "PR_HOME_COUNTRY"},
            {"OTHERSTREETADDRESS", "PR_OTHER_STREET_ADDRESS"}, {"OTHERPOSTALCODE", "PR_OTHER_POSTAL_CODE"}, {"OTHERLOCALITY", "PR_OTHER_LOCALITY"},
            {"OTHERPROVINCE", "PR_OTHER_STATE_OR_PROVINCE"}, {"OTHERCOUNTRY", "PR_OTHER_COUNTRY"}, {"IM", "PR_MSMESSENGER"}, {"ASSISTANT", "PR_ASSISTANT"},
            {"HOMEPAGE", "PR_BUSINESS_HOME_PAGE"}, {"BIRTHDAY", "PR_BIRTHDAY"}, {"NOTE", "PR_NOTE"}}

        ''' <summary>The number of ContactFields a contact's summary answers.</summary>
        Public Const ContactSummaryFields As Integer = 12

        ''' <summary>
        ''' Answers the contact sID of the folder (\Contacts when none; another mailbox's folder
        ''' when sURI names one the user may read): its fields, all of them or the summary.
        ''' </summary>
        Public Sub GetContact(ByVal sCmd As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sID As String, ByVal sFolder As String,
                              ByVal sURI As String, ByVal oSession As HttpSessionState)
            Dim sResource As String = If(String.IsNullOrEmpty(sURI), sFolder, sURI)
            ' Without the sharing licence, as in CheckAccess, another mailbox's folder is read in the user's own mailbox.
            If If(sResource, "").Contains(":") AndAlso Not Licensing.AllowSharing() Then
                sResource = Security.BuildURI(sPostoffice, sMailbox, Security.GetResourceFromURI(sResource))
            End If
            Dim oPath As New CylaTia.Clients.Web.ItemPathDetailsBase
            oPath.ParseResource(sResource, sMailbox, sPostoffice, "\Contacts")
            Dim oSecurity As New Security With {.CurrentPostoffice = CStr(oSession("AUTH_ACCOUNT")), .CurrentUser = CStr(oSession("AUTH_USERNAME"))}
            Dim oItem As New StoreItem With {.Postoffice = oPath.Postoffice, .Mailbox = oPath.Mailbox, .Folder = oPath.RelativePath, .MessageClass = 1}
            Response.Write(BaseElement.Header(sCmd, "CONTACT", "") & vbCrLf)
            Dim sOpened As String = Security.BuildURI(oPath.Postoffice, oPath.Mailbox, oPath.RelativePath)
            If Not oSecurity.HasAccess(sOpened, "R") OrElse oItem.OpenFolder(1) = 0 OrElse oItem.SelectItem(sID) = 0 Then
                Response.Write("<RETURNVALUE>0</RETURNVALUE></BASEELEMENT>")
                Return
            End If
            Response.Write("<RETURNVALUE>1</RETURNVALUE><ELEMENT ID=""" & System.Security.SecurityElement.Escape(sID) & """>" & vbCrLf)
            Dim iField As Integer = 0
            For Each oField As KeyValuePair(Of String, String) In ContactFields
                If Not mFullContact AndAlso iField >= ContactSummaryFields Then Exit For
                Response.Write("<" & oField.Key & ">" & CDATA(ARPDev.TransferEncoding.DecodeMIMEHeader(oItem.GetProperty(sID, oField.Value), "UTF-8")) & "</" & oField.Key & ">" & vbCrLf)
                iField += 1
            Next
            Response.Write("<HASPICTURE>" & If(oItem.GetProperty(sID, "PR_ATTACHMENT_CONTACTPHOTO") = "", 0, 1) & "</HASPICTURE>")
            Response.Write("<MODIFIEDDATE>" & CDATA(oItem.GetProperty(sID, "ME_MODIFIED_DATE")) & "</MODIFIEDDATE></ELEMENT></BASEELEMENT>")
            oItem.CloseFolder()
        End Sub



        ''' <summary>Answers the command with the selected mailbox's usage, counted again from the store.</summary>
        Public Sub CalculateQuota()
            Response.Write(BaseElement.Header(Cmd, "QUOTA", "") & vbCrLf)
            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            GetMailboxUsage(True)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Writes the selected mailbox's size and limit in KB (a limit of 0 is none) and the share of
        ''' the limit used, as the MAILBOX_USAGE element when bWriteElement is set, else as bare elements.
        ''' </summary>
        Public Sub GetMailboxUsage(ByVal bWriteElement As Boolean)
            Using oMailbox As New Mailbox
                oMailbox.Postoffice = SelectedUser.Postoffice
                oMailbox.Mailbox = SelectedUser.Mailbox
                If oMailbox.GetMailbox() <> 1 Then Return
                Dim iPercent As Integer = If(oMailbox.Limit > 0, CInt(Math.Min(100, oMailbox.Size * 100L \ oMailbox.Limit)), 0)
                If bWriteElement Then Response.Write("<MAILBOX_USAGE>")
                Response.Write("<SIZE>" & oMailbox.Size & "</SIZE><LIMIT>" & oMailbox.Limit & "</LIMIT><PERCENT>" & iPercent & "</PERCENT>")
                If bWriteElement Then Response.Write("</MAILBOX_USAGE>")
            End Using
        End Sub

        ''' <summary>
        ''' Answers, for each address of the Addresses argument (";" or "," separated), whether it
        ''' is a valid address and whether the directory or the user's contacts know it.
        ''' </summary>
        Public Sub CheckAddressList()
            Dim oContacts As New CylaTia.MailboxContact.Contacts With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox,
                                                                     .RelativeFolderPath = "\Contacts", .Filter = ""}
            Dim oDirectory As New Directory With {.Account = SelectedUser.Postoffice, .Filter = ""}
            Dim oKnown As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each oRow As DataRowView In oContacts.ListContacts(False)
                oKnown.Add(CStr(oRow("Email")))
            Next
            For Each oRow As DataRowView In oDirectory.ListDirectory("CYLATIA")
                oKnown.Add(CStr(oRow("Email")))
            Next
            Response.Write(BaseElement.Header(Cmd, "ADDRESSLIST", "") & vbCrLf & "<RETURNVALUE>1</RETURNVALUE>")
            For Each sEntry As String In If(Request("Addresses"), "").Split(";"c, ","c)
                Dim sAddress As String = sEntry.Trim()
                If sAddress = "" Then Continue For
                Dim iValid As Integer = If(modConfig.IsValidEmail(sAddress), 1, 0)
                Response.Write("<ADDRESS VALID=""" & iValid & """ KNOWN=""" & If(oKnown.Contains(sAddress), 1, 0) & """>" & CDATA(sAddress) & "</ADDRESS>")
            Next
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Answers the Inbox's unread count and whether it grew since the session's last check
        ''' (NEW_MAIL 1), which it then remembers.
        ''' </summary>
        Public Sub CheckNewMail(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal oSession As HttpSessionState)
            Dim oFolders As New MailFolders With {.Postoffice = CStr(sPostoffice), .UserName = CStr(sMailbox)}
            Dim iUnread As Integer = oFolders.GetUnreadCount("\Inbox")
            Dim iLast As Integer = CInt(Val(oSession("LastUnreadCount")))
            oSession("LastUnreadCount") = iUnread
            Response.Write(BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            Response.Write("<RETURNVALUE>1</RETURNVALUE>")
            Response.Write("<UNREAD_COUNT>" & iUnread & "</UNREAD_COUNT>")
            Response.Write("<NEW_MAIL>" & If(iUnread > iLast, 1, 0) & "</NEW_MAIL>")
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Answers the appointments of the mailbox's calendar whose reminder is due: set, and now
        ''' between the reminder time and the end, with their start in the user's time (the offset).
        ''' </summary>
        Public Sub CheckAppointmentReminder(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal lGMTOffset As Long)
            Dim iCount As Integer
            Response.Write(BaseElement.Header(Cmd, "REMINDERS", "") & "<RETURNVALUE>1</RETURNVALUE>")
            ' Each occurrence of a series is reminded of on its own, from its own start.
            Dim oOccurrences As List(Of AppointmentItem.AppointmentItemProps) =
                New FreeBusy().GetAppointmentOccurrencesForRange(CStr(sPostoffice), CStr(sMailbox), Date.UtcNow, Date.MaxValue, iCount, "\Calendar")
            For Each oOccurrence As AppointmentItem.AppointmentItemProps In oOccurrences
                If Not oOccurrence.ReminderSet Then Continue For
                Dim dStart As Date = oOccurrence.AppointmentStartDate
                If Date.UtcNow < dStart.AddMinutes(-oOccurrence.ReminderMinutesBeforeStart) OrElse Date.UtcNow > oOccurrence.AppointmentEndDate Then Continue For
                Response.Write("<REMINDER ID=""" & System.Security.SecurityElement.Escape(oOccurrence.ID) & """><SUBJECT>" & CDATA(oOccurrence.Subject) & "</SUBJECT>")
                Response.Write("<STARTTIME>" & dStart.AddMinutes(-lGMTOffset).ToString("yyyy-MM-dd-HH-mm") & "</STARTTIME></REMINDER>")
            Next
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Deletes the messages of the comma-separated ID from the folder, into Deleted Items when
        ''' the mailbox's option says so, and answers each message's result and the mailbox usage.
        ''' </summary>
        Public Sub DeleteMessage()
            Dim oMessage As New CylaTia.Messages.MailMessage With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox,
                                                                     .RelativeFolderPath = RelativeFolderPath}
            Dim bUseDeletedItems As Boolean = Options.UseDeletedItemsFolder(SelectedUser.Postoffice, SelectedUser.Mailbox)
            Dim iDeleted As Integer = 0
            Response.Write(BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            For Each sID As String In If(Request("ID"), "").Split(","c)
                If sID.Length = 0 Then Continue For
                oMessage.MessageID = CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(sID, True, True)
                Dim iResult As Integer = oMessage.DeleteMessage(bUseDeletedItems, True)
                iDeleted += iResult
                Response.Write("<MESSAGE ID=""" & HttpUtility.HtmlAttributeEncode(oMessage.MessageID) & """><RESULT>" & iResult & "</RESULT></MESSAGE>")
            Next
            Response.Write("<RETURNVALUE>" & If(iDeleted > 0, 1, 0) & "</RETURNVALUE>")
            Response.Write("<FOLDER>" & CDATA(RelativeFolderPath) & "</FOLDER>")
            GetMailboxUsage(True)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Answers the selected mailbox's folder tree, or with bFiles its My Files folders: a FOLDER
        ''' element each with its PATH, NAME and, for mail folders, UNREAD count.
        ''' </summary>
        Public Sub Folders_List(ByVal sCmd As String, ByVal bFiles As Boolean)
            Dim oStoreFolders As New CylaTia.Store.StoreFolders
            Dim sRoot As String = oStoreFolders.GetPhysicalPath(If(bFiles, "$FILEROOT", ""), SelectedUser.Mailbox, SelectedUser.Postoffice)
            Response.Write(BaseElement.Header(sCmd, "FOLDERS", "") & vbCrLf)
            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            Dim oFolders As New MailFolders With {.Postoffice = SelectedUser.Postoffice, .UserName = SelectedUser.Mailbox}
            WriteFolders(IO.Path.GetFullPath(sRoot), "", oFolders, bFiles)
            Response.Write("</BASEELEMENT>")
        End Sub

        Private Sub WriteFolders(ByVal sPath As String, ByVal sRelativePath As String, ByVal oFolders As MailFolders, ByVal bFiles As Boolean)
            If Not IO.Directory.Exists(sPath) Then Return
            Dim aFolders As String() = IO.Directory.GetDirectories(sPath)
            Array.Sort(aFolders, StringComparer.OrdinalIgnoreCase)
            For Each sFolder As String In aFolders
                Dim sName As String = IO.Path.GetFileName(sFolder)
                Dim sRelative As String = sRelativePath & "\" & sName
                Response.Write("<FOLDER><PATH>" & CDATA(sRelative) & "</PATH><NAME>" & CDATA(Mailbox.RFC3501_DecodeMailbox(sName)) & "</NAME>")
                If Not bFiles Then Response.Write("<UNREAD>" & oFolders.GetUnreadCount(sRelative) & "</UNREAD>")
                Response.Write("</FOLDER>" & vbCrLf)
                WriteFolders(sFolder, sRelative, oFolders, bFiles)
            Next
        End Sub

        ''' <summary>
        ''' Answers a page of the folder's messages: Page (from 1) of IPP messages (the mailbox's
        ''' WebMail-MessagesPerPage, else 20), sorted by the sort fields, limited to those holding
        ''' SearchCriteria and to Filter (1 unread, 2 flagged). With bSelectAll and Mode=SELECT-ALL
        ''' the ids of every listed message follow in SELECTED_MESSAGES.
        ''' </summary>
        Public Sub ListMessages(ByVal oFolder As WebFolderItemPath, ByVal oSortFields As SortFields)
            Dim oList As New CylaTia.Messages.MailMessages With {.Postoffice = oFolder.Postoffice, .UserName = oFolder.Mailbox, .RelativeFolderPath = oFolder.RelativePath}
            Dim oView As DataView = oList.ListMessages(CInt(Val(Request("Filter"))), Request("SearchCriteria"))
            If oList.IndexResult = 0 Then
                Response.Write(BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
                Response.Write("<RETURNVALUE>0</RETURNVALUE><ERROR_VALUE>7</ERROR_VALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotFound!]", True)) & "</ERROR_DESCRIPTION></BASEELEMENT>")
                Return
            End If
            Dim sSortField As String = If(oView.Table.Columns.Contains(oSortFields.SortField), oSortFields.SortField, "Received")
            Dim sSortOrder As String = If(String.Equals(oSortFields.SortOrder, "Asc", StringComparison.OrdinalIgnoreCase), "Asc", "Desc")
            oView.Sort = sSortField & " " & sSortOrder

            Dim iPerPage As Integer = CInt(Val(Request("IPP")))
            If iPerPage <= 0 Then iPerPage = CInt(Val(SystemOption.GetSystemOption(2, oFolder.Postoffice & "/" & oFolder.Mailbox, "WebMail-MessagesPerPage", "")))
            If iPerPage <= 0 Then iPerPage = 20
            Dim iPage As Integer = Math.Max(1, CInt(Val(Request("Page"))))
            Dim iFirst As Integer = (iPage - 1) * iPerPage
            Dim iLast As Integer = Math.Min(oView.Count, iFirst + iPerPage) - 1
            Dim sCulture As String = ARPDev.modTime.ConvertLanguageToCulture(Session.Language)
            Dim oFolders As New MailFolders With {.Postoffice = oFolder.Postoffice, .UserName = oFolder.Mailbox}

            Response.Write("<BASEELEMENT SCHEMA=""MESSAGES"" METHOD=""" & HttpUtility.HtmlAttributeEncode(Cmd) & """" &
                           WriteAttribute("FOLDER_PATH", oFolder.RelativePath.Replace("\", "/")) & WriteAttribute("SORT_COLUMN", sSortField) &
                           WriteAttribute("SORT_ORDER", sSortOrder) & WriteAttribute("UNREAD_MESSAGES", CStr(oFolders.GetUnreadCount(oFolder.RelativePath))) &
                           WriteAttribute("PAGE", CStr(iPage)) & WriteAttribute("IPP", CStr(iPerPage)) & WriteAttribute("TOTAL_ITEMS", CStr(oView.Count)) & ">" & vbCrLf)
            For i As Integer = iFirst To iLast
                WriteMessageEntry(oView(i).Row, False, oList, sCulture, oFolder.RelativePath)
            Next
            If oSortFields.bSelectAll AndAlso String.Equals(Request("Mode"), "SELECT-ALL", StringComparison.OrdinalIgnoreCase) Then
                Dim aSelected As New List(Of String)
                For Each oRow As DataRowView In oView
                    aSelected.Add(CStr(oRow("MessageID")))
                Next
                Response.Write("<SELECTED_MESSAGES>" & String.Join(",", aSelected) & "</SELECTED_MESSAGES>")
            End If
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>The selected mailbox's appointments from dFrom (UTC) over lDays days, each occurrence of a series on its own row, in the columns of the appointment lists.</summary>
        Public Function GetUpcomingAppointments(ByVal dFrom As Date, ByVal lDays As Long, ByVal iFlags As Integer) As DataView
            Dim oList As New AppointmentItems
            Dim oTable As New DataTable("Appointments")
            Dim iCount As Integer
            oList.AddColumnsMessagesTable(oTable)
            Dim oStore As New StoreItem With {.Postoffice = SelectedUser.Postoffice, .Mailbox = SelectedUser.Mailbox, .Folder = "\Calendar", .MessageClass = 2}
            oStore.OpenFolder(1)
            Dim oOccurrences As List(Of AppointmentItem.AppointmentItemProps) =
                New FreeBusy().GetAppointmentOccurrencesForRange(SelectedUser.Postoffice, SelectedUser.Mailbox, dFrom, dFrom.AddDays(lDays), iCount, "\Calendar")
            For Each oOccurrence As AppointmentItem.AppointmentItemProps In oOccurrences
                oTable.Rows.Add(oOccurrence.ID, oStore.GetProperty(oOccurrence.ID, "ME_MODIFIED_DATE"), oOccurrence.Subject, oOccurrence.Location,
                                oStore.GetProperty(oOccurrence.ID, "PR_BNP_AppointmentUID"), oOccurrence.AppointmentStartDate, oOccurrence.AppointmentEndDate,
                                oOccurrence.AllDayEvent, oOccurrence.IsRecurring)
            Next
            Return New DataView(oTable)
        End Function

        ''' <summary>Writes one listed message as an ELEMENT with its subject, sender, recipients, date (and the date as shown in the culture), size and flags.</summary>
        Public Sub WriteMessageEntry(ByVal oRow As DataRow, ByVal bPreview As Boolean, ByVal oMessages As CylaTia.Messages.MailMessages, ByVal sCulture As String, ByVal sFolder As String)
            Response.Write("<ELEMENT ID=""" & HttpUtility.HtmlAttributeEncode(CStr(oRow("MessageID"))) & """>")
            Response.Write("<SUBJECT>" & CDATA(CylaTia.Messages.MailMessages.WebPrep_Subject(CStr(oRow("Subject")))) & "</SUBJECT>")
            Response.Write("<FROM>" & CDATA(CStr(oRow("FromAlias"))) & "</FROM>")
            Response.Write("<FROM_EMAIL>" & CDATA(CStr(oRow("FromRecipients"))) & "</FROM_EMAIL>")
            Response.Write("<TO>" & CDATA(CStr(oRow("ToRecipients"))) & "</TO>")
            Response.Write("<RECEIVED>" & CylaTia.Messages.MailMessages.WebPrep_DateVal(CDate(oRow("Received"))) & "</RECEIVED>")
            Response.Write("<DATE>" & CDATA(oMessages.WebPrep_Date(oRow("Received"), sCulture)) & "</DATE>")
            Response.Write("<SIZE>" & CylaTia.Messages.MailMessages.WebPrep_Size(CStr(oRow("Size"))) & "</SIZE>")
            For Each sFlag As String In New String() {"Read", "FlagStatus", "Attachment", "Importance"}
                Response.Write("<" & sFlag.ToUpperInvariant() & ">" & oRow(sFlag) & "</" & sFlag.ToUpperInvariant() & ">")
            Next
            Response.Write("</ELEMENT>" & vbCrLf)
        End Sub

    End Class
End Namespace
