''' <summary>The advertising campaign shown to a mailbox, as the client's ad list.</summary>
Public Class Banner
    Public Postoffice As String
    Public Mailbox As String

    Public ReadOnly Property FetchDefaultCampaignAsXMLString As String
        Get
            Throw New NotImplementedException("Banner.FetchDefaultCampaignAsXMLString")
        End Get
    End Property
End Class
