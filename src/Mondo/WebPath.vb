Namespace Mondo
    ''' <summary>The web paths the pages build their links from.</summary>
    Public Class WebPath

        ''' <summary>
        ''' The application's virtual directory without a trailing "/", "" at the site root. The
        ''' configured default is used when there is no request to read it from.
        ''' </summary>
        Public Shared Function GetVirtualDirectoryName(ByVal oRequest As HttpRequest, ByVal sBaseName As String, ByVal sDefault As String) As String
            If oRequest Is Nothing Then Return If(sDefault, "")
            Return oRequest.ApplicationPath.TrimEnd("/"c)
        End Function

        ''' <summary>The folder of the language pages, e.g. "/mewebmail/Mondo/lang/sys/".</summary>
        Public Shared Function GetLanguageRootPath(ByVal oRequest As HttpRequest) As String
            Return GetVirtualDirectoryName(oRequest, "Mondo", "") & "/Mondo/lang/sys/"
        End Function

        ''' <summary>The web path of the form templates when the WebMail "Forms Web Path" option names one, else "".</summary>
        Public Function GetFormsWebPath(ByVal oRequest As HttpRequest) As String
            Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Forms Web Path", "", "")
        End Function

        ''' <summary>True when the path climbs out of its folder through a ".." part.</summary>
        Public Shared Function IllegalParentPath(ByVal sPath As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(If(sPath, ""), "(^|[\\/])\.\.([\\/]|$)")
        End Function

    End Class
End Namespace
