' Builds the client settings reply as one XML text: a header, a fixed return value of 1, then one
' OPTION-style node per mailbox setting, then, for scope 2 only, a block of system options, and
' finally the closing root tag written to the response. Most values come from the mailbox option
' store, the system option object opened for the call, application settings, the session and the
' registry. Several helper functions below supply single values. Some helpers return
' "true"/"false" strings and others return integers, which suits the option type each is written
' with.
Imports CylaTia.Administration
Imports CylaTia.Clients.Web
Imports System.Xml
Imports CylaTia.Imap
Imports CylaTia.Enterprise
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Scope 0 (the default) or any value other than 2 writes only the per-mailbox options; Scope 2
    ''' also writes the client system options such as paths, timeouts, feature flags and the
    ''' validation token.
    ''' </summary>
    Sub GetMailboxOptions(Optional Scope As Integer = 0)

        Dim sbContents As New Text.StringBuilder

        ' The mailbox object only carries the current postoffice and user name for the lookups
        ' that follow, and it is disposed before the reply is written.
        Using oMailbox As New Administration.Mailbox

            Dim oLicensing As New Administration.Licensing

            oMailbox.Postoffice = gPostoffice
            oMailbox.MailboxName = gUserName

            sbContents.Append(WebRequest.BaseElement.Header(Cmd, "OPTIONS", "") & vbCrLf)
            ' The return value is always 1 here; failures inside the lookups surface as exceptions
            ' rather than as a different return value.
            sbContents.Append("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)

            ' A single system option object is opened and passed to the option lookups in this
            ' block, so they all share it.
            Using oSO As New CylaTia.Administration.SystemOption(True)
                WriteStringOption(sbContents, "WebMail-AddNewContactsOnSend", AddNewContactsOnSend(Nothing))
                WriteStringOption(sbContents, "WebMail-MessagePreviewPane", GetOptionValue("MessagePreviewPane", oSO))
                WriteStringOption(sbContents, "WebMail-EditorFontSize", Options.GetEditorFontSize(oMailbox.Postoffice, oMailbox.MailboxName, oSO))
                WriteStringOption(sbContents, "WebMail-EditorFont", Options.GetEditorFont(oMailbox.Postoffice, oMailbox.MailboxName, oSO))
                WriteStringOption(sbContents, "WebMail-SpellcheckEmailsBeforeSending", SpellcheckEmailBeforeSend(oSO))

                ' Despite its prefix this holds a string flag, "0" or "1", and it is written out
                ' as such.
                Dim bMustChangePassword As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "MustChangePassword", "0", False)

                ' An explicit "must change" flag wins outright; only when it is "0" is the age of
                ' the password checked against the policy.
                If bMustChangePassword = "0" Then
                    Dim KeyPairs As New Dictionary(Of String, String)
                    KeyPairs.Add("Postoffice", oMailbox.Postoffice)
                    KeyPairs.Add("Mailbox", oMailbox.MailboxName)
                    ' The password change policy is looked up with the postoffice and mailbox as
                    ' keys, and "0" means no expiry check is made.
                    Dim sMailboxPasswordChangePolicy As String = CylaTia.Administration.Settings.GetControlValue("mailboxPasswordChangePolicy", "0", KeyPairs)
                    If sMailboxPasswordChangePolicy <> "0" Then
                        Dim lastTime As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "LastUserChangePassword", "", False)
                        Dim lastDate As DateTime = DateTime.MinValue
                        ' A missing or unparsable last-change time leaves lastDate at
                        ' DateTime.MinValue, so the day difference becomes very large and the
                        ' password counts as expired.
                        If Not String.IsNullOrEmpty(lastTime) AndAlso Not DateTime.TryParse(lastTime, lastDate) Then
                            lastDate = System.DateTime.MinValue
                        End If
                        Dim passwordExpiration As Integer = CylaTia.Administration.Options.GetSystemOptionStatus("PasswordExpiration", oMailbox.Postoffice, oMailbox.MailboxName, "WebMail")
                        ' Math.Abs makes the order of the two dates irrelevant. For example, a
                        ' last change 40 days ago against an expiration of 30 gives nDiff 40,
                        ' which is greater than 30, so the flag becomes "1"; at exactly 30 days it
                        ' stays "0".
                        Dim nDiff As Integer = Math.Abs(DateDiff(DateInterval.Day, DateTime.UtcNow, lastDate))
                        If nDiff > passwordExpiration Then
                            bMustChangePassword = "1"
                        End If
                    End If
                End If

                WriteStringOption(sbContents, "MustChangePassword", bMustChangePassword)

                ' Blank start and end work days fall back to Monday and Friday so the client
                ' always receives a working-week range.
                Dim getMailboxStartWorkDate As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "StartWorkDay", "", False)
                If String.IsNullOrEmpty(getMailboxStartWorkDate) Then
                    getMailboxStartWorkDate = "Monday"
                End If

                WriteStringOption(sbContents, "StartWorkDay", getMailboxStartWorkDate)

                Dim getMailboxEndWorkDate As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "EndWorkDay", "", False)
                If String.IsNullOrEmpty(getMailboxEndWorkDate) Then
                    getMailboxEndWorkDate = "Friday"
                End If

                WriteStringOption(sbContents, "EndWorkDay", getMailboxEndWorkDate)
                WriteStringOption(sbContents, "WorkDaysOnly", CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "WorkDaysOnly", "", False))

                Dim sTimeRangeView As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "CalendarView", "", False)

                ' A stored calendar view also sets the session calendar mode; a blank one is
                ' reported as "Daily" without touching the session.
                If Not String.IsNullOrEmpty(sTimeRangeView) Then
                    Session("CalendarMode") = GetEventCalendarViewFromOption(sTimeRangeView)
                Else
                    sTimeRangeView = "Daily"
                End If
                WriteStringOption(sbContents, "CalendarView", sTimeRangeView)

                ' Themes are offered only when a Themes folder exists under the current session
                ' skin path on disk.
                WriteStringOption(sbContents, "AllowThemes", IIf(System.IO.Directory.Exists(Server.MapPath(Session("skin") & "Themes")), "1", "0"))

                'get the theme and write it along with xml
                Dim sTheme As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "Theme", "Default", False)
                WriteStringOption(sbContents, "Theme", sTheme)

                Dim sContactView As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "ContactViewType", "0", False)
                WriteStringOption(sbContents, "ContactViewType", sContactView)

                ' Mark if user is mobile, this is for the session mode
                Dim mobile As System.Web.HttpCookie = Request.Cookies("MEWebMail-DeviceType")
                ' The client is treated as desktop only when the device type cookie exists and
                ' says exactly "Desktop"; a missing cookie means 0.
                Dim Desktop As Boolean = If((mobile IsNot Nothing AndAlso mobile("DeviceType") = "Desktop"), True, False)
                WriteStringOption(sbContents, "WebMail-UseDesktopWebMail", IIf(Desktop, 1, 0))
                WriteStringOption(sbContents, "WebMail-MediaPlayerEnabled", MediaPlayerEnabled())

                ' Unlike the other lookups, this one reads the favourites switch for SelectedUser
                ' rather than for the mailbox set above, with 0 as its default. Any value other
                ' than 1 is written as "0".
                Dim nShowFavourites As Integer = CylaTia.Administration.Options.GetOptionValue("ShowFavourites",
                                              SelectedUser.Postoffice,
                                              SelectedUser.Mailbox,
                                              0,
                                              "WebMail",
                                              -1,
                                              oSO)

                WriteTypedOption(sbContents, "WebMail-ShowFavourites", IIf(nShowFavourites = 1, "1", "0"), OptionType.string, "OPTION")

                'favourite folders
                Dim sFavourites As String = CylaTia.Administration.Options.GetMailboxOption(oSO, oMailbox.Postoffice, oMailbox.MailboxName, "WebMail-Favourites", "", False)

                ' Favourites are stored either as XML beginning with "<favourites" or as a
                ' pipe-separated list of folder URIs. Both forms are normalised to one XML shape
                ' in which every folder has path, name and class children.
                If String.IsNullOrEmpty(sFavourites) Then
                    sFavourites = "<favourites/>"
                Else
                    If sFavourites.StartsWith("<favourites") Then
                        'may have name and class
                        Try
                            Dim xml As New XmlDocument
                            ' Parsing failures land in the Catch below, which replaces the whole
                            ' list with an empty favourites element.
                            xml.LoadXml(sFavourites)
                            Dim list As XmlNodeList = xml.GetElementsByTagName("folder")
                            For Each Favourite As XmlElement In list
                                ' Folders without a path are left untouched; those with one get
                                ' their name and class recomputed from the path, so stored display
                                ' names are always overwritten.
                                Dim path As XmlElement = Favourite.SelectSingleNode("path")
                                If path IsNot Nothing Then
                                    Dim name As XmlElement = Favourite.SelectSingleNode("name")
                                    If name Is Nothing Then
                                        name = xml.CreateElement("name")
                                    End If
                                    name.InnerText = GetDisplayNameFromURI(path.InnerText)
                                    ' When the name node already existed, AppendChild moves it to
                                    ' the end of the folder element instead of duplicating it; the
                                    ' same applies to class below.
                                    Favourite.AppendChild(name)

                                    Dim folderclass As XmlElement = Favourite.SelectSingleNode("class")
                                    If folderclass Is Nothing Then
                                        folderclass = xml.CreateElement("class")
                                    End If
                                    folderclass.InnerText = GetFolderClassFromURI(path.InnerText)
                                    Favourite.AppendChild(folderclass)
                                End If
                            Next
                            sFavourites = xml.OuterXml
                        Catch ex As Exception
                            sFavourites = "<favourites/>"
                        End Try

                    Else
                        ' Legacy pipe format. For example, "A|B" produces two folder elements
                        ' whose path, name and class are wrapped in CDATA. An empty segment, as
                        ' from a trailing pipe, still yields a folder with an empty path.
                        Dim folders() As String = sFavourites.Split("|")
                        sFavourites = "<favourites>"
                        For Each sFolder As String In folders
                            sFavourites = sFavourites & "<folder>"
                            sFavourites = sFavourites & "<path><![CDATA[" & sFolder & "]]></path>"
                            sFavourites = sFavourites & "<name><![CDATA[" & GetDisplayNameFromURI(sFolder) & "]]></name>"
                            sFavourites = sFavourites & "<class><![CDATA[" & GetFolderClassFromURI(sFolder) & "]]></class>"
                            sFavourites = sFavourites & "</folder>"
                        Next
                        sFavourites = sFavourites & "</favourites>"
                    End If
                End If

                WriteTypedOption(sbContents, "WebMail-Favourites", sFavourites, OptionType.xml, "OPTION")

                ' Display name and demo account flags go through the mailbox node builder instead
                ' of WriteStringOption, so they carry their own "string" and "bool" type names.
                sbContents.Append(CylaTia.Administration.Mailbox.BuildMailboxOptionNode("DisplayName", "string", Mailbox.GetDisplayName(gUserName, gPostoffice, "", Nothing)))
                sbContents.Append(CylaTia.Administration.Mailbox.BuildMailboxOptionNode("IsDemoAccount", "bool", Options.IsDemoAccount(gUserName, gPostoffice)))

                sbContents.Append("<OPTION>")
                sbContents.Append("<PROP>ActiveSync Enabled</PROP>" & vbCrLf)

                ' The sync service option is 1 only when it is switched on in the registry and the
                ' user also has access to that service; either condition failing writes 0.
                If CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0, "") = 1 AndAlso Features.HasAccessToService(oMailbox.Postoffice,
                                                   gUserName,
                                                   "ActiveSync", True) = True Then
                    sbContents.Append("<VALUE>1</VALUE>" & vbCrLf)
                Else
                    sbContents.Append("<VALUE>0</VALUE>" & vbCrLf)
                End If

                sbContents.Append("</OPTION>")

                ' The remaining stored mailbox option values are appended in whatever form the
                ' mailbox object builds them.
                sbContents.Append(oMailbox.GetMailboxOptionsValues(oMailbox.MailboxName, oMailbox.Postoffice, ""))

                If Scope = 2 Then

                    ' The virtual directory name is the base for the language page paths below, so
                    ' it must be resolved first.
                    Dim sVirtualDirName As String = WebPath.GetVirtualDirectoryName(Request, "Mondo",
                            Application("MEWebPath"))

                    WriteSystemOption(sbContents, "VirtualDirName", sVirtualDirName, OptionType.string)

                    Dim LangPath As String
                    LangPath = sVirtualDirName & "/Mondo/lang/sys/"

                    WriteSystemOption(sbContents, "TimeOutPagePath", LangPath & "Timeout.aspx", OptionType.string)
                    WriteSystemOption(sbContents, "ReconnectPage", LangPath & "Reconnect.aspx", OptionType.string)
                    WriteSystemOption(sbContents, "LoginPagePath", LangPath & "Login.aspx", OptionType.string)

                    ' The skin is validated for the session before SkinPath, AlertSound and
                    ' SkinRoot read Session("skin").
                    CylaTia.Web.Utilities.EnsureValidSkin(Context, sVirtualDirName, "Mondo")
                    WriteSystemOption(sbContents, "SkinPath", Session("skin"), OptionType.string)


                    WriteSystemOption(sbContents, "TimeOutMins", GetSessionTimeOut, OptionType.int)
                    WriteSystemOption(sbContents, "AlertSound", Session("skin") & "notify.wav", OptionType.string)
                    WriteSystemOption(sbContents, "Concurrency", GetConcurrency(), OptionType.bool)

                    WriteSystemOption(sbContents, "BrowserNotify", GetBrowserNotifications, OptionType.int)
                    WriteSystemOption(sbContents, "BodyFetchMode", GetBodyFetchMode, OptionType.int)
                    WriteSystemOption(sbContents, "FastDeleteMode", GetFastDeleteMode, OptionType.int)
                    WriteSystemOption(sbContents, "HideBulk", GetHideBulk, OptionType.int)

                    WriteSystemOption(sbContents, "ToolbarWait", GetToolbarWait, OptionType.int)
                    WriteSystemOption(sbContents, "Mailbox", Session("AUTH_USERNAME"), OptionType.string)
                    WriteSystemOption(sbContents, "Postoffice", Session("POSTOFFICE"), OptionType.string)
                    WriteSystemOption(sbContents, "MediaPlayerEnabled", IIf(MediaPlayerEnabled() <> 0, "true", "false"), OptionType.bool)
                    ' The report-as-spam flag needs both a nonzero grant for that licence number
                    ' and the mailbox setting. The plain And evaluates both calls every time.
                    WriteSystemOption(sbContents, "ReportAsSpam", IIf(Not Licensing.GrantedLicense(10500) = 0 And MailboxMessageReportAsSpam(), "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "NotesEnabled", IIf(GetNotesEnabled, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "SMSEnabled", IIf(GetSMSEnabled, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "SearchButtonEnabled", IIf(SearchButtonEnabled, "true", "false"), OptionType.bool)

                    WriteSystemOption(sbContents, "SharingEnabled", GetSharingEnabled, OptionType.bool)
                    WriteSystemOption(sbContents, "ChatEnabled", IIf(ChatEnabled, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "IsTouchClient", IIf(IsTouchClient, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "BrowserSupportsChat", IIf(BrowserSupportsChat, "true", "false"), OptionType.bool)

                    WriteSystemOption(sbContents, "GetScriptVersion", uscStyleHeader.GetScriptVersion(), OptionType.string)
                    WriteSystemOption(sbContents, "BannerLogo", BannerLogo, OptionType.string)

                    WriteSystemOption(sbContents, "AllowGroups", IIf(AllowGroups, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "UseSummaryToolBar", IIf(UseSummaryToolBar(Request.UserAgent), "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "AsyncLoadScripts", IIf(AsyncLoadScripts, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "AllowBulkCriteria", IIf(GetAllowBulkCriteria(), "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "PublicFoldersEnabled", GetPublicFoldersEnabled(Nothing), OptionType.bool)
                    WriteSystemOption(sbContents, "OffsetMismatch", IIf(OffsetMismatch, "true", "false"), OptionType.bool)
                    WriteSystemOption(sbContents, "FileStoreEnabled", GetFileStoreEnabled, OptionType.bool)
                    WriteSystemOption(sbContents, "SkinRoot", Session("skin"), OptionType.string)
                    WriteSystemOption(sbContents, "AppointmentReminderPollFrequency", GetAppointmentReminderPollFrequency(), OptionType.int)
                    WriteSystemOption(sbContents, "ArchivingEnabled", GetArchivingEnabled(), OptionType.bool)
                    WriteSystemOption(sbContents, "BannerEnabled", GetBannerEnabled(), OptionType.bool)

                    ' New message poll frequency milliseconds
                    WriteSystemOption(sbContents, "NewMailPollFrequency", GetMessagePollFrequency(), OptionType.int)

                    ' Mark as read delay time in milliseconds
                    WriteSystemOption(sbContents, "MarkAsReadDelay", GetMarkAsReadDelay(), OptionType.int)

                    WriteSystemOption(sbContents, "SelectNextMessage", GetSelectNextMessage(), OptionType.int)

                    WriteSystemOption(sbContents, "Language", Session("lang"), OptionType.string)
                    WriteSystemOption(sbContents, "CalAppURI", "./Forms/CAL/", OptionType.string)

                    WriteSystemOption(sbContents, "jListId", "jsonList", OptionType.string)
                    ' Contact views are allowed for any nonzero option value, with 0 as the
                    ' default when nothing is set.
                    WriteSystemOption(sbContents, "AllowContactViews", IIf(CylaTia.Administration.Options.GetOptionValue("AllowContactViews", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0, "WebMail", -1, Nothing) <> 0, "true", "false"), OptionType.bool)

                    ' Validation token for CSRF attack
                    If String.IsNullOrEmpty(Session("ME_VALIDATIONTOKEN")) Then
                        ' The token is created once per session and then reused, so every options
                        ' request in the same session returns the same value.
                        Session("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString()
                    End If
                    WriteSystemOption(sbContents, "ME_VALIDATIONTOKEN", Session("ME_VALIDATIONTOKEN"), OptionType.string)

                End If

            End Using

        End Using

        ' The closing tag is appended after both Using blocks end, so the mailbox and system
        ' option objects are already disposed when the reply is written.
        sbContents.Append("</BASEELEMENT>")

        Response.Write(sbContents.ToString)

    End Sub

    ''' <summary>
    ''' Returns the new-mail poll interval in milliseconds, 60000 unless the application setting is
    ''' numeric. Non-numeric or blank values keep the default.
    ''' </summary>
    Function GetMessagePollFrequency() As Integer

        Dim result As Integer = 60000
        Dim setting As String = Application("MessagePollFrequency")
        If Not String.IsNullOrEmpty(setting) AndAlso IsNumeric(setting) Then
            ' The string is converted to Integer implicitly; a numeric value with a fraction is
            ' rounded by that conversion.
            result = setting
        End If
        Return result

    End Function

    ''' <summary>
    ''' Returns the mark-as-read delay in milliseconds, 3000 by default, using the same numeric
    ''' check as the poll frequency.
    ''' </summary>
    Function GetMarkAsReadDelay() As Integer

        Dim result As Integer = 3000
        Dim setting As String = Application("MarkAsReadDelay")
        If Not String.IsNullOrEmpty(setting) AndAlso IsNumeric(setting) Then
            result = setting
        End If
        Return result

    End Function

    ''' <summary>
    ''' Returns the select-next-message setting, defaulting to 1 when the application value is
    ''' missing or not numeric.
    ''' </summary>
    Function GetSelectNextMessage() As Integer

        Dim result As Integer = 1
        Dim setting As String = Application("SelectNextMessage")
        If Not String.IsNullOrEmpty(setting) AndAlso IsNumeric(setting) Then
            result = setting
        End If
        Return result

    End Function


    ''' <summary>
    ''' Only a banner status of exactly 1 enables the banner; the default of 0, or any other value,
    ''' gives "false".
    ''' </summary>
    Function GetBannerEnabled() As String
        Dim nStatus As Integer = CylaTia.Administration.Options.GetOptionValue("BannerStatus", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0, "WebMail", -1, Nothing)
        If nStatus = 1 Then
            Return "true"
        Else
            Return "false"
        End If
    End Function

    Function GetArchivingEnabled() As String
        ' Converts the archiving permission into the "true"/"false" text the bool options are
        ' written with.
        Return IIf(Security.AllowArchiving(), "true", "false")
    End Function

    ''' <summary>
    ''' Returns the reminder poll interval in milliseconds. Any exception while reading or
    ''' converting the application value leaves the 60000 default in place.
    ''' </summary>
    Function GetAppointmentReminderPollFrequency() As Integer
        Dim numMessageIntervalValue As Integer = 60000

        Try
            Dim sInterval As String = Application("AppointmentReminderPollFrequency")
            If Not IsNothing(sInterval) AndAlso (sInterval.Length > 0 And IsNumeric(sInterval)) Then
                numMessageIntervalValue = sInterval
            End If
        Catch ex As Exception

        End Try

        Return numMessageIntervalValue
    End Function

    ''' <summary>
    ''' Any nonzero file store option, including the -1 argument path, enables it; 0 is the default.
    ''' </summary>
    Function GetFileStoreEnabled() As String
        Dim filestore As Integer = CylaTia.Administration.Options.GetOptionValue("FileStoreEnabled", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0, "WebMail", -1, Nothing)

        If filestore <> 0 Then
            Return "true"
        Else
            Return "false"
        End If

    End Function

    ''' <summary>
    ''' Compares the offset held in the session with the current UTC offset of the mailbox's stored
    ''' time zone and returns True when they differ.
    ''' </summary>
    Function OffsetMismatch() As Boolean

        Dim TZId As String = String.Empty

        Using oMailbox As New Mailbox
            oMailbox.Postoffice = Session("AUTH_ACCOUNT")
            oMailbox.Mailbox = Session("AUTH_USERNAME")
            TZId = oMailbox.GetTimeZone
        End Using

        OffsetMismatch = False

        ' A mailbox with no time zone set is always reported as a mismatch, while a zone ID that
        ' cannot be resolved is reported as no mismatch.
        If Not String.IsNullOrEmpty(TZId) Then

            Dim z As InteropTimeZoneInfo

            z = CylaTia.Administration.modTimeZone.GetTimeZonebyID(TZId)

            Dim Offset As Long = 0

            If Not z Is Nothing Then

                Try
                    ' The session offset is stored with the opposite sign, so it is negated. For
                    ' example, a session value of -60 becomes 60, which matches a zone currently
                    ' at UTC+1 (60 minutes).
                    Offset = Session("offset")
                    Offset = Offset * -1
                Catch ex As Exception
                    ' If the session value cannot be converted, the zone's own offset is used, so
                    ' the comparison below always finds no mismatch.
                    Offset = z.CurrentUtcOffset.TotalMinutes
                End Try

                OffsetMismatch = (Offset <> z.CurrentUtcOffset.TotalMinutes)
            Else
                OffsetMismatch = False
            End If

        Else

            OffsetMismatch = True

        End If

    End Function

    ''' <summary>
    ''' Public folders are "true" only when the registry switch is 1, the postoffice-level system
    ''' option is "1" and the licence is granted. The plain And evaluates all three on every call.
    ''' </summary>
    Function GetPublicFoldersEnabled(Optional ByVal oSO As CylaTia.Administration.SystemOption = Nothing) As String
        Dim PublicFolderRegEnabled As Boolean
        Dim AllowByPostoffice As String
        Dim PublicFolderAllowed As String

        PublicFolderRegEnabled = (CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Public Folders Enabled", 0, "") = 1)

        ' The integer 1 is stored into a String variable, so "1" is what gets passed to the system
        ' option lookup.
        AllowByPostoffice = 1
        PublicFolderAllowed = CylaTia.Administration.SystemOption.GetSystemOption(AllowByPostoffice, Session("AUTH_ACCOUNT"), "Public Folders", "", "", oSO)
        ' 10104 is public folders license
        If PublicFolderRegEnabled And PublicFolderAllowed = "1" And Licensing.GrantedLicense(10104) = 1 Then Return "true"

        Return "false"
    End Function

    Public Function AsyncLoadScripts() As Boolean
        ' Async script loading is on only when the registry value is exactly 1; a missing value
        ' defaults to 0.
        Return (CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Async Load Scripts", 0, "") = 1)
    End Function

    Function UseSummaryToolBar(userAgent As String) As Boolean
        ' The decision is made from the current request and session; the userAgent argument passed
        ' in plays no part in it.
        Return CylaTia.Web.Utilities.UseSummaryToolBar(Request, Session)
    End Function

    Public Function AllowGroups() As Boolean
        Return listContact.AllowGroups()
    End Function

    ''' <summary>
    ''' Returns the skin-relative path of a file, falling back to the same file under the default
    ''' Mondo skin when it is not on disk in the given skin.
    ''' </summary>
    Private Shared Function GetSkinFilePath(SkinDir As String, FileName As String, oServer As System.Web.HttpServerUtility) As String

        Dim RelPath As String = SkinDir & FileName

        If Not System.IO.File.Exists(oServer.MapPath(RelPath)) Then

            'check the default skin,
            Dim str = SkinDir.ToLower

            Dim segment() As String
            Dim nameValue(0) As String
            nameValue(0) = "/skins/"
            ' Everything before the first "/skins/" in the lowercased directory becomes the
            ' prefix. For example, "/Mail/skins/Blue/" with "a.gif" gives
            ' "/mail/skins/Mondo/a.gif". A directory without "/skins/" keeps its whole lowercased
            ' text as the prefix.
            segment = str.Split(nameValue, StringSplitOptions.None)

            Dim sdefault As String = segment(0) & "/skins/" & "Mondo" & "/" & FileName

            RelPath = sdefault

        End If

        Return RelPath

    End Function

    Function GetBaseImageURL(ImageName As String) As String
        ' Resolves an image name against the current session skin, using the default-skin fallback
        ' above.
        Return GetSkinFilePath(Session("skin"), ImageName, Server)
    End Function

End Class
End Namespace
