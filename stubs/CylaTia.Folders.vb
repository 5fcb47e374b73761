' Stand-in for the host library CylaTia.Folders: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Folders
    Partial Public Class MailFolder
        Public Sub New()
        End Sub
        Public Shared Function GetContainerClassFromRelativeFolderPath(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As Object) As String
            Throw New NotImplementedException("MailFolder.GetContainerClassFromRelativeFolderPath")
        End Function
        Public Shared Sub UpdateIndexCache(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As String, ByVal a7 As String)
            Throw New NotImplementedException("MailFolder.UpdateIndexCache")
        End Sub
    End Class

End Namespace
