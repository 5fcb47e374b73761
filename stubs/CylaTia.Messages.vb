' Stand-in for the host library CylaTia.Messages: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Messages
    Public Enum LongBoolean
        [FALSE] = 0
        [TRUE] = 1
    End Enum

    Partial Public Class MailMessage
        Public Sub New()
        End Sub
        Public Sub AddHeaderForDelivery(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException("MailMessage.AddHeaderForDelivery")
        End Sub
        Public Property ApplicationPath As Object
        Public Function Compose_AddAttachment(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String) As Integer
            Throw New NotImplementedException("MailMessage.Compose_AddAttachment")
        End Function
        Public Property ContentType As String
        Public Function ConvertIMGCIDToGetContent(ByVal a0 As Object) As String
            Throw New NotImplementedException("MailMessage.ConvertIMGCIDToGetContent")
        End Function
        Public Property CurrentBase As String
        Public Property CurrentLanguage As String
        Private ReadOnly mYouTubeVideoIds As New Dictionary(Of String, String)
        ''' <summary>
        ''' Finds the YouTube videos the body links to (youtube.com/watch?v=, youtube.com/embed/,
        ''' youtu.be/): ReferencedYouTubeVideoIds then holds each id with its first link.
        ''' </summary>
        Public Sub FindReferencedYouTubeVideos(ByVal sBody As String)
            mYouTubeVideoIds.Clear()
            Dim sPattern As String = "https?://(?:www\.|m\.)?(?:youtube\.com/(?:watch\?(?:[^""'\s<>]*?&(?:amp;)?)?v=|embed/)|youtu\.be/)([A-Za-z0-9_-]{11})"
            For Each oMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(If(sBody, ""), sPattern, Text.RegularExpressions.RegexOptions.IgnoreCase)
                If Not mYouTubeVideoIds.ContainsKey(oMatch.Groups(1).Value) Then mYouTubeVideoIds.Add(oMatch.Groups(1).Value, oMatch.Value)
            Next
        End Sub
        Public Function GetHTMLBody(ByVal a0 As Boolean, ByVal a1 As Boolean) As String
            Throw New NotImplementedException("MailMessage.GetHTMLBody")
        End Function
        ''' <summary>The image attachments of the table that GetAttachments answers, each as an img element loaded through the content page.</summary>
        Public Function GetImageList(ByVal oAttachments As System.Data.DataSet, ByVal sURI As String, ByVal sClass As String) As String
            Dim sMarkup As String = ""
            For Each oRow As System.Data.DataRow In oAttachments.Tables(0).Rows
                If Not CStr(oRow("ContentType")).StartsWith("image/", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim sSource As String = gGetContentPagePath & "ID=" & HttpUtility.UrlEncode(MessageID) & "&Folder=" & HttpUtility.UrlEncode(RelativeFolderPath) & "&Sequence=" & CStr(oRow("ContentCount"))
                sMarkup &= "<div class=""ME_ImageAttachment""><img src=""" & HttpUtility.HtmlAttributeEncode(sSource) & """ alt=""" & HttpUtility.HtmlAttributeEncode(CStr(oRow("ContentDepositionFileName"))) & """ /></div>"
            Next
            Return sMarkup
        End Function
        Public Property gGetContentPagePath As String
        Public Property HeaderContentTypeMethod As String
        Public ReadOnly Property ReferencedYouTubeVideoIds As Object
            Get
                Return mYouTubeVideoIds
            End Get
        End Property
        Public Sub Save(ByVal a0 As Boolean, ByVal a1 As Integer)
            Throw New NotImplementedException("MailMessage.Save")
        End Sub
        Public Sub SetBodyHTML(ByVal a0 As String, ByVal a1 As Boolean, ByVal a2 As String)
            Throw New NotImplementedException("MailMessage.SetBodyHTML")
        End Sub
        Public Sub SetSubject(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException("MailMessage.SetSubject")
        End Sub
    End Class

    Partial Public Class MailMessages
        Public Sub New()
        End Sub
    End Class

    Partial Public Class Message
        Partial Public Class Attachment
            Public Sub New()
            End Sub
        End Class
        Public Enum FlagStatus
            ReadSeen = 0
            Unread = 1
        End Enum
    End Class

    Public Class WMAppointment
        Public Sub New()
        End Sub
    End Class

    Public Class WMAppointmentItem
        Public Sub New()
        End Sub
    End Class

End Namespace
