' Stand-in for the host library CylaTia.WebMail.Configuration: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.WebMail.Configuration
    Public Module ConfigurationModule
        ''' <summary>The script that starts the HTML editor on the selector's text areas with the mailbox's font and the page's callbacks.</summary>
        Public Function Editor_TinyMCE_Library(ByVal oServer As System.Web.HttpServerUtility, ByVal oRequest As System.Web.HttpRequest, _
            ByVal sSelector As String, ByVal sLanguage As String, ByVal bReadOnly As Boolean, ByVal bInline As Boolean, ByVal sFontSize As Object, _
            ByVal sFont As Object, ByVal sOnInit As String, ByVal sOnChange As String, ByVal oRTL As Object, ByVal oPasteStyles As Object) As String
            Dim oSettings As New Dictionary(Of String, Object) From {
                {"selector", sSelector}, {"language", If(sLanguage, "en")}, {"readonly", bReadOnly}, {"inline", bInline},
                {"content_style", "body { font-family: " & CStr(If(sFont, "")) & "; font-size: " & CStr(If(sFontSize, "")) & "; }"},
                {"directionality", If(CStr(If(oRTL, "")).ToLowerInvariant() = "true", "rtl", "ltr")}, {"paste_webkit_styles", CStr(If(oPasteStyles, "none"))}}
            Dim sJson As String = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(oSettings).TrimEnd("}"c)
            Return "tinymce.init(" & sJson & ",""init_instance_callback"":function(){" & sOnInit & _
                "},""setup"":function(e){e.on('change',function(){" & sOnChange & "});}});"
        End Function
        ''' <summary>True when the HTML editor's files are installed under the application (tinymce\tinymce.min.js).</summary>
        Public Function IsTinyMCEAvailable(ByVal sApplicationPath As String) As Boolean
            Return IO.File.Exists(IO.Path.Combine(If(sApplicationPath, ""), "tinymce", "tinymce.min.js"))
        End Function
        Public Function EditorIsHTMLCapable(ByVal iEditor As EditorSelection) As Boolean
            Return iEditor = EditorSelection.TinyMCE
        End Function
        ''' <summary>True for a language written right to left.</summary>
        Public Function IsRTL(ByVal sLanguage As String) As Boolean
            Try
                Return Globalization.CultureInfo.GetCultureInfo(If(sLanguage, "en")).TextInfo.IsRightToLeft
            Catch ex As Globalization.CultureNotFoundException
                Return False
            End Try
        End Function
    End Module

    Public Enum EditorSelection
        RapidSpell = 0
        RichSoup = 1
        TinyMCE = 2
    End Enum

End Namespace
