' Plain stand-in for the advertising service the web client asks for a mailbox's campaign: the
' campaign is the store's Ads.xml (AD elements), the same for every mailbox; without the file
' there are no ads.
Imports CylaTia.HostStandIn

Namespace CylaTia.Clients.WebMail

    ''' <summary>The advertising campaign shown to a mailbox, as the client's ad list.</summary>
    Public Class Banner
        Public Postoffice As String
        Public Mailbox As String

        Public ReadOnly Property FetchDefaultCampaignAsXMLString As String
            Get
                Dim sFile As String = HostStore.StorePath("Ads.xml")
                If Not File.Exists(sFile) Then Return ""
                Dim oAds As New Text.StringBuilder
                For Each oAd As Xml.Linq.XElement In Xml.Linq.XDocument.Load(sFile).Root.Elements("AD")
                    oAds.Append(oAd.ToString(Xml.Linq.SaveOptions.DisableFormatting))
                Next
                Return oAds.ToString()
            End Get
        End Property
    End Class

End Namespace
