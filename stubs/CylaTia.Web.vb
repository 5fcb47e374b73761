' Stand-in for the host library CylaTia.Web: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Web
    Partial Public Class Utilities
        ''' <summary>Points the session's skin at the default skin when its own has no stylesheet.</summary>
        Public Shared Sub EnsureValidSkin(ByVal oContext As System.Web.HttpContext, ByVal sVirtualDirectory As String, ByVal sBaseName As String)
            Dim sSkin As String = CStr(oContext.Session("skin"))
            If Not String.IsNullOrEmpty(sSkin) AndAlso File.Exists(oContext.Server.MapPath(sSkin & MEWebMail.Features.GetSkinCSSFileName())) Then Return
            oContext.Session("SkinName") = "Default"
            oContext.Session("skin") = sVirtualDirectory & "/" & sBaseName & "/skins/Default/"
        End Sub
        ''' <summary>Adds the character sets the server can convert, by name, to the list.</summary>
        Public Sub FillCharsetList(ByVal oList As System.Web.UI.WebControls.DropDownList)
            For Each oEncoding In System.Text.Encoding.GetEncodings().OrderBy(Function(e) e.Name)
                oList.Items.Add(New System.Web.UI.WebControls.ListItem(oEncoding.Name, oEncoding.Name))
            Next
        End Sub
        ''' <summary>True for the user agent of a touch device, the session's own (ClientAgent) first.</summary>
        Public Shared Function IsTouchClient(ByVal oSource As Object) As Boolean
            Dim oContext As HttpContext = If(TypeOf oSource Is HttpContext, CType(oSource, HttpContext), HttpContext.Current)
            Dim sAgent As String = Nothing
            If oContext.Session IsNot Nothing Then sAgent = CStr(oContext.Session("USER_AGENT"))
            If String.IsNullOrEmpty(sAgent) Then sAgent = If(oContext.Request.UserAgent, "")
            Return New String() {"iPhone", "iPad", "Android", "Touch", "Mobile"}.Any(Function(s) sAgent.IndexOf(s, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
        ''' <summary>A new random password of letters and digits that the password rules accept.</summary>
        Public Shared Function RandomPassword(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sPrefix As String) As String
            Const sChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"
            Dim aBytes(11) As Byte
            Dim sPassword As String
            Using oRandom = Security.Cryptography.RandomNumberGenerator.Create()
                Do
                    oRandom.GetBytes(aBytes)
                    sPassword = If(sPrefix, "") & New String(aBytes.Select(Function(b) sChars(b Mod sChars.Length)).ToArray())
                Loop Until sPassword.Any(AddressOf Char.IsDigit) AndAlso sPassword.Any(AddressOf Char.IsLetter) AndAlso CylaTia.Login.IsValidPassword(sPassword)
            End Using
            Return sPassword
        End Function

        ''' <summary>True when the registry marks the service as running: SOFTWARE\CylaTia\CylaTia\Services\&lt;service&gt;, Running=1.</summary>
        Public Shared Function ServiceIsRunning(ByVal sService As String, ByVal bLocal As Boolean) As Boolean
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\" & sService, "Running", 0, "") = 1
        End Function
        ''' <summary>The summary tool bar is used on touch clients.</summary>
        Public Shared Function UseSummaryToolBar(ByVal oRequest As System.Web.HttpRequest, ByVal oSession As System.Web.SessionState.HttpSessionState) As Boolean
            Return IsTouchClient(HttpContext.Current)
        End Function
    End Class

End Namespace
