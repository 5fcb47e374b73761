' Stand-in for the mail server's administration library (CylaTia.Administration): registry
' values, system and mailbox options, licensing and the small helpers the web client calls.
' Registry values live in the store's Registry.ini, options in Options.ini.
Imports System.Web.UI
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public Class RegistryAccess
        ''' <summary>A value "~" or starting "~\" names a folder under the web application's root.</summary>
        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sName As String, Optional ByVal sDefault As String = "", _
            Optional ByVal sServer As String = "") As String
            Dim sValue As String = HostStore.GetValue("Registry.ini", sKey, sName, sDefault)
            If sValue IsNot Nothing AndAlso (sValue = "~" OrElse sValue.StartsWith("~\")) Then
                sValue = HostStore.AppRoot().TrimEnd("/"c, "\"c) & sValue.Substring(1)
            End If
            Return sValue
        End Function

        Public Shared Function GetRegistryLong(ByVal sKey As String, ByVal sName As String, Optional ByVal lDefault As Long = 0, _
            Optional ByVal sServer As String = "") As Long
            Dim lValue As Long
            If Long.TryParse(HostStore.GetValue("Registry.ini", sKey, sName, ""), lValue) Then Return lValue
            Return lDefault
        End Function
    End Class

    Public Class SystemOption
        Implements IDisposable

        ''' <summary>The option scopes; OPTION_CORP options belong to a mailbox ("postoffice/mailbox").</summary>
        Public Enum SystemOptionType
            OPTION_CORP = 2
        End Enum
        Public Sub New(Optional ByVal bCache As Boolean = False)
        End Sub

        Public Shared Function GetSystemOption(ByVal Scope As Object, ByVal Query As String, ByVal ValueName As String, _
            Optional ByVal DefaultValue As String = "", Optional ByVal Server As String = "", Optional ByRef oOption As SystemOption = Nothing) As String
            Return HostStore.GetValue("Options.ini", CStr(Scope) & ":" & Query, ValueName, DefaultValue)
        End Function

        Public Shared Sub SetSystemOption(ByVal Scope As Object, ByVal Query As String, ByVal ValueName As String, ByVal Value As Object, _
            Optional ByVal Server As String = "")
            HostStore.SetValue("Options.ini", CStr(Scope) & ":" & Query, ValueName, CStr(Value))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Options
        ''' <summary>Mailbox options are the scope 2 system options of "postoffice/mailbox".</summary>
        Public Shared Function GetMailboxOption(ByVal Postoffice As String, ByVal Mailbox As String, ByVal OptionName As String, _
            Optional ByVal DefaultValue As String = "", Optional ByVal SearchAllPossibilities As Boolean = False) As String
            Dim sValue As String = SystemOption.GetSystemOption(2, Postoffice & "/" & Mailbox, OptionName, Nothing)
            If sValue Is Nothing AndAlso SearchAllPossibilities Then
                sValue = SystemOption.GetSystemOption(1, Postoffice, OptionName, Nothing)
                If sValue Is Nothing Then sValue = SystemOption.GetSystemOption(0, "GLOBAL", OptionName, Nothing)
            End If
            Return If(sValue, DefaultValue)
        End Function

        Public Shared Function GetMailboxOption(ByVal oOption As SystemOption, ByVal Postoffice As String, ByVal Mailbox As String, _
            ByVal OptionName As String, ByVal DefaultValue As String, ByVal SearchAllPossibilities As Boolean) As String
            Return GetMailboxOption(Postoffice, Mailbox, OptionName, DefaultValue, SearchAllPossibilities)
        End Function

        ''' <summary>
        ''' An option of a section ("WebMail", "XMPP"), named "section-name": the mailbox's own value,
        ''' else its postoffice's, else the global one, else the default.
        ''' </summary>
        Public Shared Function GetOptionValue(ByVal OptionName As String, ByVal Postoffice As String, ByVal Mailbox As String, _
            Optional ByVal DefaultValue As Long = 0, Optional ByVal Section As String = "WebMail", Optional ByVal Unset As Long = -1, _
            Optional ByVal oOption As SystemOption = Nothing) As Object
            Dim sValue As String = GetOptionString(OptionName, Postoffice, Mailbox, Section)
            If String.IsNullOrEmpty(sValue) Then Return DefaultValue
            Return sValue
        End Function

        Public Shared Function GetOptionString(ByVal OptionName As String, ByVal Postoffice As String, ByVal Mailbox As String, _
            Optional ByVal Section As String = "WebMail") As String
            Dim sName As String = If(String.IsNullOrEmpty(Section), "", Section & "-") & OptionName
            Dim sValue As String = Nothing
            If Not String.IsNullOrEmpty(Mailbox) Then sValue = SystemOption.GetSystemOption(2, Postoffice & "/" & Mailbox, sName, Nothing)
            If sValue Is Nothing AndAlso Not String.IsNullOrEmpty(Postoffice) Then sValue = SystemOption.GetSystemOption(1, Postoffice, sName, Nothing)
            If sValue Is Nothing Then sValue = SystemOption.GetSystemOption(0, "GLOBAL", sName, Nothing)
            Return If(sValue, "")
        End Function

        Public Shared Function GetSystemOptionStatus(ByVal OptionName As String, Optional ByVal Postoffice As String = "", _
            Optional ByVal Mailbox As String = "", Optional ByVal Section As String = "WebMail") As Integer
            Return CInt(Val(GetOptionValue(OptionName, Postoffice, Mailbox, 0, Section)))
        End Function

        ''' <summary>The mailbox's own option, without a section prefix, else the default.</summary>
        Public Shared Function GetSingleUserOptionValue(ByVal Postoffice As String, ByVal Mailbox As String, ByVal OptionName As String, _
            ByVal DefaultValue As String, Optional ByVal Server As String = "") As String
            Return SystemOption.GetSystemOption(2, Postoffice & "/" & Mailbox, OptionName, DefaultValue)
        End Function

        Public Shared Function GetEditorFont(ByVal Postoffice As String, ByVal Mailbox As String, ByVal oOption As SystemOption) As String
            Return GetMailboxOption(Postoffice, Mailbox, "WebMail-EditorFont", "", True)
        End Function

        Public Shared Function GetEditorFontSize(ByVal Postoffice As String, ByVal Mailbox As String, ByVal oOption As SystemOption) As String
            Return GetMailboxOption(Postoffice, Mailbox, "WebMail-EditorFontSize", "", True)
        End Function

        ''' <summary>The address replies go to: the mailbox's default sender.</summary>
        Public Shared Function GetReplyAddress(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return CylaTia.Administration.Mailbox.GetDefaultSender(Postoffice, Mailbox, 0)
        End Function

        ''' <summary>Allowed unless the "Allow Auto Responder" option is 0.</summary>
        Public Shared Function CanConfigureAutoResponder(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return GetOptionString("Allow Auto Responder", Postoffice, Mailbox) <> "0"
        End Function

        ''' <summary>Allowed unless the "Allow Password Change" option is 0.</summary>
        Public Shared Function CanChangePassword(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return GetOptionString("Allow Password Change", Postoffice, Mailbox) <> "0"
        End Function

        ''' <summary>Allowed unless the "Allow Send" option is 0.</summary>
        Public Shared Function CanSend(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return GetOptionString("Allow Send", Postoffice, Mailbox) <> "0"
        End Function

        ''' <summary>A demo account has its "Demo Account" option set to 1.</summary>
        Public Shared Function IsDemoAccount(ByVal Mailbox As String, ByVal Postoffice As String) As Boolean
            Return GetOptionString("Demo Account", Postoffice, Mailbox) = "1"
        End Function

        Public Shared Function UseDeletedItemsFolder(ByVal Postoffice As Object, ByVal Mailbox As Object) As Boolean
            Return GetMailboxOption(CStr(Postoffice), CStr(Mailbox), "WebMail-UseDeletedItemsFolder", "0", True) = "1"
        End Function
        Public Shared Function WriteSetting(ByVal Server As HttpServerUtility, ByVal sValue As String) As String
            Return Server.HtmlEncode(sValue)
        End Function
    End Class

    Public Class Licensing
        ' The licence server always refuses: nothing here grants a licence.
        Public Shared Function GrantedLicense(ByVal LicenceId As Object) As Long
            Return 0
        End Function

        Public Shared Function IsFeatureLicensed(ByVal Feature As Object) As Boolean
            Return False
        End Function

        Public Shared Function AllowSharing() As Boolean
            Return False
        End Function

        Public Shared Function GetProductVersion(ByVal sServer As String) As Long
            Return modConfig.GetProductVersion(sServer)
        End Function
    End Class

    Public Module modConfig
        Public Function GetProductVersion(ByVal sServer As String) As Long
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, sServer)
        End Function

        Public Function GetMailConfigDirectory(ByVal sServer As String) As String
            Return CylaTia.Common.GetMailConfigDirectory(sServer)
        End Function

        ''' <summary>True for one plain address of the form name@domain.</summary>
        Public Function IsValidEmail(ByVal sAddress As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(If(sAddress, "").Trim(), "^[^@\s<>""(),;:]+@[^@\s<>""(),;:]+\.[^@\s<>""(),;:]+$")
        End Function
    End Module

    Public Module modLibrary
        Public ReadOnly Property GetApplicationDirectory As String
            Get
                Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "")
            End Get
        End Property
    End Module

    Public Class StoreUtilities
        Public Sub Control_SetFocus(ByVal oPage As Page, ByVal oControl As Control)
            oPage.ClientScript.RegisterStartupScript(GetType(StoreUtilities), "SetFocus", "document.getElementById('" & oControl.ClientID & "').focus();", True)
        End Sub

        ''' <summary>True for one plain address of the form name@domain.</summary>
        Public Shared Function ValidMailEmailAddress(ByVal sAddress As String) As Boolean
            Return modConfig.IsValidEmail(sAddress)
        End Function

        ''' <summary>A time in the form of a mail Date header.</summary>
        Public Function Date_FormatMailTime(ByVal dTime As Date) As String
            Return MimeKit.Utils.DateUtils.FormatDate(New DateTimeOffset(dTime))
        End Function

        ''' <summary>The text between the first sStart and the sEnd after it, or "" when either is missing.</summary>
        Public Shared Function GetSubString(ByVal sText As String, ByVal sStart As String, ByVal sEnd As String) As String
            Dim iStart As Integer = InStr(1, sText, sStart, CompareMethod.Text)
            If iStart = 0 Then Return ""
            iStart += Len(sStart)
            Dim iEnd As Integer = InStr(iStart, sText, sEnd, CompareMethod.Text)
            Return If(iEnd = 0, "", Mid(sText, iStart, iEnd - iStart))
        End Function

        ''' <summary>The postoffice named by a host name, or "" when the store has none.</summary>
        Public Shared Function GetAccountFromHostName(ByVal sHostName As String) As String
            If Not String.IsNullOrEmpty(sHostName) AndAlso IO.Directory.Exists(HostStore.PostofficeRoot(sHostName)) Then Return sHostName
            Return ""
        End Function
    End Class

    Public Class DeviceCapabilities
        Private ReadOnly mUserAgent As String

        Public Sub New(ByVal oRequest As HttpRequest)
            mUserAgent = If(oRequest.UserAgent, "")
        End Sub

        Public ReadOnly Property IsDesktop As Boolean
            Get
                For Each sMark As String In New String() {"Mobi", "Android", "iPhone", "iPad", "iPod", "Windows Phone", "BlackBerry"}
                    If mUserAgent.IndexOf(sMark, StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
                Next
                Return True
            End Get
        End Property
    End Class

    Public Class StringPredicate
        Private ReadOnly mValue As String

        Public Sub New(ByVal sValue As String)
            mValue = sValue
        End Sub

        Public Function CompareTo(ByVal s As String) As Boolean
            Return String.Equals(s, mValue, StringComparison.Ordinal)
        End Function
    End Class

    Public Class UseMobilePrompt
        Public Shared Function GetMobileWebmailRootUrl(ByVal sVirtualDirectory As String) As String
            Return sVirtualDirectory & "/Mobile"
        End Function
    End Class

    Public Class iPhoneConfiguration
        Public Shared ReadOnly Property iPhoneConfigurationEnabled As Boolean
            Get
                Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options", "iPhone Configuration", 0, "") = 1
            End Get
        End Property
    End Class

    Public Class WebMailLoginResult
        ''' <summary>1 signed in, 0 refused, -1 the configuration store could not be read.</summary>
        Public AuthenticationResult As Integer = 0
        Public bPromptForKey As Boolean = False
        Public bReportLoginFailure As Boolean = False
    End Class

    Public Class AuthToken
        Public Shared Function GetApplicationId(ByVal sProvider As String, ByVal sPostoffice As String) As String
            Dim sId As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication\" & sProvider & "\" & _
                sPostoffice, "ApplicationId", "", "")
            If String.IsNullOrEmpty(sId) Then sId = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication\" & _
                sProvider, "ApplicationId", "", "")
            Return sId
        End Function
    End Class

    Public Class Settings
        ''' <summary>
        ''' A setting's value for the Postoffice and Mailbox the keys name: the mailbox's, else the
        ''' postoffice's, else the global value, else the default.
        ''' </summary>
        Public Shared Function GetControlValue(ByVal sName As String, ByVal sDefault As String, ByVal oKeys As Dictionary(Of String, String)) As String
            Dim sPostoffice As String = "", sMailbox As String = ""
            If oKeys IsNot Nothing Then
                oKeys.TryGetValue("Postoffice", sPostoffice)
                oKeys.TryGetValue("Mailbox", sMailbox)
            End If
            Dim sValue As String = Options.GetOptionString(sName, sPostoffice, sMailbox, "")
            Return If(String.IsNullOrEmpty(sValue), sDefault, sValue)
        End Function

        ''' <summary>The settings the host knows, by name, with their default values.</summary>
        Public Shared Sub GetSettingList(ByRef oList As Dictionary(Of String, String))
            oList = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"poMigrationCalDAVURL", ""}, {"poMigrationCardDAVURL", ""}, {"poMigrationIMAPServer", ""}, {"poMigrationIMAPPort", "143"}, _
                {"poMigrationIMAPSSL", "0"}}
        End Sub

        ''' <summary>The setting of that name in the list, to read its value for a postoffice or mailbox.</summary>
        Public Shared Function GetControl(ByVal sName As String, ByVal oList As Dictionary(Of String, String)) As SettingControl
            Return New SettingControl With {.Name = sName, .DefaultValue = If(oList IsNot Nothing AndAlso oList.ContainsKey(sName), oList(sName), "")}
        End Function

        Public Class SettingControl
            Public Name As String
            Public DefaultValue As String

            Public Function GetSettingValue(ByVal oKeys As Dictionary(Of String, String)) As String
                Return GetControlValue(Name, DefaultValue, oKeys)
            End Function
        End Class

        Public Shared Function RenderSetting(ByVal sName As String, ByVal bShowLabel As Boolean, ByVal sLang As String, _
            ByVal arrParams As System.Collections.Specialized.NameValueCollection) As String
            Throw New NotImplementedException("Settings.RenderSetting")
        End Function

        Public Shared Function RenderSettings(ByVal sNameList As String) As String
            Throw New NotImplementedException("Settings.RenderSettings")
        End Function

        Public Shared Function RenderLabels(ByVal sName As String) As String
            Throw New NotImplementedException("Settings.RenderLabels")
        End Function
    End Class

End Namespace
