' Partial page-class code that reads request arguments and writes XML fragments to the response
' for upcoming appointments, upcoming tasks, message attachments and file-deletion results, plus a
' few licence, option and registry lookups. Every argument read goes through MyValue, which reads
' from the ASP.NET Request while PageVarsStatus is 0, or from the PageVars collection once
' Page_Vars_Prepare has parsed a CR-separated name=value body; Page_Vars_Clear switches it back.
' The writers share page state such as SelectedUser, oMessages, gItemsPerPage, CurrentPage and
' RelativeFolderPath. UpcomingTasks overwrites RelativeFolderPath with "\Tasks", and
' DisplayAttachments may prefix it with a backslash, so later code in the same request sees those
' values.
Imports System.Web
Imports System.Web.HttpApplication
Imports System.Web.HttpServerUtility
Imports System.Web.UI

Imports CylaTia.Administration
Imports CylaTia.Indexing
Imports CylaTia.Folders
Imports CylaTia.MailboxSearching
Imports ARPDev
Imports CylaTia.Settings
Imports CylaTia.Messages
Imports CylaTia.Migration
Imports System.IO


Namespace Mondo

Partial Public Class Request
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Source switch for MyValue: 0 reads the HTTP request; Page_Vars_Prepare sets it to 1 only
    ''' when the body it parses has more than one CR-separated line.
    ''' </summary>
    Private PageVarsStatus As Long
    ''' <summary>
    ''' Name-to-value store filled by Page_Vars_Prepare and read by Page_Vars_Retrieve; it is
    ''' Nothing after Page_Vars_Clear.
    ''' </summary>
    Private PageVars As Collection


    ''' <summary>
    ''' Writes an UPCOMING_APPOINTMENTS block of at most 20 ELEMENT entries, soonest first, for
    ''' appointments from now (UTC) through DaysToShow days ahead; MessageFlags drives both the sort
    ''' call and how start dates are rendered.
    ''' </summary>
    Private Function UpcomingAppointments(Optional ByVal MessageFlags As Long = 0) As Integer

        Dim oAppointment As New CylaTia.AppointmentModule.AppointmentItems

        ' A request "offset" argument takes precedence over the offset stored in Session; this
        ' sets the page-level oMessages, not a local object.
        If IsNothing(MyValue("offset")) Then
            oMessages.TimezoneOffset = Session("offset")
        Else
            oMessages.TimezoneOffset = MyValue("offset")
        End If

        Dim daysToShow As Long = 7
        ' A DaysToShow argument that fails to parse is logged and falls back to the default of 7
        ' days.
        If Not IsNothing(MyValue("DaysToShow")) Then
            Try
                daysToShow = SafeStringToLong(MyValue("DaysToShow"))
            Catch ex As Exception
                LogException(ex, "CylaTia", "")
                daysToShow = 7
            End Try
        End If

        oAppointment.Postoffice = SelectedUser.Postoffice
        oAppointment.Mailbox = SelectedUser.Mailbox

        Dim daysAdded As Integer = 0
        Dim i As Integer


        'Client side reader
        Response.Write("<UPCOMING_APPOINTMENTS>")

        Dim oFirstDV As DataView
        Dim iNumUpcomingApps As Long

        oFirstDV = oWebRequest.GetUpcomingAppointments(Now.ToUniversalTime, daysToShow, 0)

        iNumUpcomingApps = 0
        ' A Nothing view is treated as zero appointments, so only the empty wrapper element is
        ' written.
        If Not oFirstDV Is Nothing Then
            iNumUpcomingApps = oFirstDV.Count
        End If

        Dim sData As String

        If iNumUpcomingApps > 0 Then

            ' Sorting by StartDate ascending before the loop is what makes the 20-entry cap keep
            ' the nearest appointments.
            setCalendarDataSorting(oFirstDV, MessageFlags, "StartDate", "Asc")

            For i = 0 To iNumUpcomingApps - 1
                Try
                    ' The inner Try guards building one element: a bad row is logged and sData is
                    ' cleared so it is not counted. The outer Try catches anything thrown from the
                    ' inner Catch, such as the Console message built from the row's MessageID.
                    Try
                        sData = ""
                        ' The element is assembled in full before the single Response.Write, so a
                        ' row that fails midway writes nothing partial.
                        sData = "<ELEMENT ID=""" & oFirstDV.Item(i).Row.Item("MessageID") & """>" & vbCrLf

                        'GS-23695 Apply HTML encoding to ensure proper handling of special characters such as & or >.
                        sData = sData & "<MODIFIEDDATE>" & WebRequest.CDATA(oFirstDV.Item(i).Row.Item("ModifiedDate")) & "</MODIFIEDDATE>" & vbCrLf
                        sData = sData & "<SUBJECT>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(oFirstDV.Item(i).Row.Item("Subject"))) & "</SUBJECT>" & vbCrLf

                        Dim thetime As Date = oFirstDV.Item(i).Row.Item("StartDate")

                        ' Timed events go through RenderDate; all-day events show only the
                        ' zone-adjusted date as weekday name, day, short month name and four-digit
                        ' year, with no time.
                        If Not oFirstDV.Item(i).Row.Item("AllDayEvent") Then
                            sData = sData & "<STARTDATE>" & RenderDate(thetime, MessageFlags) & "</STARTDATE>" & vbCrLf

                        Else
                            sData = sData & "<STARTDATE>" & ApplyTimeZoneToDate(thetime, MessageFlags.ToString).ToString("dddd, d MMM yyyy") & "</STARTDATE>" & vbCrLf
                        End If

                        sData = sData & "</ELEMENT>"

                        Response.Write(sData)
                    Catch ex As Exception
                        LogException(ex, "CylaTia", "")
                        Console.WriteLine(oFirstDV.Item(i).Row.Item("MessageID") + " is invalid.")
                        sData = ""
                    End Try

                    ' Despite its name, daysAdded counts elements actually written, not days.
                    If sData.Length > 0 Then
                        daysAdded += 1
                    End If
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                    Console.WriteLine("StartDate column does not exist in appointments table.")
                End Try

                ' Stops once 20 elements have been written, however many rows remain.
                If daysAdded = 20 Then Exit For
            Next

        End If

        Response.Write("</UPCOMING_APPOINTMENTS>")

    End Function

    ''' <summary>
    ''' Writes an UPCOMING_TASKS block of up to 6 tasks from the Tasks folder, sorted by due date
    ''' and limited to those due today or later, scanning a window around the requested page; it
    ''' returns 1 in every case.
    ''' </summary>
    Private Function UpcomingTasks(Optional ByRef oSO As SystemOption = Nothing) As Integer

        Dim iTotalRecords As Integer
        Dim iTotalPages As Integer
        Dim i As Integer
        Dim iFirstRecord As Integer
        Dim iLastRecord As Integer
        Dim iPreviousRange As Integer
        Dim iNextRange As Integer
        Dim lIPP As Integer
        Dim lCPP As Integer
        Dim iNumberOfUnread As Integer
        Dim oTaskMailFolder As MailFolders
        Dim sCriteria As String
        Dim sSearchField As String
        Dim iSearchField As Integer
        Dim oMessages = New CylaTia.Messages.MailMessages
        Dim oTaskList As CylaTia.MailboxTaskList.TaskList
        Dim oDV As New System.Data.DataView
        Dim filter As Integer

        'Get PageSize
        Try

            ' An IPP argument wins; otherwise the mailbox-level WebMail-MessagesPerPage option,
            ' keyed "account/username" from Session, is used. An empty option or any error gives
            ' 20.
            If MyValue("IPP") IsNot Nothing And (MyValue("IPP") <> "") Then
                Me.gItemsPerPage = MyValue("IPP")
            Else

                Dim sPageSize As String

                sPageSize = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-MessagesPerPage", "", "", oSO)
                If Len(sPageSize) <= 0 Then
                    Me.gItemsPerPage = 20
                Else
                    Me.gItemsPerPage = SafeStringToLong(sPageSize)
                End If
            End If
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
            Me.gItemsPerPage = 20
        End Try

        'Get Selected Page
        Try
            ' A missing, empty or unparsable Page argument means page 1.
            If MyValue("Page") IsNot Nothing And MyValue("Page") <> "" Then
                Me.CurrentPage = SafeStringToLong(MyValue("Page"))
            Else
                Me.CurrentPage = 1
            End If

        Catch ex As Exception
            LogException(ex, "CylaTia", "")
            Me.CurrentPage = 1
        End Try

        oMessages.Postoffice = SelectedUser.Postoffice
        oMessages.UserName = SelectedUser.Mailbox
        oMessages.RelativeFolderPath = RelativeFolderPath
        oMessages.Password = gPassword
        oMessages.RecordsPerPage = gItemsPerPage
        ' Same offset precedence as in UpcomingAppointments, but applied to the local oMessages
        ' used later for WebPrep_Date.
        If IsNothing(MyValue("offset")) Then
            oMessages.TimezoneOffset = Session("offset")
        Else
            oMessages.TimezoneOffset = MyValue("offset")
        End If
        sCriteria = MyValue("SearchCriteria")
        sSearchField = MyValue("SearchField")

        'Get SearchField
        iSearchField = -1
        Try
            If sSearchField <> "" Then
                iSearchField = sSearchField
            End If

        Catch ex As Exception
            LogException(ex, "CylaTia", "")
            iSearchField = -1
        End Try


        oTaskList = New CylaTia.MailboxTaskList.TaskList
        oTaskList.Postoffice = SelectedUser.Postoffice
        oTaskList.UserName = SelectedUser.Mailbox

        ' This overwrites the page-level RelativeFolderPath, so later code in the same request
        ' that reads it sees "\Tasks".
        RelativeFolderPath = "\Tasks"

        oTaskList.RelativeFolderPath = RelativeFolderPath

        ' The Filter argument is passed straight to ListTasks; a non-numeric value is logged and
        ' becomes 0.
        filter = 0
        If MyValue("Filter") IsNot Nothing Then
            Try

                filter = CInt(MyValue("Filter"))

            Catch ex As Exception
                LogException(ex, "CylaTia", "")
                filter = 0
            End Try
        End If

        oDV = oTaskList.ListTasks(filter)
        oDV.Sort = "DueDate Asc"
        Dim TaskCount As Integer = 0
        iTotalPages = 0
        Try
            TaskCount = oDV.Count
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try

        ' Integer "/" produces a Double here, so Ceiling rounds partial pages up: 45 tasks at 20
        ' per page gives 2.25, which becomes 3 pages.
        iTotalPages = Math.Ceiling(TaskCount / Me.gItemsPerPage)
        iFirstRecord = 0

        lIPP = -1
        lCPP = -1

        ' Builds the index range of the requested page, then widens it by up to one page on each
        ' side. Example with 45 tasks at 20 per page on page 2: first=20 and last=39; previous
        ' range=20 and next range=44-39=5; the scan then covers 0 to 44.
        If Me.CurrentPage > 1 Then


            iFirstRecord = (Me.CurrentPage - 1) * Me.gItemsPerPage
            iLastRecord = ((Me.CurrentPage * Me.gItemsPerPage) - 1)

        Else
            iLastRecord = Me.gItemsPerPage - 1
        End If

        ' Both bounds are clamped to the last index; with zero tasks they become -1, and the loop
        ' is then skipped by the TaskCount check.
        If iLastRecord > TaskCount - 1 Then
            iLastRecord = TaskCount - 1
        End If

        If iFirstRecord > TaskCount - 1 Then
            iFirstRecord = TaskCount - 1
        End If

        'This is the number of records left in the interval.
        iTotalRecords = iLastRecord - iFirstRecord + 1

        'Previous Range is the capacity of records in previous page
        'Next range is the amount of records on next page
        If Me.CurrentPage > 1 Then

            If iFirstRecord >= Me.gItemsPerPage Then
                iPreviousRange = Me.gItemsPerPage
            Else
                iPreviousRange = iFirstRecord

            End If

            If (TaskCount - 1) - iLastRecord >= Me.gItemsPerPage Then
                iNextRange = Me.gItemsPerPage
            Else
                iNextRange = (TaskCount - 1) - iLastRecord

            End If

            iFirstRecord = iFirstRecord - iPreviousRange
            iLastRecord = iLastRecord + iNextRange

        Else

            ' On page 1 only the following page is added. With 45 tasks, 44-19=25 is at least 20,
            ' so last becomes 39. With 30 tasks, 29-19=10, and because page 1 is below 2 total
            ' pages, last becomes 29.
            If (TaskCount - 1) - iLastRecord >= Me.gItemsPerPage Then
                iNextRange = Me.gItemsPerPage
            Else
                If Me.CurrentPage < iTotalPages Then

                    iNextRange = (TaskCount - 1) - iLastRecord

                Else
                    iNextRange = 0
                End If

            End If

            iPreviousRange = 0
            iLastRecord = iLastRecord + iNextRange

        End If

        ' Final clamp, so the widened range never indexes past the view.
        If iLastRecord >= TaskCount Then
            iLastRecord = TaskCount - 1
        End If

        'GSIT-1349
        oTaskMailFolder = New MailFolders
        oTaskMailFolder.Postoffice = SelectedUser.Postoffice
        oTaskMailFolder.UserName = SelectedUser.Mailbox
        oTaskMailFolder.RelativeFolderPath = RelativeFolderPath
        iNumberOfUnread = oTaskMailFolder.GetUnreadCount(RelativeFolderPath)

        Response.Write("<UPCOMING_TASKS>")
        Dim lCount As Integer = 0
        If TaskCount > 0 Then

            For i = iFirstRecord To iLastRecord
                Try
                    Dim dtDesiredDate As Date = oDV.Item(i).Row.Item("DueDate")
                    ' Compared against today's local date: overdue tasks are skipped and do not
                    ' count toward the 6.
                    If dtDesiredDate >= Today Then

                        Try
                            Dim sData As String
                            sData = ""
                            sData = "<ELEMENT ID=""" & oDV.Item(i).Row.Item("MessageID") & """>" & vbCrLf

                            'GS-23695 Apply HTML encoding to ensure proper handling of special characters such as & or >.
                            sData = sData & "<SUBJECT>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(oDV.Item(i).Row.Item("Subject"))) & "</SUBJECT>" & vbCrLf
                            ' The due date is formatted by WebPrep_Date with "EN" and the offset
                            ' set above, not with the MessageFlags path used for appointments.
                            sData = sData & "<DUEDATE>" & oMessages.WebPrep_Date(oDV.Item(i).Row.Item("DueDate"), "EN") & "</DUEDATE>" & vbCrLf

                            sData = sData & "</ELEMENT>"
                            lCount = lCount + 1
                            Response.Write(sData)
                        Catch ex As Exception
                            LogException(ex, "CylaTia", "")
                            'Catch any errs and keep going
                        End Try
                    End If
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                    'Catch any errs and keep going
                End Try
                ' The counter only rises after a complete element is written, so exactly 6 written
                ' tasks end the scan.
                If lCount = 6 Then Exit For
            Next
        End If
        Response.Write("</UPCOMING_TASKS>")
        Return 1

    End Function

    ''' <summary>
    ''' Reports whether the WEBMAIL_ENT licensing feature is enabled.
    ''' </summary>
    Public Function EntLicensed() As Boolean
        Return Licensing.IsFeatureLicensed(Licensing.Features.WEBMAIL_ENT)
    End Function

    ''' <summary>
    ''' Returns the selected user's mailbox option when the enterprise feature is licensed;
    ''' otherwise returns "0" without looking the option up. The Using block disposes the Mailbox
    ''' object.
    ''' </summary>
    Public Function GetLicensedMailboxOption(ByVal sOption As String, Optional ByVal sValue As String = "",
                                             Optional ByVal SearchAllPossibilities As Boolean = False) As String
        Using oMailbox As New Mailbox
            oMailbox.Postoffice = SelectedUser.Postoffice
            oMailbox.Mailbox = SelectedUser.Mailbox

            If EntLicensed() Then
                GetLicensedMailboxOption = Options.GetMailboxOption(oMailbox.Postoffice, oMailbox.Mailbox, sOption, sValue, SearchAllPossibilities)
            Else
                GetLicensedMailboxOption = "0"
            End If
        End Using

    End Function

    Public Function GetOptionValue(ByVal sOption As String, Optional ByRef oSO As SystemOption = Nothing) As String
        'returns post office specific option value or system default
        'also handles cases where there have been name changes in options or services
        Dim sReturnValue As String = ""

        ' MessagePreviewPane falls back in order: the mailbox-level "WebMail-MessagePreviewPane"
        ' system option, then Options.GetOptionValue, then the application-wide "MessagePreview"
        ' value, moving on whenever a step returns an empty string.
        Select Case sOption
            Case "MessagePreviewPane"
                'In 2.4.1 5844
                'Cascade option into mailbox level options
                sReturnValue = SystemOption.GetSystemOption("2", SelectedUser.Postoffice & "/" & SelectedUser.Mailbox, "WebMail-MessagePreviewPane", "", "", oSO)
                If Len(sReturnValue) <= 0 Then
                    sReturnValue = Options.GetOptionValue("MessagePreviewPane", SelectedUser.Postoffice, SelectedUser.Mailbox, 0, "WebMail", -1, oSO)
                    If Len(sReturnValue) <= 0 Then
                        sReturnValue = Application("MessagePreview")
                    End If
                End If

            ' AllowNewWindows makes one lookup, under the "WebMail-" prefixed name, with no
            ' further fallback.
            Case "AllowNewWindows"
                ' GS 2.4.1 folder name change
                sReturnValue = SystemOption.GetSystemOption("2", SelectedUser.Postoffice & "/" & SelectedUser.Mailbox, "WebMail-AllowNewWindows", "", "", oSO)

            ' Any other option name is looked up exactly as given, with no prefix and no fallback.
            Case Else
                sReturnValue = SystemOption.GetSystemOption("2", SelectedUser.Postoffice & "/" & SelectedUser.Mailbox, sOption, "", "", oSO)
        End Select

        Return sReturnValue
    End Function


    ''' <summary>
    ''' Resets the session authentication entries to empty strings and VALID to False; only Session
    ''' values are changed.
    ''' </summary>
    Private Sub ClearCookie()
        Session("AUTH_USERNAME") = ""
        Session("AUTH_PASSWORD") = ""
        Session("VALID") = False
        Session("AUTH_ACCOUNT") = ""
    End Sub

    'Purpose : To clear the data
    Private Function Page_Vars_Clear() As Long
        ' After this, PageVarsStatus is 0, so MyValue reads from the HTTP request again.
        PageVars = Nothing
        PageVarsStatus = 0
    End Function

    'Purpose : Go through the incoming string and pull out data.
    Private Function Page_Vars_Prepare(ByVal sVariables As String) As Long
        Dim i As Long
        Dim sBuffer() As String
        Dim sSplit() As String

        PageVars = New Microsoft.VisualBasic.Collection

        sBuffer = Split(sVariables, vbCr)

        If sBuffer.Length > 1 Then
            PageVarsStatus = 1

            For i = 0 To sBuffer.Length - 1
                sSplit = Split(sBuffer(i), "=")

                If sSplit.Length = 2 Then

                    ' The name match is case-insensitive; only the notes value has its bare LF
                    ' characters expanded to CRLF.
                    If LCase(sSplit(0)) = "notes" Then
                        ' We will process line feeds to ensure vbcrlf
                        PageVars.Add(Replace(sSplit(1), vbLf, vbCrLf), sSplit(0))
                    Else
                        PageVars.Add(sSplit(1), sSplit(0))
                    End If

                End If
            Next
        End If

    End Function

    'Purpose : Using a string, find the corresponding value in the collection.
    Private Function Page_Vars_Retrieve(ByVal sVariableName As String, Optional ByVal sDefaultValue As String = "") As Object
        ' A name that is absent from the collection raises ArgumentException, which yields
        ' sDefaultValue; if PageVars is Nothing the result is Nothing, not the default.
        Dim Value As Object
        Value = Nothing

        Try
            If PageVars IsNot Nothing Then
                Value = PageVars(sVariableName)
            End If
        Catch ex As System.ArgumentException
            Value = sDefaultValue
        Catch ex As Exception
            CylaTia.Administration.modLibrary.LogException(ex, "CylaTia", "")
            Value = sDefaultValue
        End Try

        Return Value
    End Function

    ''' <summary>
    ''' Returns a request argument after validation against ArgumentShape, which defaults to
    ''' Alphanumeric. In request mode a missing name returns sDefaultValue unparsed. In body mode a
    ''' missing name comes back as an empty string rather than Nothing, so it is passed to
    ''' ParseArgument instead.
    ''' </summary>
    Private Function MyValue(ByVal VariableName As String, Optional ByVal sDefaultValue As String = Nothing, Optional ByVal ArgumentShape As SessionValidation.ArgumentShape = SessionValidation.ArgumentShape.Alphanumeric) As Object
        Dim sValue As String = Nothing

        Try

            If PageVarsStatus = 0 Then
                sValue = Request(VariableName)
            Else
                sValue = Page_Vars_Retrieve(VariableName, String.Empty)
            End If

            If sValue Is Nothing Then Return sDefaultValue

            ' An argument that is present but empty switches the fallback to empty, so
            ' ParseArgument does not substitute the caller's default for a value the client sent
            ' blank.
            If sValue = String.Empty And Not sDefaultValue = String.Empty Then
                sDefaultValue = String.Empty
            End If

            sValue = SessionValidation.ParseArgument(sValue, ArgumentShape, sDefaultValue, True)
        Catch ex As Exception
            ' Any failure, including one from ParseArgument, returns the caller's default.
            sValue = sDefaultValue
        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' Writes one ITEM per attachment row, with IDs numbered from 1 in row order. Each item carries
    ''' the reader URL and mode that the client uses to open that part.
    ''' </summary>
    Private Function DisplayAttachments(ByRef oAttachments As DataTable, ByVal MessageFlags As Object) As Long
        Dim oRow As DataRow
        Dim i As Integer = 0

        For Each oRow In oAttachments.Rows
            i = i + 1
            Response.Write("<ITEM ID=""" & i & """>")
            Response.Write("<SEQUENCE>" & oRow("ContentCount") & "</SEQUENCE>")
            'GS-23695 Apply HTML encoding to ensure proper handling of special characters such as & or >.
            Response.Write("<NAME>" & WebRequest.CDATA(oRow("ContentTypeName")) & "</NAME>")
            Response.Write("<FILENAME>" & WebRequest.CDATA(oRow("ContentDepositionFileName")) & "</FILENAME>")
            Response.Write("<TYPE>" & WebRequest.CDATA(oRow("ContentType")) & "</TYPE>")
            Response.Write("<SIZE>" & oRow("ContentSize") & "</SIZE>")
            'GSIT-1328, Inline attachments, add content id for mime parts
            If oRow("ContentID") IsNot System.DBNull.Value Then
                Response.Write("<CID>" & WebRequest.CDATA(oRow("ContentID")) & "</CID>")
            End If

            'Default reader
            'This reader must be a complete URL, because mondo could be used from a mobile browser.
            Dim sPath As String
            sPath = WebPath.GetVirtualDirectoryName(Request, "Mondo", CStr(Application("MEWebPath")))

            ' This changes the page-level RelativeFolderPath, so code after this call sees it with
            ' a leading backslash.
            If Left(RelativeFolderPath, 1) <> "\" Then
                RelativeFolderPath = "\" & RelativeFolderPath
            End If

            Dim ReaderMode As String = "ReadAttachedVCAL"
            Dim actualAttachmentReader As String = ""

            ' The content type is compared in upper case. Calendar parts point to the CAL compose
            ' form with mode ReadAttachedVCAL and a VCAL_ATTACHMENT flag; every other type points
            ' to GetAttachment with an empty mode.
            Select Case UCase(oRow.Item("ContentType"))
                Case "TEXT/CALENDAR"
                    ReaderMode = "ReadAttachedVCAL"

                    'Get vcal feed if attachment type text/calendar
                    If Len(Request("URI")) > 0 Then
                        actualAttachmentReader = sPath & "/Mondo/lang/sys/Forms/CAL/Compose.aspx?" & "URI=" & HttpUtility.UrlEncode(Request("URI"))
                    Else
                        actualAttachmentReader = sPath & "/Mondo/lang/sys/Forms/CAL/Compose.aspx?"
                    End If

                    Response.Write("<VCAL_ATTACHMENT>1</VCAL_ATTACHMENT>")

                Case Else
                    ReaderMode = ""
                    If Len(Request("URI")) > 0 Then
                        actualAttachmentReader = sPath & "/Mondo/lang/sys/Forms/MAI/GetAttachment.aspx?" & "URI=" & HttpUtility.UrlEncode(Request("URI"))
                    Else
                        actualAttachmentReader = sPath & "/Mondo/lang/sys/Forms/MAI/GetAttachment.aspx?"
                    End If
            End Select

            Response.Write("<READER>" & WebRequest.CDATA(actualAttachmentReader) & "</READER>")
            Response.Write("<MODE>" & WebRequest.CDATA(ReaderMode) & "</MODE>")
            Response.Write("</ITEM>")
        Next

    End Function

    ''' <summary>
    ''' Reads a Long option from the WEBMAIL Options registry key, passing ldefault as the fallback
    ''' value.
    ''' </summary>
    Public Function GetRegistryOption(ByVal sOption As String, Optional ByVal ldefault As Long = 0) As Long
        Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", sOption, ldefault, "")
    End Function

    ''' <summary>
    ''' Deletes the comma-separated file names in the ID argument from a folder under the user's
    ''' FILEROOT. For each name it writes a FILE element whose RETURNVALUE is 1 whether or not a
    ''' file was removed.
    ''' </summary>
    Public Sub DeleteFiles()
        Dim sFiles() As String
        Dim sFilename As String
        Dim sFolder As String
        Dim sFullPath As String
        Dim sTemp As String
        Dim sFile As String
        Dim sTempFullPath As String

        sFiles = MyValue("ID").Split(",")
        sFolder = MyValue("Folder", "", SessionValidation.ArgumentShape.FolderPath)

        ' Forward slashes in the folder become backslashes; for example, Folder "/Docs" gives the
        ' postoffice root, then "\FILEROOT\", the user name and "\Docs".
        sFullPath = Common.GetPostofficeRoot(gPostoffice) & "\FILEROOT\" & gUserName & Replace(sFolder, "/", "\")

        'Response
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""DELETE-FILE"">")

        For Each sFile In sFiles
            'Prevent directory traversal
            sFilename = ItemPathDetailsBase.SecurePath(sFile, True, True)

            'The filename may contain HTML-specific characters, which must be escaped for the response.
            sTemp = sFile.Replace("&", "&amp;")
            sTemp = sTemp.Replace("<", "&lt;")
            sTemp = sTemp.Replace(">", "&gt;")

            Response.Write("<FILE ID=""" & sTemp & """>")

            ' The path is built from the SecurePath result, while the echoed ID uses the raw name
            ' the client sent.
            sTempFullPath = sFullPath & "\" & sFilename

            ' GSIT-1040, Prevent directory traversal - check path is still under FILEROOT parent
            If IO.File.Exists(sTempFullPath) And
               IO.Path.GetFullPath(sTempFullPath).StartsWith(
                   IO.Path.GetFullPath(sFullPath), StringComparison.OrdinalIgnoreCase) Then
                ' Deletion happens only when the file exists and its resolved full path stays
                ' under the resolved folder path, compared case-insensitively; the index cache is
                ' then told about the removal.
                IO.File.Delete(sTempFullPath)
                ' The cache folder path keeps the client's original slashes, prefixed with
                ' "$FILEROOT".
                MailFolder.UpdateIndexCache(gPostoffice, gUserName, gPassword, "$FILEROOT" & sFolder, "ITEM-DEL", sFilename, "", "WEBMAIL")
            End If

            Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")

            Response.Write("</FILE>")
        Next

        'Response
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Looks up a file by name in one of the selected user's storage folders and returns its ID, or
    ''' "" if no entry matches.
    ''' </summary>
    Public Function GetStorageMAIFilename(ByVal RelativeFolderPath As String, ByVal Filename As String) As String
        Dim gMAIFile As String = ""
        Dim oFiles As CylaTia.MailboxFileList.FileList
        Dim oDV As DataView
        Dim odr As DataRowView

        oFiles = New CylaTia.MailboxFileList.FileList
        oFiles.Postoffice = SelectedUser.Postoffice
        oFiles.UserName = SelectedUser.Mailbox

        ' An empty path, "/" or "\" means the storage root "$FILEROOT".
        If RelativeFolderPath = "" Or RelativeFolderPath = "/" Or RelativeFolderPath = "\" Then
            RelativeFolderPath = "$FILEROOT"

        End If
        oFiles.RelativeFolderPath = RelativeFolderPath


        ' Retrieve all files.
        oDV = oFiles.ListFiles

        For Each odr In oDV

            ' The first row whose Name equals the given file name wins, and its ID is returned
            ' immediately.
            If Filename = odr("Name") Then
                gMAIFile = odr("ID")
                Return gMAIFile
            End If

        Next odr

        Return gMAIFile

    End Function


End Class

End Namespace
