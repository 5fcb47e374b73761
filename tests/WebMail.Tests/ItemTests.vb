''' <summary>Notes, tasks and My Files, through the request handler.</summary>
Public Class ItemTests

    ''' <summary>
    ''' Builds a path inside the test mailbox's My Files root in the store on disk, adding the given
    ''' parts as subfolders and a file name. Tests use it to set up files directly and to check them
    ''' after each command.
    ''' </summary>
    Private Shared Function FileRoot(ParamArray aParts() As String) As String
        Dim aPath As New List(Of String) From {Browser.StoreRoot, "Postoffices", "example.com", "FILEROOT", "alice"}
        aPath.AddRange(aParts)
        Return IO.Path.Combine(aPath.ToArray())
    End Function

    ''' <summary>
    ''' Notes can be added, edited and read, but listing and deleting them answer 5, the code the
    ''' task commands return together with a licence message.
    ''' </summary>
    <Fact>
    Public Sub NotesAreAddedEditedAndReadWhileTheirListRefusesWithoutLicence()
        Using oBrowser = Browser.SignedIn()
            ' The Folder value "\Notes" sends the item to the notes store, and the UID from the
            ' reply names it in every later command.
            Dim sID = Browser.Element(oBrowser.Command("ADD-ITEM", "Folder", "\Notes", "Subject", "Groceries", "MsgBody", "milk"), "UID")
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-ITEM", "Folder", "\Notes", "ID", sID, "Subject", "Groceries", "MsgBody", "eggs"), "RETURNVALUE"))
            Dim sNote = oBrowser.Command("GET-ITEM", "Folder", "\Notes", "ID", sID)
            Assert.Equal("Groceries", Browser.Element(sNote, "SUBJECT"))
            Assert.Contains("eggs", sNote)
            ' Listing answers 5 instead of a list, even though the add, edit and read above all
            ' worked.
            Assert.Equal("5", Browser.Element(oBrowser.Command("LIST-ITEMS", "Folder", "\Notes"), "RETURNVALUE"))
            Assert.Equal("5", Browser.Element(oBrowser.Command("DELETE-ITEM", "Folder", "\Notes", "ID", sID), "RETURNVALUE"))
        End Using
    End Sub

    <Fact>
    Public Sub TasksAnswerTheLicenceRefusal()
        Using oBrowser = Browser.SignedIn()
            ' Every task command gets the same dummy ID and subject. Each one must answer 5 and
            ' mention a licence.
            For Each sCmd In {"LIST-TASKS", "ADD-TASK", "EDIT-TASK", "GET-TASK", "DELETE-TASK"}
                Dim sAnswer = oBrowser.Command(sCmd, "ID", "t1", "Subject", "Plan")
                Assert.Equal("5", Browser.Element(sAnswer, "RETURNVALUE"))
                Assert.Contains("license", sAnswer)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FilesAreRenamedMovedAndDeletedInsideMyFilesOnly()
        ' Files are made on disk before sign-in. CreateDirectory does nothing when a folder exists
        ' and WriteAllText overwrites, so the setup gives the same start on every run.
        IO.Directory.CreateDirectory(FileRoot("In"))
        IO.Directory.CreateDirectory(FileRoot("Out"))
        IO.File.WriteAllText(FileRoot("In", "a.txt"), "a")
        IO.File.WriteAllText(FileRoot("In", "b.txt"), "b")
        ' keep.txt lies in the domain's FILEROOT, one level above the mailbox's own root. It is
        ' used to check that deletes stay inside the mailbox.
        Dim sOutside = IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "FILEROOT", "keep.txt")
        IO.File.WriteAllText(sOutside, "keep")
        Using oBrowser = Browser.SignedIn()
            Assert.Contains("<NAME><![CDATA[In]]></NAME>", oBrowser.Command("LIST-FILES-FOLDERS"))
            ' Renaming a.txt to c.txt answers 1, but renaming c.txt to the existing b.txt answers
            ' 0, so a rename does not overwrite another file.
            Assert.Equal("1", Browser.Element(oBrowser.Command("RENAME-FILE", "Folder", "/In", "ID", "a.txt", "Name", "c.txt"), "RETURNVALUE"))
            Assert.Equal("0", Browser.Element(oBrowser.Command("RENAME-FILE", "Folder", "/In", "ID", "c.txt", "Name", "b.txt"), "RETURNVALUE"))
            ' MOVE-FILES reports each file in its own FILE element. The disk check that follows
            ' confirms the file left /In and arrived in /Out.
            Assert.Contains("<FILE ID=""c.txt""><RETURNVALUE>1</RETURNVALUE>", oBrowser.Command("MOVE-FILES", "Folder", "/In", "TargetFolder", "/Out", "ID", "c.txt"))
            Assert.True(IO.File.Exists(FileRoot("Out", "c.txt")) And Not IO.File.Exists(FileRoot("In", "c.txt")))
            ' ID takes a comma-separated list. The second entry climbs two levels from /In to
            ' reach keep.txt. The reply is ignored; only what remains on disk is checked.
            oBrowser.Command("DELETE-FILE", "Folder", "/In", "ID", "b.txt,..\..\keep.txt")
            Assert.False(IO.File.Exists(FileRoot("In", "b.txt")))
            Assert.True(IO.File.Exists(sOutside))
            ' Listing a folder and fetching a single file both answer 5, while rename, move and
            ' delete above work.
            Assert.Equal("5", Browser.Element(oBrowser.Command("LIST-FILES", "Folder", "/Out"), "RETURNVALUE"))
            Assert.Equal("5", Browser.Element(oBrowser.Command("GET-FILE", "ID", "c.txt"), "RETURNVALUE"))
        End Using
    End Sub

End Class
