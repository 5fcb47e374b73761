' Stand-in for the host library CylaTia.MailboxContact: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxContact



    Partial Public Class Contacts
        Public Sub New()
        End Sub
        ''' <summary>Contact groups are on unless the global "Contact Groups" option is 0.</summary>
        Public Function AllowGroups() As Boolean
            Return CylaTia.Administration.Options.GetOptionString("Contact Groups", "", "") <> "0"
        End Function
        Public Property Filter As String
        Public Property FilterParameters As String
        Public Property GroupMode As Object
        Public Property Password As String
        Public Property Postoffice As String
        Public Property PostofficeRootPath As String
        Public Property RecordsPerPage As Integer
        Public Property RelativeFolderPath As String
        Public Property UserName As String
    End Class

    Public Enum GroupMode
        GroupAsCategory = 0
    End Enum

    Public Enum IndexResult
        IndexFailure = 0
    End Enum

End Namespace
