' Stand-in for the host library CylaTia.Clients.Web: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Clients.Web
    Partial Public Class ItemPathDetailsBase
        Public Sub New(Optional ByVal sPostoffice As String = Nothing, Optional ByVal sMailbox As String = Nothing, Optional ByVal sRelativePath As Object = Nothing)
            Postoffice = sPostoffice
            Mailbox = sMailbox
            RelativePath = CStr(sRelativePath)
        End Sub
        Public ReadOnly Property GetURI As String
            Get
                Return CylaTia.Administration.Security.BuildURI(Postoffice, Mailbox, RelativePath)
            End Get
        End Property
        Public Property Mailbox As String
        Public Property Postoffice As String
        Public Property RelativePath As String
    End Class

    Partial Public Class MailFolders
        Public Property RelativeFolderPath As String
    End Class

    Public Class User
        Public Sub New()
        End Sub
        Public Property Mailbox As String
        Public Property Postoffice As String
    End Class

End Namespace
