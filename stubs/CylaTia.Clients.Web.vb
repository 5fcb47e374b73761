' Stand-in for the host library CylaTia.Clients.Web: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Clients.Web
    Partial Public Class ItemPathDetailsBase
        ''' <summary>The resource: a URI of a mailbox's folder, or a folder of the mailbox and postoffice given; RelativePath is "/"-separated.</summary>
        Public Sub New(Optional ByVal sResource As String = Nothing, Optional ByVal sMailbox As String = Nothing, _
            Optional ByVal sPostoffice As String = Nothing)
            ParseResource(sResource, sMailbox, sPostoffice, "")
            RelativePath = RelativePath.Replace("\", "/")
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
