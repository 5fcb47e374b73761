' Backs the advanced settings page. On load it reads the postoffice's migration defaults for
' CalDAV, CardDAV and IMAP from the settings list into public fields, checks the session, and
' fills each frame header caption that exists with localized text. Three Boolean functions decide
' which sections apply: ActiveSync management needs both a registry switch and the user's service
' access, while import depends only on its own registry value. The fields and functions are
' public, so the page can read their plain values.
Imports CylaTia.Administration
Imports CylaTia.Administration.Settings
Imports CylaTia.ThirdParty.Microsoft
Imports CylaTia.Clients.WebMail.Mondo
Imports CylaTia.Administration.Account
Imports CylaTia.Administration.Postoffice
Imports CylaTia.Administration.Mailbox
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports CylaTia.Enterprise.Reporting.Status

Public Class Advanced
    Inherits SecurePage

    ' to be set to correct values if defined
    Public defaultCalDAVURL As String = ""
    Public defaultCardDAVURL As String = ""
    Public defaultIMAPServer As String = ""
    ''' <summary>
    ''' The "143" start value is replaced on every load by whatever the poMigrationIMAPPort setting
    ''' yields.
    ''' </summary>
    Public defaultIMAPPort As String = "143"
    Public defaultIMAPSSL As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' settingList starts as Nothing and is filled by GetSettingList, which receives it by
        ' reference; every GetControl lookup below searches this one list.
        Dim settingList As Dictionary(Of String, String) = Nothing
        CylaTia.Administration.Settings.GetSettingList(settingList)

        ' Each setting is resolved for the signed-in account's postoffice, which is passed under
        ' the key "Postoffice".
        Dim params As New Dictionary(Of String, String)
        params.Add("Postoffice", Session("AUTH_ACCOUNT"))

        defaultCalDAVURL = Settings.GetControl("poMigrationCalDAVURL", settingList).GetSettingValue(params)
        defaultCardDAVURL = Settings.GetControl("poMigrationCardDAVURL", settingList).GetSettingValue(params)

        defaultIMAPServer = Settings.GetControl("poMigrationIMAPServer", settingList).GetSettingValue(params)
        defaultIMAPPort = Settings.GetControl("poMigrationIMAPPort", settingList).GetSettingValue(params)
        defaultIMAPSSL = Settings.GetControl("poMigrationIMAPSSL", settingList).GetSettingValue(params)

        EnsureValidSession()

        ' Each header is set only when its control exists, so a page without a given frame still
        ' loads without a null reference.
        If Not SpamFilteringFrameHeader Is Nothing Then SpamFilteringFrameHeader.Caption = uscToken.GetText("[ME_TXT-SpamFiltering]", True)

        If Not MailboxFilteringFrameHeader Is Nothing Then MailboxFilteringFrameHeader.Caption = uscToken.GetText("[ME_TXT-MailboxFiltering]", True)
        ' Property captions join two localized texts with " - " between them.
        If Not MailboxFilteringPropertiesFrameHeader Is Nothing Then MailboxFilteringPropertiesFrameHeader.Caption = uscToken.GetText("[ME_TXT-MailboxFiltering]", True) & " - " & uscToken.GetText("[ME_TXT-Properties]", True)

        If Not POPRetrievalAccountsFrameHeader Is Nothing Then POPRetrievalAccountsFrameHeader.Caption = uscToken.GetText("[ME_TXT-POPRetrieval]", True) & " - " & uscToken.GetText("[ME_TXT-Accounts]", True)
        If Not POPRetrievalPropertiesFrameHeader Is Nothing Then POPRetrievalPropertiesFrameHeader.Caption = uscToken.GetText("[ME_TXT-POPRetrieval]", True) & " - " & uscToken.GetText("[ME_TXT-Properties]", True)

        If Not SyncMLDevicesFrameHeader Is Nothing Then SyncMLDevicesFrameHeader.Caption = uscToken.GetText("[ME_TXT-SyncMLDevices]", True)
        If Not ActiveSyncDevicesFrameHeader Is Nothing Then ActiveSyncDevicesFrameHeader.Caption = uscToken.GetText("[ME_TXT-EASDevices]", True)

        If Not DeviceDetectionFrameHeader Is Nothing Then DeviceDetectionFrameHeader.Caption = uscToken.GetText("[ME_TXT-DeviceDetection]", True)

        If Not ImportFrameHeader Is Nothing Then ImportFrameHeader.Caption = uscToken.GetText("[ME_TXT-Import]", True)
    End Sub

    Public Function ShowEASManagement() As Boolean
        Dim postoffice As String = Session("AUTH_ACCOUNT")
        Dim mailbox As String = Session("AUTH_USERNAME")
        ' Returns False when the registry switch is off or the mailbox lacks ActiveSync access;
        ' OrElse skips the access lookup once the switch is off.
        If ((Not EASEnabled()) OrElse (Not Features.HasAccessToService(postoffice, mailbox, "ActiveSync", True))) Then
            Return False
        End If
        Return True
    End Function

    Public Function EASEnabled() As Boolean
        ' A missing ActiveSync value falls back to 0, so ActiveSync counts as disabled unless the
        ' value is exactly 1.
        Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0L, "") = 1
    End Function

    Public Function AllowImport() As Boolean
        ' The fallback here is 1, so import is allowed when the value is absent; any stored value
        ' other than 1 turns it off.
        Dim nStatus As Boolean = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Import Status", 1L, "") = 1

        Return nStatus
    End Function


End Class
