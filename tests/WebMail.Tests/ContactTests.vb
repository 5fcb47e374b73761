''' <summary>Contacts, contact groups and the address book, through the request handler.</summary>
Public Class ContactTests

    ''' <summary>
    ''' Sends ADD-CONTACT with the given fields, passed as alternating field names and values, and
    ''' returns the UID element of the reply. Later commands name the contact by that UID.
    ''' </summary>
    Private Shared Function AddContact(ByVal oBrowser As Browser, ParamArray aFields() As String) As String
        Return Browser.Element(oBrowser.Command("ADD-CONTACT", aFields), "UID")
    End Function

    ''' <summary>
    ''' Takes one contact through add, list, read, edit, summary and delete, then checks that a bad
    ''' address and a bad ID are refused.
    ''' </summary>
    <Fact>
    Public Sub ContactsAreAddedReadEditedAndDeleted()
        Using oBrowser = Browser.SignedIn()
            ' First and last names are sent as separate fields; the FULLNAME check below expects
            ' them joined with a single space.
            Dim sID = AddContact(oBrowser, "Email", "gina@far.example", "FirstName", "Gina", "LastName", "Grey", "PhoneM", "0700", "Note", "Met in Oslo")
            ' The filter "gina@" is only part of the email address, so the listing must match on a
            ' substring of the address.
            Assert.Contains("<ELEMENT ID=""" & sID & """", oBrowser.Command("LIST-CONTACTS", "Filter", "gina@"))
            Dim sContact = oBrowser.Command("GET-CONTACT", "ID", sID)
            Assert.Equal("Gina Grey", Browser.Element(sContact, "FULLNAME"))
            Assert.Equal("Met in Oslo", Browser.Element(sContact, "NOTE"))
            ' Only PhoneM is sent, and RETURNVALUE 1 reports success. The later summary shows the
            ' new number.
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-CONTACT", "ID", sID, "PhoneM", "0799"), "RETURNVALUE"))
            ' The summary is a cut-down view of the contact. Element gives Nothing when a tag is
            ' absent, so the Null check proves that NOTE is left out here although GET-CONTACT
            ' returned it.
            Dim sSummary = oBrowser.Command("GET-CONTACT-SUMMARY", "ID", sID)
            Assert.Equal("0799", Browser.Element(sSummary, "PHONEM"))
            Assert.Null(Browser.Element(sSummary, "NOTE"))
            ' The exact layout is checked: the contact ID sits in a CONTACT element under the
            ' DELETE-CONTACT method, and a CRLF comes before RETURNVALUE.
            Assert.Contains("METHOD=""DELETE-CONTACT""><CONTACT ID=""" & sID & """>" & vbCrLf & "<RETURNVALUE>1</RETURNVALUE>", oBrowser.Command("DELETE-CONTACT", "ID", sID))
            ' Once deleted, GET-CONTACT answers RETURNVALUE 0 for the same ID.
            Assert.Equal("0", Browser.Element(oBrowser.Command("GET-CONTACT", "ID", sID), "RETURNVALUE"))
            ' A non-ASCII letter in the local part of the address is refused with an "invalid
            ' characters" message, and no contact is made.
            Assert.Contains("invalid characters", oBrowser.Command("ADD-CONTACT", "Email", "jöhn@far.example"))
            ' An ID that contains a parent-directory step ("../") is answered with "Invalid
            ' Target" rather than an edit.
            Assert.Contains("Invalid Target", oBrowser.Command("EDIT-CONTACT", "ID", "../x", "PhoneM", "1"))
        End Using
    End Sub

    ''' <summary>
    ''' Covers paging and sorting of contacts, the directory sources, the address-book columns, the
    ''' store-wide contact limit and the per-address checks of CHECK-ADDRESSLIST.
    ''' </summary>
    <Fact>
    Public Sub ContactListsAddressBookAndAddressChecks()
        Using oBrowser = Browser.SignedIn()
            ' Contacts are added out of alphabetical order so that the FullName sort below has
            ' something to reorder.
            For Each sName In {"Zed", "Amy", "Kim"}
                AddContact(oBrowser, "Email", sName.ToLower() & "@list.example", "FullName", sName & " Lister")
            Next
            ' Three contacts match the filter. With IPP 2 and Page 1, TOTAL_ITEMS counts all 3
            ' while ITEMS_CURRENT_PAGE counts the 2 on this page.
            Dim sList = oBrowser.Command("LIST-CONTACTS", "Filter", "@list.example", "SortField", "FullName", "SortOrder", "Asc", "IPP", "2", "Page", "1")
            Assert.Contains("TOTAL_ITEMS=""3""", sList)
            Assert.Contains("ITEMS_CURRENT_PAGE=""2""", sList)
            Assert.Matches("(?s)Amy Lister.*Kim Lister.*Zed Lister", sList)
            ' Page 2 at 5 items per page lies past the 3 matches. The reply falls back to
            ' TOP_INDEX 0 and still lists the first entry. The Context value comes back with its
            ' quotes escaped as &quot;.
            Dim sBeyond = oBrowser.Command("LIST-CONTACTS", "Filter", "@list.example", "IPP", "5", "Page", "2", "Context", "list ""a""")
            Assert.Contains("TOP_INDEX=""0""", sBeyond)
            Assert.Contains("Amy Lister", sBeyond)
            Assert.Contains("CONTEXT=""list &quot;a&quot;""", sBeyond)
            ' Source 1 (listed as ITEM ID 1 by GET-DIRECTORY-SOURCES) and Source 2 both return the
            ' other test mailbox's address, so these listings reach beyond the signed-in user's
            ' own contacts.
            Assert.Contains("bob@example.com", oBrowser.Command("LIST-CONTACTS", "Source", "1", "Filter", "bob"))
            Assert.Contains("bob@example.com", oBrowser.Command("LIST-CONTACTS", "Source", "2"))
            ' Columns chooses the elements that are returned for each entry; FULLNAME comes
            ' wrapped in CDATA.
            Assert.Contains("<FULLNAME><![CDATA[Bob Builder]]></FULLNAME>", oBrowser.Command("LIST-ADDRESSBOOK", "Source", "1", "Columns", "Email,FullName"))
            ' The limit is a store setting, not part of the session. The Finally block writes 500
            ' back even if the assertion fails, so later tests do not run with a limit of 0.
            Browser.SetStoreValue("Options.ini", "0:GLOBAL", "WebMail-Max Contacts", "0")
            Try
                Assert.Contains("Bob Builder", oBrowser.Command("LIST-ADDRESSBOOK", "Source", "1", "Columns", "Email,FullName"))
            Finally
                Browser.SetStoreValue("Options.ini", "0:GLOBAL", "WebMail-Max Contacts", "500")
            End Try
            ' Without a Source the personal contacts are searched, and the filter "Amy" matches
            ' the full name rather than the address.
            Assert.Contains("amy@list.example", oBrowser.Command("LIST-ADDRESSBOOK", "Columns", "Email,FullName", "Filter", "Amy"))
            Assert.Contains("<COLUMNS>", oBrowser.Command("GET-CONTACTCOLS"))
            Assert.Contains("<ITEM ID=""1"">", oBrowser.Command("GET-DIRECTORY-SOURCES"))
            ' Both ";" and "," separate addresses. Each address gets two flags: a saved contact
            ' gives VALID 1 and KNOWN 1, a well-formed stranger gives 1 and 0, and "bad" gives 0
            ' and 0.
            Dim sChecked = oBrowser.Command("CHECK-ADDRESSLIST", "Addresses", "amy@list.example;stranger@x.example,bad")
            Assert.Contains("<ADDRESS VALID=""1"" KNOWN=""1""><![CDATA[amy@list.example]]>", sChecked)
            Assert.Contains("<ADDRESS VALID=""1"" KNOWN=""0""><![CDATA[stranger@x.example]]>", sChecked)
            Assert.Contains("<ADDRESS VALID=""0"" KNOWN=""0""><![CDATA[bad]]>", sChecked)
        End Using
    End Sub

    ''' <summary>
    ''' Signs in as the other mailbox and edits that user's own directory entry, which is named by
    ''' the bracketed ID "[bob]". Publish decides whether the entry appears in the Source 1 listing.
    ''' </summary>
    <Fact>
    Public Sub OwnDirectoryEntryIsEditedAndUnpublished()
        Using oBrowser = Browser.SignedIn("bob@example.com", "Builder22")
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-CONTACT", "ID", "[bob]", "FullName", "Robert Builder", "PhoneM", "0711", "Publish", "1"), "RETURNVALUE"))
            ' A non-greedy match with Singleline, so that "." also crosses line breaks, cuts out
            ' just this user's ELEMENT. The checks that follow then cannot match text from other
            ' entries.
            Dim sEntry = Text.RegularExpressions.Regex.Match(oBrowser.Command("LIST-CONTACTS", "Source", "1", "Filter", "bob@"), "<ELEMENT ID=""bob@example.com"".*?</ELEMENT>", Text.RegularExpressions.RegexOptions.Singleline).Value
            Assert.Contains("<FULLNAME><![CDATA[Robert Builder]]></FULLNAME>", sEntry)
            Assert.Contains("<PHONEM><![CDATA[0711]]></PHONEM>", sEntry)
            ' Publish 0 removes the entry from the Source 1 listing; the next assertion confirms
            ' the address is gone.
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-CONTACT", "ID", "[bob]", "Publish", "0"), "RETURNVALUE"))
            Assert.DoesNotContain("bob@example.com", oBrowser.Command("LIST-CONTACTS", "Source", "1", "Filter", "bob@"))
            ' Puts back the original name, an empty mobile number and publication, because the
            ' other tests look for this entry in the directory. The reply is not checked.
            oBrowser.Command("EDIT-CONTACT", "ID", "[bob]", "FullName", "Bob Builder", "PhoneM", "", "Publish", "1")
        End Using
    End Sub

    ''' <summary>
    ''' Uploads a picture, attaches it to a new contact, and checks the contact's vCard source and
    ''' the CSV export of all contacts.
    ''' </summary>
    <Fact>
    Public Sub ContactSourceCsvAndPicture()
        Using oBrowser = Browser.SignedIn()
            ' The image bytes are kept as base64 inside the test, so no file on disk is needed.
            Dim aPicture = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC")
            ' The FileName field names the upload "hal.jpg" although the file part is called
            ' "hal.png". The reply script reports 1 with that name, and the contact then refers to
            ' it through PhotoFileName.
            Assert.Contains("OnSubmitComplete(1,'hal.jpg'", oBrowser.Upload("UPLOAD-FILE", "hal.png", aPicture, "image/png", "FileName", "hal.jpg"))
            ' The semicolon in the full name tests escaping: the vCard needs it escaped, while the
            ' CSV keeps it inside quotes.
            Dim sID = AddContact(oBrowser, "Email", "hal@far.example", "FullName", "Hal; Jr", "PhoneW", "0100", "Business", "Acme", "PhotoFileName", "hal.jpg")
            Assert.Equal("1", Browser.Element(oBrowser.Command("GET-CONTACT", "ID", sID), "HASPICTURE"))
            Dim sCard = Browser.Element(oBrowser.Command("CONTACT-GETSOURCE", "ID", sID), "SOURCE")
            Assert.StartsWith("BEGIN:VCARD", sCard)
            ' vCard text values escape ";" as "\;", so "Hal; Jr" becomes "Hal\; Jr" on the FN
            ' line.
            Assert.Contains("FN:Hal\; Jr", sCard)
            Assert.Contains("TEL;TYPE=WORK:0100", sCard)
            ' ORG is a structured vCard value (organisation;unit). With no unit given, the line
            ' ends in a bare ";".
            Assert.Contains("ORG:Acme;", sCard)
            Dim sCsv = oBrowser.Command("CONTACT-GETLISTASCSV")
            ' The CSV starts with a header row of quoted column names, EMAIL first and FULLNAME
            ' second; each contact row below follows that order.
            Assert.StartsWith("""EMAIL"",""FULLNAME""", sCsv)
            Assert.Contains("""hal@far.example"",""Hal; Jr""", sCsv)
        End Using
    End Sub

    ''' <summary>
    ''' A group is created with one member and then edited. The edit must replace both its name and
    ''' its member list, not add to them.
    ''' </summary>
    <Fact>
    Public Sub ContactGroupsKeepTheirMembers()
        Using oBrowser = Browser.SignedIn()
            Dim sIvy = AddContact(oBrowser, "Email", "ivy@far.example", "FirstName", "Ivy", "LastName", "Ink")
            Dim sJon = AddContact(oBrowser, "Email", "jon@far.example", "FirstName", "Jon", "LastName", "Jay")
            ' Members takes contact UIDs, so the group can only be built after AddContact has
            ' returned them.
            Dim sGroup = Browser.Element(oBrowser.Command("ADD-CONTACTGROUP", "GroupName", "Team", "Members", sIvy), "UID")
            Assert.Contains("<GROUP ID=""" & sGroup & """><NAME><![CDATA[Team]]>", oBrowser.Command("LIST-CONTACTGROUPS"))
            Dim sMembers = oBrowser.Command("GET-CONTACTGROUP", "ID", sGroup)
            Assert.Contains("<MEMBER ID=""" & sIvy & """><EMAIL><![CDATA[ivy@far.example]]>", sMembers)
            Assert.Contains("<FULLNAME><![CDATA[Ivy Ink]]></FULLNAME>", sMembers)
            ' The edit sends only Jon's UID. The checks below show Ivy is gone, so Members
            ' overwrites the whole list.
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-CONTACTGROUP", "ID", sGroup, "GroupName", "Crew", "Members", sJon), "RETURNVALUE"))
            Dim sEdited = oBrowser.Command("GET-CONTACTGROUP", "ID", sGroup)
            Assert.Equal("Crew", Browser.Element(sEdited, "NAME"))
            Assert.Contains("jon@far.example", sEdited)
            Assert.DoesNotContain("ivy@far.example", sEdited)
            Assert.Contains("<RETURNVALUE>1</RETURNVALUE>", oBrowser.Command("DELETE-CONTACTGROUP", "ID", sGroup))
            ' After deletion the group's ID no longer appears anywhere in LIST-CONTACTGROUPS.
            Assert.DoesNotContain(sGroup, oBrowser.Command("LIST-CONTACTGROUPS"))
        End Using
    End Sub

End Class
