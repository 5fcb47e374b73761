' Stand-in for the host library CylaTia: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia
    Partial Public Class Common
        ''' <summary>The text's bytes in the named charset; with none named, in UTF-8, as the web client holds text.</summary>
        Public Shared Function ConvertStringToByteArray(ByVal sText As String, ByVal sCharset As String) As Object
            Return CharsetEncoding(sCharset).GetBytes(If(sText, ""))
        End Function
        Private Shared Function CharsetEncoding(ByVal sCharset As Object) As Text.Encoding
            Try
                If Not String.IsNullOrEmpty(CStr(sCharset)) Then Return Text.Encoding.GetEncoding(CStr(sCharset))
            Catch ex As ArgumentException
            End Try
            Return Text.Encoding.UTF8
        End Function
        ''' <summary>The time as a mail Date header, in the user's zone when the session's offset (minutes behind UTC) is given.</summary>
        Public Shared Function FormatUserMailTime(ByVal dTime As Date, ByVal sMailbox As String, ByVal sPostoffice As String, ByVal oOffset As Object) As String
            Dim oTime As New DateTimeOffset(dTime)
            If IsNumeric(oOffset) Then oTime = oTime.ToOffset(TimeSpan.FromMinutes(-CDbl(oOffset)))
            Return MimeKit.Utils.DateUtils.FormatDate(oTime)
        End Function
        ''' <summary>1 when the server blocks the remote images of messages (the registry's "Block Remote Images"), else 0.</summary>
        Public Shared Function GetBlockRemoteImages() As Long
            Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Block Remote Images", 0, "")
        End Function
        ''' <summary>The connectors' folder of the store, under which each connector keeps its queues (SF\Inbound ...).</summary>
        Public Shared Function GetConnectorRootDirectory() As Object
            Return HostStore.StorePath("Connectors")
        End Function
        Public Shared Sub MakeDir(ByVal sPath As Object)
            IO.Directory.CreateDirectory(CStr(sPath))
        End Sub
        ''' <summary>The bytes read in the named charset (UTF-8 when it is unknown), as text for the UTF-8 response.</summary>
        Public Shared Function MakeUTF8ResponseString(ByVal aBytes As Object, ByVal sCharset As Object) As Object
            Return CharsetEncoding(sCharset).GetString(CType(aBytes, Byte()))
        End Function
    End Class

    Public Enum LicensingOptions
        WebMail_Shares = 0
    End Enum

    Partial Public Class Login
        ''' <summary>Keeps the name, language and skin in the MEWebMail-Mondo cookie for the next sign-in.</summary>
        Public Shared Sub RememberLogin(ByVal oResponse As HttpResponse, ByVal sUserName As String, ByVal sLanguage As String, ByVal sSkin As String)
            Dim oCookie As New HttpCookie("MEWebMail-Mondo") With {.Expires = Now.AddYears(1)}
            oCookie.Values("Username") = sUserName
            oCookie.Values("Language") = sLanguage
            oCookie.Values("Skin") = sSkin
            oResponse.Cookies.Add(oCookie)
        End Sub
        ''' <summary>Finds UserName whatever Password holds and fills the fields: 1, or -1 when the login is unknown.</summary>
        Public ReadOnly Property ValidateLogin As Long
            Get
                Dim sPassword As String = Password
                Password = ""
                If GetLogin() = 1 Then Return 1
                Password = sPassword
                Return -1
            End Get
        End Property
    End Class

End Namespace
