' Builds a settings page for the signed-in mailbox and provides helper functions for it. On each
' load it checks the session, sets the section captions and prepares language tokens. Only on the
' first request does it fill the lists of default addresses, time zones, cultures and charsets.
' The address list comes from the address maps that point at the mailbox. The public helpers read
' per-user and system options to return feature flags, a watermark file name and option markup.
Imports CylaTia.Enterprise.Messaging.SQLSearch
Imports CylaTia.MailboxSearching
Imports CylaTia.Migration
Imports System.Text.RegularExpressions
Imports CylaTia.Web
Imports MEContactSearch

Public Class General
    Inherits CylaTia.Clients.WebMail.Mondo.SecurePage

    ''' <summary>
    ''' Rebuilt on every load from the session language, with the language manager held in
    ''' application state.
    ''' </summary>
    Dim oLanguageTokens As LanguageTokens = Nothing
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        EnsureValidSession()
        Dim sUsername As String = Session("AUTH_USERNAME")
        Dim sPostOffice As String = Session("AUTH_ACCOUNT")

        AccountSettingsFrameHeader.Caption = uscToken.GetText("[ME_TXT-AccountSettings]", True)
        PasswordRecoveryFrameHeader.Caption = uscToken.GetText("[ME_TXT-PasswordRecovery]", True)
        RegionalSettingsFrameHeader.Caption = uscToken.GetText("[ME_TXT-RegionalSettings]", True)
        ContactDetailsFrameHeader.Caption = uscToken.GetText("[ME_TXT-ContactDetails]", True)
        PersonaliseFrameHeader.Caption = uscToken.GetText("[ME_TXT-Personalise]", True)

        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), False)
        oLanguageTokens.LanguageManager = DirectCast(Application("LanguageManager"), Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))))

        ' The lists are filled only on the first request, so a postback does not rebuild them and
        ' reset the user's choices.
        If Page.IsPostBack = False Then
            LoadDefaultAddresses(sPostOffice, sUsername)
            LoadTimeZoneList()

            ' The entry with an empty value comes first, ahead of the sorted cultures.
            dlCulture.Items.Add(New ListItem("Default", ""))

            Dim oCultureList As SortedDictionary(Of String, String)
            oCultureList = GetCultureList()
            ' Entries arrive in display-name order because the list is a sorted dictionary.
            For Each oItem In oCultureList
                Try
                    dlCulture.Items.Add(New ListItem(oItem.Key, oItem.Value))
                Catch oException As Exception
                    'Don't worry about it if we can't add it.
                End Try
            Next

            Dim oUtilities As New CylaTia.Web.Utilities
            oUtilities.FillCharsetList(dlCharSet)

        End If
    End Sub

    Public Function ChatEnabled() As Boolean
        ' Chat counts as enabled only when the XMPP "Status" option equals 1; the 0 passed in is
        ' used when no value is set.
        Return CylaTia.Administration.Options.GetOptionValue("Status", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0, "XMPP") = 1
    End Function

    ''' <summary>
    ''' Fills the default-address list with each SMTP address whose address map delivers to this
    ''' mailbox, skipping wildcard entries.
    ''' </summary>
    Private Sub LoadDefaultAddresses(ByVal sPostOffice As String, ByVal sUsername As String)
        Using oAddressSearch As New CylaTia.Administration.AddressMap
            oAddressSearch.Account = sPostOffice
            oAddressSearch.DestinationAddress = "[SF:" & sPostOffice & "/" & sUsername & "]" ' Mailbox info
            oAddressSearch.SourceAddress = ""
            oAddressSearch.Scope = ""
            oAddressSearch.Status = CylaTia.Administration.SystemOptionStatus.Any
            ' The find calls fill the search object's fields with the record they find, so
            ' SourceAddress is read after each match.
            If oAddressSearch.FindFirstAddressMap = CylaTia.Administration.ResultCode.SUCCESS Then
                Do
                    ' Captures the text between "[SMTP:" and the next "]"; maps in other forms are
                    ' ignored.
                    Dim oRegex As Regex = New Regex("\[SMTP:([^]]+)]")
                    Dim oMatch As Match = oRegex.Match(oAddressSearch.SourceAddress)
                    If oMatch.Success Then
                        Dim sMatchAddress = oMatch.Groups(1).Value
                        ' A "*" marks a pattern rather than a real address, so it cannot be
                        ' offered as a default.
                        If Not sMatchAddress.Contains("*") Then
                            dlDefaultAddress.Items.Add(sMatchAddress)
                        End If
                    End If

                    ' The criteria are set again before FindNextAddressMap because the previous
                    ' find replaced them with the found record's values.
                    oAddressSearch.Account = sPostOffice
                    oAddressSearch.DestinationAddress = "[SF:" & sPostOffice & "/" & sUsername & "]" ' Mailbox info
                    oAddressSearch.SourceAddress = ""
                    oAddressSearch.Scope = ""
                    oAddressSearch.Status = CylaTia.Administration.SystemOptionStatus.Any
                Loop While oAddressSearch.FindNextAddressMap = CylaTia.Administration.ResultCode.SUCCESS
            End If
            ' Ends the search even when no map was found.
            oAddressSearch.FindClose()
        End Using
    End Sub

    ''' <summary>The specific cultures, by display name, with their names.</summary>
    Private Function GetCultureList() As SortedDictionary(Of String, String)
        Dim oList As New SortedDictionary(Of String, String)
        For Each oCulture In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)
            ' If two cultures share a display name, the later one's name replaces the earlier.
            oList(oCulture.DisplayName) = oCulture.Name
        Next
        Return oList
    End Function

    ''' <summary>The system's time zones, by display name, with their IDs; those whose name holds the filter when one is given.</summary>
    ''' <summary>
    ''' The time zones by their offset from UTC, each shown as its own text, e.g. "(UTC+01:00)
    ''' Europe/Berlin", with its ID; with oFilter only those whose text holds it.
    ''' </summary>
    Private Function GetTimeZoneList(ByVal oFilter As Object) As Dictionary(Of String, String)
        Dim oList As New Dictionary(Of String, String)
        Dim aZones As New List(Of TimeZoneInfo)(TimeZoneInfo.GetSystemTimeZones())
        ' Sorts by base offset, then by ID in ordinal order, so zones with the same offset keep a
        ' fixed order.
        aZones.Sort(AddressOf CompareTimeZones)
        For Each oZone As TimeZoneInfo In aZones
            ' The "hh" format drops the sign of a negative span, so the sign is added here. For an
            ' offset of -5 hours the text is "(UTC-05:00) " followed by the ID.
            Dim sText As String = "(UTC" & If(oZone.BaseUtcOffset < TimeSpan.Zero, "-", "+") & oZone.BaseUtcOffset.ToString("hh\:mm") & ") " & oZone.Id
            ' The filter match ignores case, and a Nothing filter keeps every zone.
            If oFilter Is Nothing OrElse sText.IndexOf(CStr(oFilter), StringComparison.OrdinalIgnoreCase) >= 0 Then oList(sText) = oZone.Id
        Next
        Return oList
    End Function

    Private Shared Function CompareTimeZones(ByVal oFirst As TimeZoneInfo, ByVal oSecond As TimeZoneInfo) As Integer
        Dim iOrder As Integer = oFirst.BaseUtcOffset.CompareTo(oSecond.BaseUtcOffset)
        If iOrder = 0 Then iOrder = String.CompareOrdinal(oFirst.Id, oSecond.Id)
        Return iOrder
    End Function

    Private Sub LoadTimeZoneList()
        Dim oTimeZoneList As Dictionary(Of String, String) = GetTimeZoneList(Nothing)
        For Each oItem In oTimeZoneList
            Try
                dlTimeZone.Items.Add(New ListItem(oItem.Key, oItem.Value))
            Catch oException As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' "GREYLISTING" is matched in any case and asks the greylisting options. Any other name is
    ''' enabled when its WebMail system status is nonzero, and a lookup that throws counts as 0,
    ''' which means disabled.
    ''' </summary>
    Public Function SystemSettingEnabled(ByVal SettingName As String) As Boolean
        If UCase(SettingName) = "GREYLISTING" Then
            Return CylaTia.Informa.Graymail.Options.UserCanConfigureGreyListing(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))
        Else
            Dim lStatus As Integer = 0
            Try
                lStatus = CylaTia.Administration.Options.GetSystemOptionStatus(SettingName, Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "WebMail")
            Catch oException As Exception
                'No system setting so return false.
            End Try
            If lStatus = 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string unless the WatermarkURL option resolves to a stored file that loads.
    ''' In that case it returns the file's Subject header.
    ''' </summary>
    Public Function GetMyFilesWatermarkImageName() As String
        GetMyFilesWatermarkImageName = String.Empty

        ' Get the WatermarkURL setting, this will give us the name of the watermark image file, if any
        Dim sWatermarkURL As String
        Dim sPath As String = String.Empty
        Dim sWatermarkImageName As String = String.Empty

        sWatermarkURL = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-WatermarkURL", "")

        If Mondo.uscStyleHeader.GetWatermarkMyFilesPathAndName(sWatermarkURL, sPath, sWatermarkImageName) = True Then

            Dim sMyFilesPath As String = sPath

            ' A path such as "a\b" becomes "a/b/", so the folder becomes "$FILEROOT/a/b/". An
            ' empty path leaves just "$FILEROOT/".
            If (String.IsNullOrEmpty(sMyFilesPath) = False) Then
                'The mailmessage class uses forward slashes when retrieving a myFile file.
                sMyFilesPath = sMyFilesPath.Replace("\", "/") + "/"
            End If

            ' Retrieve the watermark file from the Myfiles share
            Dim oMessage As New CylaTia.Messages.MailMessage
            oMessage.Postoffice = Session("AUTH_ACCOUNT")
            oMessage.UserName = Session("AUTH_USERNAME")
            oMessage.MessageID = sWatermarkImageName
            oMessage.RelativeFolderPath = "$FILEROOT/" & sMyFilesPath

            If (oMessage.GetMessage(True, True, False, True, True, True, True)) Then
                GetMyFilesWatermarkImageName = oMessage.GetHeaderField("Subject")
            End If
        End If

        Return GetMyFilesWatermarkImageName

    End Function

    ''' <summary>
    ''' Returns an option element only when the file exists under the skin's Watermarks folder. For
    ''' "x.png" its value is "Watermarks/x.png" and its text comes from the token. Otherwise it
    ''' returns an empty string.
    ''' </summary>
    Public Function RenderGlobalWatermarkOption(ByVal Filename As String, ByVal Token As String) As String
        RenderGlobalWatermarkOption = String.Empty
        Dim globalImage As New IO.FileInfo(Server.MapPath(String.Format("{0}\Watermarks\{1}", Session("skin"), Filename)))
        If globalImage.Exists Then
            RenderGlobalWatermarkOption = String.Format("<option value=""Watermarks/{0}"">{1}</option>", globalImage.Name, uscToken.GetText(Token, True))
        End If
    End Function

End Class
