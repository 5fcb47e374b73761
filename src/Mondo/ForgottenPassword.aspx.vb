Imports System.IO
Imports CylaTia.Administration.RegistryAccess
Imports CylaTia.Administration
Imports CylaTia.Queues
Imports CylaTia.Messages
Imports ARPDev


Namespace Mondo
Partial Public Class ForgottenPassword
    Inherits SecurePage

    Protected WithEvents uscToken As uscLanguageToken
    Protected WithEvents UscStyleHeader As uscStyleHeader
    Protected WithEvents ScriptTranslationsArray As ScriptTranslationsArray
    Protected WithEvents ScriptsInclude As ScriptsInclude

    Protected WithEvents panelSecretQuestions As System.Web.UI.WebControls.Panel
    Protected WithEvents frmSecretQuestions As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtSecretQuestion1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSecretQuestion2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAnswer1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAnswer2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents panelMessage As System.Web.UI.WebControls.Panel
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents cellNewPassword As System.Web.UI.WebControls.TableCell
    Protected WithEvents txtNewPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents LinkBtn1 As System.Web.UI.WebControls.LinkButton


    ''' <summary>
    ''' Read from the mailbox option "WebMail-EnableSecretQuestions" on both the first-visit and
    ''' postback paths. CBool of the stored text decides it, and a missing option yields "False".
    ''' </summary>
    Public gAllowSecretQuestions As Boolean
    ''' <summary>
    ''' Holds the post office name for the current request. TooManyTries builds its option key from
    ''' gAccount and gUsername, so Page_Load sets both before it calls TooManyTries.
    ''' </summary>
    Public gAccount As String
    Public gUsername As String
    Dim oLanguageTokens As LanguageTokens

    ''' <summary>
    ''' Returns only the HTTP_HOST header. Page_Load passes it to Features.GetSitePostoffice to map
    ''' the site host to a post office.
    ''' </summary>
    Private Function GetPOAndUserName() As String
        Dim PostofficeName As String = Request.ServerVariables("HTTP_HOST")

        Return PostofficeName
    End Function

    ''' <summary>
    ''' Re-parses the "Username" argument with the EmailAddress shape; Page_Load does nothing at all
    ''' unless this yields a non-empty value. Page_Load separately reads the same argument with
    ''' shape None for splitting.
    ''' </summary>
    Public ReadOnly Property UsernameSupplied() As Boolean
        Get
            Return Not String.IsNullOrEmpty(ParseRequestArgument("Username", SessionValidation.ArgumentShape.EmailAddress, ""))
        End Get

    End Property

    Private Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    End Sub

    ''' <summary>
    ''' On first visit, shows the mailbox's two secret questions. On postback, checks the answers,
    ''' replaces the password, and either queues it by mail to the alternate address or shows it on
    ''' screen. Each wrong pair of answers counts as a failed attempt.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim oPerms As Options
        Dim lFoundUser As Long
        Dim bEmailAlternateAddress As Boolean
        Dim sNewPasswd As String
        Dim lNumSecretQuestionAttempts As Integer

        oPerms = New Options

        Dim sPostOfficeName As String
        sPostOfficeName = ""

        ' Supplies the localized text for every message this page shows, using the session's
        ' language.
        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), False)
        oLanguageTokens.LanguageManager = Application("LanguageManager")

        Dim sUsername As String = ParseRequestArgument("Username", SessionValidation.ArgumentShape.None, "")


        ' Without a username, neither panel is changed and the page renders as designed.
        If UsernameSupplied Then
            'if the username include @ sign than seperate island use them
            If sUsername.Contains("@") Then
                gUsername = sUsername.Split("@")(0)
                sPostOfficeName = sUsername.Split("@")(1)
            Else
                gUsername = sUsername
                ' With no "@", the post office comes from the site mapped to the request host,
                ' falling back to the default post office when that mapping is empty.
                Dim FullyQualifiedHostName As String = GetPOAndUserName()
                sPostOfficeName = Features.GetSitePostoffice(FullyQualifiedHostName)
                If sPostOfficeName.Length = 0 Then
                    sPostOfficeName = Postoffice.GetDefaultPostoffice
                End If
            End If

            gAccount = sPostOfficeName

            If Page.IsPostBack = False Then
                ' GetAccount returns 1 only when the login exists and its stored name matches the
                ' expected fully qualified name, ignoring case.
                lFoundUser = GetAccount(sUsername)
                If lFoundUser = 1 And sUsername.Length > 0 Then
                    ' Lockout is checked before the questions are revealed, so a locked mailbox
                    ' never shows them.
                    If TooManyTries() Then
                        DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-PasswordResetFeatureHasBeenDisabled]", True))
                        'Tells the user if the account is still locked and the timeperiod
                        Exit Sub
                    End If

                    gAllowSecretQuestions = CBool(SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-EnableSecretQuestions", "False", "", Nothing))

                    If gAllowSecretQuestions Then
                        panelSecretQuestions.Visible = True
                        ' Each stored question is passed through Options.WriteSetting, then
                        ' decoded as a MIME header, before it is shown in the read-only question
                        ' boxes.
                        txtSecretQuestion1.Text = TransferEncoding.DecodeMIMEHeader(Options.WriteSetting(Server, SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-SecretQuestion#1", "", "", Nothing)), "", False, False)
                        txtSecretQuestion2.Text = TransferEncoding.DecodeMIMEHeader(Options.WriteSetting(Server, SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-SecretQuestion#2", "", "", Nothing)), "", False, False)
                    Else
                        DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-PasswordResetFeatureNotAvailable]", True))
                    End If
                Else
                    If Len(sUsername) > 0 Then
                        DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-Thatusernameisnotvalid]", True))
                    End If
                End If
            Else
                ' Lockout and the enable flag are checked again on postback, because a third
                ' failure since the page was served disables both.
                If TooManyTries() Then
                    DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-PasswordResetFeatureHasBeenDisabled]", True))
                    Exit Sub
                End If

                gAllowSecretQuestions = CBool(SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-EnableSecretQuestions", "False", "", Nothing))

                If Not gAllowSecretQuestions Then
                    DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-PasswordResetFeatureNotAvailable]", True))
                    Exit Sub
                End If

                ' A blank answer returns without touching the attempt counter, so it does not
                ' count as a failure.
                If txtAnswer1.Text.Length = 0 Or txtAnswer2.Text.Length = 0 Then
                    DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-IncompleteData]", True))
                    Exit Sub

                    'return to the page, let the user try again to correct the mistake
                End If

                Dim bAnswer1IsCorect As Boolean
                ' Both sides are upper-cased with the invariant culture, so matching ignores case
                ' but not spaces or punctuation. The stored answer is MIME-header decoded first.
                bAnswer1IsCorect = (txtAnswer1.Text.ToUpperInvariant = TransferEncoding.DecodeMIMEHeader(SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-SecretAnswer#1", "", "", Nothing), "", False, False).ToUpperInvariant)

                Dim bAnswer2IsCorect As Boolean
                bAnswer2IsCorect = (txtAnswer2.Text.ToUpperInvariant = TransferEncoding.DecodeMIMEHeader(SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-SecretAnswer#2", "", "", Nothing), "", False, False).ToUpperInvariant)

                If (bAnswer1IsCorect = True) And (bAnswer2IsCorect = True) Then

                    bEmailAlternateAddress = CBool(SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-EnableAlternateEmail", "False", "", Nothing))

                    ' The new password is generated and written to username@postoffice before the
                    ' user is told anything.
                    sNewPasswd = RandomPassword(gUsername, sPostOfficeName)

                    AlterPassword(String.Concat(gUsername, "@", sPostOfficeName), sNewPasswd)

                    ' Zero is written back after the branch, clearing earlier failed attempts once
                    ' the answers are correct.
                    lNumSecretQuestionAttempts = 0


                    If bEmailAlternateAddress Then
                        ' This message is set first. If no template is found further down,
                        ' DisplayPassword replaces it with the on-screen error and password.
                        DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-Yourpasswordhasbeenemailedtoyouralternateaddress]", True))

                        Dim oMsgQ As New MessageQueue
                        Dim sTemplate As String = ""
                        Dim sTemplateDirectoryName As String = ""
                        Dim sToAddress As String = ""
                        Dim sFromAddress As String = ""
                        Dim mimeDateString As String
                        Dim sConfigDir As String = ""
                        Dim oMessage As MailMessage
                        Dim sMessageID As String = ""

                        ' One formatted time, using the session's "offset", fills both the DATE
                        ' and CHANGEREQUESTDATE tags.
                        mimeDateString = Common.FormatUserMailTime(System.DateTime.Now, gUsername, sPostOfficeName, Session("offset"))
                        oMessage = New MailMessage
                        sToAddress = SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-AlternateEmail", "", "", Nothing)
                        sFromAddress = CylaTia.Administration.Mailbox.GetDefaultSender(sPostOfficeName, gUsername, 0)

                        sConfigDir = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")


                        Dim bSystemTemplateAvailable As Boolean = True

                        ' Template lookup order: first the post office's own PWD-RESET.TXT, then
                        ' the shared one directly under Postoffices. If neither exists, the
                        ' password is shown on screen instead of mailed.
                        sTemplateDirectoryName = sConfigDir + "\Postoffices\" + sPostOfficeName + "\PWD-RESET.TXT"

                        If File.Exists(sTemplateDirectoryName) = False Then
                            sTemplateDirectoryName = sConfigDir + "\Postoffices\PWD-RESET.TXT"

                            If File.Exists(sTemplateDirectoryName) = False Then
                                bSystemTemplateAvailable = False

                            End If
                        End If

                        If bSystemTemplateAvailable Then
                            ' The message ID names the message file under SF\Inbound\Messages and
                            ' is also passed to the queue file, which ties the two together.
                            sMessageID = MailMessage.GetUniqueMessageID

                            ' Each row is {value, tag name}; GenerateNewPasswordMessageBody wraps
                            ' column 0 in an element named by column 1.
                            Dim multipleReplacements(,) As String = {{sToAddress, "TOADDRESS"},
                                                                     {sFromAddress, "SENDERADDRESS"},
                                                                     {"Password Reset", "SUBJECT"},
                                                                     {mimeDateString, "DATE"},
                                                                     {sMessageID, "MESSAGEID"},
                                                                     {mimeDateString, "CHANGEREQUESTDATE"},
                                                                     {sNewPasswd, "NEWPASSWD"}
                                                                     }

                            sTemplate = GenerateNewPasswordMessageBody(multipleReplacements)
                            oMsgQ.CreateMessageFromTemplate(sTemplateDirectoryName, Common.GetConnectorRootDirectory() & "\SF\Inbound\Messages\" & sMessageID, sTemplate)
                            ' Addresses are wrapped as "[SMTP:address]" for the queue file in the
                            ' SF\Inbound folder.
                            oMsgQ.CreateQueueFile(Common.GetConnectorRootDirectory() & "\SF\Inbound", "[SMTP:" & sFromAddress & "]", "[SMTP:" & sToAddress & "]", sMessageID)
                        Else 'send password on screen
                            DisplayPassword(sNewPasswd, oLanguageTokens.GetTokenValue("[ME_TXT-ErrorSendingPasswordToAlternateAccount]", True) & vbCr & vbCr & oLanguageTokens.GetTokenValue("[ME_TXT-Yournewpasswordis]", True) & ": ")
                        End If

                    Else
                        'send password on screen
                        DisplayPassword(sNewPasswd, oLanguageTokens.GetTokenValue("[ME_TXT-Yournewpasswordis]", True) & ": ")
                    End If
                Else
                    DisplayMessage(oLanguageTokens.GetTokenValue("[ME_TXT-Oneormoreofyouranswerswerewrong]", True))


                    ' The stored counter is read as text and incremented. If conversion throws,
                    ' lNumSecretQuestionAttempts stays at its initial 0 and zero is written back.
                    Dim sTempNumSecretQuestionAttempts As String = SystemOption.GetSystemOption("2", sPostOfficeName & "/" & gUsername, "WebMail-NumSecretQuestionAttempts", "0", "", Nothing)

                    Try
                        lNumSecretQuestionAttempts = 1 + CLng(sTempNumSecretQuestionAttempts)
                    Catch ex As Exception
                        'do nothing here accept 0 if error ocurred during CInt conversation
                    End Try

                    ' Example: a stored "2" becomes 3 here, so secret questions are switched off
                    ' for the mailbox. TooManyTries reports true from then on, because both use
                    ' the same limit of 3.
                    If lNumSecretQuestionAttempts >= 3 Then
                        SystemOption.SetSystemOption(2, sPostOfficeName & "/" & gUsername, "WebMail-EnableSecretQuestions", False, "")
                    End If


                End If

                ' Written on both the success path (0) and the failure path (the incremented
                ' count).
                SystemOption.SetSystemOption(2, sPostOfficeName & "/" & gUsername, "WebMail-NumSecretQuestionAttempts", lNumSecretQuestionAttempts, "")


            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds one element per row. A 7-by-2 array has Length 14, so the loop runs rows 0 to 6.
    ''' Example: {"Password Reset", "SUBJECT"} becomes "&lt;SUBJECT&gt;Password
    ''' Reset&lt;/SUBJECT&gt;". The array is assumed to have exactly two columns.
    ''' </summary>
    Private Function GenerateNewPasswordMessageBody(ByRef multipleReplacements(,) As String) As String
        Dim newPasswordBody As String = ""

        Dim templateCount As Integer = 0

        For templateCount = 0 To CInt(multipleReplacements.Length / 2 - 1)
            newPasswordBody &= "<" & multipleReplacements(templateCount, 1) & ">" & multipleReplacements(templateCount, 0) & "</" & multipleReplacements(templateCount, 1) & ">"
        Next

        Return newPasswordBody

    End Function


    ''' <summary>
    ''' Delegates to the shared utility, passing an empty string as its third argument.
    ''' </summary>
    Private Function RandomPassword(ByVal sUsername As String, ByVal sPostOfficeName As String) As String
        Dim oAuth As String

        oAuth = CylaTia.Web.Utilities.RandomPassword(sUsername, sPostOfficeName, "")
        Return oAuth
    End Function

    ''' <summary>
    ''' Hides the questions panel and shows the message panel. Every outcome of Page_Load ends here,
    ''' directly or through DisplayPassword.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String)
        panelSecretQuestions.Visible = False
        panelMessage.Visible = True
        lblMessage.Text = message
    End Sub


    ''' <summary>
    ''' Returns 0 when the login cannot be loaded; otherwise returns EditLogin's result. The fields
    ''' left on oLogin after GetLogin are passed back, with only the password argument replaced.
    ''' </summary>
    Private Function AlterPassword(ByVal sUserName As String, ByVal sPassword As String) As Long
        Dim oLogin As CylaTia.Login
        Dim lResult As Long
        ' Used only when the name has no "@". Page_Load always passes username@postoffice, so the
        ' first branch is taken from there.
        Dim sPostOfficeName As String = Features.GetSitePostoffice(Request.ServerVariables("HTTP_HOST"))

        oLogin = New CylaTia.Login

        If sUserName.Contains("@") Then
            oLogin.UserName = sUserName
        ElseIf Len(sPostOfficeName) > 0 Then
            oLogin.UserName = sUserName & "@" & sPostOfficeName
        Else
            oLogin.UserName = sUserName
        End If

        ' The fields are blanked and Status set to 1 before GetLogin, matching the setup in
        ' GetAccount.
        oLogin.Password = ""
        oLogin.Description = ""
        oLogin.Account = ""
        oLogin.Rights = ""
        oLogin.Status = 1

        If (oLogin.GetLogin() = 1) Then
            lResult = oLogin.EditLogin(oLogin.UserName, _
                                       oLogin.Status, _
                                       sPassword, _
                                       oLogin.Account, _
                                       oLogin.Description, _
                                       oLogin.LoginAttempts, _
                                       oLogin.LastAttempt, _
                                       oLogin.LastSuccessfulLogin, _
                                       oLogin.Rights)
        Else
            lResult = 0
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Returns 0 for an empty name, a missing login, a stored name that differs from the expected
    ''' name other than by case, or an empty stored name. Otherwise it returns GetLogin's result.
    ''' </summary>
    Private Function GetAccount(ByVal sUsername As String) As Integer
        Dim lResult As Long
        Dim oLogin As CylaTia.Login
        Dim sPostOfficeName As String = Features.GetSitePostoffice(Request.ServerVariables("HTTP_HOST"))
        Dim strFullyQualifiedName As String = ""

        If sUsername.Length = 0 Then
            Return 0
        End If

        oLogin = New CylaTia.Login

        If sUsername.Contains("@") Then
            oLogin.UserName = sUsername
        ElseIf Len(sPostOfficeName) > 0 Then
            oLogin.UserName = sUsername & "@" & sPostOfficeName
        Else
            Dim sDefaultDomainName As String = ""
            If RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Default Account Enabled", 0, "") = 1 Then
                sDefaultDomainName = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\providers\authentication", "Default Account", "", "")
            End If
            If sDefaultDomainName.Length > 0 Then
                'we have a default domain name so if the user type the username to start with then append that as well.
                strFullyQualifiedName = sUsername & "@" & sDefaultDomainName
            End If
            oLogin.UserName = sUsername
        End If

        If strFullyQualifiedName.Length = 0 Then
            strFullyQualifiedName = oLogin.UserName
        End If

        oLogin.Password = ""
        oLogin.Description = ""
        oLogin.Account = ""
        oLogin.Rights = ""
        oLogin.Status = 1

        lResult = oLogin.GetLogin()

        ' After a successful GetLogin, oLogin.UserName is compared with strFullyQualifiedName by
        ' upper- and lower-casing both sides.
        If lResult = 0 Then
            Return 0
        Else
            ' bug 2741 check to make sure the user name is exactly same as the user name stored in the database. uppercase/lowercase.
            If (UCase(oLogin.UserName) = UCase(strFullyQualifiedName)) Or (LCase((oLogin.UserName)) = LCase(strFullyQualifiedName)) Then

            Else
                Return 0
            End If

            If oLogin.UserName.Length = 0 Then
                Return 0
            End If

            Return CInt(lResult)
        End If

    End Function

    ''' <summary>
    ''' Reads the failure counter under gAccount/gUsername. If the stored text cannot be converted,
    ''' the count stays 0 and the result is False.
    ''' </summary>
    Function TooManyTries() As Boolean
        Dim oPerms As New Options
        ' This limit equals the 3 at which Page_Load disables secret questions.
        Dim NumSecretQuestionAttemptsMax As Integer = 3
        Dim NumSecretQuestionAttempts As Integer = 0

        Try
            NumSecretQuestionAttempts = CInt(SystemOption.GetSystemOption("2", gAccount & "/" & gUsername, "WebMail-NumSecretQuestionAttempts", "0", "", Nothing))

        Catch ex As Exception
            'no need to do anything here, default value of 0 taken care of when called with function
        End Try

        Return (NumSecretQuestionAttempts >= NumSecretQuestionAttemptsMax)

    End Function

    ''' <summary>
    ''' Reveals the password cell and fills it, then routes the message through DisplayMessage,
    ''' which hides the questions panel. The password is therefore shown alongside the message.
    ''' </summary>
    Public Sub DisplayPassword(ByVal sPassword As String, ByVal message As String)
        cellNewPassword.Visible = True
        txtNewPassword.Text = sPassword

        DisplayMessage(message)
    End Sub


End Class
End Namespace
