' Stand-in for the host library CylaTia.WebMail.Configuration: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.WebMail.Configuration
    Public Module ConfigurationModule
        Public Function Editor_TinyMCE_Library(ByVal a0 As System.Web.HttpServerUtility, ByVal a1 As System.Web.HttpRequest, ByVal a2 As String, ByVal a3 As String, ByVal a4 As Boolean, ByVal a5 As Boolean, ByVal a6 As Object, ByVal a7 As Object, ByVal a8 As String, ByVal a9 As String, ByVal a10 As Object, ByVal a11 As Object) As String
            Throw New NotImplementedException("ConfigurationModule.Editor_TinyMCE_Library")
        End Function
        Public Function IsTinyMCEAvailable(ByVal a0 As String) As Boolean
            Throw New NotImplementedException("ConfigurationModule.IsTinyMCEAvailable")
        End Function
        Public Function EditorIsHTMLCapable(ByVal a0 As EditorSelection) As Boolean
            Throw New NotImplementedException("ConfigurationModule.EditorIsHTMLCapable")
        End Function
        Public Function IsRTL(ByVal a0 As String) As Boolean
            Throw New NotImplementedException("ConfigurationModule.IsRTL")
        End Function
    End Module

    Public Enum EditorSelection
        RapidSpell = 0
        RichSoup = 1
        TinyMCE = 2
    End Enum

End Namespace
