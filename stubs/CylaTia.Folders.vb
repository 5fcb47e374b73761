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
    End Class

End Namespace
