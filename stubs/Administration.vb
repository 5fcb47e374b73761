' Stand-in for the mail server's administration library (CylaTia.Administration): registry
' values, system and mailbox options, licensing and the small helpers the web client calls.
' Registry values live in the store's Registry.ini, options in Options.ini.
Imports System.Web.UI
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public Class RegistryAccess
        ''' <summary>A value "~" or starting "~\" names a folder under the web application's root.</summary>
        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sName As String, Optional ByVal sDefault As String = "", Optional ByVal sServer As String = "") As String
            Dim sValue As String = HostStore.GetValue("Registry.ini", sKey, sName, sDefault)
            If sValue IsNot Nothing AndAlso (sValue = "~" OrElse sValue.StartsWith("~\")) Then
                sValue = HostStore.AppRoot().TrimEnd("/"c, "\"c) & sValue.Substring(1)
            End If
            Return sValue
        End Function

        Public Shared Function GetRegistryLong(ByVal sKey As String, ByVal sName As String, Optional ByVal lDefault As Long = 0, Optional ByVal sServer As String = "") As Long
            Dim lValue As Long
            If Long.TryParse(HostStore.GetValue("Registry.ini", sKey, sName, ""), lValue) Then Return lValue
            Return lDefault
        End Function
    End Class

    Public Class SystemOption
        Implements IDisposable

        Public Sub New(Optional ByVal bCache As Boolean = False)
        End Sub

        Public Shared Function GetSystemOption(ByVal Scope As Object, ByVal Query As String, ByVal ValueName As String, Optional ByVal DefaultValue As String = "", Optional ByVal Server As String = "", Optional ByRef oOption As SystemOption = Nothing) As String
            Return HostStore.GetValue("Options.ini", CStr(Scope) & ":" & Query, ValueName, DefaultValue)
        End Function

        Public Shared Sub SetSystemOption(ByVal Scope As Object, ByVal Query As String, ByVal ValueName As String, ByVal Value As Object, Optional ByVal Server As String = "")
            HostStore.SetValue("Options.ini", CStr(Scope) & ":" & Query, ValueName, CStr(Value))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Options
        ''' <summary>Mailbox options are the scope 2 system options of "postoffice/mailbox".</summary>
        Public Shared Function GetMailboxOption(ByVal Postoffice As String, ByVal Mailbox As String, ByVal OptionName As String, Optional ByVal DefaultValue As String = "", Optional ByVal SearchAllPossibilities As Boolean = False) As String
            Dim sValue As String = SystemOption.GetSystemOption(2, Postoffice & "/" & Mailbox, OptionName, Nothing)
            If sValue Is Nothing AndAlso SearchAllPossibilities Then
                sValue = SystemOption.GetSystemOption(1, Postoffice, OptionName, Nothing)
                If sValue Is Nothing Then sValue = SystemOption.GetSystemOption(0, "GLOBAL", OptionName, Nothing)
            End If
            Return If(sValue, DefaultValue)
        End Function

        Public Shared Function GetMailboxOption(ByVal oOption As SystemOption, ByVal Postoffice As String, ByVal Mailbox As String, ByVal OptionName As String, ByVal DefaultValue As String, ByVal SearchAllPossibilities As Boolean) As String
            Return GetMailboxOption(Postoffice, Mailbox, OptionName, DefaultValue, SearchAllPossibilities)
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
            Dim sId As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication\" & sProvider & "\" & sPostoffice, "ApplicationId", "", "")
            If String.IsNullOrEmpty(sId) Then sId = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication\" & sProvider, "ApplicationId", "", "")
            Return sId
        End Function
    End Class

    Public Class Security
    End Class

    Public Class Settings
        Public Shared Function RenderSetting(ByVal sName As String, ByVal bShowLabel As Boolean, ByVal sLang As String, ByVal arrParams As System.Collections.Specialized.NameValueCollection) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function RenderSettings(ByVal sNameList As String) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function RenderLabels(ByVal sName As String) As String
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
