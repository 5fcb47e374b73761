' Stand-in for the mail server's sign-in library (CylaTia.Login): logins are kept in the
' store's Logins.ini, one section per login name ("box@postoffice").
Imports CylaTia.Administration
Imports CylaTia.HostStandIn

Namespace CylaTia

    Public Class Login
        Implements IDisposable

        Public Enum AuthResult
            None = 0
            OK = 1
            Failed = 2
        End Enum

        Public UserName As String = ""
        Public Password As String = ""
        Public Description As String = ""
        Public Account As String = ""
        Public Rights As String = ""
        Public Status As Integer = 1
        Public LoginAttempts As Integer = 0
        Public LastAttempt As Integer = 0
        Public LastSuccessfulLogin As Integer = 0

        ''' <summary>
        ''' Finds UserName. With a Password set, it must match the stored one. Fills the other
        ''' fields and returns 1; 0 when the login is unknown or the password differs.
        ''' </summary>
        Public Function GetLogin() As Long
            Dim oLogin = HostStore.GetSection("Logins.ini", UserName)
            If oLogin Is Nothing Then Return 0
            If Not String.IsNullOrEmpty(Password) AndAlso Password <> oLogin("Password") Then Return 0
            Password = oLogin("Password")
            Description = Value(oLogin, "Description")
            Account = Value(oLogin, "Account")
            Rights = Value(oLogin, "Rights")
            Status = CInt(Val(Value(oLogin, "Status")))
            LoginAttempts = CInt(Val(Value(oLogin, "LoginAttempts")))
            LastAttempt = CInt(Val(Value(oLogin, "LastAttempt")))
            LastSuccessfulLogin = CInt(Val(Value(oLogin, "LastSuccessfulLogin")))
            Return 1
        End Function

        Private Shared Function Value(ByVal oSection As Dictionary(Of String, String), ByVal sName As String) As String
            Dim sValue As String = Nothing
            If oSection.TryGetValue(sName, sValue) Then Return sValue
            Return ""
        End Function

        ''' <summary>Rewrites an existing login; returns 1, or 0 when the login is unknown.</summary>
        Public Function EditLogin(ByVal sUserName As String, ByVal iStatus As Integer, ByVal sPassword As String, ByVal sAccount As String, _
            ByVal sDescription As String, ByVal iLoginAttempts As Integer, ByVal iLastAttempt As Integer, ByVal iLastSuccessfulLogin As Integer, _
            ByVal sRights As String) As Long
            If HostStore.GetSection("Logins.ini", sUserName) Is Nothing Then Return 0
            For Each oPair In New Dictionary(Of String, String) From {
                {"Password", sPassword}, {"Status", CStr(iStatus)}, {"Account", sAccount}, {"Description", sDescription},
                {"Rights", sRights}, {"LoginAttempts", CStr(iLoginAttempts)}, {"LastAttempt", CStr(iLastAttempt)},
                {"LastSuccessfulLogin", CStr(iLastSuccessfulLogin)}}
                HostStore.SetValue("Logins.ini", sUserName, oPair.Key, If(oPair.Value, ""))
            Next
            Return 1
        End Function

        ''' <summary>A password may hold any printable characters but no spaces or control characters.</summary>
        Public Shared Function IsValidPassword(ByVal sPassword As String) As Boolean
            If String.IsNullOrEmpty(sPassword) Then Return False
            For Each cCharacter As Char In sPassword
                If Char.IsControl(cCharacter) OrElse Char.IsWhiteSpace(cCharacter) Then Return False
            Next
            Return True
        End Function

        Public Shared Function GetMailboxID(ByVal sUserName As String) As String
            Dim sMailbox As String = "", sPostoffice As String = ""
            HostStore.SplitAddress(sUserName, sMailbox, sPostoffice)
            Return sMailbox
        End Function

        ''' <summary>
        ''' Checks the name (a bare one takes the site's postoffice) and password and, when they match an enabled login, fills the session
        ''' the web client reads. Remember writes the MEWebMail-Mondo cookie with the name,
        ''' language and skin; otherwise that cookie is cleared.
        ''' </summary>
        Public Shared Function ProcessLogin(ByVal oContext As HttpContext, ByVal oResult As WebMailLoginResult, ByVal sUserName As String, _
            ByVal sPassword As String, ByVal sKey As String, ByVal sLanguage As String, ByVal sSkin As String, ByVal bIsSecure As Boolean, _
            ByVal bRemember As Boolean, ByVal oCache As Caching.Cache) As Boolean
            If Not String.IsNullOrEmpty(sUserName) AndAlso Not sUserName.Contains("@") Then
                Dim sSitePostoffice As String = MEWebMail.Features.GetSitePostoffice(oContext.Request.Url.Host)
                If Not String.IsNullOrEmpty(sSitePostoffice) Then sUserName &= "@" & sSitePostoffice
            End If
            Dim oLogin As New Login With {.UserName = If(sUserName, ""), .Password = If(sPassword, "")}
            If String.IsNullOrEmpty(sUserName) OrElse String.IsNullOrEmpty(sPassword) OrElse oLogin.GetLogin() <> 1 OrElse oLogin.Status <> 1 Then
                oResult.AuthenticationResult = 0
                oResult.bReportLoginFailure = True
                Return False
            End If

            Dim sMailbox As String = "", sPostoffice As String = ""
            HostStore.SplitAddress(oLogin.UserName, sMailbox, sPostoffice)
            If String.IsNullOrEmpty(sLanguage) Then sLanguage = "en"
            If String.IsNullOrEmpty(sSkin) Then sSkin = "Default"

            Dim oSession = oContext.Session
            oSession("AUTH_USERNAME") = sMailbox
            oSession("AUTH_PASSWORD") = oLogin.Password
            oSession("AUTH_ACCOUNT") = oLogin.Account
            oSession("POSTOFFICE") = oLogin.Account
            oSession("POSTOFFICE_ROOT_PATH") = HostStore.PostofficeRoot(oLogin.Account)
            oSession("VALID") = True
            oSession("lang") = sLanguage
            oSession("SkinName") = sSkin
            oSession("skin") = oContext.Request.ApplicationPath.TrimEnd("/"c) & "/Mondo/skins/" & sSkin & "/"
            oSession("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString()
            oSession("ME_SID") = Guid.NewGuid().ToString()
            oContext.Response.Cookies.Add(New HttpCookie("CylaTia-SessionId", CStr(oSession("ME_SID"))) With {.HttpOnly = True})

            Dim oCookie As New HttpCookie("MEWebMail-Mondo")
            If bRemember Then
                oCookie.Values("Username") = sUserName
                oCookie.Values("Language") = sLanguage
                oCookie.Values("Skin") = sSkin
                oCookie.Expires = Now.AddYears(1)
            Else
                oCookie.Expires = Now.AddYears(-1)
            End If
            oContext.Response.Cookies.Add(oCookie)

            Dim oFolders As New CylaTia.Clients.Web.MailFolders
            oFolders.InitialiseFolders(sPostoffice, sMailbox, oLogin.Password)
            oResult.AuthenticationResult = 1
            Return True
        End Function

        Public Shared Sub ClearSession(ByVal oContext As HttpContext)
            For Each sName As String In New String() {"AUTH_USERNAME", "AUTH_PASSWORD", "AUTH_ACCOUNT", "POSTOFFICE", "POSTOFFICE_ROOT_PATH", _
                "VALID", "ME_SID", "ME_VALIDATIONTOKEN"}
                oContext.Session.Remove(sName)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Common
        Public Shared ReadOnly Property GetApplicationDirectory As String
            Get
                Return CylaTia.Administration.modLibrary.GetApplicationDirectory
            End Get
        End Property
    End Class

End Namespace

Namespace CylaTia.Clients.Web

    Public Class MailFolders
        Public Shared ReadOnly StandardFolders As String() = {"Inbox", "Drafts", "Sent Items", "Deleted Items", "Contacts", "Calendar", "Tasks", "Notes"}

        Public Postoffice As String = ""
        Public UserName As String = ""
        Public PostofficeRootPath As String = ""

        ''' <summary>The messages of the folder that are not marked read.</summary>
        Public Function GetUnreadCount(ByVal sFolder As String) As Integer
            Return MessageStore.UnreadCount(MessageStore.FolderPath(Postoffice, UserName, sFolder))
        End Function
        ''' <summary>Makes sure the mailbox has its standard folders.</summary>
        Public Sub InitialiseFolders(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sPassword As Object)
            Postoffice = CStr(sPostoffice)
            UserName = CStr(sMailbox)
            PostofficeRootPath = HostStore.PostofficeRoot(Postoffice)
            For Each sFolder As String In StandardFolders
                IO.Directory.CreateDirectory(Path.Combine(HostStore.MailboxRoot(Postoffice, UserName), sFolder))
            Next
        End Sub
    End Class

End Namespace

Namespace CylaTia.Web

    Public Class Utilities
        Public Shared Sub SetUserAgent(ByVal oSession As SessionState.HttpSessionState, ByVal sUserAgent As String)
            oSession("USER_AGENT") = sUserAgent
        End Sub
    End Class

End Namespace
