' Stand-in for the host's persistent-login token store: tokens are kept in the store's
' Tokens.ini, one section per token.
Imports CylaTia.HostStandIn

Public Class WebSecurityTokenRepository

    Private Const CookieName As String = "AuthenticationToken"

    ''' <summary>Issues a token for the mailbox and hands it to the browser in the AuthenticationToken cookie.</summary>
    Public Shared Sub PersistLogin(ByVal oContext As HttpContext, ByVal sUserName As String, ByVal sPostoffice As String, ByVal sMailbox As String)
        Dim sToken As String = Guid.NewGuid().ToString("N")
        HostStore.SetValue("Tokens.ini", sToken, "Mailbox", sMailbox)
        HostStore.SetValue("Tokens.ini", sToken, "Postoffice", sPostoffice)
        HostStore.SetValue("Tokens.ini", sToken, "Address", oContext.Request.UserHostAddress)
        Dim oCookie As New HttpCookie(CookieName) With {.HttpOnly = True, .Expires = Now.AddDays(30)}
        oCookie.Values("Token") = sToken
        oCookie.Values("Mailbox") = sMailbox
        oCookie.Values("Postoffice") = sPostoffice
        oCookie.Values("UserName") = sUserName
        oContext.Response.Cookies.Add(oCookie)
    End Sub

    ''' <summary>True when the token was issued for this mailbox, postoffice and client address.</summary>
    Public Function ValidateToken(ByVal sToken As String, ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sAddress As String) As Boolean
        If String.IsNullOrEmpty(sToken) Then Return False
        Dim oToken = HostStore.GetSection("Tokens.ini", sToken)
        Return oToken IsNot Nothing AndAlso String.Equals(oToken("Mailbox"), sMailbox, StringComparison.OrdinalIgnoreCase) _
            AndAlso String.Equals(oToken("Postoffice"), sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso oToken("Address") = sAddress
    End Function

    ''' <summary>Expires the browser's cookie and, with bRevoke, forgets its token.</summary>
    Public Shared Sub ClearPeristentLogin(ByVal oContext As HttpContext, ByVal bRevoke As Boolean)
        Dim oSent As HttpCookie = oContext.Request.Cookies(CookieName)
        If bRevoke AndAlso oSent IsNot Nothing AndAlso Not String.IsNullOrEmpty(oSent.Values("Token")) Then
            HostStore.RemoveSection("Tokens.ini", oSent.Values("Token"))
        End If
        oContext.Response.Cookies.Add(New HttpCookie(CookieName, "") With {.Expires = Now.AddYears(-1)})
    End Sub

End Class
