' Serves an XML web endpoint in which each request names a command in Cmd and gets back an XML
' reply. Page_Load first answers sign-in, token and translation commands without a session. For
' all other commands it can log in from supplied credentials, and it then requires session
' credentials and checks the request against cached and session state. It resolves the target
' folder and dispatches either one command or a CRLF-separated batch. The handler methods below
' run after Page_Load has filled the shared fields they read: Cmd, oLanguageTokens, gUserName and
' gPostoffice. Each handler writes a reply opened by BaseElement.Header and closed by a literal
' </BASEELEMENT>.
Imports System.Xml
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports ARPDev.modStrings
Imports System.Math
Imports System.Data
Imports System.Xml.XPath
Imports System.Net.Mail
Imports CylaTia.Administration
Imports CylaTia.Administration.StoreUtilities
Imports CylaTia.Administration.Contacts
Imports CylaTia.Clients.Web
Imports System.Security.Cryptography
Imports System.Web.Security.AntiXss
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web.SessionState
Imports CylaTia.Administration.Utilities
Imports System.Net.Mime
Imports System.Net

Namespace Mondo

    Partial Public Class Request
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Each path through this method writes a complete reply or hands control to a dispatcher.
        ''' Failures come back as a TIMEOUT or VALUE header followed by &lt;/BASEELEMENT&gt;, rather
        ''' than as HTTP error codes.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            ' When two-factor authentication is allowed, view state is switched off for the page
            ' before any other work is done.
            If AllowTwoFactorAuthentication() Then
                Me.Page.EnableViewState = False
            End If

            Dim TimeLogTag As String
            ' The "N" format gives 32 hex digits with no hyphens.
            TimeLogTag = Guid.NewGuid.ToString("N")
            Dim iErr As Long


            ' Cmd is a page field, not a local, because the handler methods read it to build their
            ' reply headers.
            Cmd = MyValue("Cmd", "", SessionValidation.ArgumentShape.GenericString)
            ' The content type is set before anything is written, so every branch, including the
            ' error and timeout replies, goes out as XML.
            Response.ContentType = "text/xml"

            ' Request validation
            ValidateShape(Cmd)

            ' Sign-in, token and translation requests are answered before any session is needed.
            If Cmd = "LOGIN" OrElse Cmd = "TOKEN-VERIFY" OrElse Cmd = "GET-TRANSLATIONS" Then
                ' Language tokens are built from the session language even with no signed-in user,
                ' so ProcessRequest can translate its replies.
                oLanguageTokens = New LanguageTokens("Webmail", Session("lang"))
                oLanguageTokens.LanguageManager = Application("LanguageManager")
                ProcessRequest(Cmd)
                ' Leaving here skips the credential login, the session checks and the folder
                ' resolution below for these three commands.
                Exit Sub
            End If

            Dim Username As String
            Dim Password As String

            ' Supplying credentials lets a client sign in and run a command in one call. If either
            ' value is empty this step is skipped and the existing session is relied on.
            Username = MyValue("Username", "", SessionValidation.ArgumentShape.Email)
            Password = MyValue("Password", "", SessionValidation.ArgumentShape.Password)

            If Len(Username) > 0 And Len(Password) > 0 Then
                ' Any result from do_Login other than 1 counts as a failed sign-in.
                If do_Login(Username, Password) <> 1 Then
                    Response.Write(WebRequest.BaseElement.Header(Cmd, "VALUE") + vbCrLf)
                    Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR>" & vbCrLf)
                    Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                    Response.Write("<ERRORDETAILS>Invalid Username or Password</ERRORDETAILS>" & vbCrLf)
                    Response.Write("</ERROR>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")

                    ' Clearing the stored credentials means later requests on this session also
                    ' fail the session check below, until a new login succeeds.
                    Session("AUTH_USERNAME") = ""
                    Session("AUTH_PASSWORD") = ""

                    ' Response.End stops the request, so no command runs after a failed login.
                    Response.End()
                End If
            End If

            ' A session counts as signed in only when both AUTH_USERNAME and AUTH_PASSWORD are
            ' non-empty; otherwise the final Else replies with TIMEOUT. The values are copied into
            ' page fields that the handlers use, for example gUserName and gPostoffice in
            ' GetAutoSignature and SetAutoResponse.
            If Len(Session("AUTH_USERNAME")) > 0 And Len(Session("AUTH_PASSWORD")) > 0 Then
                Me.gUserName = Session("AUTH_USERNAME")
                gPostoffice = Session("AUTH_ACCOUNT")
                Me.gPassword = Session("AUTH_PASSWORD")
                Me.gLanguage = Session("lang")

                ' Request and Cache are attached before LoadFromCache, which uses them to load the
                ' state stored under this session's key.
                oWebRequest.Request = Request
                oWebRequest.Cache = Cache

                iErr = oWebRequest.LoadFromCache(SessionKey(Context))
                ' The reply is TIMEOUT only when the cache load returned 0 and the session also
                ' holds neither an account nor a user name; both conditions must hold.
                If iErr = 0 AndAlso (Len(CStr(Session("AUTH_ACCOUNT"))) = 0 And Len(CStr(Session("AUTH_USERNAME"))) = 0) Then
                    Response.Write(WebRequest.BaseElement.Header(Cmd, "TIMEOUT") + vbCrLf)
                    Response.Write("</BASEELEMENT>")
                    Exit Sub
                End If

                ' The request is checked against the session's ME_SID value. On failure the same
                ' TIMEOUT reply is sent and Response.End ends the request.
                If WebRequest.RequestValidationFailed(Request, CStr(Session("ME_SID"))) Then
                    Response.Write(WebRequest.BaseElement.Header(Cmd, "TIMEOUT") + vbCrLf)
                    Response.Write("</BASEELEMENT>")
                    Response.End()
                    Exit Sub
                End If

                ' Response and Application are attached only after validation passes.
                ' UpdateFromSession then refreshes the shared request object from session state.
                oWebRequest.Request = Request
                oWebRequest.Response = Response
                oWebRequest.Application = Application
                oWebRequest.UpdateFromSession(Session)

                ' The tokens are rebuilt and also handed to oWebRequest, so the page and the
                ' request object translate from the same language source.
                oLanguageTokens = New LanguageTokens("Webmail", Session("lang"))
                oLanguageTokens.LanguageManager = Application("LanguageManager")
                oWebRequest.oLanguageTokens = oLanguageTokens

                ' The Browser argument is turned into a number through SafeStringToLong and stored
                ' for use by the command handlers.
                Me.gClientBrowserType = SafeStringToLong(MyValue("Browser", Nothing, SessionValidation.ArgumentShape.Generic))

                Dim URI As String = MyValue("URI", Nothing, SessionValidation.ArgumentShape.Generic)
                ' A URI argument takes precedence over Folder. A URI starting with "SF:", in any
                ' letter case, is resolved through Security.GetResourceFromURI; any other URI is
                ' used as given.
                If Not String.IsNullOrEmpty(URI) Then
                    'we have been passed a URI
                    If URI.ToUpperInvariant.StartsWith("SF:") Then
                        'An email-plugin generated link
                        RelativeFolderPath = Replace(Security.GetResourceFromURI(URI), "/", "\")
                    Else
                        ' Forward slashes become backslashes, so "Inbox/Work" becomes
                        ' "Inbox\Work".
                        RelativeFolderPath = Replace(URI, "/", "\")
                    End If
                Else
                    'no URI - try to get the folder relative to the current mailbox
                    RelativeFolderPath = MyValue("Folder", "", SessionValidation.ArgumentShape.ReverseRFC)

                    If RelativeFolderPath <> "" Then
                        RelativeFolderPath = Replace(RelativeFolderPath, "/", "\")
                    Else
                        ' With neither a URI nor a Folder argument, the mailbox root "\" is used.
                        RelativeFolderPath = "\"
                    End If
                End If

                ' This guards against a Nothing path, for example from GetResourceFromURI, so the
                ' Contains call on the next line cannot throw.
                If String.IsNullOrEmpty(RelativeFolderPath) Then RelativeFolderPath = ""
                ' Any path containing ".." is emptied, so "Inbox\..\Other" becomes "" and cannot
                ' step up to a parent folder.
                If RelativeFolderPath.Contains("..") Then RelativeFolderPath = ""

                ' Requests are logged only when the debug-mode app setting is non-empty. POST
                ' requests also log Cmd, because posted arguments do not appear in RawUrl.
                If ConfigurationManager.AppSettings("CylaTia_DebugMode") <> "" Then
                    If Request.RequestType = "POST" Then
                        LogErrorString("Request.RawUrl=" & Request.RawUrl & "[PostData::Cmd=" & Cmd & "]")
                    Else
                        LogErrorString("Request.RawUrl=" & Request.RawUrl)
                    End If
                End If

                If Cmd = "BATCH" Then

                    ' Buffering is turned off so each element's output goes to the client as it is
                    ' produced, not after the whole batch finishes.
                    Response.Buffer = False
                    'We have been passed a batch of requests
                    Dim CmdArray() As String
                    Dim index As Long

                    ' The Batch argument holds one command per line. For example, three
                    ' CRLF-separated lines give LENGTH="3" in the opening BATCH tag.
                    CmdArray = Split(SessionValidation.ParseArgument(Request, "Batch", SessionValidation.ArgumentShape.Batch, "", True), vbCrLf)

                    index = 0
                    Try
                        ' Sanity check
                        Response.Write("<BATCH SCHEMA=""RESULTS"" METHOD=""BATCH"" LENGTH=""" + CStr(CmdArray.Length) & """>" & vbCrLf)
                        For index = 0 To CmdArray.Length - 1
                            ' Cmd is read again after each ProcessBatchElement call and overwrites
                            ' the field, so ProcessCommand and the handlers it calls see this
                            ' element's command. Elements with no Cmd are skipped.
                            ProcessBatchElement(CmdArray(index))

                            Cmd = MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Batch)
                            If Not String.IsNullOrEmpty(Cmd) Then

                                'For the batch command, make sure we add the ME_VALIDATIONTOKEN value in case a subsequent
                                'command in the batch makes a save post
                                PageVars.Add(SessionValidation.ParseArgument(Request, "ME_VALIDATIONTOKEN", SessionValidation.ArgumentShape.Generic, "", True), "ME_VALIDATIONTOKEN")
                                ProcessCommand()
                            End If

                        Next

                        ' The closing tag is written only if every element finished without an
                        ' exception.
                        Response.Write("</BATCH>")

                    Catch ex As Exception

                        ' An exception from any element ends the loop, so the remaining elements
                        ' are not run. It is logged rather than rethrown.
                        LogException(ex)

                    End Try

                    ' CompleteBatch runs whether the loop finished or stopped on an exception.
                    CompleteBatch()

                Else
                    ProcessCommand()
                End If

            Else
                ' With no session credentials, the reply is TIMEOUT followed by the closing tag.
                Response.Write(WebRequest.BaseElement.Header(Cmd, "TIMEOUT") + vbCrLf)
                Response.Write("</BASEELEMENT>")
            End If

        End Sub


        ''' <summary>
        ''' Runs the checks in this order: both fields present, new password different from current,
        ''' session user found, change permitted, valid characters, server policy when it is
        ''' enabled, and finally re-verification of the current password. Only after all of them
        ''' does it edit the login. The reply carries RETURNVALUE 1, or 0 with ERRORDETAILS.
        ''' </summary>
        Public Sub ChangePassword()

            Dim Password As String
            Dim NewPassword As String
            Dim iRetVal As Integer
            Dim Status As Integer
            Dim Rights As String = ""
            Dim Description As String = ""
            Dim ErrorDetails As String

            Password = MyValue("Password", Nothing, SessionValidation.ArgumentShape.Password)
            NewPassword = MyValue("NewPassword", Nothing, SessionValidation.ArgumentShape.Password)

            ' iRetVal starts at 1 and each failed check sets it to 0. Later steps run only while
            ' it is still 1.
            iRetVal = 1
            ErrorDetails = ""

            If String.IsNullOrEmpty(Password) Or String.IsNullOrEmpty(NewPassword) Then
                ErrorDetails = "Passwords cannot be blank"
                iRetVal = 0
            ElseIf Password = NewPassword Then
                ErrorDetails = oLanguageTokens.GetTokenValue("[ME_TXT-PasswordChangeForbidden]", True) + " (New password cannot match a previous password)"
                iRetVal = 0
            Else
                ' Get User Email Address/Password from Session
                Using maeLogin = New CylaTia.Login()
                    ' The lookup uses the full "user@account" login name, and the -1 and empty
                    ' values act as placeholders. GetLogin fills in the current Status, Rights and
                    ' Description, which the edit below writes back unchanged.
                    maeLogin.Account = CStr(Session.Item("AUTH_ACCOUNT"))
                    maeLogin.UserName = Session.Item("AUTH_USERNAME") & "@" & Session.Item("AUTH_ACCOUNT")
                    maeLogin.LastAttempt = -1
                    maeLogin.LastSuccessfulLogin = -1
                    maeLogin.LoginAttempts = -1
                    maeLogin.Password = ""
                    maeLogin.Rights = ""
                    maeLogin.Status = -1

                    If maeLogin.GetLogin() Then
                        Status = maeLogin.Status
                        Rights = maeLogin.Rights
                        Description = maeLogin.Description
                    Else
                        iRetVal = 0
                        ErrorDetails = "Hmmm.... strangely we do not know who you are!"
                    End If

                    If iRetVal = 1 Then
                        ' Check SMTPAllowPasswordChange
                        If Options.CanChangePassword(CStr(Session.Item("POSTOFFICE")), CStr(Session.Item("AUTH_USERNAME"))) = True Then
                            ' Check password for invalid chars
                            If CylaTia.Login.IsValidPassword(NewPassword) = True Then

                                ' Check password against policy
                                Dim oPasswordPolicy As New PasswordPolicy
                                Dim ViolatedPolicies As PasswordPolicy.PasswordPolicyViolations

                                oPasswordPolicy.Load()

                                ViolatedPolicies = Nothing
                                'If there is a password policy on the server - preform password checking
                                If PasswordPolicy.PasswordPolicyStatus = True Then
                                    ViolatedPolicies = oPasswordPolicy.ValidatePasswordPolicy(NewPassword, CStr(Session.Item("POSTOFFICE")), CStr(Session.Item("AUTH_USERNAME")))
                                End If

                                If ViolatedPolicies Is Nothing OrElse ViolatedPolicies.Count <= 0 Then
                                    Using verifyLogin = New CylaTia.Login()
                                        verifyLogin.Account = CStr(Session.Item("AUTH_ACCOUNT"))
                                        verifyLogin.LastAttempt = -1
                                        verifyLogin.LastSuccessfulLogin = -1
                                        verifyLogin.LoginAttempts = -1
                                        verifyLogin.Rights = ""
                                        verifyLogin.Status = -1
                                        verifyLogin.UserName = Session.Item("AUTH_USERNAME") & "@" & Session.Item("AUTH_ACCOUNT")
                                        If Len(Password) > 0 Then
                                            verifyLogin.Password = Password
                                        Else
                                            verifyLogin.Password = "01pwddoesnotmatchany01"
                                        End If

                                        ' A successful GetLogin with the current password supplied
                                        ' serves as proof of that password. On failure the reply
                                        ' says the old password was probably wrong.
                                        If verifyLogin.GetLogin Then
                                            ' Password verified, lets update
                                            Dim sLoginName, sPassword As String
                                            Dim iStatus As Integer
                                            Dim sAccount, sDescription As String

                                            Dim iSuspended As Integer
                                            Dim iLoginAttempts, iLastLogin As Integer
                                            Dim sMBRights As String

                                            sLoginName = Session.Item("AUTH_USERNAME") & "@" & Session.Item("AUTH_ACCOUNT")
                                            iStatus = Status
                                            sPassword = NewPassword
                                            sAccount = Session.Item("AUTH_ACCOUNT")
                                            sDescription = Description

                                            ' The edit resets the suspension flag, the
                                            ' login-attempt count and the last-login value to 0.
                                            ' It keeps the status, description and rights read
                                            ' earlier.
                                            iSuspended = 0
                                            iLoginAttempts = 0
                                            iLastLogin = 0
                                            sMBRights = Rights

                                            Try
                                                iRetVal = verifyLogin.EditLogin(sLoginName, iStatus, sPassword, sAccount, sDescription,
                                                                            iSuspended, iLoginAttempts, iLastLogin, sMBRights)

                                                ' Check database success
                                                If iRetVal <> 1 Then
                                                    ErrorDetails = oLanguageTokens.GetTokenValue("[ME_TXT-Wecouldnotupdatebecausetheaccountcouldnotbefound.]", True)
                                                Else
                                                    'Set the last change of password time
                                                    Using MBox = New CylaTia.Administration.Mailbox()
                                                        MBox.Postoffice = CStr(Session.Item("AUTH_ACCOUNT"))
                                                        MBox.MailboxName = CStr(Session.Item("AUTH_USERNAME"))
                                                        ' A successful change clears MustChangePassword and
                                                        ' records the change time in UTC in
                                                        ' "yyyyMMddTHH:mm:ss" form.
                                                        MBox.SetMailboxStringValue("MustChangePassword", "0")
                                                        MBox.SetMailboxStringValue("LastUserChangePassword", DateTime.UtcNow.ToString("yyyyMMddTHH:mm:ss"))
                                                    End Using
                                                End If


                                            Catch ex As Exception

                                                LogException(ex)

                                                ' The message combines two translated phrases,
                                                ' Err.Number and the "user@account" name, and
                                                ' iRetVal becomes 0.
                                                ErrorDetails = oLanguageTokens.GetTokenValue("[ME_TXT-Error(EditLogin)]", True) & ": " & CStr(Err.Number) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-Anerroroccuredchangingthepasswordof]", True) & " [" & Session.Item("AUTH_USERNAME") & "@" & Session.Item("AUTH_ACCOUNT") & "]."
                                                iRetVal = 0
                                            End Try
                                        Else
                                            ErrorDetails = oLanguageTokens.GetTokenValue("[ME_TXT-Wecouldnotupdatebecausetheoldpasswordwasprobablywrong.]", True)
                                            iRetVal = 0
                                        End If
                                    End Using
                                Else
                                    ErrorDetails = oLanguageTokens.GetTokenValue("[ME_TXT-Thepassworddoesnotmeetserverpolicy]", True)
                                    Dim ViolatedPolicyName As String = ""

                                    ' Violation names are joined with ", ". For example, two
                                    ' reasons X and Y give "Reasons: (X, Y)" after two blank
                                    ' lines.
                                    For Each policyEnum In ViolatedPolicies
                                        If String.IsNullOrEmpty(ViolatedPolicyName) = False Then
                                            ViolatedPolicyName += ", "
                                        End If

                                        ViolatedPolicyName += [Enum].GetName(GetType(PasswordPolicy.PasswordPolicyReason), policyEnum)
                                    Next

                                    ErrorDetails += vbCrLf & vbCrLf & "Reasons: (" & ViolatedPolicyName & ")"

                                    iRetVal = 0
                                End If

                            Else
                                ErrorDetails = oLanguageTokens.GetTokenValue("[ME_TXT-PasswordContainsInvalidCharacters]", True)
                                iRetVal = 0
                            End If

                        Else
                            iRetVal = 0
                            ErrorDetails = "Password change not permitted to this user"
                        End If
                    End If
                End Using
            End If

            ' ErrorDetails is written only when iRetVal is not 1.
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") + vbCrLf)
            Response.Write("<RETURNVALUE>" + CStr(iRetVal) + "</RETURNVALUE>")
            If iRetVal <> 1 Then
                Response.Write("<ERRORDETAILS>" + ErrorDetails + "</ERRORDETAILS>")
            End If
            Response.Write("</BASEELEMENT>")

        End Sub


        ''' <summary>
        ''' Reads the session mailbox's auto-responder status, subject and contents. ENABLED is 1 or
        ''' 0 from the status, while RETURNVALUE is always 1. Here strEnabled ends up holding the
        ''' subject and aSubject the body. Their initial values are always replaced before anything
        ''' is written.
        ''' </summary>
        Public Sub GetAutoResponse()

            Dim iReturnVal = 1

            Dim strEnabled = "away"
            Dim aSubject = "Gone fishing"
            Dim h As Mailbox
            h = New Mailbox

            h.Postoffice = CStr(Session.Item("AUTH_ACCOUNT"))
            h.Mailbox = Session.Item("AUTH_USERNAME")

            If h.GetAutoResponderStatus() = True Then
                iReturnVal = 1
            Else
                iReturnVal = 0
            End If

            strEnabled = h.GetAutoResponderSubject()

            aSubject = h.GetAutoResponderContents()
            ' Mailbox is released with an explicit Dispose because it is not created in a Using
            ' block. If a getter throws, this line is not reached.
            h.Dispose()
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") + vbCrLf)
            Response.Write("<RETURNVALUE>1</RETURNVALUE>")
            Response.Write("<ENABLED>" + CStr(iReturnVal) + "</ENABLED>")
            ' Subject and body are wrapped with WebRequest.CDATA so their text is not parsed as
            ' XML markup.
            Response.Write("<SUBJECT>" + WebRequest.CDATA(strEnabled) + "</SUBJECT>")
            Response.Write("<BODY>" + WebRequest.CDATA(aSubject) + "</BODY>")
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' oSO is passed through to GetSystemOption when it looks up the display name.
        ''' </summary>
        Public Sub SetAutoResponse(Optional ByVal oSO As SystemOption = Nothing)

            ' Enabled is converted to Integer when assigned. Only the value 1 switches the
            ' responder on; any other number switches it off.
            Dim strEnabled As Integer = MyValue("Enabled", Nothing, SessionValidation.ArgumentShape.Batch) ' away|on|ooo
            Dim aSubject As String = MyValue("Subject", "", SessionValidation.ArgumentShape.Generic)
            Dim aBody As String = MyValue("Body", Nothing, SessionValidation.ArgumentShape.Batch)
            Dim iRetVal = 1
            Dim strReturnError = ""

            ' If the user may not configure the auto-responder, the mailbox is left untouched and
            ' only the error reply is written.
            If Options.CanConfigureAutoResponder(CStr(Session.Item("POSTOFFICE")), CStr(Session.Item("AUTH_USERNAME"))) = False Then
                iRetVal = 0
                strReturnError = "Configuring of auto response not permitted to this user"
            Else
                Dim autoResponseText As String

                Dim h = New Mailbox
                h.Postoffice = CStr(Session.Item("AUTH_ACCOUNT"))
                h.Mailbox = Session.Item("AUTH_USERNAME")

                ' The sender is the user's reply address. When a display name is set, it appears
                ' in quotes, as in From: "Name" <address>.
                Dim aFromAddress As String = Options.GetReplyAddress(gPostoffice, gUserName)
                Dim DisplayName As String = SystemOption.GetSystemOption(SystemOption.SystemOptionType.OPTION_CORP, gPostoffice & "/" & gUserName, "DisplayName", "", "", oSO)

                If Len(DisplayName) = 0 Then
                    autoResponseText = "From: " & aFromAddress
                Else
                    autoResponseText = "From: """ & DisplayName & """ <" & aFromAddress & ">"
                End If

                ' The subject is MIME-encoded as UTF-8 so non-ASCII text survives in the header.
                ' The header lines are joined with CRLF.
                autoResponseText += vbCrLf & "Subject: " & ARPDev.TransferEncoding.EncodeMIMEHeader(aSubject, "UTF-8", False, False)

                autoResponseText += vbCrLf & "Reply-To: <" & aFromAddress & ">"


                ' The header block and the body are stored separately. The enabled flag is set
                ' after the contents, in a separate call.
                h.SetAutoResponderContents(autoResponseText, aBody)

                If strEnabled = 1 Then
                    h.SetAutoResponderStatus(True)
                Else
                    h.SetAutoResponderStatus(False)
                End If
                h.Dispose()
                iRetVal = 1
            End If

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") + vbCrLf)
            Response.Write("<RETURNVALUE>" + CStr(iRetVal) + "</RETURNVALUE>")
            If iRetVal <> 1 Then
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(strReturnError) & "</ERROR_DESCRIPTION>")
            End If
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Reads the session mailbox's signature. HTML is kept only when HTMLFormat is "1";
        ''' otherwise tags are removed with StripTags before the reply is written.
        ''' </summary>
        Public Sub GetAutoSignature()
            Dim Signature As String = String.Empty
            Using oMailbox As New Mailbox
                oMailbox.Postoffice = gPostoffice
                oMailbox.Mailbox = gUserName
                Signature = oMailbox.GetSignature(gPostoffice, gUserName)
            End Using

            Dim retainHTML As Boolean = (MyValue("HTMLFormat", Nothing, SessionValidation.ArgumentShape.GenericInteger) = "1")

            If Not retainHTML Then Signature = StripTags(Signature, True)

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
            'TO PREVENT SOME WIERD xml write ERROR WITH LINUX
            'use cdata
            Response.Write("<SIGNATURE>" + WebRequest.CDATA(Signature) + "</SIGNATURE>")

            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Expects XML such as
        ''' &lt;options&gt;&lt;option&gt;&lt;name&gt;displayname&lt;/name&gt;&lt;value&gt;Sales&lt;/value&gt;&lt;/option&gt;&lt;/options&gt;.
        ''' Each option is applied as soon as it is read, so an early exit or exception leaves the
        ''' earlier options already saved.
        ''' </summary>
        Public Sub SetMailboxOptions()

            ' The header is written before the Try block, so every path, including the exception
            ' path, only needs to add RETURNVALUE and the closing tag.
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") + vbCrLf)

            Try

                Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
                Dim optionsXML As String = MyValue("Options", Nothing, SessionValidation.ArgumentShape.Batch)

                '— We create a MemoryStream whose contents consists of our perfectly valid XML string, 
                'and then decelare an XmlReaderSettings object to validate a well-formed XML.
                Dim xmlData() As Byte = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(optionsXML)
                Dim xmlStream As IO.MemoryStream = New IO.MemoryStream(xmlData)

                Dim myXmlReaderSettings As New System.Xml.XmlReaderSettings
                ' With no resolver, DTDs prohibited and entity expansion capped at 6000
                ' characters, the parser will not fetch external resources or expand large entity
                ' trees.
                myXmlReaderSettings.XmlResolver = Nothing
                myXmlReaderSettings.ProhibitDtd = True
                myXmlReaderSettings.MaxCharactersFromEntities = 6000
                Dim myXmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(xmlStream, myXmlReaderSettings)
                xmlDoc.Load(myXmlReader)

                Dim oOptionsNode As XmlNode
                Dim nameNode As XmlNode
                Dim valueNode As XmlNode

                ' "//option" matches option elements at any depth. An option without both a name
                ' child and a value child is skipped without error.
                For Each oOptionsNode In xmlDoc.SelectNodes("//option")

                    nameNode = oOptionsNode.SelectSingleNode("name")
                    valueNode = oOptionsNode.SelectSingleNode("value")

                    If nameNode Is Nothing = False And valueNode Is Nothing = False Then

                        Dim optionName As String = nameNode.InnerText
                        Dim optionValue As String = valueNode.InnerText

                        ' Names are trimmed and lower-cased before being looked up in
                        ' AllMailboxOptions. An unknown name stops the request with RETURNVALUE 0,
                        ' after any earlier options have been applied.
                        Dim mailboxOptionIndex As Integer = Array.IndexOf(AllMailboxOptions, optionName.ToLowerInvariant.Trim())
                        If mailboxOptionIndex < 0 Then
                            ' only known options may be set.
                            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                            Response.Write("</BASEELEMENT>")
                            Exit Sub
                        End If

                        Select Case optionName.ToLowerInvariant.Trim()

                            Case "displayname"
                                Using mBox As New Mailbox
                                    ' The display name goes to SelectedUser's mailbox, not
                                    ' directly to the session user, after invalid characters are
                                    ' stripped. The postoffice root path is taken from the session
                                    ' when it is set.
                                    mBox.Mailbox = SelectedUser.Mailbox
                                    mBox.Postoffice = SelectedUser.Postoffice
                                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                                        mBox.PostofficeRootPath = CStr(Session.Item("POSTOFFICE_ROOT_PATH"))
                                    End If

                                    mBox.SetDisplayName(StripInvalidDisplayNameCharacters(optionValue))
                                End Using

                            Case "usedesktopwebmail"
                                Dim deviceTypeCookie As HttpCookie = Response.Cookies("MEWebMail-DeviceType")
                                ' A value of "0" expires the device-type cookie. Any other value
                                ' adds DeviceType=Desktop to it, creating and adding the cookie
                                ' when none is found.
                                If optionValue = "0" Then
                                    If deviceTypeCookie IsNot Nothing Then deviceTypeCookie.Expires = DateTime.Now ' delete cookie
                                Else
                                    If deviceTypeCookie Is Nothing Then
                                        deviceTypeCookie = New HttpCookie("MEWebMail-DeviceType")
                                        Response.Cookies.Add(deviceTypeCookie)
                                    End If
                                    deviceTypeCookie.Values.Add("DeviceType", "Desktop")
                                End If

                            Case "mailbox-dropeventstatus", _
                                 "mailbox-dropevent"
                                ' These names pass the AllMailboxOptions check but are refused
                                ' here. The thrown exception is logged by the Catch below, which
                                ' writes RETURNVALUE 0.
                                Throw New Exception("Option (" & optionName & ") can only be configured by a system administrator")

                            Case Else
                                ' Any other known option is stored as a system option of the
                                ' OPTION_CORP type, whose integer value is converted to a string.
                                ' It is keyed by SelectedUser as "postoffice/mailbox".
                                Dim corpID As String = CInt(SystemOption.SystemOptionType.OPTION_CORP)
                                Dim objectID As String = SelectedUser.Postoffice & "/" & SelectedUser.Mailbox
                                SystemOption.SetSystemOption(corpID, objectID, optionName, optionValue)

                        End Select

                    End If

                Next


                ' A result of 1 is written only after every option element has been processed.
                Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)

            Catch ex As Exception

                LogException(ex)
                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)

            End Try


            Response.Write("</BASEELEMENT>")

        End Sub


    End Class

End Namespace
