' Stand-in for the host library CylaTia.Messages: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Messages
    Public Enum LongBoolean
        [FALSE] = 0
        [TRUE] = 1
    End Enum

    Public Class MailMessage
        Public Sub New()
        End Sub
        Public Function AddAttachment(ByVal a0 As Byte(), ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String) As Boolean
            Throw New NotImplementedException("MailMessage.AddAttachment")
        End Function
        Public Sub AddHeader(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException("MailMessage.AddHeader")
        End Sub
        Public Sub AddHeaderForDelivery(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException("MailMessage.AddHeaderForDelivery")
        End Sub
        Public Sub AddHeaders(ByVal a0 As Dictionary(Of String, String))
            Throw New NotImplementedException("MailMessage.AddHeaders")
        End Sub
        Public Property ApplicationPath As Object
        Public ReadOnly Property Attachment As Boolean
            Get
                Throw New NotImplementedException("MailMessage.Attachment")
            End Get
        End Property
        Public Property BCCRecipients As String
        Public Property Body As String
        Public Property CCRecipients As String
        Public ReadOnly Property CCRecipientsAlias As String
            Get
                Throw New NotImplementedException("MailMessage.CCRecipientsAlias")
            End Get
        End Property
        Public ReadOnly Property CCRecipientsEmail As String
            Get
                Throw New NotImplementedException("MailMessage.CCRecipientsEmail")
            End Get
        End Property
        Public Property CharSet As String
        Public Property ClientIP As String
        Public Function Compose_AddAttachment(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String) As Integer
            Throw New NotImplementedException("MailMessage.Compose_AddAttachment")
        End Function
        Public Sub Compose_AddMessagePart(ByVal a0 As Integer, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As String, ByVal a7 As String)
            Throw New NotImplementedException("MailMessage.Compose_AddMessagePart")
        End Sub
        Public Function Compose_SaveMessageDetails(ByVal a0 As Boolean, ByVal a1 As Boolean, Optional ByVal a2 As Integer = Nothing) As Integer
            Throw New NotImplementedException("MailMessage.Compose_SaveMessageDetails")
        End Function
        Public Property ComposeMode As Boolean
        Public Property ContentClass As String
        Public Property ContentType As String
        Public Function ConvertIMGCIDToGetContent(ByVal a0 As Object) As String
            Throw New NotImplementedException("MailMessage.ConvertIMGCIDToGetContent")
        End Function
        Public Sub CopyForwardFile(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String)
            Throw New NotImplementedException("MailMessage.CopyForwardFile")
        End Sub
        Public Function CopyMessage(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As Object
            Throw New NotImplementedException("MailMessage.CopyMessage")
        End Function
        Public Property CurrentBase As String
        Public Property CurrentLanguage As String
        Public Function DeleteMessage(ByVal a0 As Boolean, ByVal a1 As Boolean) As Integer
            Throw New NotImplementedException("MailMessage.DeleteMessage")
        End Function
        Public Function DeleteMessages(ByVal a0 As Boolean) As Integer
            Throw New NotImplementedException("MailMessage.DeleteMessages")
        End Function
        Public ReadOnly Property DisplayCharset As String
            Get
                Throw New NotImplementedException("MailMessage.DisplayCharset")
            End Get
        End Property
        Public ReadOnly Property DispositionNotificationTo As String
            Get
                Throw New NotImplementedException("MailMessage.DispositionNotificationTo")
            End Get
        End Property
        Public Sub FindReferencedYouTubeVideos(ByVal a0 As String)
            Throw New NotImplementedException("MailMessage.FindReferencedYouTubeVideos")
        End Sub
        Public Property FlagStatus As String
        Public Function FormatRecipientHeader(ByVal a0 As String, ByVal a1 As Boolean, ByVal a2 As Boolean) As String
            Throw New NotImplementedException("MailMessage.FormatRecipientHeader")
        End Function
        Public Property FromRecipients As String
        Public Property FromRecipientsAlias As String
        Public Property FromRecipientsEmail As String
        Public Function GetAttachments(ByVal a0 As Boolean, ByVal a1 As Boolean) As System.Data.DataSet
            Throw New NotImplementedException("MailMessage.GetAttachments")
        End Function
        Public Function GetAttachmentsJSList(ByVal a0 As Object, ByVal a1 As System.Web.HttpRequest) As String
            Throw New NotImplementedException("MailMessage.GetAttachmentsJSList")
        End Function
        Public Function GetFirstVCalendar() As String
            Throw New NotImplementedException("MailMessage.GetFirstVCalendar")
        End Function
        Public Function GetHeaderField(ByVal a0 As String) As String
            Throw New NotImplementedException("MailMessage.GetHeaderField")
        End Function
        Public Function GetHTMLBody(ByVal a0 As Boolean, ByVal a1 As Boolean) As String
            Throw New NotImplementedException("MailMessage.GetHTMLBody")
        End Function
        Public Function GetImageList(ByVal a0 As System.Data.DataSet, ByVal a1 As String, ByVal a2 As String) As String
            Throw New NotImplementedException("MailMessage.GetImageList")
        End Function
        Public Function GetMessage(ByVal a0 As Boolean, ByVal a1 As Boolean, ByVal a2 As Boolean, ByVal a3 As Boolean, ByVal a4 As Boolean, ByVal a5 As Boolean, ByVal a6 As Boolean, Optional ByVal a7 As String = Nothing) As Boolean
            Throw New NotImplementedException("MailMessage.GetMessage")
        End Function
        Public Function GetMessageSummary() As Boolean
            Throw New NotImplementedException("MailMessage.GetMessageSummary")
        End Function
        Public Function GetPostofficeRootPath() As String
            Throw New NotImplementedException("MailMessage.GetPostofficeRootPath")
        End Function
        Public ReadOnly Property GetRecipientPolicy As Object
            Get
                Throw New NotImplementedException("MailMessage.GetRecipientPolicy")
            End Get
        End Property
        Public Function GetReplyPrefix(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String) As String
            Throw New NotImplementedException("MailMessage.GetReplyPrefix")
        End Function
        Public Shared Function GetUniqueMessageID() As String
            Throw New NotImplementedException("MailMessage.GetUniqueMessageID")
        End Function
        Public Property gGetContentPagePath As String
        Public Property HeaderContentType As String
        Public Property HeaderContentTypeMethod As String
        Public Property HTMLFormattingEnabled As Boolean
        Public ReadOnly Property Importance As String
            Get
                Throw New NotImplementedException("MailMessage.Importance")
            End Get
        End Property
        Public Property MarkAsRead As Object
        Public ReadOnly Property MessageDate As String
            Get
                Throw New NotImplementedException("MailMessage.MessageDate")
            End Get
        End Property
        Public ReadOnly Property MessageHeader As Object
            Get
                Throw New NotImplementedException("MailMessage.MessageHeader")
            End Get
        End Property
        Public Property MessageID As String
        Public Function MoveMessage(ByVal a0 As String) As Integer
            Throw New NotImplementedException("MailMessage.MoveMessage")
        End Function
        Public Property Password As String
        Public Property Postoffice As String
        Public Property PostofficeRootPath As Object
        Public Property Priority As Object
        Public Property Received As String
        Public ReadOnly Property Recipient As String
            Get
                Throw New NotImplementedException("MailMessage.Recipient")
            End Get
        End Property
        Public ReadOnly Property ReferencedYouTubeVideoIds As Object
            Get
                Throw New NotImplementedException("MailMessage.ReferencedYouTubeVideoIds")
            End Get
        End Property
        Public Property RelativeFolderPath As String
        Public Sub RemoveHeader(ByVal a0 As String)
            Throw New NotImplementedException("MailMessage.RemoveHeader")
        End Sub
        Public Property ReplyTo As String
        Public ReadOnly Property ReplyToCCEmail As String
            Get
                Throw New NotImplementedException("MailMessage.ReplyToCCEmail")
            End Get
        End Property
        Public ReadOnly Property ReplyToEmail As String
            Get
                Throw New NotImplementedException("MailMessage.ReplyToEmail")
            End Get
        End Property
        Public Function ReportAsSpam(ByVal a0 As Integer) As Integer
            Throw New NotImplementedException("MailMessage.ReportAsSpam")
        End Function
        Public Sub Reset()
            Throw New NotImplementedException("MailMessage.Reset")
        End Sub
        Public Function ResolveAddressList(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Boolean, ByVal a4 As Integer, ByVal a5 As Boolean) As Boolean
            Throw New NotImplementedException("MailMessage.ResolveAddressList")
        End Function
        Public Property ResolvedRecipients As String
        Public Function ResolveRecipients(ByVal a0 As Boolean) As Boolean
            Throw New NotImplementedException("MailMessage.ResolveRecipients")
        End Function
        Public Sub Save(ByVal a0 As Boolean, ByVal a1 As Integer)
            Throw New NotImplementedException("MailMessage.Save")
        End Sub
        Public Property SaveToSentItems As Integer
        Public Function SendMessage(ByVal a0 As Boolean) As Long
            Throw New NotImplementedException("MailMessage.SendMessage")
        End Function
        Public Sub SetBodyHTML(ByVal a0 As String, ByVal a1 As Boolean, ByVal a2 As String)
            Throw New NotImplementedException("MailMessage.SetBodyHTML")
        End Sub
        Public Function SetProperty(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Integer) As Integer
            Throw New NotImplementedException("MailMessage.SetProperty")
        End Function
        Public Sub SetSubject(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException("MailMessage.SetSubject")
        End Sub
        Public Function StripAddressList(ByVal a0 As String) As String
            Throw New NotImplementedException("MailMessage.StripAddressList")
        End Function
        Public Property Subject As String
        Public Property TimezoneOffset As Object
        Public Property ToRecipients As String
        Public ReadOnly Property ToRecipientsAlias As String
            Get
                Throw New NotImplementedException("MailMessage.ToRecipientsAlias")
            End Get
        End Property
        Public ReadOnly Property ToRecipientsEmail As String
            Get
                Throw New NotImplementedException("MailMessage.ToRecipientsEmail")
            End Get
        End Property
        Public ReadOnly Property UnResolvedRecipients As Object
            Get
                Throw New NotImplementedException("MailMessage.UnResolvedRecipients")
            End Get
        End Property
        Public ReadOnly Property Updated As Boolean
            Get
                Throw New NotImplementedException("MailMessage.Updated")
            End Get
        End Property
        Public Property UserName As String
        Public Sub Whitelist(ByVal a0 As Integer, ByVal a1 As Integer)
            Throw New NotImplementedException("MailMessage.Whitelist")
        End Sub
    End Class

    Public Class MailMessages
        Public Sub New()
        End Sub
        Public ReadOnly Property IndexResult As Integer
            Get
                Throw New NotImplementedException("MailMessages.IndexResult")
            End Get
        End Property
        Public Function ListMessages(ByVal a0 As Integer, ByVal a1 As String) As System.Data.DataView
            Throw New NotImplementedException("MailMessages.ListMessages")
        End Function
        Public Shared Property Password As String
        Public Shared Property Postoffice As Object
        Public Shared Property RecordsPerPage As Integer
        Public Shared Property RelativeFolderPath As String
        Public Shared Property SortOrder As String
        Public Shared Property TimezoneOffset As Object
        Public Shared Property UserName As Object
        Public Shared Function WebPrep_AddressAlias(ByVal a0 As Object) As Object
            Throw New NotImplementedException("MailMessages.WebPrep_AddressAlias")
        End Function
        Public Function WebPrep_Date(ByVal a0 As Object, ByVal a1 As String) As Object
            Throw New NotImplementedException("MailMessages.WebPrep_Date")
        End Function
        Public Function WebPrep_DateTime(ByVal a0 As Object, ByVal a1 As String) As Object
            Throw New NotImplementedException("MailMessages.WebPrep_DateTime")
        End Function
        Public Shared Function WebPrep_DateVal(ByVal a0 As Date) As Object
            Throw New NotImplementedException("MailMessages.WebPrep_DateVal")
        End Function
        Public Shared Function WebPrep_ReceivedDate(ByVal a0 As Object, ByVal a1 As String, ByVal a2 As Object) As Object
            Throw New NotImplementedException("MailMessages.WebPrep_ReceivedDate")
        End Function
        Public Shared Function WebPrep_Size(ByVal a0 As String) As Object
            Throw New NotImplementedException("MailMessages.WebPrep_Size")
        End Function
        Public Function WebPrep_String(ByVal a0 As String) As String
            Throw New NotImplementedException("MailMessages.WebPrep_String")
        End Function
        Public Shared Function WebPrep_Subject(ByVal a0 As String) As String
            Throw New NotImplementedException("MailMessages.WebPrep_Subject")
        End Function
    End Class

    Public Class Message
        Public Class Attachment
            Public Sub New()
            End Sub
            Public Property AttachmentFileName As String
            Public Property ContentID As String
            Public Property ContentLocation As String
            Public Function GetAttachmentAsBytes(ByVal a0 As String) As Byte()
                Throw New NotImplementedException("Attachment.GetAttachmentAsBytes")
            End Function
            Public Function GetAttachmentAsString() As String
                Throw New NotImplementedException("Attachment.GetAttachmentAsString")
            End Function
            Public Property MessageID As String
            Public Property Postoffice As String
            Public Property PostofficeRootPath As String
            Public Property RelativeFolderPath As String
            Public Property SequenceID As String
            Public Property UserName As String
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
