Imports System
Imports System.Web
Imports System.Web.UI.Page
Imports ARPDev.Core.Helper

Namespace Mondo
    Public Class SecurePage
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Params starts empty for each page instance and is filled only by LoadPageVariables;
        ''' NameValueCollection.Add appends, so a second call stores a second value under each key,
        ''' and Get then returns them joined with commas.
        ''' </summary>
        Public Params As New System.Collections.Specialized.NameValueCollection

        ''' <summary>
        ''' The result is always True. A missing or empty AUTH_USERNAME instead ends the request
        ''' through TimeOutSession's Response.Redirect, so callers get past this call only when a
        ''' user name is present.
        ''' </summary>
        Public Function EnsureValidSession() As Boolean

            EnsureValidSession = True

            If (String.IsNullOrEmpty(Session.Item("AUTH_USERNAME"))) Then
                TimeOutSession()
            End If

        End Function

        ''' <summary>
        ''' Backslashes are doubled before quotes are escaped; in the reverse order the backslash
        ''' added before each quote would be doubled again. Example: a\b'c becomes a\\b\'c.
        ''' </summary>
        Public Function EscapeJS(ByRef InString As String) As String
            EscapeJS = Replace(InString, "\", "\\")
            EscapeJS = Replace(EscapeJS, "'", "\'")
        End Function

        Public Sub TimeOutSession()
            ' The user name is blanked before the redirect, so EnsureValidSession fails on every
            ' later request in this session too.
            Session.Item("AUTH_USERNAME") = ""

            Dim WebPath As New WebPath
            Dim Path As String = WebPath.GetLanguageRootPath(Request)
            Response.Redirect(Path & "Timeout.aspx")
        End Sub

        ''' <summary>
        ''' The language comes from session "lang" and the parameters from the query string; the
        ''' overload below takes the parameter collection from the caller instead.
        ''' </summary>
        Public Function RenderSetting(ByVal sName As String, Optional ByVal bShowLabel As Boolean = True) As String
            Dim arrParams As System.Collections.Specialized.NameValueCollection = Request.QueryString
            Dim sLang As String = CType(Session("lang"), String)
            RenderSetting = CylaTia.Administration.Settings.RenderSetting(sName, bShowLabel, sLang, arrParams)
        End Function

        Public Enum OutputTarget
            HTML
            RAW
        End Enum

        ''' <summary>
        ''' Because it is Shared and takes a context, code outside a page instance can also emit the
        ''' two hidden fields. The session's ME_SID and ME_VALIDATIONTOKEN are written directly into
        ''' the value attributes.
        ''' </summary>
        Public Shared Sub WriteFormValidationField(ByRef oContext As System.Web.HttpContext)
            oContext.Response.Write("<input name=""ME_SID"" type=""hidden"" value=""" & oContext.Session("ME_SID") & """/><input name=""ME_VALIDATIONTOKEN"" type=""hidden"" value=""" & oContext.Session("ME_VALIDATIONTOKEN") & """/>")
        End Sub

        Public Sub WriteFormValidationField()
            SecurePage.WriteFormValidationField(Context)
        End Sub

        Public Function FormatResponse(ByVal sValue As String, Optional ByVal Target As SecurePage.OutputTarget = OutputTarget.HTML) As String
            ' Only an explicit RAW target skips Server.HtmlEncode. With the default HTML target,
            ' "<b>" comes out as "&lt;b&gt;".
            FormatResponse = If(Target = OutputTarget.RAW, sValue, Server.HtmlEncode(sValue))
        End Function

        Public Sub WriteResponse(ByVal sValue As String)
            ' Always uses the HTML default, so every value written here is encoded.
            Response.Write(FormatResponse(sValue))
        End Sub

        Public Function ParseRequestArgument(ByVal sKey As String, Optional ByVal Shape As SessionValidation.ArgumentShape = 0, Optional ByVal DefaultValue As String = "") As String
            ' Request.Item searches the query string, form, cookies and server variables, and the
            ' first match is parsed.
            ParseRequestArgument = SessionValidation.ParseArgument(Request.Item(sKey), Shape, DefaultValue, True)
        End Function

        Public Function GetThemeParameter() As String
            ' This passes the whole Request and the key "Theme", which is a different
            ' ParseArgument overload from the one ParseRequestArgument uses.
            GetThemeParameter = SessionValidation.ParseArgument(Request, "Theme", , , True)
        End Function

        Public Function GetThemeStyle() As String
            GetThemeStyle = ""

            ' Select Case compares under Option Compare, which is binary by default, so only
            ' exactly "Dark" matches. That case returns an attribute with a leading space so it
            ' can be appended inside a tag; every other value gives "".
            Select Case GetThemeParameter()
                Case "Dark"
                    GetThemeStyle = " style=""background-color:#323639"""
            End Select
        End Function

        Public Function RenderSetting(ByVal sName As String, ByVal arrParams As System.Collections.Specialized.NameValueCollection, Optional ByVal bShowLabel As Boolean = True) As String
            Dim sLang As String = CType(Session("lang"), String)
            RenderSetting = CylaTia.Administration.Settings.RenderSetting(sName, bShowLabel, sLang, arrParams)
        End Function

        Public Function RenderSettings(ByVal sNameList As String) As String
            RenderSettings = CylaTia.Administration.Settings.RenderSettings(sNameList)
        End Function

        Public Function RenderLabels(ByVal sName As String) As String
            RenderLabels = CylaTia.Administration.Settings.RenderLabels(sName)
        End Function

        Public Sub LoadPageVariables()
            If (String.IsNullOrEmpty(Session.Item("AUTH_ACCOUNT")) = False) Then
                Params.Add("Postoffice", CType(Session.Item("AUTH_ACCOUNT"), String))
            End If

            If (String.IsNullOrEmpty(Session.Item("AUTH_USERNAME")) = False) Then
                ' The Mailbox entry holds the ID looked up from the user name, not the name
                ' itself.
                Params.Add("Mailbox", CylaTia.Login.GetMailboxID(CType(Session.Item("AUTH_USERNAME"), String)))
            End If

            If (String.IsNullOrEmpty(Session.Item("lang")) = False) Then
                Params.Add("lang", CType(Session.Item("lang"), String))
            End If

        End Sub

    End Class
End Namespace
