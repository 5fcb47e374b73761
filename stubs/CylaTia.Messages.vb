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
        Public Sub FindReferencedYouTubeVideos(ByVal a0 As String)
            Throw New NotImplementedException("MailMessage.FindReferencedYouTubeVideos")
        End Sub
        Public Function GetHTMLBody(ByVal a0 As Boolean, ByVal a1 As Boolean) As String
            Throw New NotImplementedException("MailMessage.GetHTMLBody")
        End Function
        Public Function GetImageList(ByVal a0 As System.Data.DataSet, ByVal a1 As String, ByVal a2 As String) As String
            Throw New NotImplementedException("MailMessage.GetImageList")
        End Function
        Public Property gGetContentPagePath As String
        Public Property HeaderContentTypeMethod As String
        Public ReadOnly Property ReferencedYouTubeVideoIds As Object
            Get
                Throw New NotImplementedException("MailMessage.ReferencedYouTubeVideoIds")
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
