''' <summary>Sharing, devices, migration and import, tokens and the remaining commands.</summary>
Public Class SharingTests

    <Fact>
    Public Sub SharesAreGrantedListedAndRemovedWhileLicensedCommandsRefuse()
        Using oBrowser = Browser.SignedIn()
            ' CREATE-FOLDER takes a parent path and a name, with "\" standing for the mailbox
            ' root.
            oBrowser.Command("CREATE-FOLDER", "Parent", "\", "Name", "Team")
            ' GRANT-ACCESS answers True or False rather than 1 or 0. Both a bare mailbox name and
            ' a full address are accepted, while an unknown name is refused with a message.
            Assert.Equal("True", Browser.Element(oBrowser.Command("GRANT-ACCESS", "Folder", "\Team", "ME_MAILBOX_NAME", "bob", "ME_ACCESS", "FULL"), "RETURNVALUE"))
            Assert.Contains("The mailbox specified is incorrect", oBrowser.Command("GRANT-ACCESS", "Folder", "\Team", "ME_MAILBOX_NAME", "nobody"))
            Assert.Equal("True", Browser.Element(oBrowser.Command("GRANT-ACCESS", "Folder", "\Team", "ME_MAILBOX_NAME", "bob@example.com", "ME_ACCESS", "FULL"), "RETURNVALUE"))
            ' LIST-SHARES names the shared folder without its leading backslash.
            Assert.Contains("<RESOURCE><![CDATA[Team]]>", oBrowser.Command("LIST-SHARES"))
            ' GET-MAILBOX-SHARED-STATUS still answers 0 after a folder share has been granted.
            Assert.Equal("0", Browser.Element(oBrowser.Command("GET-MAILBOX-SHARED-STATUS"), "RETURNVALUE"))
            oBrowser.Command("REVOKE-ACCESS", "Folder", "\Team", "ME_MAILBOX_NAME", "bob")
            ' REMOVE-SHARE takes the resource as LIST-SHARES names it. The folder must then drop
            ' out of the list.
            Assert.Equal("True", Browser.Element(oBrowser.Command("REMOVE-SHARE", "Resource", "Team"), "RETURNVALUE"))
            Assert.DoesNotContain("Team", oBrowser.Command("LIST-SHARES"))
            oBrowser.Command("CREATE-FOLDER", "Parent", "\Team", "Name", "Sub")
            oBrowser.Command("GRANT-ACCESS", "Folder", "\Team\Sub", "ME_MAILBOX_NAME", "bob", "ME_ACCESS", "FULL")
            oBrowser.Command("REVOKE-ACCESS", "Folder", "\Team\Sub", "ME_MAILBOX_NAME", "bob")
            ' After the grant and revoke on the subfolder, its Shares.ini section must hold no key
            ' for the grantee. The case-insensitive regex scans from the section header to the
            ' next "[" looking for that key.
            Assert.DoesNotMatch("(?i)\[SF:example.com/alice/Team/Sub\][^\[]*example.com/bob=", IO.File.ReadAllText(IO.Path.Combine(Browser.StoreRoot, "Shares.ini")))
            ' An F entry for the signed-in mailbox is written directly into Shares.ini under the
            ' other mailbox's inbox. Folder commands can then reach that inbox through the
            ' Root-Shares path.
            Browser.SetStoreValue("Shares.ini", "SF:example.com/bob/Inbox", "example.com/alice", "F")
            Try
                ' The Root-Shares\Mailbox-<name> path maps onto that mailbox's own folders. The
                ' new folder must appear on disk under the owner's MAILROOT inbox, and deleting it
                ' by the same path must succeed.
                Assert.Equal("1", Browser.Element(oBrowser.Command("CREATE-FOLDER", "Parent", "\Root-Shares\Mailbox-bob\Inbox", "Name", "FromAlice"), "RETURNVALUE"))
                Assert.True(IO.Directory.Exists(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "bob", "Inbox", "FromAlice")))
                Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-FOLDER", "Path", "\Root-Shares\Mailbox-bob\Inbox\FromAlice"), "RETURNVALUE"))
            Finally
                ' The injected share entry is removed even when an assertion above fails.
                Browser.SetStoreValue("Shares.ini", "SF:example.com/bob/Inbox", "example.com/alice", Nothing)
            End Try
            ' Each of these commands is refused with return value 5, whatever resource and mailbox
            ' parameters are passed.
            For Each sCmd In {"ADD-SHARE", "HAS-ACCESS", "LIST-SHARED_MAILBOXES", "LIST-SHARED_FOLDERS", "LIST-MAILBOXES", "ADD-CONNECTION", "REMOVE-CONNECTION"}
                Assert.Equal("5", Browser.Element(oBrowser.Command(sCmd, "Resource", "Team", "Mailbox", "bob"), "RETURNVALUE"))
            Next
            ' LIST-CONNECTIONS is not refused; it answers return value 1 as the last child of its
            ' element.
            Assert.Contains("<RETURNVALUE>1</RETURNVALUE></BASEELEMENT>", oBrowser.Command("LIST-CONNECTIONS"))
            Browser.PutMessage("alice", "Team", "own.MAI", "Alice's own")
            ' LIST-MESSAGES on the other mailbox's SF: Team path is expected to list the message
            ' placed in the caller's own Team folder.
            Assert.Contains("own.MAI", oBrowser.Command("LIST-MESSAGES", "URI", "SF:example.com/bob/Team"))
        End Using
    End Sub

    <Fact>
    Public Sub AnotherMailboxStaysClosedWithoutTheSharingLicence()
        ' The other mailbox creates a contact, an appointment and a message, then grants full
        ' access on its root. Each read route tried afterwards must still yield nothing of those
        ' items to the grantee.
        Dim sContact, sAppointment As String
        Using oBob = Browser.SignedIn("bob@example.com", "Builder22")
            ' The UIDs are taken from the ADD answers so the second session can ask for exactly
            ' these items.
            sContact = Browser.Element(oBob.Command("ADD-CONTACT", "Email", "secret@far.example", "FullName", "Secret Person"), "UID")
            sAppointment = Browser.Element(oBob.Command("ADD-APPOINTMENT", "StartTime", "2027-06-01-10-00", "FinishTime", "2027-06-01-11-00", "Description", "Bob private"), "UID")
            Browser.PutMessage("bob", "Inbox", "private.MAI", "Bob private mail")
            Assert.Equal("True", Browser.Element(oBob.Command("GRANT-ACCESS", "Folder", "\", "ME_MAILBOX_NAME", "alice", "ME_ACCESS", "FULL"), "RETURNVALUE"))
        End Using
        Using oAlice = Browser.SignedIn()
            ' Both the URI and the Folder parameter forms are tried, and each must answer 0.
            Assert.Equal("0", Browser.Element(oAlice.Command("GET-CONTACT", "ID", sContact, "URI", "SF:example.com/bob/Contacts"), "RETURNVALUE"))
            Assert.Equal("0", Browser.Element(oAlice.Command("GET-CONTACT", "ID", sContact, "Folder", "SF:example.com/bob/Contacts"), "RETURNVALUE"))
            ' The export and the Read and PrintPreview pages are checked by the absence of the
            ' private text rather than by a return value.
            Assert.DoesNotContain("Bob private", oAlice.Command("EXPORT-APPOINTMENT", "ID", sAppointment, "ResourceID", "SF:example.com/bob/Calendar"))
            ' The SF: path is URL-encoded because it is passed in a page query string.
            Assert.DoesNotContain("Bob private mail", oAlice.OpenPage("Read.aspx", "ID=private.MAI&URI=SF%3Aexample.com%2Fbob%2FInbox"))
            Assert.DoesNotContain("Bob private mail", oAlice.OpenPage("PrintPreview.aspx", "ID=private.MAI&URI=SF%3Aexample.com%2Fbob%2FInbox"))
        End Using
        Using oBob = Browser.SignedIn("bob@example.com", "Builder22")
            ' The root grant is revoked in a fresh session of the owning mailbox.
            oBob.Command("REVOKE-ACCESS", "Folder", "\", "ME_MAILBOX_NAME", "alice")
        End Using
    End Sub

    <Fact>
    Public Sub DeviceCachesAreCleared()
        ' This is where the device's ActiveSync cache file lives under the store's MailConfig
        ' tree. It must be gone after the cache is removed.
        Dim sCache = IO.Path.Combine(Browser.StoreRoot, "MailConfig", "ActiveSync", "example.com", "alice", "PHONE1", "cache.dat")
        Using oBrowser = Browser.SignedIn()
            Assert.Contains("<DEVICE><![CDATA[PHONE1]]></DEVICE><DISPLAY><![CDATA[Alice's phone]]>", oBrowser.Command("LIST-EASDEVICES"))
            Assert.Contains("<DEVICE><![CDATA[PDA1]]>", oBrowser.Command("LIST-SYNCMLDEVICES"))
            Assert.Equal("True", Browser.Element(oBrowser.Command("REMOVE-EASCACHE", "DeviceID", "PHONE1"), "RETURNVALUE"))
            Assert.False(IO.File.Exists(sCache))
            ' Removing the cache deletes the file but leaves the device in the list.
            Assert.Contains("PHONE1", oBrowser.Command("LIST-EASDEVICES"))
            Assert.Equal("True", Browser.Element(oBrowser.Command("REMOVE-SYNCMLCACHE", "DeviceID", "PDA1"), "RETURNVALUE"))
            ' An unknown SyncML device answers False rather than an error.
            Assert.Equal("False", Browser.Element(oBrowser.Command("REMOVE-SYNCMLCACHE", "DeviceID", "NOPE"), "RETURNVALUE"))
        End Using
    End Sub

    ''' <summary>Answers one CardDAV REPORT on a free local port with a multistatus holding the vCard; the URL to ask.</summary>
    Private Shared Function ServeAddressBook(ByVal sCard As String) As String
        ' Binding port 0 lets the system pick a free port. The probe is stopped at once and only
        ' the number is kept, so that HttpListener can bind the same port.
        Dim oProbe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oProbe.Start()
        Dim iPort = CType(oProbe.LocalEndpoint, IPEndPoint).Port
        oProbe.Stop()
        ' The trailing slash is required because HttpListener prefixes must end in one.
        Dim sURL = "http://127.0.0.1:" & iPort & "/contacts/"
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(sURL)
        oListener.Start()
        ' The reply runs on its own thread so the test thread can go on to send the command whose
        ' handler makes the request. The state array carries the listener first and the vCard
        ' second.
        Dim oServer As New Threading.Thread(AddressOf AnswerReport)
        oServer.Start(New Object() {oListener, sCard})
        Return sURL
    End Function

    ''' <summary>Answers the listener's one request (oState: the listener and the vCard) and stops it.</summary>
    Private Shared Sub AnswerReport(ByVal oState As Object)
        Dim oListener As HttpListener = CType(oState(0), HttpListener)
        ' GetContext blocks until a request arrives, and only that one request is answered.
        Dim oContext As HttpListenerContext = oListener.GetContext()
        ' The vCard is XML-escaped so that characters such as & or < in it keep the multistatus
        ' body well formed.
        Dim aBody As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0""?><d:multistatus xmlns:d=""DAV:"" xmlns:c=""urn:ietf:params:xml:ns:carddav""><d:response>" &
            "<d:href>/contacts/1.vcf</d:href><d:propstat><d:prop><c:address-data>" & Security.SecurityElement.Escape(CStr(oState(1))) &
            "</c:address-data></d:prop></d:propstat></d:response></d:multistatus>")
        ' Only REPORT gets 207 Multi-Status; any other method gets 405 with the same body.
        oContext.Response.StatusCode = If(oContext.Request.HttpMethod = "REPORT", 207, 405)
        oContext.Response.OutputStream.Write(aBody, 0, aBody.Length)
        oContext.Response.Close()
        ' Stopping the listener after the one response frees the port and lets the thread end.
        oListener.Stop()
    End Sub

    <Fact>
    Public Sub FoldersAreImportedAndMigrationsQueued()
        Using oBrowser = Browser.SignedIn("bob@example.com", "Builder22")
            Dim sURL = ServeAddressBook("BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Imogen Import" & vbCrLf & "N:Import;Imogen;;;" & vbCrLf & "EMAIL;TYPE=INTERNET:imogen@far.example" & vbCrLf & "END:VCARD")
            ' The carddav import reads the address book served above. The imported contact must
            ' then be found by a filter on its name.
            Assert.Equal("1", Browser.Element(oBrowser.Command("IMPORT-FOLDER", "Protocol", "carddav", "Source", sURL, "SourceUserName", "bob", "SourcePassword", "x"), "RETURNVALUE"))
            Assert.Contains("<FULLNAME><![CDATA[Imogen Import]]>", oBrowser.Command("LIST-CONTACTS", "Filter", "imogen"))
            ' A caldav source that can't be read gives return value 0 and a message naming the
            ' source URL.
            Dim sRefused = oBrowser.Command("IMPORT-FOLDER", "Protocol", "caldav", "Source", "http://127.0.0.1:9/calendar/", "SourceUserName", "bob", "SourcePassword", "x")
            Assert.Equal("0", Browser.Element(sRefused, "RETURNVALUE"))
            Assert.Contains("Import from http://127.0.0.1:9/calendar/ failed", sRefused)
            Assert.Equal("0", Browser.Element(oBrowser.Command("IMPORT-FOLDER", "Protocol", "imap", "Source", "127.0.0.1", "SourceUserName", "bob", "SourcePassword", "x"), "RETURNVALUE"))
            ' The migration is queued with port 0, and QUERY-MIGRATION reports it as 143, the
            ' standard IMAP port.
            Assert.Equal("True", Browser.Element(oBrowser.Command("QUEUE-MIGRATION", "ServerAddress", "127.0.0.1", "Port", "0", "SourceUserName", "old", "SourcePassword", "pw"), "RETURNVALUE"))
            Dim sQueued = oBrowser.Command("QUERY-MIGRATION")
            Assert.Equal("Queued", Browser.Element(sQueued, "STATUS"))
            Assert.Equal("143", Browser.Element(sQueued, "PORT"))
            ' Dequeuing removes the entry. QUERY-MIGRATION then reports EXISTS 0, and a second
            ' dequeue answers 0.
            Assert.Equal("1", Browser.Element(oBrowser.Command("DEQUEUE-MIGRATION"), "RETURNVALUE"))
            Assert.Equal("0", Browser.Element(oBrowser.Command("QUERY-MIGRATION"), "EXISTS"))
            Assert.Equal("0", Browser.Element(oBrowser.Command("DEQUEUE-MIGRATION"), "RETURNVALUE"))
        End Using
    End Sub

    <Fact>
    Public Sub TokensSignInAgainUntilRevokedAndAdsAreListed()
        Using oBrowser = Browser.SignedIn()
            ' TOKEN-GRANT sets an AuthenticationToken cookie. Copied into a fresh browser with no
            ' session, that cookie makes TOKEN-VERIFY answer 1.
            Assert.Equal("1", Browser.Element(oBrowser.Command("TOKEN-GRANT"), "RETURNVALUE"))
            Dim oToken = oBrowser.Cookie("AuthenticationToken")
            Using oOther As New Browser
                oOther.Cookies.Add(oToken)
                Assert.Equal("1", Browser.Element(Browser.Text(oOther.Post(Browser.Handler, New Dictionary(Of String, String) From {{"Cmd", "TOKEN-VERIFY"}})), "RETURNVALUE"))
            End Using
            ' After TOKEN-REVOKE the same copied cookie verifies as 0, so the revocation is held
            ' by the server and not only in the browser's cookies.
            Assert.Equal("1", Browser.Element(oBrowser.Command("TOKEN-REVOKE"), "RETURNVALUE"))
            Using oOther As New Browser
                oOther.Cookies.Add(oToken)
                Assert.Equal("0", Browser.Element(Browser.Text(oOther.Post(Browser.Handler, New Dictionary(Of String, String) From {{"Cmd", "TOKEN-VERIFY"}})), "RETURNVALUE"))
            End Using
            ' LIST-ADS answers numbered AD elements, each with a TITLE.
            Assert.Contains("<AD ID=""1""><TITLE>Example Ltd webmail</TITLE>", oBrowser.Command("LIST-ADS"))
            ' SEARCH-CHAT answers an empty JSON object for this query.
            Assert.Equal("{}", oBrowser.Command("SEARCH-CHAT", "SearchQuery", "hello"))
        End Using
    End Sub

End Class
