''' <summary>The options pages and the mailbox settings commands.</summary>
Public Class OptionsTests

    ''' <summary>
    ''' Builds the query string with the session ID and validation token. Pages reached by path need
    ''' both, as the anonymous redirect to Timeout.aspx shows.
    ''' </summary>
    Private Shared Function Query(ByVal oBrowser As Browser) As String
        Return "?ME_SID=" & oBrowser.SessionID & "&ME_VALIDATIONTOKEN=" & oBrowser.ValidationToken
    End Function

    ''' <summary>
    ''' Writes the session ID and token into the caller's dictionary as form fields as well, then
    ''' posts to Mail.aspx with the same values in the query. Returns the reply text.
    ''' </summary>
    Private Shared Function PostMail(ByVal oBrowser As Browser, ByVal oValues As Dictionary(Of String, String)) As String
        oValues("ME_SID") = oBrowser.SessionID
        oValues("ME_VALIDATIONTOKEN") = oBrowser.ValidationToken
        Return Browser.Text(oBrowser.Submit("/Mail.aspx" & Query(oBrowser), oValues))
    End Function

    ''' <summary>
    ''' Saves auto-response, redirection with a kept copy, and an auto-signature in one post, reads
    ''' them back, and then tries three redirections that must be refused.
    ''' </summary>
    <Fact>
    Public Sub MailPageSavesAutoResponseRedirectionAndSignature()
        Using oBrowser = Browser.SignedIn("bob@example.com", "Builder22")
            ' Checked boxes are sent as "on", the way a browser sends them. A box that is left out
            ' counts as unchecked.
            Dim sSaved = PostMail(oBrowser, New Dictionary(Of String, String) From {
                {"chkEnableAutoResponse", "on"}, {"txtSubject", "Away"}, {"txtAutoResponse", "Back on Friday"},
                {"chkRedirect", "on"}, {"chkKeepCopy", "on"}, {"txtRedirect", "alice@example.com,carol@far.example"},
                {"chkAutoSignature", "on"}, {"txtSignatureText", "Bob, büilder"}})
            Assert.Contains("OnSubmitSuccess();", sSaved)
            Dim oShown = oBrowser.Get("/Mail.aspx" & Query(oBrowser))
            ' The page is served as UTF-8. The signature's "ü" still comes back as the entity
            ' &#252;.
            Assert.Equal("utf-8", oShown.Content.Headers.ContentType.CharSet)
            Dim sShown = Browser.Text(oShown)
            Assert.Contains("<input id=""chkAutoSignature"" type=""checkbox"" name=""chkAutoSignature"" checked=""checked"" />", sShown)
            Assert.Contains("value=""Away""", sShown)
            Assert.Contains("Back on Friday", sShown)
            Assert.Contains("alice@example.com,carol@far.example", sShown)
            ' Either attribute order is accepted for the checked "keep copy" box.
            Assert.Matches("checked=""checked""[^>]*/><label for=""chkKeepCopy""|id=""chkKeepCopy""[^>]*checked", sShown)
            Assert.Contains("Bob, b&#252;ilder", sShown)
            ' An address that cannot be parsed is refused with Redirection feedback.
            Assert.Contains("Feedback('Redirection'", PostMail(oBrowser, New Dictionary(Of String, String) From {{"chkRedirect", "on"}, {"txtRedirect", "not an address"}}))
            ' Redirecting to the signed-in mailbox's own address is refused the same way.
            Assert.Contains("Feedback('Redirection'", PostMail(oBrowser, New Dictionary(Of String, String) From {{"chkRedirect", "on"}, {"txtRedirect", "bob@example.com"}}))
            Dim aLong As New List(Of String)
            ' Thirty distinct well-formed addresses, joined with commas into one redirection list,
            ' are also refused.
            For i As Integer = 1 To 30
                aLong.Add("someone" & i & "@far.example")
            Next
            Dim sLong As String = String.Join(",", aLong)
            Assert.Contains("Feedback('Redirection'", PostMail(oBrowser, New Dictionary(Of String, String) From {{"chkRedirect", "on"}, {"txtRedirect", sLong}}))
        End Using
    End Sub

    <Fact>
    Public Sub GeneralAdvancedAndServicesPagesOpen()
        Using oBrowser = Browser.SignedIn()
            Dim sGeneral = Browser.Text(oBrowser.Get("/General.aspx" & Query(oBrowser)))
            ' The General page offers the mailbox's address as an option and shows it in escaped
            ' angle brackets.
            Assert.Contains("<option value=""alice@example.com"">", sGeneral)
            Assert.Contains("<option value=""en-GB"">", sGeneral)
            Assert.Contains("&lt;alice@example.com&gt;", sGeneral)
            ' Time zones are offered as options named by IANA zone IDs.
            For Each sZone As String In {"Europe/London", "Europe/Berlin", "America/New_York", "Asia/Manila"}
                Assert.Contains("<option value=""" & sZone & """>", sGeneral)
            Next
            Assert.Contains("var ImportDefaults", Browser.Text(oBrowser.Get("/Advanced.aspx" & Query(oBrowser))))
            Dim sServices = Browser.Text(oBrowser.Get("/Services.aspx" & Query(oBrowser)))
            ' The pattern only needs IMAP, the loopback address and port 143 to appear in that
            ' order.
            Assert.Matches("(?s)IMAP.*127\.0\.0\.1.*143", sServices)
        End Using
        Using oAnonymous As New Browser
            ' A browser that is not signed in is sent to Timeout.aspx. The Location header of the
            ' reply is read, so that redirect is not followed here.
            Assert.Contains("Timeout.aspx", oAnonymous.Get("/General.aspx").Headers.Location.OriginalString)
        End Using
    End Sub

    ''' <summary>
    ''' Needs no sign-in. The page returns a JPEG of the requested size, and ZXing decodes it to an
    ''' otpauth TOTP URI built from the Description and Key parameters.
    ''' </summary>
    <Fact>
    Public Sub QRCodeDecodesToTheEnrolmentAddress()
        Using oBrowser As New Browser
            Dim oResponse = oBrowser.Get("/QRCode.aspx?Key=JBFHX9CSUMMI2IFV&Description=alice@example.com&Size=240")
            Assert.Equal("image/jpeg", oResponse.Content.Headers.ContentType.MediaType)
            Using oImage As New Drawing.Bitmap(New IO.MemoryStream(oResponse.Content.ReadAsByteArrayAsync().Result))
                Assert.Equal(240, oImage.Width)
                Dim oResult = New ZXing.BarcodeReader().Decode(oImage)
                Assert.Equal("otpauth://totp/alice@example.com?secret=JBFHX9CSUMMI2IFV", oResult.Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Posts both answers as the postback of LinkBtn1. The username defaults to the full address,
    ''' and one scenario passes only the local part.
    ''' </summary>
    Private Shared Function AnswerQuestions(ByVal oBrowser As Browser, ByVal sFirst As String, ByVal sSecond As String, Optional ByVal sUsername As String = "alice@example.com") As String
        Return Browser.Text(oBrowser.Submit(Browser.Sys & "ForgottenPassword.aspx?Username=" & sUsername, New Dictionary(Of String, String) From {
            {"__EVENTTARGET", "LinkBtn1"}, {"txtAnswer1", sFirst}, {"txtAnswer2", sSecond}}))
    End Function

    ''' <summary>
    ''' Three scenarios: the reset password is shown, the reset password is mailed to an alternate
    ''' address, and three wrong tries lock the feature. Each of the first two changes the password
    ''' back so that later sign-ins still work. The lock-out runs last.
    ''' </summary>
    <Fact>
    Public Sub SecretQuestionsResetThePasswordAndLockAfterThreeMisses()
        Using oBrowser As New Browser
            Assert.Contains("value=""Name of your first cat?""", Browser.Text(oBrowser.Get(Browser.Sys & "ForgottenPassword.aspx?Username=alice@example.com")))
            ' The two answers are given in different letter case here and below, and both are
            ' accepted. The new password is read from the read-only txtNewPassword field.
            Dim sNewPassword = Text.RegularExpressions.Regex.Match(AnswerQuestions(oBrowser, "dinah", "LORINA"), "value=""([^""]+)"" readonly=""ReadOnly"" name=""txtNewPassword""").Groups(1).Value
            Assert.NotEqual("", sNewPassword)
            ' The old password now fails and the generated one works. CHANGE-PASSWORD then
            ' restores the old one.
            Assert.Equal("0", Browser.Element(oBrowser.Login("alice@example.com", "Wonderland1"), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Login("alice@example.com", sNewPassword), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("CHANGE-PASSWORD", "Password", sNewPassword, "NewPassword", "Wonderland1"), "RETURNVALUE"))
        End Using
        Using oBrowser As New Browser
            ' With an alternate address turned on, the new password is emailed rather than shown.
            ' Both settings are removed in Finally.
            Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-EnableAlternateEmail", "True")
            Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-AlternateEmail", "alice@elsewhere.example")
            Try
                Assert.Contains("emailed to your alternate address", AnswerQuestions(oBrowser, "dinah", "lorina", "alice"))
            Finally
                Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-EnableAlternateEmail", Nothing)
                Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-AlternateEmail", Nothing)
            End Try
            Dim sMail As String = Nothing
            ' Scans the outgoing queue for messages to the alternate address. The Null check fails
            ' if more than one matches, and NotNull fails if none does.
            For Each sFile As String In IO.Directory.GetFiles(IO.Path.Combine(Browser.StoreRoot, "Queue", "Outgoing"), "*.MAI")
                Dim sMessage As String = IO.File.ReadAllText(sFile)
                If Not sMessage.Contains("To: alice@elsewhere.example") Then Continue For
                Assert.Null(sMail)
                sMail = sMessage
            Next
            Assert.NotNull(sMail)
            Dim sMailedPassword = Text.RegularExpressions.Regex.Match(sMail, "Your new password is: (\S+)").Groups(1).Value
            Assert.Equal("1", Browser.Element(oBrowser.Login("alice@example.com", sMailedPassword), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("CHANGE-PASSWORD", "Password", sMailedPassword, "NewPassword", "Wonderland1"), "RETURNVALUE"))
        End Using
        Using oBrowser As New Browser
            ' Three wrong tries in a row; after them the reset page reports the feature disabled.
            For i As Integer = 1 To 3
                Assert.Contains("answers were wrong", AnswerQuestions(oBrowser, "Tom", "Jerry"))
            Next
            Assert.Contains("Password reset feature has been disabled", Browser.Text(oBrowser.Get(Browser.Sys & "ForgottenPassword.aspx?Username=alice@example.com")))
            Assert.Contains("Access denied", Browser.Text(oBrowser.Get(Browser.Sys & "AccessDenied.aspx")))
        End Using
    End Sub

    <Fact>
    Public Sub IdentitiesAndSignaturesAreKept()
        Using oBrowser = Browser.SignedIn()
            ' The signature is stored as HTML. With HTMLFormat 0 the text comes back with tags
            ' dropped and <br> turned into CRLF.
            Dim sSignature = Browser.Element(oBrowser.Command("ADD-MBX-SIGNATURE", "Name", "Work", "Text", "<b>Alice</b><br>Example Ltd"), "SIGNATURE_ID")
            Assert.Contains("<NAME><![CDATA[Work]]></NAME>", oBrowser.Command("LIST-MBX-SIGNATURES"))
            Assert.Equal("Alice" & vbCrLf & "Example Ltd", Browser.Element(oBrowser.Command("GET-MBX-SIGNATURE-TEXT", "SignatureID", sSignature, "HTMLFormat", "0"), "TEXT"))
            Dim sIdentity = Browser.Element(oBrowser.Command("ADD-MBX-IDENTITY", "Name", "Support", "Email", "alice@example.com", "ReplyToAddr", "alice@example.com", "SignatureID", sSignature), "IDENTITY_ID")
            Assert.Contains("<NAME><![CDATA[Support]]></NAME>", oBrowser.Command("LIST-MBX-IDENTITIES"))
            ' Read through the identity with HTMLFormat 1, the same signature comes back as the
            ' unchanged HTML.
            Assert.Equal("<b>Alice</b><br>Example Ltd", Browser.Element(oBrowser.Command("GET-MBX-IDENTITY-SIGNATURE-TEXT", "IdentityID", sIdentity, "HTMLFormat", "1"), "TEXT"))
            ' An identity whose address does not belong to the mailbox is refused with "not
            ' associated".
            Assert.Contains("not associated", oBrowser.Command("ADD-MBX-IDENTITY", "Name", "Outside", "Email", "me@other.example", "ReplyToAddr", "me@other.example"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-MBX-IDENTITY", "IdentityID", sIdentity, "Name", "Helpdesk", "Email", "alice@example.com", "ReplyToAddr", "alice@example.com"), "RETURNVALUE"))
            Assert.Equal("Helpdesk", Browser.Element(oBrowser.Command("GET-MBX-IDENTITY", "IdentityID", sIdentity), "NAME"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-MBX-SIGNATURE", "SignatureID", sSignature, "Name", "Work", "Text", "Regards"), "RETURNVALUE"))
            Assert.Equal("Regards", Browser.Element(oBrowser.Command("GET-MBX-SIGNATURE-TEXT-PREV", "SignatureID", sSignature, "HTMLFormat", "1"), "TEXT"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-MBX-IDENTITY", "IdentityID", sIdentity), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-MBX-SIGNATURE", "SignatureID", sSignature), "RETURNVALUE"))
            Assert.DoesNotContain("Helpdesk", oBrowser.Command("LIST-MBX-IDENTITIES"))
            Assert.DoesNotContain("<NAME><![CDATA[Work]]>", oBrowser.Command("LIST-MBX-SIGNATURES"))
        End Using
    End Sub

    <Fact>
    Public Sub FiltersAreAddedEditedAndDeleted()
        Using oBrowser = Browser.SignedIn()
            ' MOVE takes a folder path in Folder. FORWARD_TO_ADDRESS uses the same Folder field
            ' for the target address, which the listing shows twice, the second time as
            ' [SMTP:address].
            Dim sFilter = Browser.Element(oBrowser.Command("ADD-MBX-FILTER", "Description", "Newsletters", "MessageFromStatus", "1", "MessageFrom", "news@far.example", "Action", "MOVE", "Folder", "\Archive"), "FILTERID")
            oBrowser.Command("ADD-MBX-FILTER", "Description", "Boss", "MessageFromStatus", "1", "MessageFrom", "boss@far.example", "Action", "FORWARD_TO_ADDRESS", "Folder", "bob@example.com")
            Dim sList = oBrowser.Command("LIST-MBX-FILTERS")
            Assert.Contains("<MESSAGEFROM STATUS=""1""><![CDATA[news@far.example]]>", sList)
            Assert.Contains("<ACTION TYPE=""MOVE""><FOLDER><![CDATA[\Archive]]>", sList)
            Assert.Contains("<ACTION TYPE=""FORWARD_TO_ADDRESS""><![CDATA[bob@example.com]]><![CDATA[[SMTP:bob@example.com]]]></ACTION>", sList)
            ' A filter without a Description is refused with a message that mentions the
            ' description.
            Assert.Contains("description", oBrowser.Command("ADD-MBX-FILTER", "MessageFromStatus", "1", "MessageFrom", "x@far.example"))
            ' Editing returns a new FILTERID. The old ID vanishes from the list and answers 0 when
            ' edited again, so the delete below has to use the new ID.
            Dim sEdited = Browser.Element(oBrowser.Command("EDIT-MBX-FILTER", "FilterID", sFilter, "Description", "Promotions", "MessageSubjectContainsStatus", "1", "MessageSubjectContains", "Sale"), "FILTERID")
            sList = oBrowser.Command("LIST-MBX-FILTERS")
            Assert.Contains("<MESSAGESUBJECT STATUS=""1""><![CDATA[Sale]]>", sList)
            Assert.DoesNotContain(sFilter, sList)
            Assert.Equal("0", Browser.Element(oBrowser.Command("EDIT-MBX-FILTER", "FilterID", sFilter, "Description", "Again"), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-MBX-FILTER", "FilterID", sEdited), "RETURNVALUE"))
            Assert.DoesNotContain("Promotions", oBrowser.Command("LIST-MBX-FILTERS"))
        End Using
    End Sub

    <Fact>
    Public Sub AllowAndBlockListsKeepAddresses()
        ' The message is placed in Junk E-Mail before sign-in. The WHITELIST command near the end
        ' acts on it.
        Browser.PutMessage("alice", "Junk E-Mail", "wl.MAI", "Not spam")
        Using oBrowser = Browser.SignedIn()
            ' The same add, duplicate, edit, list and delete checks run for both lists.
            For Each sList In {"WHITELIST", "BLACKLIST"}
                Assert.Equal("1", Browser.Element(oBrowser.Command("ADD-" & sList, "Address", "pal@far.example"), "RETURNVALUE"))
                ' Adding an address that is already on the list answers 0.
                Assert.Equal("0", Browser.Element(oBrowser.Command("ADD-" & sList, "Address", "pal@far.example"), "RETURNVALUE"))
                ' NewAddress replaces the full address with just its domain. View 2 then lists
                ' that domain entry and not the old address.
                Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-" & sList, "Address", "pal@far.example", "NewAddress", "far.example"), "RETURNVALUE"))
                Dim sDomains = oBrowser.Command("LIST-" & sList, "View", "2")
                Assert.Contains("<ADDRESS><![CDATA[far.example]]>", sDomains)
                Assert.DoesNotContain("pal@far.example", sDomains)
                Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-" & sList, "Address", "far.example"), "RETURNVALUE"))
                Assert.DoesNotContain("far.example", oBrowser.Command("LIST-" & sList))
            Next
            ' Applied to a message, WHITELIST adds the sender to the allow list and moves the
            ' message from Junk E-Mail to Inbox.
            oBrowser.Command("WHITELIST", "Folder", "\Junk E-Mail", "ObjectID", "wl.MAI")
            Assert.Contains("bob@example.com", oBrowser.Command("LIST-WHITELIST"))
            Assert.True(Browser.FolderHas("alice", "Inbox", "wl.MAI"))
        End Using
    End Sub

    <Fact>
    Public Sub PopAccountsAreAddedEditedAndDeleted()
        Using oBrowser = Browser.SignedIn()
            Assert.Equal("1", Browser.Element(oBrowser.Command("ADD-POP-ACCOUNT", "Server", "127.0.0.1", "Port", "110", "POPUsername", "al", "POPPassword", "pw", "Enabled", "1"), "RETURNVALUE"))
            ' A second account with the same server, port and username answers 0, even without
            ' Enabled.
            Assert.Equal("0", Browser.Element(oBrowser.Command("ADD-POP-ACCOUNT", "Server", "127.0.0.1", "Port", "110", "POPUsername", "al", "POPPassword", "pw"), "RETURNVALUE"))
            Assert.Contains("<USERNAME><![CDATA[al]]>", oBrowser.Command("LIST-POP-ACCOUNTS"))
            ' The account to change is found by the Original server, port and username. All three
            ' values are replaced.
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-POP-ACCOUNT", "OriginalServer", "127.0.0.1", "OriginalPort", "110", "OriginalUsername", "al", "Server", "127.0.0.1", "Port", "995", "POPUsername", "al2", "POPPassword", "pw2"), "RETURNVALUE"))
            Dim sList = oBrowser.Command("LIST-POP-ACCOUNTS")
            Assert.Contains("<PORT><![CDATA[995]]>", sList)
            Assert.DoesNotContain("<USERNAME><![CDATA[al]]>", sList)
            ' The listing keeps a PASSWORD element, but it comes back empty rather than holding
            ' the stored password.
            Assert.Equal("", Browser.Element(sList, "PASSWORD"))
            ' Deletion names the account by its edited server, port and username.
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-POP-ACCOUNT", "Server", "127.0.0.1", "Port", "995", "POPUsername", "al2"), "RETURNVALUE"))
            Assert.DoesNotContain("<ACCOUNT>", oBrowser.Command("LIST-POP-ACCOUNTS"))
        End Using
    End Sub

End Class
