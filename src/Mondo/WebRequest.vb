Namespace Mondo
    ''' <summary>
    ''' Session checks shared by the pages and the request handler. ME_SID and
    ''' ME_VALIDATIONTOKEN are made at sign-in; the browser keeps ME_SID in the
    ''' CylaTia-SessionId cookie and posts both with its forms.
    ''' </summary>
    Public Class WebRequest

        Public Const SessionKeyCookie As String = "CylaTia-SessionId"

        Public Shared Sub SetSessionKey(ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse, ByVal oSession As SessionState.HttpSessionState, ByVal bSecure As Boolean)
            oResponse.Cookies.Add(New HttpCookie(SessionKeyCookie, CStr(oSession("ME_SID"))) With {.HttpOnly = True, .Secure = bSecure})
        End Sub

        ''' <summary>True unless the request carries the session's ME_SID, as an argument or in its cookie.</summary>
        Public Shared Function RequestValidationFailed(ByVal oRequest As HttpRequest, ByVal sSessionID As String) As Boolean
            If String.IsNullOrEmpty(sSessionID) Then Return True
            Dim sSent As String = oRequest.QueryString("ME_SID")
            If String.IsNullOrEmpty(sSent) Then sSent = oRequest.Form("ME_SID")
            If String.IsNullOrEmpty(sSent) AndAlso oRequest.Cookies(SessionKeyCookie) IsNot Nothing Then sSent = oRequest.Cookies(SessionKeyCookie).Value
            Return sSent <> sSessionID
        End Function

        ''' <summary>True unless the request posts both the session's ME_SID and ME_VALIDATIONTOKEN.</summary>
        Public Shared Function FormValidationFailed(ByVal oRequest As HttpRequest, ByVal sSessionID As Object, ByVal sToken As Object) As Boolean
            If String.IsNullOrEmpty(CStr(sSessionID)) OrElse String.IsNullOrEmpty(CStr(sToken)) Then Return True
            Return oRequest.Item("ME_SID") <> CStr(sSessionID) OrElse oRequest.Item("ME_VALIDATIONTOKEN") <> CStr(sToken)
        End Function

    End Class
End Namespace
