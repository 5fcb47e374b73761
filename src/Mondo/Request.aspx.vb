' Handles client commands for the web mail page and builds calendar data for it. ProcessRequest
' switches on a command string: it verifies an access token, returns translations as JSON, or logs
' a user in. Login either writes an XML reply with fresh session values or returns a JSON login
' result, and can also grant an external token or persist the login. VerifyUserAccess builds an
' appointment list for SelectedUser and for any shared folders the user may read, calling
' AddFreeBusyItems once per folder. AddFreeBusyItems moves the requested range to UTC, fetches
' occurrences, and shifts each one back to local time. Several Shared fields cache settings across
' all requests, using -1 to mean "not read yet".
#Region "Imports"

Imports System.Web
Imports CylaTia.Clients.Web
Imports CylaTia.Web
Imports CylaTia.Administration
Imports System.IO
Imports CylaTia.Messages
Imports CylaTia.MailboxSearching
Imports CylaTia.Encoding
Imports MEWebMail
Imports CylaTia.Users
Imports PriraTo.Core.ResourceAccess
Imports PriraTo.Core.Helper
Imports System.Web.Script.Serialization
Imports System.Web.SessionState
Imports System.Web.Hosting
Imports PriraTo.Core.DB
Imports Newtonsoft.Json
Imports CylaTia.Abstractions
Imports CylaTia.Appointments
Imports CylaTia.FileStore
Imports CylaTia.Folders
Imports CylaTia.Search
Imports System.ComponentModel
Imports System.Web.Caching

#End Region

