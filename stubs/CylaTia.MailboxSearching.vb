' Stand-in for the host library CylaTia.MailboxSearching: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxSearching
    Public Enum IndexingOptions
        StoreIndex = 0
    End Enum

    Public Class MailboxSearch
        Public Sub New()
        End Sub
        Public Shared Function IndexUpdateRequired(ByVal a0 As Object, ByVal a1 As Object) As Boolean
            Throw New NotImplementedException("MailboxSearch.IndexUpdateRequired")
        End Function
        Public Shared Function MailboxIsIndexedForSearching(ByVal a0 As String, ByVal a1 As String) As Boolean
            Throw New NotImplementedException("MailboxSearch.MailboxIsIndexedForSearching")
        End Function
        Public Shared Function MinorIndexUpdateRequired(ByVal a0 As Object, ByVal a1 As Object) As Boolean
            Throw New NotImplementedException("MailboxSearch.MinorIndexUpdateRequired")
        End Function
        Public Function SearchMailbox_JSON(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As String, ByVal a3 As String, ByVal a4 As Integer, ByVal a5 As String, ByVal a6 As String) As Object
            Throw New NotImplementedException("MailboxSearch.SearchMailbox_JSON")
        End Function
        Public Shared Sub UpdateSearchIndex(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As CylaTia.MailboxSearching.IndexingOptions)
            Throw New NotImplementedException("MailboxSearch.UpdateSearchIndex")
        End Sub
    End Class

End Namespace
