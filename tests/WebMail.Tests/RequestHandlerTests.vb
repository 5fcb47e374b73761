Imports System.IO

''' <summary>The request handler's commands, posted to Request.aspx as the browser client sends them.</summary>
Public Class RequestHandlerTests

    ''' <summary>
    ''' Signs in as a browser would and checks the session values it gets back. It then checks that
    ''' a sync-client LOGIN is refused on licence grounds. A second browser checks a JSON-format
    ''' sign-in and the translation lookup that follows it.
    ''' </summary>
    <Fact>
    Public Sub LoginAndTranslations()
        Using oBrowser As New Browser
            Dim sAnswer = oBrowser.Login("alice@example.com", "Wonderland1")
            Assert.Equal("1", Browser.Element(sAnswer, "RETURNVALUE"))
            ' The pattern accepts exactly 36 characters of lowercase hex digits and hyphens, the
            ' length of a hyphenated GUID. It is applied both to the token the browser keeps and
            ' to the ME_SID element in the answer.
            Assert.Matches("^[0-9a-f-]{36}$", oBrowser.ValidationToken)
            Assert.Matches("^[0-9a-f-]{36}$", Browser.Element(sAnswer, "ME_SID"))
            ' This LOGIN is posted directly on the same browser with Client set to MESYNC. It must
            ' be refused with return value 5 and the licence text, although the credentials are
            ' the ones that just succeeded.
            sAnswer = Browser.Text(oBrowser.Post(Browser.Handler, New Dictionary(Of String, String) From {
                {"Cmd", "LOGIN"}, {"Username", "alice@example.com"}, {"Password", "Wonderland1"}, {"Client", "MESYNC"}}))
            Assert.Equal("5", Browser.Element(sAnswer, "RETURNVALUE"))
            Assert.Contains("The license for this software prevents access", sAnswer)
        End Using
        ' A fresh browser shows two things: the JSON format reports success as
        ' AuthenticationResult 1, and a user name given without its domain is accepted.
        Using oBrowser As New Browser
            Dim sJson = Browser.Text(oBrowser.Post(Browser.Handler, New Dictionary(Of String, String) From {
                {"Cmd", "LOGIN"}, {"Format", "JSON"}, {"UserName", "alice"}, {"Password", "Wonderland1"}}))
            Assert.Contains("""AuthenticationResult"":1", sJson)
            ' GET-TRANSLATIONS takes a comma-separated token list and answers a JSON object. The
            ' object maps each bracketed token to its text, and the exact string compare also
            ' fixes the order of the keys.
            Assert.Equal("{""[ME_TXT-Login]"":""Login"",""[ME_TXT-Reset]"":""Reset""}", oBrowser.Command("GET-TRANSLATIONS", "Tokens", "[ME_TXT-Login],[ME_TXT-Reset]"))
        End Using
    End Sub

    <Fact>
    Public Sub InlineSignInTimeoutTokenAndUnknownCommand()
        Using oBrowser As New Browser
            ' Before any sign-in, a session command is answered with the TIMEOUT schema rather
            ' than an error message.
            Assert.Contains("SCHEMA=""TIMEOUT""", oBrowser.Command("GET-AUTORESPONSE"))
            ' GET-MBX-OPTIONS accepts credentials inline. A wrong password gives return value 0,
            ' and the right one answers the OPTIONS schema.
            Assert.Equal("0", Browser.Element(oBrowser.Command("GET-MBX-OPTIONS", "Username", "bob@example.com", "Password", "wrong"), "RETURNVALUE"))
            Assert.Contains("SCHEMA=""OPTIONS""", oBrowser.Command("GET-MBX-OPTIONS", "Username", "bob@example.com", "Password", "Builder22"))
            ' After the inline sign-in, the same browser asking without credentials no longer gets
            ' TIMEOUT. It is told the method is invalid without a token, so the inline credentials
            ' left no usable session.
            Assert.Contains("Requested method is invalid without token.", oBrowser.Command("GET-AUTORESPONSE"))
            oBrowser.Login("bob@example.com", "Builder22")
            ' Once properly signed in, an unknown command name gets the invalid-method message
            ' instead of a timeout.
            Assert.Contains("Requested method is invalid.", oBrowser.Command("NO-SUCH-COMMAND"))
        End Using
    End Sub

    ''' <summary>
    ''' Country blocking depends on two stored values. One is a GeoIP table in Registry.ini that
    ''' maps client addresses to countries. The other is the global Login-Blocked Countries list in
    ''' Options.ini.
    ''' </summary>
    <Fact>
    Public Sub SignInIsRefusedFromABlockedCountry()
        Const sGeoIP As String = "SOFTWARE\CylaTia\CylaTia\GeoIP"
        ' The loopback address is mapped to GB, so requests from the test client resolve to that
        ' country.
        Browser.SetStoreValue("Registry.ini", sGeoIP, "127.0.0.1", "GB")
        Try
            ' With only FR blocked, the sign-in succeeds. Adding GB to the comma-separated list
            ' turns the same sign-in into return value 0.
            Browser.SetStoreValue("Options.ini", "0:GLOBAL", "Login-Blocked Countries", "FR")
            Assert.Equal("1", Browser.Element(New Browser().Login("alice@example.com", "Wonderland1"), "RETURNVALUE"))
            Browser.SetStoreValue("Options.ini", "0:GLOBAL", "Login-Blocked Countries", "FR, GB")
            Assert.Equal("0", Browser.Element(New Browser().Login("alice@example.com", "Wonderland1"), "RETURNVALUE"))
            ' Loopback now maps to an allowed country and the forwarded address maps to GB. The
            ' refusal below can therefore only come from X-Forwarded-For being taken as the client
            ' address.
            Browser.SetStoreValue("Registry.ini", sGeoIP, "127.0.0.1", "US")
            Browser.SetStoreValue("Registry.ini", sGeoIP, "192.0.2.1", "GB")
            Dim oProxied As New Browser()
            oProxied.Header("X-Forwarded-For", "192.0.2.1")
            Assert.Equal("0", Browser.Element(oProxied.Login("alice@example.com", "Wonderland1"), "RETURNVALUE"))
        Finally
            ' Each value set above is reset with Nothing inside Finally. Other tests that sign in
            ' from loopback are then not blocked, even when an assertion here fails.
            Browser.SetStoreValue("Options.ini", "0:GLOBAL", "Login-Blocked Countries", Nothing)
            Browser.SetStoreValue("Registry.ini", sGeoIP, "127.0.0.1", Nothing)
            Browser.SetStoreValue("Registry.ini", sGeoIP, "192.0.2.1", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub BatchAnswersEachCommand()
        Using oBrowser As New Browser
            oBrowser.Login("alice@example.com", "Wonderland1")
            ' BATCH takes one command per CRLF-separated line. Each line is a set of CR-terminated
            ' name=value pairs starting with Cmd, so each command carries its own parameters.
            Dim sAnswer = oBrowser.Command("BATCH", "Batch", "Cmd=GET-AUTORESPONSE" & vbCr & "Part=1" & vbCrLf & "Cmd=GET-AUTOSIGNATURE" & vbCr & "HTMLFormat=1" & vbCrLf & "Cmd=CALCULATE-QUOTA" & vbCr)
            ' CRLFs in the answer become spaces so the single-line regex can span it. The answer
            ' must be one BATCH element with LENGTH 3, holding one result per command in the order
            ' sent; CALCULATE-QUOTA uses the QUOTA schema.
            Assert.Matches("^<BATCH SCHEMA=""RESULTS"" METHOD=""BATCH"" LENGTH=""3"">\s*<BASEELEMENT SCHEMA=""RESULT"" METHOD=""GET-AUTORESPONSE"">.*<BASEELEMENT SCHEMA=""RESULT"" METHOD=""GET-AUTOSIGNATURE"">.*" &
                "<BASEELEMENT SCHEMA=""QUOTA"" METHOD=""CALCULATE-QUOTA"">.*</BATCH>$", sAnswer.Replace(vbCrLf, " "))
        End Using
    End Sub

    <Fact>
    Public Sub LogOffEndsTheSession()
        Using oBrowser As New Browser
            oBrowser.Login("alice@example.com", "Wonderland1")
            ' LOG-OFF answers a plain RESULT. Any session command after it gets TIMEOUT, just as a
            ' browser that never signed in would.
            Assert.Contains("SCHEMA=""RESULT""", oBrowser.Command("LOG-OFF"))
            Assert.Contains("SCHEMA=""TIMEOUT""", oBrowser.Command("GET-AUTOSIGNATURE"))
        End Using
    End Sub

    <Fact>
    Public Sub MailboxOptionsAreSetAndReadBack()
        Using oBrowser As New Browser
            oBrowser.Login("alice@example.com", "Wonderland1")
            ' A value written with SET-MBX-OPTION must read back the same through both
            ' GET-MBX-OPTION and GET-OPTION-VALUE.
            Assert.Equal("1", Browser.Element(oBrowser.Command("SET-MBX-OPTION", "Prop", "WebMail-EditorFont", "Val", "Georgia"), "RETURNVALUE"))
            Assert.Equal("Georgia", Browser.Element(oBrowser.Command("GET-MBX-OPTION", "Prop", "WebMail-EditorFont"), "VALUE"))
            Assert.Equal("Georgia", Browser.Element(oBrowser.Command("GET-OPTION-VALUE", "Option", "WebMail-EditorFont"), "VALUE"))
            ' A value containing an ampersand comes back entity-escaped. The VALUE text that
            ' Element returns keeps the &amp; form.
            oBrowser.Command("SET-MBX-OPTION", "Prop", "WebMail-EditorFont", "Val", "Sans & Serif")
            Assert.Equal("Sans &amp; Serif", Browser.Element(oBrowser.Command("GET-MBX-OPTION", "Prop", "WebMail-EditorFont"), "VALUE"))
            ' Property names outside the known set are rejected with an Invalid option message
            ' rather than stored.
            Assert.Contains("Invalid option", oBrowser.Command("SET-MBX-OPTION", "Prop", "NotAnOption", "Val", "1"))
            ' SET-MBX-OPTIONS takes an XML list of name/value pairs. The display name here carries
            ' escaped angle brackets, which the scope 2 answer later strips.
            Dim sOptions = "<options><option><name>Theme</name><value>Dark</value></option><option><name>DisplayName</name><value>Alice &lt;L&gt;</value></option></options>"
            Assert.Equal("1", Browser.Element(oBrowser.Command("SET-MBX-OPTIONS", "Options", sOptions), "RETURNVALUE"))
            ' Scope 0 lists stored options, each as PROP, TYPE and a CDATA-wrapped VALUE.
            Assert.Contains("<PROP>Theme</PROP><TYPE>string</TYPE><VALUE><![CDATA[Dark]]></VALUE>", oBrowser.Command("GET-MBX-OPTIONS", "Scope", "0"))
            ' The favourites value is a pipe-separated list mixing backslash folder paths with an
            ' SF: path into a mailbox. The scope 2 assertions below check how it is expanded.
            Assert.Equal("1", Browser.Element(oBrowser.Command("SET-MBX-OPTION", "Prop", "WebMail-Favourites", "Val", "\Calendar|SF:example.com/alice/Notes|\Inbox"), "RETURNVALUE"))
            Const sServices As String = "SOFTWARE\CylaTia\CylaTia\Services\"
            ' Scope 2 output depends on server state. An XMPP status for the mailbox, the Running
            ' flag of the mexmpps service and the webmail search flag are set, so that ChatEnabled
            ' and SearchButtonEnabled come out true.
            Browser.SetStoreValue("Options.ini", "2:example.com/alice", "XMPP-Status", "2")
            Browser.SetStoreValue("Registry.ini", sServices & "mexmpps", "Running", "1")
            Browser.SetStoreValue("Registry.ini", sServices & "WEBMAIL\Options", "Mailbox Search Enabled", "1")
            Dim sAll As String
            ' The stored values are cleared straight after the one command that needs them, before
            ' any assertion can fail and leave them behind.
            Try
                sAll = oBrowser.Command("GET-MBX-OPTIONS", "Scope", "2")
            Finally
                Browser.SetStoreValue("Options.ini", "2:example.com/alice", "XMPP-Status", Nothing)
                Browser.SetStoreValue("Registry.ini", sServices & "mexmpps", "Running", Nothing)
                Browser.SetStoreValue("Registry.ini", sServices & "WEBMAIL\Options", "Mailbox Search Enabled", Nothing)
            End Try
            Assert.Contains("<PROP>LoginPagePath</PROP>", sAll)
            ' The display name set above comes back with its angle brackets removed.
            Assert.Contains("<![CDATA[Alice L]]>", sAll)
            Assert.Matches("<PROP>ChatEnabled</PROP>\s*<TYPE>boolean</TYPE><VALUE><!\[CDATA\[true\]\]>", sAll)
            Assert.Matches("<PROP>SearchButtonEnabled</PROP>\s*<TYPE>boolean</TYPE><VALUE><!\[CDATA\[true\]\]>", sAll)
            ' Favourites come back in stored order, each typed by folder class: the calendar as
            ' IPF.Appointment, the SF: Notes folder as IPF.StickyNote and the inbox as IPF.Note.
            Assert.Matches("<class><!\[CDATA\[IPF.Appointment\]\]></class>.*<class><!\[CDATA\[IPF.StickyNote\]\]></class>.*<class><!\[CDATA\[IPF.Note\]\]></class>", sAll)
            ' The SF: favourite keeps its full path and is named by its last path segment.
            Assert.Contains("<path><![CDATA[SF:example.com/alice/Notes]]></path><name><![CDATA[Notes]]></name>", sAll)
        End Using
    End Sub

    <Fact>
    Public Sub ChangePasswordSignsInWithTheNewOne()
        Using oBrowser As New Browser
            oBrowser.Login("bob@example.com", "Builder22")
            ' A blank new password and reuse of the current one are each refused with a message. A
            ' wrong current password gives 0, and only the correct current password with a new one
            ' gives 1.
            Assert.Contains("Passwords cannot be blank", oBrowser.Command("CHANGE-PASSWORD", "Password", "Builder22", "NewPassword", ""))
            Assert.Contains("cannot match a previous password", oBrowser.Command("CHANGE-PASSWORD", "Password", "Builder22", "NewPassword", "Builder22"))
            Assert.Equal("0", Browser.Element(oBrowser.Command("CHANGE-PASSWORD", "Password", "wrong", "NewPassword", "Digger33"), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("CHANGE-PASSWORD", "Password", "Builder22", "NewPassword", "Digger33"), "RETURNVALUE"))
        End Using
        Using oBrowser As New Browser
            ' A fresh browser shows the change was stored: the old password now fails and the new
            ' one signs in.
            Assert.Equal("0", Browser.Element(oBrowser.Login("bob@example.com", "Builder22"), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBrowser.Login("bob@example.com", "Digger33"), "RETURNVALUE"))
            ' The password is changed back so other tests that sign in with the original still
            ' succeed.
            Assert.Equal("1", Browser.Element(oBrowser.Command("CHANGE-PASSWORD", "Password", "Digger33", "NewPassword", "Builder22"), "RETURNVALUE"))
        End Using
    End Sub

    <Fact>
    Public Sub AutoResponseIsSetAndReadBack()
        Using oBrowser As New Browser
            oBrowser.Login("alice@example.com", "Wonderland1")
            ' The subject includes a non-ASCII character to check that it survives the round trip
            ' unchanged.
            Assert.Equal("1", Browser.Element(oBrowser.Command("SET-AUTORESPONSE", "Enabled", "1", "Subject", "Au café", "Body", "Back on Monday"), "RETURNVALUE"))
            Dim sAnswer = oBrowser.Command("GET-AUTORESPONSE")
            Assert.Equal("1", Browser.Element(sAnswer, "ENABLED"))
            Assert.Equal("Au café", Browser.Element(sAnswer, "SUBJECT"))
            Assert.Equal("Back on Monday", Browser.Element(sAnswer, "BODY"))
            ' GET-AUTOSIGNATURE is expected to answer an empty SIGNATURE element for this mailbox.
            Assert.Equal("", Browser.Element(oBrowser.Command("GET-AUTOSIGNATURE"), "SIGNATURE"))
        End Using
    End Sub

    <Fact>
    Public Sub UsageAndSummaryCountTheStore()
        Using oBrowser As New Browser
            oBrowser.Login("alice@example.com", "Wonderland1")
            ' Counts are read before and after a message file is dropped straight into the inbox
            ' folder on disk. The commands must therefore reflect the store as it is on disk, not
            ' an earlier answer.
            Dim iUnread = CInt(Browser.Element(oBrowser.Command("ACCOUNT-SUMMARY"), "INBOX_UNREAD"))
            Dim iSize = CInt(Browser.Element(oBrowser.Command("GET-MAILBOX-USAGE"), "SIZE"))
            ' The .MAI file has From and Subject headers and a 4096-byte body. It must raise
            ' INBOX_UNREAD by exactly one.
            File.WriteAllText(Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox", "usage-test.MAI"),
                "From: bob@example.com" & vbCrLf & "Subject: Usage" & vbCrLf & vbCrLf & New String("x"c, 4096))
            Assert.Equal(iUnread + 1, CInt(Browser.Element(oBrowser.Command("ACCOUNT-SUMMARY"), "INBOX_UNREAD")))
            ' The 4096-byte body must raise SIZE by at least 4, which is what it adds when counted
            ' in kilobytes. The >= comparison leaves room for the headers and rounding.
            Assert.True(CInt(Browser.Element(oBrowser.Command("GET-MAILBOX-USAGE"), "SIZE")) >= iSize + 4)
            Assert.True(CInt(Browser.Element(oBrowser.Command("CALCULATE-QUOTA"), "SIZE")) >= iSize + 4)
        End Using
    End Sub

End Class
