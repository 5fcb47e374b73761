' Stand-in for the host library CylaTia.Messages: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Messages
    Public Enum LongBoolean
        [FALSE] = 0
        [TRUE] = 1
    End Enum

    Partial Public Class MailMessage
        Public Sub New()
        End Sub
        Private ReadOnly mDeliveryHeaders As New Dictionary(Of String, String)
        ''' <summary>Sets the header on the copy that SendMessage delivers; the stored message stays as written.</summary>
        Public Sub AddHeaderForDelivery(ByVal sName As String, ByVal sValue As String)
            mDeliveryHeaders(sName) = sValue
        End Sub
        Public Property ApplicationPath As Object
        ''' <summary>
        ''' Attaches the file sFolder &amp; sFile, of the content type, to the message as composed under
        ''' the name sName and saves it again: 1, or 0 when the file is missing or nothing is saved.
        ''' </summary>
        Public Function Compose_AddAttachment(ByVal sContentType As String, ByVal sFolder As String, ByVal sFile As String, _
            ByVal sDescription As String, ByVal sName As String) As Integer
            Dim sSource As String = (sFolder & sFile).Replace("\"c, Path.DirectorySeparatorChar)
            If Not File.Exists(sSource) Then Return 0
            AddAttachment(File.ReadAllBytes(sSource), sName, sDescription, sContentType, "")
            Return Compose_SaveMessageDetails(True, HTMLFormattingEnabled)
        End Function
        Public Property ContentType As String
        ''' <summary>The HTML with each image source "cid:id" pointing at the content page instead: "getcontent.aspx?CID=id".</summary>
        Public Function ConvertIMGCIDToGetContent(ByVal sHTML As Object) As String
            Return Text.RegularExpressions.Regex.Replace(CStr(If(sHTML, "")), "(<img\b[^>]*?\bsrc\s*=\s*[""']?)cid:", "$1getcontent.aspx?CID=", _
                Text.RegularExpressions.RegexOptions.IgnoreCase)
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
            For Each oMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(If(sBody, ""), sPattern, _
                Text.RegularExpressions.RegexOptions.IgnoreCase)
                If Not mYouTubeVideoIds.ContainsKey(oMatch.Groups(1).Value) Then mYouTubeVideoIds.Add(oMatch.Groups(1).Value, oMatch.Value)
            Next
        End Sub
        ''' <summary>
        ''' The stored message's HTML body, or its text as HTML when it has none; with bBodyOnly only
        ''' what its body element holds; without bTextAsHTML a message without HTML gives "".
        ''' </summary>
        Public Function GetHTMLBody(ByVal bBodyOnly As Boolean, ByVal bTextAsHTML As Boolean) As String
            If Not Load() Then Return ""
            Dim sHTML As String = mMessage.HtmlBody
            If sHTML Is Nothing Then sHTML = If(bTextAsHTML, ARPDev.modStrings.HTMLFormatText(If(mMessage.TextBody, "")), "")
            If bBodyOnly Then
                Dim oBody As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sHTML, "<body\b[^>]*>(.*)</body>",
                    Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
                If oBody.Success Then Return oBody.Groups(1).Value
            End If
            Return sHTML
        End Function
        ''' <summary>The image attachments of the table that GetAttachments answers, each as an img element loaded through the content page.</summary>
        Public Function GetImageList(ByVal oAttachments As System.Data.DataSet, ByVal sURI As String, ByVal sClass As String) As String
            Dim sMarkup As String = ""
            For Each oRow As System.Data.DataRow In oAttachments.Tables(0).Rows
                If Not CStr(oRow("ContentType")).StartsWith("image/", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim sSource As String = gGetContentPagePath & "ID=" & HttpUtility.UrlEncode(MessageID) & "&Folder=" & _
                    HttpUtility.UrlEncode(RelativeFolderPath) & "&Sequence=" & CStr(oRow("ContentCount"))
                sMarkup &= "<div class=""ME_ImageAttachment""><img src=""" & HttpUtility.HtmlAttributeEncode(sSource) & """ alt=""" & _
                    HttpUtility.HtmlAttributeEncode(CStr(oRow("ContentDepositionFileName"))) & """ /></div>"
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
        ''' <summary>Writes the message as composed to MessageID in its folder, its body as HTML once SetBodyHTML gave one.</summary>
        Public Sub Save(ByVal bNotify As Boolean, ByVal iMode As Integer)
            Compose_SaveMessageDetails(True, mBodyIsHTML, iMode)
        End Sub
        Private mBodyIsHTML As Boolean
        ''' <summary>The body the next save writes, as HTML.</summary>
        Public Sub SetBodyHTML(ByVal sHTML As String, ByVal bInline As Boolean, ByVal sCharset As String)
            Body = sHTML
            mBodyIsHTML = True
        End Sub
        ''' <summary>The subject the next save writes.</summary>
        Public Sub SetSubject(ByVal sSubject As String, ByVal sCharset As String)
            Subject = sSubject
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
