' Stand-in for the host library CylaTia.Queues: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Queues
    Public Class MessageQueue
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Writes the message file sTarget from the template file: each %NAME% of the template
        ''' replaced by the value of the &lt;NAME&gt;value&lt;/NAME&gt; pairs of sValues.
        ''' </summary>
        Public Sub CreateMessageFromTemplate(ByVal sTemplateFile As String, ByVal sTarget As Object, ByVal sValues As String)
            Dim sMessage As String = File.ReadAllText(sTemplateFile.Replace("\"c, Path.DirectorySeparatorChar))
            For Each oValue As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(If(sValues, ""), "<([A-Z]+)>(.*?)</\1>")
                sMessage = sMessage.Replace("%" & oValue.Groups(1).Value & "%", oValue.Groups(2).Value)
            Next
            Dim sFile As String = CStr(sTarget).Replace("\"c, Path.DirectorySeparatorChar)
            IO.Directory.CreateDirectory(Path.GetDirectoryName(sFile))
            File.WriteAllText(sFile, sMessage)
        End Sub
        ''' <summary>
        ''' Queues the message sMessageID of the queue folder's Messages for the [SMTP:...] recipients of
        ''' sTo: it is delivered as sent mail is, then leaves the queue.
        ''' </summary>
        Public Sub CreateQueueFile(ByVal sQueue As Object, ByVal sFrom As String, ByVal sTo As String, ByVal sMessageID As String)
            Dim sFile As String = Path.Combine(CStr(sQueue).Replace("\"c, Path.DirectorySeparatorChar), "Messages", sMessageID)
            If Not File.Exists(sFile) Then Return
            For Each oAddress As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(If(sTo, ""), "\[SMTP:([^\]]+)\]")
                Delivery.Deliver(sFile, oAddress.Groups(1).Value)
            Next
            File.Delete(sFile)
        End Sub
    End Class

End Namespace
