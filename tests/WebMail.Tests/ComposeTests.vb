''' <summary>Compose and send, through the request handler and the compose pages.</summary>
Public Class ComposeTests

    ''' <summary>The text of the first message file under the store folder (a mailbox folder or the queue) that holds sText; Nothing when none does.</summary>
    Private Shared Function FindMessage(ByVal sText As String, ParamArray aFolder() As String) As String
        ' The store root comes first and the folder segments follow in order, so both Mailbox
        ' results and plain segments such as Queue, Outgoing work.
        Dim aPath As New List(Of String) From {Browser.StoreRoot}
        aPath.AddRange(aFolder)
        Dim sPath As String = IO.Path.Combine(aPath.ToArray())
        ' A folder that does not exist yet gives Nothing rather than an exception, which lets
        ' tests assert that nothing arrived.
        If Not IO.Directory.Exists(sPath) Then Return Nothing
        For Each sFile As String In IO.Directory.GetFiles(sPath, "*.MAI")
            Dim sMessage As String = IO.File.ReadAllText(sFile)
            ' Matching is a plain substring test on the whole file, headers included, and the
            ' first hit in GetFiles order wins.
            If sMessage.Contains(sText) Then Return sMessage
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Path segments of a mailbox folder in the example.com post office, in the form FindMessage
    ''' takes.
    ''' </summary>
    Private Shared Function Mailbox(ByVal sMailbox As String, ByVal sFolder As String) As String()
        Return {"Postoffices", "example.com", "MAILROOT", sMailbox, sFolder}
    End Function

    ''' <summary>
    ''' Sends one message to a local and an outside recipient and follows it into bob's Inbox,
    ''' alice's Sent Items and the outgoing queue.
    ''' </summary>
    <Fact>
    Public Sub SendMessageDeliversKeepsACopyAndQueuesOutsideRecipients()
        Using oBrowser = Browser.SignedIn()
            ' The GUID in the subject keeps FindMessage from matching files that earlier runs left
            ' in the store.
            Dim sSubject = "Send " & Guid.NewGuid().ToString("N")
            Assert.Equal("1", Browser.Element(oBrowser.Command("SEND-MESSAGE", "Folder", "\Drafts", "ToRecipients", "bob@example.com", "CCRecipients", "carol@elsewhere.example", "Subject", sSubject, "MsgBody", "See you at noon"), "RETURNVALUE"))
            Dim sArrived = FindMessage(sSubject, Mailbox("bob", "Inbox"))
            Assert.NotNull(sArrived)
            Assert.Contains("See you at noon", sArrived)
            Assert.Contains("carol@elsewhere.example", sArrived)
            Assert.NotNull(FindMessage(sSubject, Mailbox("alice", "Sent Items")))
            Assert.NotNull(FindMessage(sSubject, "Queue", "Outgoing"))
            ' A send with no recipients at all is refused with 0.
            Dim sRefused = oBrowser.Command("SEND-MESSAGE", "Folder", "\Drafts", "Subject", "Nobody", "MsgBody", "x")
            Assert.Equal("0", Browser.Element(sRefused, "RETURNVALUE"))
            ' With rmail set to 1, the queued copy carries X-RPost-Type: 2, while the copy in
            ' alice's Sent Items has no such header.
            Assert.Equal("1", Browser.Element(oBrowser.Command("SEND-MESSAGE", "Folder", "\Drafts", "ToRecipients", "bob@example.com", "Subject", "Registered " & sSubject, "MsgBody", "x", "rmail", "1"), "RETURNVALUE"))
            Assert.Contains("X-RPost-Type: 2", FindMessage("Registered " & sSubject, "Queue", "Outgoing"))
            Assert.DoesNotContain("X-RPost-Type", FindMessage("Registered " & sSubject, Mailbox("alice", "Sent Items")))
        End Using
    End Sub

    ''' <summary>
    ''' Lowers the SMTP recipient quota to 2 through the store's registry file and checks that a
    ''' third recipient is refused.
    ''' </summary>
    <Fact>
    Public Sub SendingOverTheHourlyRecipientQuotaIsRefused()
        Const sSmtp As String = "SOFTWARE\cylatia\cylatia\connectors\smtp"
        ' The settings are written before the session starts and removed in Finally, so later
        ' tests run without the quota even when an assertion fails.
        Browser.SetStoreValue("Registry.ini", sSmtp, "Restrict Inbound Message", "1")
        Browser.SetStoreValue("Registry.ini", sSmtp, "Inbound Message Restriction", "2")
        Try
            Using oBrowser = Browser.SignedIn("bob@example.com", "Builder22")
                ' Worked example: two recipients reach the limit of 2 and pass; one more in the
                ' next send makes three, which is refused.
                Assert.Equal("1", Browser.Element(oBrowser.Command("SEND-MESSAGE", "Folder", "\Drafts", "ToRecipients", "alice@example.com;carol@elsewhere.example", "Subject", "Two", "MsgBody", "x"), "RETURNVALUE"))
                Dim sRefused = oBrowser.Command("SEND-MESSAGE", "Folder", "\Drafts", "ToRecipients", "alice@example.com", "Subject", "Third", "MsgBody", "x")
                Assert.Contains("Maximum recipients exceeded", sRefused)
                ' The refused send leaves no Third message in alice's Inbox.
                Assert.Null(FindMessage("Third", Mailbox("alice", "Inbox")))
            End Using
        Finally
            Browser.SetStoreValue("Registry.ini", sSmtp, "Restrict Inbound Message", Nothing)
            Browser.SetStoreValue("Registry.ini", sSmtp, "Inbound Message Restriction", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Covers a quick reply, a read receipt and an SMS, all sent from alice's mailbox.
    ''' </summary>
    <Fact>
    Public Sub QuickReplyReceiptAndSmsAreSent()
        Browser.PutMessage("alice", "Inbox", "quick.MAI", "Question for Alice", "Are you coming?")
        Dim sFile = IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox", "quick.MAI")
        ' Prepending a Disposition-Notification-To header asks for a receipt to bob, which the
        ' SEND-RECEIPT step below relies on.
        IO.File.WriteAllText(sFile, "Disposition-Notification-To: bob@example.com" & vbCrLf & IO.File.ReadAllText(sFile))
        Using oBrowser = Browser.SignedIn()
            Assert.Equal("1", Browser.Element(oBrowser.Command("QUICK-REPLY", "Folder", "\Inbox", "ID", "quick.MAI", "Reply", "Yes, on my way"), "RETURNVALUE"))
            ' The reply reaches bob's Inbox and carries the original subject.
            Dim sReply = FindMessage("Yes, on my way", Mailbox("bob", "Inbox"))
            Assert.NotNull(sReply)
            Assert.Contains("Question for Alice", sReply)
            Assert.Equal("1", Browser.Element(oBrowser.Command("SEND-RECEIPT", "Folder", "\Inbox", "ID", "quick.MAI"), "RETURNVALUE"))
            Assert.NotNull(FindMessage("[Read]: Question for Alice", Mailbox("bob", "Inbox")))
            Assert.Equal("1", Browser.Element(oBrowser.Command("SEND-SMS", "To", "+441234567", "Subject", "Late", "MsgBody", "Running late"), "RETURNVALUE"))
            ' The SMS is left in alice's Outbox, addressed as [MOBILE:number].
            Assert.Contains("[MOBILE:+441234567]", FindMessage("Running late", Mailbox("alice", "Outbox")))
        End Using
    End Sub

    ''' <summary>
    ''' Checks that saving with an existing draft ID rewrites that draft instead of creating another
    ''' one.
    ''' </summary>
    <Fact>
    Public Sub SavingADraftAgainUpdatesTheSameDraft()
        Using oBrowser = Browser.SignedIn()
            Dim sFirst = oBrowser.Command("SAVE-DRAFT", "Folder", "\Drafts", "ToRecipients", "bob@example.com", "Subject", "First draft", "MsgBody", "one")
            ' MESSAGEID is the draft's file name in alice's Drafts folder, which is how the file
            ' is read back below.
            Dim sID = Browser.Element(sFirst, "MESSAGEID")
            Assert.Equal("1", Browser.Element(sFirst, "RETURNVALUE"))
            Dim sSecond = oBrowser.Command("CONTEXT-SWITCH", "Folder", "\Drafts", "ID", sID, "ToRecipients", "bob@example.com", "Subject", "Second draft", "MsgBody", "two")
            Assert.Equal(sID, Browser.Element(sSecond, "MESSAGEID"))
            Dim sDraft = IO.File.ReadAllText(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Drafts", sID))
            Assert.Contains("Second draft", sDraft)
            ' The first subject is gone from the file, so the draft was replaced rather than
            ' appended to.
            Assert.DoesNotContain("First draft", sDraft)
        End Using
    End Sub

    ''' <summary>
    ''' Uploads a file onto a saved draft, then copies that attachment into alice's file store.
    ''' </summary>
    <Fact>
    Public Sub AttachmentsOfADraftAreAddedAndStored()
        Using oBrowser = Browser.SignedIn()
            Dim sID = Browser.Element(oBrowser.Command("SAVE-DRAFT", "Folder", "\Drafts", "ToRecipients", "bob@example.com", "Subject", "With file", "MsgBody", "see file"), "MESSAGEID")
            Dim sAttached = oBrowser.Upload("ATTACH-FILES", "plan.txt", Text.Encoding.UTF8.GetBytes("the plan"), "text/plain", "ID", sID)
            Assert.Contains("<ATTACHMENT><![CDATA[plan.txt]]></ATTACHMENT>", sAttached)
            ' Path \Kept is a folder under alice's FILEROOT, and the attachment lands there with
            ' its own name and content.
            Assert.Equal("1", Browser.Element(oBrowser.Command("STORE-ATTACHMENT", "Folder", "\Drafts", "MessageID", sID, "Attachment", "plan.txt", "Path", "\Kept"), "RETURNVALUE"))
            Assert.Equal("the plan", IO.File.ReadAllText(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "FILEROOT", "alice", "Kept", "plan.txt")))
        End Using
    End Sub

    ''' <summary>
    ''' Opens the compose page in its prefill, reply, reply-all, forward, reopen and save modes
    ''' against messages placed in alice's Inbox.
    ''' </summary>
    <Fact>
    Public Sub ComposePageRepliesForwardsReopensAndSaves()
        Browser.PutMessage("alice", "Inbox", "orig.MAI", "Quarterly figures", "The numbers are in.")
        Using oBrowser = Browser.SignedIn()
            Assert.Contains("value=""carol@elsewhere.example""", oBrowser.OpenPage("Compose.aspx", "MsgTo=carol@elsewhere.example&MsgSubject=Hi"))
            Dim sReply = oBrowser.OpenPage("Compose.aspx", "Mode=Reply&Folder=/Inbox&ID=orig.MAI")
            Assert.Contains("value=""RE: Quarterly figures""", sReply)
            Assert.Contains("The numbers are in.", sReply)
            ' The To field must hold bob's address, alone or among others.
            Assert.Matches("value=""[^""]*bob@example.com[^""]*"" name=""txtMsgTo""", sReply)
            Dim sAll = oBrowser.OpenPage("Compose.aspx", "Mode=ReplyAll&Folder=/Inbox&ID=orig.MAI")
            Assert.Contains("value=""carol@elsewhere.example"" name=""txtMsgCc""", sAll)
            ' A hand-built multipart/related message whose HTML shows an inline image through
            ' cid:logo1, used to check how a reply carries embedded images.
            IO.File.WriteAllText(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox", "logo.MAI"), "From: bob@example.com" & vbCrLf & "Subject: Logo" & vbCrLf &
                "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/related; boundary=""b""" & vbCrLf & vbCrLf & "--b" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf &
                "<html><body><p>Our logo <img src=""cid:logo1""></p></body></html>" & vbCrLf & "--b" & vbCrLf & "Content-Type: image/png" & vbCrLf & "Content-ID: <logo1>" & vbCrLf & vbCrLf & "png" & vbCrLf & "--b--" & vbCrLf)
            ' An empty editor script is placed two levels above the store root for the
            ' inline-image reply; Finally removes it so it does not stay behind for other tests.
            Dim sEditor = IO.Path.Combine(Browser.StoreRoot, "..", "..", "tinymce")
            IO.Directory.CreateDirectory(sEditor)
            IO.File.WriteAllText(IO.Path.Combine(sEditor, "tinymce.min.js"), "")
            Try
                ' The reply page holds the quoted HTML escaped, with the image source rewritten to
                ' getcontent.aspx, pointing at a new draft in \Drafts with CID logo1; the group
                ' captures that draft's file name.
                Dim oDraft = Text.RegularExpressions.Regex.Match(oBrowser.OpenPage("Compose.aspx", "Mode=Reply&Folder=/Inbox&ID=logo.MAI"), "Our logo &lt;img src=&quot;getcontent.aspx\?ID=([0-9A-F]+\.MAI)&amp;FLD=\\Drafts&amp;CID=logo1&quot;&gt;")
                Assert.True(oDraft.Success)
                ' The image part is copied into that draft, and its header is expected as
                ' Content-Id with exactly this casing.
                Assert.Contains("Content-Id: <logo1>", IO.File.ReadAllText(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Drafts", oDraft.Groups(1).Value)))
            Finally
                IO.Directory.Delete(sEditor, True)
            End Try
            Assert.Contains("value=""FW: Quarterly figures""", oBrowser.OpenPage("Compose.aspx", "Mode=Forward&Folder=/Inbox&ID=orig.MAI"))
            Dim sID = Browser.Element(oBrowser.Command("SAVE-DRAFT", "Folder", "\Drafts", "ToRecipients", "bob@example.com", "Subject", "Reopen me", "MsgBody", "x"), "MESSAGEID")
            Assert.Contains("value=""Reopen me""", oBrowser.OpenPage("Compose.aspx", "Mode=Compose&ID=" & sID))
            Dim sSaved As String = Nothing
            ' Saves the same draft three times with priorities 5, 1 and 3: after 1 the draft has
            ' X-Priority: 1 and no leftover 5, and after 3 no X-Priority header remains at all.
            For Each sPriority As String In {"5", "1", "3"}
                ' Form posts carry the session ID and validation token in the query string.
                sSaved = Browser.Text(oBrowser.Post(Browser.Sys & "Compose.aspx?Mode=Save&ID=" & sID & "&ME_SID=" & oBrowser.SessionID & "&ME_VALIDATIONTOKEN=" & oBrowser.ValidationToken,
                    New Dictionary(Of String, String) From {{"txtMsgTo", "dave@far.example"}, {"txtMsgSubject", "Saved from the form"}, {"ddlPriority", sPriority}}))
                If sPriority = "1" Then
                    Assert.Contains("X-Priority: 1", FindMessage("Saved from the form", Mailbox("alice", "Drafts")))
                    Assert.DoesNotContain("X-Priority: 5", FindMessage("Saved from the form", Mailbox("alice", "Drafts")))
                End If
            Next
            Assert.Contains("value=""Saved from the form""", sSaved)
            Assert.DoesNotContain("X-Priority", FindMessage("Saved from the form", Mailbox("alice", "Drafts")))
        End Using
    End Sub

    ''' <summary>
    ''' Posts the compose form with one new and one known address, adds the new one as a contact and
    ''' checks the contacts file.
    ''' </summary>
    <Fact>
    Public Sub NewRecipientsAreAddedToContacts()
        ' A random address makes it very unlikely that an earlier run already put it in alice's
        ' contacts.
        Dim sAddress = "r" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@far.example"
        Using oBrowser = Browser.SignedIn()
            Dim sQuery = "MsgTo=" & Uri.EscapeDataString(sAddress & ";bob@example.com") & "&ME_SID=" & oBrowser.SessionID & "&ME_VALIDATIONTOKEN=" & oBrowser.ValidationToken
            Dim sCompose = Browser.Sys & "Compose.aspx?" & sQuery
            Dim sList = Browser.Text(oBrowser.Submit(sCompose, New Dictionary(Of String, String) From {
                {"__EVENTTARGET", "LinkBtn1"}, {"txtMsgTo", sAddress & "; bob@example.com"}, {"ME_SID", oBrowser.SessionID}, {"ME_VALIDATIONTOKEN", oBrowser.ValidationToken}}))
            Assert.Contains(sAddress, sList)
            Assert.DoesNotContain("bob@example.com", sList)
            ' chkEntry_0 selects the first listed address and gives it a first and a last name.
            Dim oResult = oBrowser.Submit(Browser.Sys & "AddRecipients.aspx?" & sQuery, New Dictionary(Of String, String) From {
                {"__EVENTTARGET", "LinkBtn"}, {"chkEntry_0", "on"}, {"txtFirst_0", "Rita"}, {"txtLast_0", "Far"}, {"ME_SID", oBrowser.SessionID}, {"ME_VALIDATIONTOKEN", oBrowser.ValidationToken}}, sList)
            Dim sLocation = oResult.Headers.Location.OriginalString
            ' The redirect target may be rooted or relative to the Sys path, so it is resolved
            ' either way before it is fetched.
            Dim sDone = Browser.Text(oBrowser.Get(If(sLocation.StartsWith("/"), sLocation, Browser.Sys & sLocation)))
            Assert.Contains("<li>" & sAddress & "</li>", sDone)
            Assert.Contains(sAddress, IO.File.ReadAllText(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Contacts", "Items.ini")))
        End Using
    End Sub

End Class
