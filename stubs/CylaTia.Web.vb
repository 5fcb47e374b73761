' Stand-in for the host library CylaTia.Web: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Web
    Partial Public Class Utilities
        Public Shared Sub EnsureValidSkin(ByVal a0 As System.Web.HttpContext, ByVal a1 As String, ByVal a2 As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub FillCharsetList(ByVal a0 As System.Web.UI.WebControls.DropDownList)
            Throw New NotImplementedException()
        End Sub
        Public Shared Function IsTouchClient(ByVal a0 As Object) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function RandomPassword(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function ServiceIsRunning(ByVal a0 As String, ByVal a1 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function UseSummaryToolBar(ByVal a0 As System.Web.HttpRequest, ByVal a1 As System.Web.SessionState.HttpSessionState) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
