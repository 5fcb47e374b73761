''' <summary>Folders and messages, through the request handler and the reading pages.</summary>
Public Class MessageTests

    ''' <summary>
    ''' Creates a root folder, renames it to a non-ASCII name, fills it, empties it and deletes it,
    ''' then checks that a name with a parent step is refused.
    ''' </summary>
    <Fact>
    Public Sub FoldersAreCreatedRenamedEmptiedAndDeleted()
        Using oBrowser = Browser.SignedIn()
            ' The Parent value "\" is the mailbox root; the new folder is then listed with the
            ' path "\Reports".
            Assert.Equal("1", Browser.Element(oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "Reports"), "RETURNVALUE"))
            Assert.Contains("<![CDATA[\Reports]]>", oBrowser.Command("LIST-FOLDERS"))
            ' After the rename the listing gives a display NAME of "Résumés", while PATH holds a
            ' different form that starts with "\R".
            Assert.Equal("1", Browser.Element(oBrowser.Command("RENAME-FOLDER", "Path", "\Reports", "Name", "Résumés"), "RETURNVALUE"))
            Dim sFolders = oBrowser.Command("LIST-FOLDERS")
            Assert.DoesNotContain("<![CDATA[\Reports]]>", sFolders)
            Assert.Contains("<NAME><![CDATA[Résumés]]></NAME>", sFolders)
            ' The PATH form is not predicted. It is read back from the listing, next to the NAME,
            ' because the folder commands and PutMessage below need that form rather than the
            ' display name.
            Dim sEncoded = Text.RegularExpressions.Regex.Match(sFolders, "<PATH><!\[CDATA\[(\\R[^\]]*)\]\]></PATH><NAME><!\[CDATA\[Résumés").Groups(1).Value
            ' PutMessage takes folder names without the leading backslash, hence TrimStart.
            Browser.PutMessage("alice", sEncoded.TrimStart("\"c), "r1.MAI", "One")
            Browser.PutMessage("alice", sEncoded.TrimStart("\"c), "r2.MAI", "Two")
            Assert.Contains("<UNREAD_COUNT>2</UNREAD_COUNT>", oBrowser.Command("REFRESH-FOLDER", "Folder", sEncoded))
            ' EMPTY-FOLDER answers the number of messages it removed, here the 2 just written.
            Assert.Equal("2", Browser.Element(oBrowser.Command("EMPTY-FOLDER", "Path", sEncoded), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-FOLDER", "Path", sEncoded), "RETURNVALUE"))
            Assert.DoesNotContain("Résumés", oBrowser.Command("LIST-FOLDERS"))
            ' A name that contains "..\" is refused with 0.
            Assert.Equal("0", Browser.Element(oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "..\Out"), "RETURNVALUE"))
        End Using
    End Sub

    ''' <summary>
    ''' Checks paging and sorting of three dated messages, substring search, and the new-mail
    ''' counter.
    ''' </summary>
    <Fact>
    Public Sub MessagesAreListedPagedSortedAndSearched()
        Using oBrowser = Browser.SignedIn()
            oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "Listed")
            ' The fifth argument of PutMessage is skipped and the sixth sets the date. The dates
            ' put a, b and c on consecutive days in that order.
            Browser.PutMessage("alice", "Listed", "a.MAI", "Alpha", , "Mon, 14 Dec 2026 09:00:00 +0000")
            Browser.PutMessage("alice", "Listed", "b.MAI", "Bravo", , "Tue, 15 Dec 2026 09:00:00 +0000")
            Browser.PutMessage("alice", "Listed", "c.MAI", "Charlie", , "Wed, 16 Dec 2026 09:00:00 +0000")
            ' With no sort given, c comes before b, the later date first. Page 1 at 2 per page
            ' holds c and b, and leaves a out.
            Dim sList = oBrowser.Command("LIST-MESSAGES", "Folder", "\Listed", "IPP", "2", "Page", "1")
            Assert.Contains("TOTAL_ITEMS=""3""", sList)
            Assert.Matches("(?s)<ELEMENT ID=""c.MAI"">.*<ELEMENT ID=""b.MAI"">", sList)
            Assert.DoesNotContain("a.MAI", sList)
            ' The pattern requires the first line of the reply to carry PAGE="2" and the very next
            ' line to open with a.MAI. So page 2, sorted by Received descending, starts with the
            ' oldest message.
            Assert.Matches("^[^\n]*PAGE=""2""[^\n]*\n<ELEMENT ID=""a.MAI"">", oBrowser.Command("LIST-MESSAGES", "Folder", "\Listed", "IPP", "2", "Page", "2", "SortField", "Received", "SortOrder", "Desc"))
            Assert.Matches("(?s)<ELEMENT ID=""a.MAI"">.*<ELEMENT ID=""b.MAI"">.*<ELEMENT ID=""c.MAI"">", oBrowser.Command("LIST-MESSAGES", "Folder", "\Listed", "SortField", "Subject", "SortOrder", "Asc"))
            ' "bra" finds "Bravo" although the case differs, and TOTAL_ITEMS shows that only one
            ' message matches.
            Dim sFound = oBrowser.Command("SEARCH-MESSAGES", "Folder", "\Listed", "SearchCriteria", "bra")
            Assert.Contains("TOTAL_ITEMS=""1""", sFound)
            Assert.Contains("<![CDATA[Bravo]]>", sFound)
            ' The first call sets the baseline. The second answers 0 because nothing has arrived
            ' since. After a message is written to Inbox, the counter gives 1.
            oBrowser.Command("CHECK-NEW-MAIL")
            Assert.Equal("0", Browser.Element(oBrowser.Command("CHECK-NEW-MAIL"), "NEW_MAIL"))
            Browser.PutMessage("alice", "Inbox", "new.MAI", "Fresh")
            Assert.Equal("1", Browser.Element(oBrowser.Command("CHECK-NEW-MAIL"), "NEW_MAIL"))
        End Using
    End Sub

    ''' <summary>
    ''' Reads one message as parsed fields, as a header block and as raw source, then asks for an ID
    ''' that does not exist.
    ''' </summary>
    <Fact>
    Public Sub OneMessageIsReadWithHeadersAndSource()
        Using oBrowser = Browser.SignedIn()
            Browser.PutMessage("alice", "Inbox", "one.MAI", "Single", "Body text")
            Dim sMessage = oBrowser.Command("GET-MESSAGE", "Folder", "\Inbox", "ID", "one.MAI")
            Assert.Equal("Single", Browser.Element(sMessage, "SUBJECT"))
            ' FROM holds only the sender's display name; the raw source checked below begins with
            ' the full From header, including the address.
            Assert.Equal("Bob Builder", Browser.Element(sMessage, "FROM"))
            Assert.Equal("Body text", Browser.Element(sMessage, "BODY").Trim())
            Dim sHeaders = Browser.Element(oBrowser.Command("GET-HEADERS", "Folder", "\Inbox", "ID", "one.MAI"), "HEADERS")
            Assert.Contains("Subject: Single", sHeaders)
            Assert.Contains("Content-Type: text/plain; charset=utf-8", sHeaders)
            Assert.StartsWith("From: Bob Builder <bob@example.com>", Browser.Element(oBrowser.Command("MESSAGE-GETSOURCE", "Folder", "\Inbox", "ID", "one.MAI"), "SOURCE"))
            ' A message ID with no file behind it answers RETURNVALUE 0.
            Assert.Equal("0", Browser.Element(oBrowser.Command("GET-MESSAGE", "Folder", "\Inbox", "ID", "missing.MAI"), "RETURNVALUE"))
        End Using
    End Sub

    ''' <summary>
    ''' Checks move, copy, the read flag, spam reporting, and deletion with and without the Deleted
    ''' Items folder, all against the message files on disk.
    ''' </summary>
    <Fact>
    Public Sub MessagesAreMovedCopiedFlaggedReportedAndDeleted()
        Using oBrowser = Browser.SignedIn()
            Browser.PutMessage("alice", "Inbox", "mv.MAI", "Move me")
            Browser.PutMessage("alice", "Inbox", "cp.MAI", "Copy me")
            Browser.PutMessage("alice", "Inbox", "spam.MAI", "Cheap")
            oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "Kept")
            Assert.Equal("1", Browser.Element(oBrowser.Command("MOVE-MESSAGE", "Folder", "\Inbox", "TargetFolder", "\Kept", "ID", "mv.MAI"), "RETURNVALUE"))
            Assert.True(Browser.FolderHas("alice", "Kept", "mv.MAI") And Not Browser.FolderHas("alice", "Inbox", "mv.MAI"))
            ' COPY-MESSAGE names its folders Source and Destination, unlike the Folder and
            ' TargetFolder that MOVE-MESSAGE takes.
            Assert.Equal("1", Browser.Element(oBrowser.Command("COPY-MESSAGE", "Source", "\Inbox", "Destination", "\Kept", "ID", "cp.MAI"), "RETURNVALUE"))
            Assert.True(Browser.FolderHas("alice", "Kept", "cp.MAI") And Browser.FolderHas("alice", "Inbox", "cp.MAI"))
            ' The unread count is read first rather than assumed, because Kept now holds both the
            ' moved and the copied message. Marking one as read must lower it by exactly 1.
            Dim iUnread = CInt(Browser.Element(oBrowser.Command("REFRESH-FOLDER", "Folder", "\Kept"), "UNREAD_COUNT"))
            ' The folder is named by a URI of the form SF:domain/mailbox/folder. This command
            ' reports success in RESULT, not RETURNVALUE.
            Assert.Equal("1", Browser.Element(oBrowser.Command("SET-PROPERTY", "URI", "SF:example.com/alice/Kept", "ID", "mv.MAI", "Prop", "Read", "Val", "1"), "RESULT"))
            Assert.Equal(iUnread - 1, CInt(Browser.Element(oBrowser.Command("REFRESH-FOLDER", "Folder", "\Kept"), "UNREAD_COUNT")))
            ' A URI that points at another mailbox's Inbox answers RETURNVALUE 2 instead of
            ' success.
            Assert.Equal("2", Browser.Element(oBrowser.Command("SET-PROPERTY", "URI", "SF:example.com/bob/Inbox", "ID", "mv.MAI", "Prop", "Read", "Val", "1"), "RETURNVALUE"))
            ' REPORT-SPAM takes the message as ObjectID, and the file ends up in the Junk E-Mail
            ' folder.
            Assert.Equal("1", Browser.Element(oBrowser.Command("REPORT-SPAM", "Folder", "\Inbox", "ObjectID", "spam.MAI"), "RESULT"))
            Assert.True(Browser.FolderHas("alice", "Junk E-Mail", "spam.MAI"))
            ' With WebMail-UseDeletedItemsFolder set to 1, deletion moves the file to Deleted
            ' Items. After it is set back to 0, the second deletion leaves the message in neither
            ' folder.
            oBrowser.Command("SET-MBX-OPTION", "Prop", "WebMail-UseDeletedItemsFolder", "Val", "1")
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-MESSAGE", "Folder", "\Kept", "ID", "cp.MAI"), "RESULT"))
            Assert.True(Browser.FolderHas("alice", "Deleted Items", "cp.MAI"))
            oBrowser.Command("SET-MBX-OPTION", "Prop", "WebMail-UseDeletedItemsFolder", "Val", "0")
            oBrowser.Command("DELETE-MESSAGE", "Folder", "\Kept", "ID", "mv.MAI")
            Assert.False(Browser.FolderHas("alice", "Kept", "mv.MAI") Or Browser.FolderHas("alice", "Deleted Items", "mv.MAI"))
        End Using
    End Sub

    ''' <summary>
    ''' Archives by subject, first only counting and then acting, and then searches the whole
    ''' mailbox for a word that appears only in a message body.
    ''' </summary>
    <Fact>
    Public Sub FolderIsArchivedAndMailboxSearched()
        Using oBrowser = Browser.SignedIn()
            oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "Old")
            Browser.PutMessage("alice", "Old", "o1.MAI", "Invoice 17", "unicorn pricing")
            Browser.PutMessage("alice", "Old", "o2.MAI", "Holiday")
            ' ActionType "calc" only counts the matches. "invoice" matches "Invoice 17" despite
            ' the different case, so ITEMCOUNT is 1, and the message stays in Old.
            Assert.Equal("1", Browser.Element(oBrowser.Command("ARCHIVE-FOLDER", "CriteriaType", "subject", "subject", "invoice", "ActionType", "calc", "SourceFolder", "\Old"), "ITEMCOUNT"))
            Assert.True(Browser.FolderHas("alice", "Old", "o1.MAI"))
            ' ActionType "none" does move the matches. Only o1 goes to Archive, and o2, whose
            ' subject does not match, stays in Old.
            oBrowser.Command("ARCHIVE-FOLDER", "CriteriaType", "subject", "subject", "invoice", "ActionType", "none", "SourceFolder", "\Old")
            Assert.True(Browser.FolderHas("alice", "Archive", "o1.MAI") And Browser.FolderHas("alice", "Old", "o2.MAI"))
            ' SEARCH-MAILBOX answers in JSON. "unicorn" appears only in the body of o1, so the
            ' search covers message bodies.
            Dim sJson = oBrowser.Command("SEARCH-MAILBOX", "SearchQuery", "unicorn")
            Assert.Contains("""total"":1", sJson)
            Assert.Contains("""subject"":""Invoice 17""", sJson)
        End Using
    End Sub

    ''' <summary>
    ''' Writes a two-part message with a text attachment straight to disk, then checks listing,
    ''' display and removal of that attachment.
    ''' </summary>
    <Fact>
    Public Sub AttachmentsAreListedBehindTheLicenceAndRemoved()
        Using oBrowser = Browser.SignedIn()
            Dim sPath = IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox", "att.MAI")
            IO.File.WriteAllText(sPath, "From: bob@example.com" & vbCrLf & "Subject: With file" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf &
                "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "See file" & vbCrLf & "--b" & vbCrLf & "Content-Type: text/plain; name=""plan.txt""" & vbCrLf &
                "Content-Disposition: attachment; filename=""plan.txt""" & vbCrLf & vbCrLf & "step one" & vbCrLf & "--b--" & vbCrLf)
            ' LIST-ATTACHMENTS is refused with ERROR_VALUE 5. GET-MESSAGE still lists the
            ' attachment's FILENAME.
            Assert.Equal("5", Browser.Element(oBrowser.Command("LIST-ATTACHMENTS", "MessageID", "att.MAI", "Folder", "\Inbox"), "ERROR_VALUE"))
            Assert.Contains("<FILENAME><![CDATA[plan.txt]]></FILENAME>", oBrowser.Command("GET-MESSAGE", "Folder", "\Inbox", "ID", "att.MAI"))
            ' Removal is by file name and COUNT reports 1 part removed. The file on disk is
            ' rewritten, so the name no longer appears in it.
            Assert.Equal("1", Browser.Element(oBrowser.Command("REMOVE-ATTACHMENT", "MessageID", "att.MAI", "Folder", "\Inbox", "Attachment", "plan.txt"), "COUNT"))
            Assert.DoesNotContain("plan.txt", IO.File.ReadAllText(sPath))
        End Using
    End Sub

    ''' <summary>
    ''' Opens the reading page, which is reached with %5C as the encoded "\" in Folder. Checks the
    ''' escaped header cells, the refused requests, a move run from the page, and close mode.
    ''' </summary>
    <Fact>
    Public Sub ReadPageShowsTheMessageAndActsOnIt()
        Using oBrowser = Browser.SignedIn()
            Browser.PutMessage("alice", "Inbox", "rd.MAI", "Read me", "Page body")
            Dim sPage = oBrowser.OpenPage("Read.aspx", "ID=rd.MAI&Folder=%5CInbox")
            ' The From cell is HTML-escaped, so the angle brackets become &lt; and &gt;. The Cc
            ' and Received cells come from headers that PutMessage writes.
            Assert.Contains("<td id=""From"">Bob Builder &lt;bob@example.com&gt;</td>", sPage)
            Assert.Contains("<td id=""Subject"">Read me</td>", sPage)
            Assert.Contains("<td id=""Cc"">carol@elsewhere.example</td>", sPage)
            Assert.Contains("<td id=""Received"">Mon, 14 Dec 2026 09:30:00 GMT</td>", sPage)
            ' The same URL fetched with a plain Get instead of OpenPage is refused with
            ' "Validation error".
            Assert.Equal("Validation error", Browser.Text(oBrowser.Get(Browser.Sys & "Read.aspx?ID=rd.MAI&Folder=%5CInbox")))
            ' A Folder value that decodes to markup is refused with "Validation error" instead of
            ' a page.
            Assert.Equal("Validation error", oBrowser.OpenPage("Read.aspx", "ID=rd.MAI&Folder=%3Cscript%3E"))
            oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "Filed")
            ' Cmd=Move with a TargetFolder moves the message. Only the file on disk is checked
            ' afterwards.
            oBrowser.OpenPage("Read.aspx", "ID=rd.MAI&Folder=%5CInbox&Cmd=Move&TargetFolder=%5CFiled")
            Assert.True(Browser.FolderHas("alice", "Filed", "rd.MAI"))
            Assert.Contains("self.close()", oBrowser.OpenPage("Read.aspx", "Mode=Close&NewWindow=1"))
            ' The page opened earlier offers iso-8859-1 among its character-set options.
            Assert.Contains("<option value=""iso-8859-1"">iso-8859-1</option>", sPage)
        End Using
    End Sub

    ''' <summary>
    ''' The body page shows the message text. Print preview shows the subject cell and the body. In
    ''' close mode it closes the window without printing.
    ''' </summary>
    <Fact>
    Public Sub MessageBodyAndPrintPreviewShowTheMessage()
        Using oBrowser = Browser.SignedIn()
            Browser.PutMessage("alice", "Inbox", "bd.MAI", "Printed", "Printable body")
            Assert.Contains("Printable body", oBrowser.OpenPage("MsgBody.aspx", "ID=bd.MAI&Folder=%5CInbox"))
            Dim sPrint = oBrowser.OpenPage("PrintPreview.aspx", "ID=bd.MAI&Folder=%5CInbox")
            Assert.Contains("<td id=""Subject"">Printed</td>", sPrint)
            Assert.Contains("Printable body", sPrint)
            Dim sClosed = oBrowser.OpenPage("PrintPreview.aspx", "Mode=Close")
            Assert.Contains("window.close();", sClosed)
            Assert.DoesNotContain("window.print()", sClosed)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the raw invitation as bytes: ASCII headers and calendar lines, then the description
    ''' bytes exactly as given, then the closing lines. The header's charset can therefore label
    ''' bytes in any encoding, and the file is written straight into Inbox.
    ''' </summary>
    Private Shared Sub PutInvitation(ByVal sID As String, ByVal sCharset As String, ByVal aDescription As Byte())
        Dim sHead = "From: bob@example.com" & vbCrLf & "Subject: Lunch" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: text/calendar; method=REQUEST; charset=" & sCharset & vbCrLf &
            "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf & "BEGIN:VCALENDAR" & vbCrLf & "BEGIN:VEVENT" & vbCrLf & "SUMMARY:Lunch" & vbCrLf & "LOCATION:Corner" & vbCrLf &
            "DTSTART:20261220T120000Z" & vbCrLf & "DTEND:20261220T130000Z" & vbCrLf & "DESCRIPTION:"
        Dim sTail = vbCrLf & "END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf
        Dim aMessage As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(sHead))
        aMessage.AddRange(aDescription)
        aMessage.AddRange(Text.Encoding.ASCII.GetBytes(sTail))
        IO.File.WriteAllBytes(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox", sID), aMessage.ToArray())
    End Sub

    <Fact>
    Public Sub InvitationsShowWhenWhereAndNotes()
        Using oBrowser = Browser.SignedIn()
            PutInvitation("inv8.MAI", "utf-8", Text.Encoding.UTF8.GetBytes("At the café"))
            ' The When line is built from DTSTART and DTEND in UTC, and Where from LOCATION. The
            ' UTF-8 "é" in the description comes out as the entity &#233;.
            Assert.Contains("When: Sunday, 20 December 2026 12:00 - 13:00 (UTC)<br>Where: Corner<br><br>*~*~*~*~*~*~*~*~*~*<br><br>At the caf&#233;", oBrowser.OpenPage("MsgBody.aspx", "ID=inv8.MAI&Folder=%5CInbox"))
            PutInvitation("inv1.MAI", "iso-8859-1", Text.Encoding.ASCII.GetBytes("Bring plans"))
            ' The page title is taken from the Subject header of the invitation.
            Assert.Contains("<title>Lunch</title>", oBrowser.OpenPage("Read.aspx", "ID=inv1.MAI&Folder=%5CInbox"))
            ' Here the iso-8859-1 invitation shows its description after a grey "Notes:" label.
            Assert.Contains("<span style=""color:#888888;"">Notes:</span> Bring plans", oBrowser.OpenPage("MsgBody.aspx", "ID=inv1.MAI&Folder=%5CInbox"))
        End Using
    End Sub

    <Fact>
    Public Sub ImagesShowInlineAndRemoteOnesOnlyFromAllowedSenders()
        ' The registry section inside Registry.ini where the store keeps the webmail service
        ' options; Block Remote Images is set there.
        Const sOptions As String = "SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options"
        Using oBrowser = Browser.SignedIn()
            ' The HTML part points at a remote image, and an image attachment follows as a second
            ' part.
            IO.File.WriteAllText(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox", "pic.MAI"),
                "From: bob@example.com" & vbCrLf & "Subject: Pic" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf &
                "--b" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<p><img src=""http://remote.example/x.png""></p>" & vbCrLf & "--b" & vbCrLf &
                "Content-Type: image/png" & vbCrLf & "Content-Disposition: attachment; filename=""dot.png""" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "iVBORw0KGgo=" & vbCrLf & "--b--" & vbCrLf)
            ' HTML preview and inline images are switched on for this mailbox, and remote images
            ' are blocked service-wide. The Finally block sets all three to Nothing and removes
            ' the allow-list entry, even if an assertion fails.
            Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-PreviewHTML", "1")
            Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-DisplayImagesInline", "1")
            Browser.SetStoreValue("Registry.ini", sOptions, "Block Remote Images", "1")
            Try
                ' The attached image is shown inline through GetContent.aspx, using Sequence=1 and
                ' with "&" escaped as &amp; in the URL.
                Assert.Contains("<img src=""/Mondo/lang/sys/Forms/MAI/GetContent.aspx?ID=pic.MAI&amp;Folder=%5cInbox&amp;Sequence=1"" alt=""dot.png"" />", oBrowser.OpenPage("MsgBody.aspx", "ID=pic.MAI&Folder=%5CInbox"))
                ' With remote images blocked, a FROM that is not allowed gets an empty src instead
                ' of the remote URL.
                Assert.Contains("<img src="""">", oBrowser.OpenPage("MsgBody.aspx", "ID=pic.MAI&Folder=%5CInbox&FROM=carol%40elsewhere.example"))
                ' After the sender's whole domain is allowed, the same request keeps the remote
                ' src unchanged.
                Assert.Equal("1", Browser.Element(oBrowser.Command("ADD-WHITELIST", "Address", "elsewhere.example"), "RETURNVALUE"))
                Assert.Contains("<img src=""http://remote.example/x.png"">", oBrowser.OpenPage("MsgBody.aspx", "ID=pic.MAI&Folder=%5CInbox&FROM=carol%40elsewhere.example"))
            Finally
                oBrowser.Command("DELETE-WHITELIST", "Address", "elsewhere.example")
                Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-PreviewHTML", Nothing)
                Browser.SetStoreValue("Options.ini", "2:example.com/alice", "WebMail-DisplayImagesInline", Nothing)
                Browser.SetStoreValue("Registry.ini", sOptions, "Block Remote Images", Nothing)
            End Try
        End Using
    End Sub

End Class
