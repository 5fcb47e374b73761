' Stand-in for the host library MEWebMail: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace MEWebMail
    Partial Public Class Features
        Public Shared Function GetLangFullName(ByVal a0 As System.Collections.SortedList, ByVal a1 As String) As String
            Throw New NotImplementedException("Features.GetLangFullName")
        End Function
        Public Shared Function HasAccessToService(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Boolean) As Boolean
            Throw New NotImplementedException("Features.HasAccessToService")
        End Function
    End Class

End Namespace