Namespace Mondo
	
	Partial Public Class Request
		Inherits System.Web.UI.Page
		
		
		Dim oWebRequest As WebRequest = New WebRequest
		''' <summary>
		''' TOKEN-VERIFY reads Postoffice from here, and VerifyUserAccess reads both Postoffice and
		''' Mailbox; VerifyUserAccess returns False when Mailbox is empty.
		''' </summary>
		Dim SelectedUser As New CylaTia.Clients.Web.User
		Dim RelativeFolderPath As String = "\Inbox"
		
		'Collection of gereral System wide options
		Dim gPassword As String = "CHANGE_ME_PASSWORD"
		Dim gLanguage As String = "en"
		Dim gItemsPerPage As Integer = 20
		Dim gContactsPerPage As Integer = 10
		Dim CurrentPage As Integer = 1
		''' <summary>
		''' LoadData passes these two values to the WebMail-LDAP option lookup; both start empty.
		''' </summary>
		Public gUserName As String = ""
		Public gPostoffice As String = ""
		Private gURI As String
		Private gClientBrowserType As Long
		
		Private Const CONTACT_ADD_MODE As Integer = 0
		Private Const CONTACT_EDIT_MODE As Integer = 1
		
		Private Const TASK_ADD_MODE As Integer = 0
		Private Const TASK_EDIT_MODE As Integer = 1
		
		Const BROWSER_TYPE_IE As Integer = 1
		Const BROWSER_TYPE_FF As Integer = 2
		Const BROWSER_TYPE_OTHER As Integer = 3
		Const BROWSER_TYPE_SAFARI As Integer = 4
		
		' Need to base this on choosing between days, weekdays, weekends etc. This doesn't work. 
		Const DOW_MASK_WEEKEND As Long = 65
		Const DOW_MASK_ANYDAY As Long = 127
		
		
		' Legal values are 0..3
		Const VCAL_TYPE_ACCEPT As Long = 0
		Const VCAL_TYPE_TENTATIVE As Long = 1
		Const VCAL_TYPE_DECLINE As Long = 2
		Const VCAL_TYPE_CANCEL As Long = 3
		
		Const AVAILABILITY_FREE As Long = 0
		Const AVAILABILITY_TENTATIVE As Long = 1
		Const AVAILABILITY_BUSY As Long = 2
		Const AVAILABILITY_OUT As Long = 3
		
		Dim boolAllowCreation As Boolean = True
		
		Public oMessages As New MailMessages
		''' <summary>
		''' VerifyUserAccess sets CurrentUser and CurrentPostoffice on this object before it checks
		''' read access on each shared folder.
		''' </summary>
		Public oSecurity As New Security
		
		Private Cmd As String = ""
		
		Public Sub New()
		End Sub
		
		''' <summary>
		''' Read-only key list shared by all instances. Some keys appear more than once, for example
		''' webmail-hidebulk and webmail-messagepreviewpane, so a loop over the array visits those
		''' keys repeatedly.
		''' </summary>
		Private Shared ReadOnly AllMailboxOptions() As String = New String() _
		{"webmail-mailboxexpanded", "webmail-publicfoldersexpanded", "webmail-sharesexpanded", "webmail-myfilesexpanded", "webmail-publicfoldersexpanded",
		"webmail-messagepreviewpane", "webmail-allownewwindows", "webmail-hidebulk", "webmail-messagepreviewpane", "webmail-previewpaneorientation",
		"webmail-messageslistheight", "webmail-messageslistwidth", "webmail-leftpanewidth", "webmail-hidebulk", "webmail-favourites", "webmail-startuppage", "webmail-messagepreviewpane", "webmail-previewpaneorientation", "webmail-usedeleteditemsfolder",
		"webmail-cleardeletedonlogoff", "webmail-appointmentcreationmode", "webmail-spellcheckemailsbeforesending", "webmail-addnewcontactsonsend",
		"webmail-editorfontsize", "webmail-editorfont", "webmail-noteslistheight", "webmail-taskslistheight", "webmail-fileslistheight", "webmail-contactslistheight",
		"webmail-personalisationenabled", "webmail-watermarkurl", "webmail-watermarkposition", "webmail-interfaceopacity", "webmail-watermarktiling", "webmail-allownewwindows",
		"webmail-enablesecretquestions", "webmail-secretquestion#1", "webmail-secretanswer#1", "webmail-secretquestion#2", "webmail-secretanswer#2",
		"webmail-enablealternateemail", "webmail-alternateemail", "globaladdresslist", "messagereportasspam", "autocomplete",
		"spamfiltering", "banneradvertisingenabled", "calendaring enabled", "theme", "mailbox-spamfilteringaction-low", "mailbox-spamfilteringaction-medium", "mailbox-spamfilteringaction-high",
		"mailbox-spamfilteringdata-low", "mailbox-spamfilteringdata-medium", "mailbox-spamfilteringdata-high", "mailbox-spamfilteringstatus", "mailbox-mailboxrulesstatus", "usedesktopwebmail", "publish access mode", "calendarview",
		"startworkday", "endworkday", "workdaysonly", "displayname", "defaultaddress", "smtp-greylisting", "xmpp-autologin", "charset", "timezone",
		"culture", "autoresponderrestrictionstate", "autoresponderstarttime", "autoresponderendtime", "autoresponderfinishtime", "msgformat", "contactviewtype", "mailbox-autosignatureenabled"}
		
		
		''' <summary>
		''' Determines if two factor authentication option is enabled in global settings or not..
		''' </summary>
		''' <remarks></remarks>
		Public Shared bAllowTwoFactorAuthentication As Integer = -1
		''' <summary>
		''' These Shared caches follow the same -1 convention as bAllowTwoFactorAuthentication: -1
		''' means the setting has not been read yet in this application domain.
		''' </summary>
		Private Shared gToolbarWait As Integer = -1
		Private Shared gAllowBulkCriteria As Integer = -1
		Private Shared gFastDeleteMode As Integer = -1
		Private Shared gBodyFetchMode As Integer = -1
		
		'Required by the Web Form Designer
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

		End Sub
		Private designerPlaceholderDeclaration As System.Object
		
		Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
			'CODEGEN: This method call is required by the Web Form Designer
			'Do not modify it using the code editor.
			InitializeComponent()
		End Sub
		
		''' <summary>
		''' Writes a complete XML error reply with return value 5 and a localized licensing message,
		''' then ends the response so the caller's later code does not run. LOGIN uses it for MESYNC
		''' clients.
		''' </summary>
		Private Sub Redirect()
			' The header names the command from the "Cmd" request value, not the command passed to
			' ProcessRequest.
			Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", "", SessionValidation.ArgumentShape.Command)), "VALUE", "") + vbCrLf)
			Response.Write("<RETURNVALUE>5</RETURNVALUE>" & vbCrLf)
			Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-TheLicenseForThisSoftwarePreventsAccessToRequestedFunctionality]", True)) & "</ERROR_DESCRIPTION>")
			Response.Write("</BASEELEMENT>")
			Response.End()
		End Sub
		
		''' <summary>
		''' Writes address source items: 0 for contacts and 1 for the global address list always,
		''' and 2 for LDAP only when enabled.
		''' </summary>
		Private Function LoadData() As Integer
			Response.Write("<ITEM ID=""0""><NAME>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]", True)) & "</NAME></ITEM>")
			Response.Write("<ITEM ID=""1""><NAME>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]", True)) & "</NAME></ITEM>")
			' LDAP is listed only when the user's WebMail-LDAP option is exactly "1"; the default
			' when unset is "0".
			If Options.GetSingleUserOptionValue(gPostoffice, gUserName, "WebMail-LDAP", "0", "") = "1" Then
				Response.Write("<ITEM ID=""2""><NAME>LDAP Directory</NAME></ITEM>")
			End If
		End Function
		
		''' <summary>
		''' Checks if RTL needs to be applied or not based on the value of sLang
		''' </summary>
		''' <param name="sLang"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function CheckForRTL(sLang As String) As String
			' Returns an empty string when there is no match, and the attribute with spaces on
			' both sides so it can go straight into a tag. With an empty sLang the search text is
			' ",,", which matches when the option is empty or contains an empty entry.
			Dim sReturn As String = ""
			' The option is read on every call and is not cached.
			Dim sRTLLangs As String = CylaTia.Administration.Options.GetOptionString("RTL Languages", "", "", "WebMail")
			
			' A comma is put around both values so a match must start and end at a list boundary.
			' For example, "ar,he" becomes ",ar,he,", and ",he," is found. The comparison ignores case.
			If InStr("," & sRTLLangs & ",", "," & sLang & ",", CompareMethod.Text) > 0 Then
				sReturn = " dir=""RTL"" "
			End If
			Return sReturn
		End Function
		
		''' <summary>
		''' Checks if two factor authentication is enabled
		''' </summary>
		''' <returns>True if two factor authentication is enabled</returns>
		''' <remarks></remarks>
		Public Shared Function AllowTwoFactorAuthentication() As Boolean
			' Because the field is Shared, the registry is read once per application domain, and
			' later registry changes are not seen until it restarts. Any stored value other than
			' 1, including the default 0, means disabled.
			If bAllowTwoFactorAuthentication = -1 Then bAllowTwoFactorAuthentication = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Two Factor Status", 0, "")
			Return bAllowTwoFactorAuthentication = 1
		End Function
		
		''' <summary>
		''' Fetch the latest value for the time offset if passed, so the UI can update before the user logs in
		''' </summary>
		''' <remarks></remarks>
		Private Sub SetSessionOffset()
			' A missing or empty offset leaves any earlier session value in place.
			Dim sOffset As String = CStr(MyValue("offset", Nothing, SessionValidation.ArgumentShape.[String]))
			If Not String.IsNullOrEmpty(sOffset) Then
				Try
					' A failure to write the session is swallowed, so login and token checks still
					' go ahead.
					Session("offset") = sOffset
				Catch ex As Exception
					' Ignore error
				End Try
			End If
		End Sub
		
		''' <summary>
		''' Process a web page request for mondo
		''' </summary>
		''' <param name="Request"></param>
		''' <remarks></remarks>
		Private Sub ProcessRequest(ByVal Request As String)
			Dim Account As String
			Dim ClientAgent As String
			Dim Format As String
			Dim bAuthenticationResult As Boolean
			Dim sUsername, sPassword As String
			
			' The parameter named Request hides the page's Request property, so the HTTP request
			' is reached through Me.Request. Unknown commands fall through and write nothing.
			Select Case Request
				Case "TOKEN-VERIFY"
					' See if we have an active token..
					SetSessionOffset()
					' The postoffice of an already selected user takes priority over the posted
					' Account value.
					Account = SelectedUser.Postoffice
					If String.IsNullOrEmpty(Account) Then Account = CStr(MyValue("Account", "", SessionValidation.ArgumentShape.[String]))
					WebRequest.VerifyAccessToken(Me.Request, Response, Account, Session)
					' VerifyAccessToken writes the reply, and Response.End stops any further page
					' output.
					Response.End()
					
				Case "GET-TRANSLATIONS"
					' No-cache headers, plus expiry set to now, make clients refetch the
					' translations each time.
					Response.CacheControl = "no-cache"
					Response.AddHeader("Pragma", "no-cache")
					Response.Expires = 0
					Response.ExpiresAbsolute = Now()
					Response.ContentType = "application/json"
					Dim culture As String = string.Empty
					' The culture comes from the "lang" query or form value, or else from the
					' session's "lang".
					culture = Me.Request("lang")
					If (String.IsNullOrEmpty(culture)) Then
						culture = Session("lang")
					End If
					' If we have supplied specific tokens, limit output to only the tokens requested
					Dim content As String = LanguageTokens.SerialiseLanguage(culture, Application("LanguageManager"), Me.Request("Tokens"), True)
					Response.Write(content)
					Response.End()
				Case "LOGIN"
					SetSessionOffset()
					' A client agent, when given, replaces the agent stored in the session for
					' later requests.
					ClientAgent = CStr(MyValue("ClientAgent", Nothing, SessionValidation.ArgumentShape.SingleLine))
					If Not String.IsNullOrEmpty(ClientAgent) Then
						Utilities.SetUserAgent(Session, ClientAgent)
					End If
					' With no Format value the XML reply path below is used; any non-empty Format
					' selects the JSON reply path.
					Format = Me.Request("Format")
					If String.IsNullOrEmpty(Format) Then
						' old logon code..
						If do_Login(CStr(MyValue("Username", "", SessionValidation.ArgumentShape.Username)), CStr(MyValue("Password", "", SessionValidation.ArgumentShape.Password))) <> 1 Then
							' Any do_Login result other than 1 produces an XML failure with
							' RETURNVALUE 0 and ends the response.
							Response.Write(WebRequest.BaseElement.Header(Request, "VALUE", "") + vbCrLf)
							Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
							Response.Write("<ERROR>" & vbCrLf)
							Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
							Response.Write("<ERRORDETAILS>Invalid Username or Password</ERRORDETAILS>" & vbCrLf)
							Response.Write("</ERROR>" & vbCrLf)
							Response.Write("</BASEELEMENT>")
							Response.End()
							Exit Sub
						End If
						
						' check for mesync login by requesting the 'Client' value.
						' when logging in we'll notice that they can log in with either a POP3 or IMAP4 port, but all masters will only work using
						' the POP3 ports.
						If MyValue("Client", Nothing, SessionValidation.ArgumentShape.SingleLine) = "MESYNC" Then
							' For a MESYNC client, the license check must pass; otherwise Redirect
							' ends the response with return value 5 before any session values are
							' set.
							If Licensing.IsFeatureLicensed(101) = False Then
								Redirect()
							End If
						End If
						
						' If we were sent some Facebook authentication details
						Try
							' An external token is granted only when both Token and AuthId are
							' present. A failure here is ignored because the login has already
							' succeeded.
							Dim sToken As String = Me.Request("Token")
							Dim sAuthId As String = Me.Request("AuthId")
							If (Not String.IsNullOrEmpty(sToken)) And (Not String.IsNullOrEmpty(sAuthId)) Then
								WebRequest.GrantAccessToken(Session("POSTOFFICE"), Session("AUTH_USERNAME"), sAuthId, "Facebook", sToken, "")
							End If
						Catch ex As Exception
							' An error here does nothing; processing can continue
						End Try
						
						' Setup our "session values" that will be used in guarding against attacks later..
						Session("ME_VALIDATIONTOKEN") = Guid.NewGuid.ToString
						' Each successful login replaces both session values with new GUIDs, and
						' the same values are sent back in the reply body.
						Session("ME_SID") = Guid.NewGuid.ToString
						WebRequest.SetSessionKey(Me.Request, Response, Session, False)
						' The success reply carries RETURNVALUE 1 and the two new session values.
						Response.Write(WebRequest.BaseElement.Header(Request, "VALUE", "") + vbCrLf)
						Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
						Response.Write("<ME_VALIDATIONTOKEN>" & Session("ME_VALIDATIONTOKEN") & "</ME_VALIDATIONTOKEN>" & vbCrLf)
						Response.Write("<ME_SID>" & Session("ME_SID") & "</ME_SID>" & vbCrLf)
						Response.Write("</BASEELEMENT>")
						Response.End()
					Else
						' JSON path: each field is read under its API name first, then under the
						' login form control name.
						Dim oResult As New WebMailLoginResult
						bAuthenticationResult = True
						' When both username fields are absent, sUsername stays empty; the empty
						' If branch keeps Trim from being called on Nothing.
						sUsername = Me.Request("UserName")
						
						Dim bPersistLogin As Boolean = False
						
						If (String.IsNullOrEmpty(sUsername)) Then
							sUsername = Me.Request("txtUsername")
							If String.IsNullOrEmpty(sUsername) Then
							Else
								sUsername = sUsername.Trim()
							End If
						Else
							sUsername = sUsername.Trim()
						End If
						
						
						' Unlike the username, the password is not trimmed.
						sPassword = Me.Request("Password")
						If (String.IsNullOrEmpty(sPassword)) Then
							sPassword = Me.Request("txtPassword")
						End If
						
						Dim sKeyCode As String = Me.Request("Key")
						If String.IsNullOrEmpty(sKeyCode) Then
							sKeyCode = Me.Request("txtKey")
						End If
						
						Dim sLangId As String = Me.Request("LangId")
						If String.IsNullOrEmpty(sLangId) Then
							sLangId = Me.Request("ddlLanguages")
						End If
						
						Dim sSkinName As String = Me.Request("Skin")
						If String.IsNullOrEmpty(sSkinName) Then
							sSkinName = Me.Request("ddlSkins")
						End If
						
						' This path always passes False for the public computer flag.
						Dim bIsPublicComputer As Boolean = False
						
						' A browser sends "on" for a checked checkbox and omits an unchecked one,
						' so only a checked box, in any letter case, asks to persist the login.
						Dim sRemember As String = Me.Request("chkRemember")
						If Not String.IsNullOrEmpty(sRemember) Then
							If sRemember.ToLower = "on" Then
								bPersistLogin = True
							End If
						End If
						
						' ProcessLogin fills oResult, which is serialized whatever the outcome.
						bAuthenticationResult = CylaTia.Login.ProcessLogin(Context, oResult, sUsername, sPassword, sKeyCode, sLangId, sSkinName, bIsPublicComputer, bPersistLogin, Cache)
						
						Dim serializer As New JavaScriptSerializer()
						' Serializing here means the token steps below cannot change the JSON that
						' is returned.
						Dim sJsonResult As String = serializer.Serialize(oResult)
						
						' The token steps run only when login has put both POSTOFFICE and
						' AUTH_USERNAME into the session.
						Dim sPostOffice As String = Session("POSTOFFICE")
						Dim sUsername2 As String = Session("AUTH_USERNAME")
						
						If (Not String.IsNullOrEmpty(sPostOffice)) And (Not String.IsNullOrEmpty(sUsername2)) Then
							' Attempt to grant the token (if there's no token then
							Try
								' An external token, with its optional ExpiresIn, takes precedence
								' over the remember-me handling.
								Dim sToken As String = Me.Request("Token")
								Dim sAuthId As String = Me.Request("AuthId")
								Dim sExpiresIn As String = Me.Request("ExpiresIn")
								
								If (Not String.IsNullOrEmpty(sToken)) And (Not String.IsNullOrEmpty(sAuthId)) Then
									WebRequest.GrantAccessToken(Session("POSTOFFICE"), Session("AUTH_USERNAME"), sAuthId, "Facebook", sToken, sExpiresIn)
								Else
									' Remember-me is handled only when the registry option is 1;
									' otherwise the persistent state is left as it is.
									If AllowPersistentLogins() Then
										If bPersistLogin Then
											' Build a token
											If Not sUsername.Contains("@") Then
												' A bare name gets the postoffice appended. For
												' example, "user" with postoffice "po" becomes
												' "user@po", which splits into 2 parts. A name with
												' two "@" splits into 3 parts and is not persisted.
												sUsername = sUsername & "@" & sPostOffice
											End If
											Dim userBits As String() = sUsername.Split("@")
											
											If userBits.Length = 2 Then
												Global.WebSecurityTokenRepository.PersistLogin(Context, sUsername, sPostOffice, sUsername2)
											End If
										Else
											' A "negitive" remember values means unpersist the persistent logon..
											' (allows an existing login to be switched between persistent / non-persistent remember status)
											Global.WebSecurityTokenRepository.ClearPeristentLogin(Context, True)
										End If
									End If
								End If
							Catch ex As Exception
								
							End Try
						End If
						
						
						' Same no-cache headers as GET-TRANSLATIONS, so login results are never
						' reused from a cache.
						Response.CacheControl = "no-cache"
						Response.AddHeader("Pragma", "no-cache")
						Response.Expires = 0
						Response.ExpiresAbsolute = Now()
						Response.ContentType = "application/json"
						
						Response.Write(sJsonResult)
						Response.End()
					End If
			End Select
			
			
		End Sub
		
		''' <summary>
		''' Unlike the two-factor flag, this setting is read from the registry on every call; only
		''' the value 1 enables persistent logins.
		''' </summary>
		Public Function AllowPersistentLogins() As Boolean
			Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "WebMail-Allow Persistent Logins", 0, "") = 1
		End Function
		
		''' <summary>
		''' Appends one MondoAppointmentItem per occurrence in the folder to the list passed ByRef.
		''' Start and end are parsed with oMyCulture, moved to UTC, and each occurrence is shifted
		''' back using the offset at its own start. Any exception ends the walk silently, and items
		''' added before it are kept.
		''' </summary>
		Private Function AddFreeBusyItems(ByRef appointments As MondoAppointmentItemList, ByRef Postoffice As String, ByVal Mailbox As String, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal FolderPath As String = "Calendar", Optional ByVal sColor As String = "", Optional ByVal oTimeZone As InteropTimeZoneInfo = Nothing, Optional oMyCulture As System.Globalization.CultureInfo = Nothing) As Boolean
			
			Try
				Dim AppointmentStartDate As DateTime
				Dim AppointmentEndDate As DateTime
				Dim oFreeBusy As New FreeBusy()
				Dim iMessageCount As Integer = 0
				Dim iCount As Integer = 0
				Dim ResourceId As String
				
				
				If oTimeZone Is Nothing Then
					Using oMailbox As New Mailbox
						oMailbox.Postoffice = Postoffice
						oMailbox.Mailbox = Mailbox
						
						' When no zone is passed, the mailbox's own zone is used, and the server's
						' current zone is used if that ID cannot be resolved.
						oTimeZone = modTimeZone.GetTimeZonebyID(oMailbox.GetTimeZone)
						If oTimeZone Is Nothing Then
							oTimeZone = CylaTia.Administration.modTimeZone.GetCurrentTimeZone
						End If
					End Using
				End If
				
				If oMyCulture Is Nothing Then
					' Without a caller culture, date strings are parsed as en-US, so "03/04" means
					' March 4.
					oMyCulture = New System.Globalization.CultureInfo("en-US")
				End If
				
				WebRequest.TryParseDate(AppointmentStartDate, StartDate, oMyCulture)
				WebRequest.TryParseDate(AppointmentEndDate, EndDate, oMyCulture)
				
				Dim nSeconds As Integer = 0
				
				Dim nFreeBusyMinutes = 0
				
				Dim bHasAllDayExceptions = False
				' Simple method, pass all this stuff in.. postoffice, mailbox, start date, end date, folder, color..
				
				If Not oTimeZone Is Nothing Then
					' Each bound is shifted by the offset in effect at its own date, and the
					' value is in minutes despite the variable name. With an offset of +120
					' minutes, a local 09:00 bound becomes 07:00 before the store is queried.
					nSeconds = oTimeZone.GetUtcOffset(AppointmentStartDate, DateTimeKind.Local).TotalMinutes
					nFreeBusyMinutes = oTimeZone.GetUtcOffset(AppointmentEndDate, DateTimeKind.Local).TotalMinutes
				End If
				
				AppointmentStartDate = AppointmentStartDate.AddMinutes(-nSeconds)
				AppointmentEndDate = AppointmentEndDate.AddMinutes(-nFreeBusyMinutes)
				
				' Every item from this folder gets the same ResourceId, built from "SF:" plus
				' postoffice/mailbox and the folder path, so callers can tell the sources in a
				' merged list apart.
				ResourceId = MailFolder.AppendRelativePath("SF:" + Postoffice + "/" + Mailbox, FolderPath)
				
				If Not oTimeZone Is Nothing Then
					Dim itembase As AppointmentItem.AppointmentItemProps
					
					' Occurrences are requested for the UTC range; a Nothing result adds no items.
					Dim occurrences = oFreeBusy.GetAppointmentOccurrencesForRange(Postoffice, Mailbox, AppointmentStartDate, AppointmentEndDate, iMessageCount, FolderPath)
					If Not occurrences Is Nothing Then
						
						For Each itembase In occurrences
							
							' Each occurance may start at a different time due to the adjustment of daylight savings
							Dim nOccuranceInMinutes As Integer = oTimeZone.GetUtcOffset(itembase.AppointmentStartDate, itembase.AppointmentStartDate.Kind).TotalMinutes
							
							' Start and End begin as the stored values; only timed items are
							' shifted below, so all-day items keep their stored times.
							Dim oAppointment As New MondoAppointmentItem With {.Id = itembase.ID, .Start = itembase.AppointmentStartDate, .End = itembase.AppointmentEndDate, .Title = itembase.Subject, .AllDay = itembase.AllDayEvent, .IsRecurring = (itembase.IsRecurring <> 0), .ResourceId = ResourceId}
							
							With oAppointment
								.Color = sColor
								.Location = itembase.Location
								.ReminderSet = itembase.ReminderSet
								.ReminderMinutesBeforeStart = itembase.ReminderMinutesBeforeStart
								.editable = True
								
								
								' This is a single event, not a recurrence, so convert the time.
								If (Not itembase.AllDayEvent) And (Not oTimeZone Is Nothing) Then
									
									' The instance date is shifted to local time unless the parent
									' series is all-day. For example, with an offset of -300
									' minutes, an all-day instance stored at 00:00 would move to
									' 19:00 the previous day, so it is kept unshifted and marked
									' Unspecified.
									If Not itembase.ParentIsAllDayEvent Then
										.InstanceDate = itembase.InstanceDate.AddMinutes(nOccuranceInMinutes)
										.InstanceDate = DateTime.SpecifyKind(.InstanceDate, DateTimeKind.Local)
									Else
										.InstanceDate = DateTime.SpecifyKind(itembase.InstanceDate, DateTimeKind.Unspecified)
									End If
									
									' With an offset of +60 minutes, a stored 14:00 to 15:00
									' occurrence becomes a local 15:00 to 16:00.
									.Start = itembase.AppointmentStartDate.AddMinutes(nOccuranceInMinutes)
									.End = itembase.AppointmentEndDate.AddMinutes(nOccuranceInMinutes)
									.Start = DateTime.SpecifyKind(.Start, DateTimeKind.Local)
									.End = DateTime.SpecifyKind(.End, DateTimeKind.Local)
								Else
									' All-day occurrences apply the same instance-date rule but
									' keep their Start and End unchanged.
									If Not itembase.ParentIsAllDayEvent Then
										.InstanceDate = itembase.InstanceDate.AddMinutes(nOccuranceInMinutes)
										.InstanceDate = DateTime.SpecifyKind(.InstanceDate, DateTimeKind.Local)
									Else
										.InstanceDate = DateTime.SpecifyKind(itembase.InstanceDate, DateTimeKind.Unspecified)
									End If
									
								End If
								
								' This fixes an issue if we have an "exception" to an "all day" event.
								' When converted to a 'single appointment' this needs to be flagged as an exception
								If itembase.InstanceType = 1 Then
									' Only when the exception's all-day state differs from the
									' parent series is the instance date, in "yyyy-MM-ddTHH:mm:ss"
									' form, appended after "|" to make the Id unique.
									If itembase.ParentIsAllDayEvent <> itembase.AllDayEvent Then
										.Id = .Id + "|" + .InstanceDate.ToString("yyyy-MM-ddTHH:mm:ss")
									End If
									bHasAllDayExceptions = True
								Else
									If itembase.IsRecurring Then
										.editable = False
									End If
								End If
								
								
								' This check runs for every instance type, so a recurring type 1
								' instance is also locked, as well as the else branch above.
								If itembase.IsRecurring Then
									.editable = False
								End If
								
								iCount += 1
								appointments.Add(oAppointment)
							End With
						Next
					End If
				End If
			Catch ex As Exception
				
			End Try
		End Function
		
		''' <summary>
		''' Fills the list, creating it when Nothing, with the selected user's items and any shared
		''' folders they may read. Returns False, adding nothing, only when SelectedUser has no
		''' mailbox; folder failures still return True.
		''' </summary>
		Private Function VerifyUserAccess(ByRef appointments As MondoAppointmentItemList, ByVal StartDate As String, ByVal EndDate As String, Optional ByVal sFolderPath As String = "Calendar", Optional ByVal sSharedItems As String = "", Optional bAddClientItems As Boolean = True) As Boolean
			Dim oTimeZone As InteropTimeZoneInfo
			Dim oMyCulture As System.Globalization.CultureInfo
			Dim bReturnValue As Boolean = True
			If appointments Is Nothing Then
				appointments = New MondoAppointmentItemList
			End If
			
			' The culture is always en-US here, so AddFreeBusyItems parses the date strings the
			' same way for every folder.
			oMyCulture = Nothing
			
			If oMyCulture Is Nothing Then
				oMyCulture = New System.Globalization.CultureInfo("en-US")
			End If
			
			Dim sTimeZoneEntry As String = String.Empty
			' The selected user's zone is used for every folder, shared ones included. If the ID
			' does not resolve, oTimeZone is Nothing and AddFreeBusyItems falls back to each
			' mailbox's own zone.
			Using oMailbox As New Mailbox
				oMailbox.Postoffice = SelectedUser.Postoffice
				oMailbox.Mailbox = SelectedUser.Mailbox
				sTimeZoneEntry = oMailbox.GetTimeZone()
			End Using
			oTimeZone = modTimeZone.GetTimeZonebyID(sTimeZoneEntry)
			
			' Add the clients items
			If Not String.IsNullOrEmpty(SelectedUser.Mailbox) Then
				
				' With bAddClientItems False, only the shared folders are added.
				If bAddClientItems Then
					AddFreeBusyItems(appointments, SelectedUser.Postoffice, SelectedUser.Mailbox, StartDate, EndDate, sFolderPath, "", oTimeZone, oMyCulture)
				End If
				
				' Now add the shared items
				If Not String.IsNullOrEmpty(sSharedItems) Then
					Dim sSharedFolders() As String = Nothing
					Dim sSharedFolder As String
					Dim oFolderPath As ItemPathDetailsBase
					
					If Not String.IsNullOrEmpty(sSharedItems) Then
						' Entries are separated by "::", and each has the form "path|name", for
						' example "SF:po/box/Calendar|Team::other|Other".
						sSharedFolders = Split(sSharedItems, "::")
					End If
					
					If Not IsNothing(sSharedFolders) Then
						' We should grab permissions here.. to allow or disallow access..
						oSecurity.CurrentUser = SelectedUser.Mailbox
						oSecurity.CurrentPostoffice = SelectedUser.Postoffice
						Dim sSharedFolderName As String
						For Each sSharedFolder In sSharedFolders
							Try
								oFolderPath = Nothing
								' Backslashes are turned into slashes. A path starting with "SF:"
								' (in any case) is a full reference, one starting with "/" is
								' relative to the selected user's mailbox, and any other text is
								' passed with "Calendar" and the selected postoffice.
								Dim sFolderNameParsed As String = sSharedFolder.Split("|")(0).Replace("\", "/")
								
								If sFolderNameParsed.ToUpperInvariant.StartsWith("SF:") Then
									oFolderPath = New ItemPathDetailsBase(sFolderNameParsed)
								Else
									If sFolderNameParsed.StartsWith("/") Then
										oFolderPath = New ItemPathDetailsBase(sFolderNameParsed, SelectedUser.Mailbox, SelectedUser.Postoffice)
									Else
										oFolderPath = New ItemPathDetailsBase("Calendar", sFolderNameParsed, SelectedUser.Postoffice)
									End If
								End If
								
								sSharedFolderName = ""
								Try
									' The name could be anything and only available ONLY in this context is the top level name
									const iNAMEPOSITION As Integer = 1
									' The text after "|" is passed to AddFreeBusyItems as the
									' colour argument, so it ends up in each item's Color field. A
									' missing part raises an error, which is caught here and
									' leaves it empty.
									sSharedFolderName = sSharedFolder.Split("|")(iNAMEPOSITION)
								Catch ex As Exception
									sSharedFolderName = ""
								End Try
								
								' Folders without "R" access on their SF: identifier are skipped
								' silently. Each entry has its own Try, so one bad entry does not
								' stop the rest.
								Dim sFolderId As String = MailFolder.AppendRelativePath("SF:" + oFolderPath.Postoffice + "/" + oFolderPath.Mailbox, oFolderPath.RelativePath)
								If oSecurity.HasAccess(sFolderId, "R") Then
									Call AddFreeBusyItems(appointments, oFolderPath.Postoffice, oFolderPath.Mailbox, StartDate, EndDate, oFolderPath.RelativePath, sSharedFolderName, oTimeZone, oMyCulture)
								End If
							Catch ex As Exception
								
							End Try
						Next
					End If
				End If
			Else
				bReturnValue = False
			End If
			Return bReturnValue
		End Function
		
		''' <summary>
		''' Uses the application's configured cookie name, and falls back to the ASP.NET default
		''' "ASP.NET_SessionId" when the value is empty or cannot be read.
		''' </summary>
		Private Function GetSessionCookieName(oContext As HttpContext) As String
			Dim sCookieName As String
			Try
				sCookieName = oContext.Application("SessionCookieName")
				If String.IsNullOrEmpty(sCookieName) Then
					sCookieName = "ASP.NET_SessionId"
				End If
			Catch ex As Exception
				sCookieName = "ASP.NET_SessionId"
			End Try
			Return sCookieName
		End Function
		
	End Class
	
End Namespace
