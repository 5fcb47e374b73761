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
            Dim aNames As New List(Of String)
            For Each oEncoding As System.Text.EncodingInfo In System.Text.Encoding.GetEncodings()
                aNames.Add(oEncoding.Name)
            Next
            aNames.Sort()
            For Each sName As String In aNames
                oList.Items.Add(New System.Web.UI.WebControls.ListItem(sName, sName))
            Next
        End Sub
        ''' <summary>True for the user agent of a touch device, the session's own (ClientAgent) first.</summary>
        Public Shared Function IsTouchClient(ByVal oSource As Object) As Boolean
            Dim oContext As HttpContext = If(TypeOf oSource Is HttpContext, CType(oSource, HttpContext), HttpContext.Current)
            Dim sAgent As String = Nothing
            If oContext.Session IsNot Nothing Then sAgent = CStr(oContext.Session("USER_AGENT"))
            If String.IsNullOrEmpty(sAgent) Then sAgent = If(oContext.Request.UserAgent, "")
            For Each sDevice As String In New String() {"iPhone", "iPad", "Android", "Touch", "Mobile"}
                If sAgent.IndexOf(sDevice, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next
            Return False
        End Function
        ''' <summary>A new random password of letters and digits that the password rules accept.</summary>
        Public Shared Function RandomPassword(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sPrefix As String) As String
            Const sChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"
            Dim aBytes(11) As Byte
            Dim sPassword As String
            Using oRandom = Security.Cryptography.RandomNumberGenerator.Create()
                Do
                    oRandom.GetBytes(aBytes)
                    Dim oPassword As New Text.StringBuilder(If(sPrefix, ""))
                    For Each bValue As Byte In aBytes
                        oPassword.Append(sChars(bValue Mod sChars.Length))
                    Next
                    sPassword = oPassword.ToString()
                Loop Until HasDigitAndLetter(sPassword) AndAlso CylaTia.Login.IsValidPassword(sPassword)
            End Using
            Return sPassword
        End Function
        Private Shared Function HasDigitAndLetter(ByVal sText As String) As Boolean
            Dim bDigit As Boolean = False
            Dim bLetter As Boolean = False
            For Each cCharacter As Char In sText
                If Char.IsDigit(cCharacter) Then bDigit = True
                If Char.IsLetter(cCharacter) Then bLetter = True
            Next
            Return bDigit AndAlso bLetter
        End Function

        ''' <summary>True when the registry marks the service as running: SOFTWARE\CylaTia\CylaTia\Services\&lt;service&gt;, Running=1.</summary>
        Public Shared Function ServiceIsRunning(ByVal sService As String, ByVal bLocal As Boolean) As Boolean
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\" & sService, "Running", 0, "") = 1
        End Function
        ''' <summary>The summary tool bar is used on touch clients.</summary>
        Public Shared Function UseSummaryToolBar(ByVal oRequest As System.Web.HttpRequest, _
            ByVal oSession As System.Web.SessionState.HttpSessionState) As Boolean
            Return IsTouchClient(HttpContext.Current)
        End Function
    End Class

End Namespace
