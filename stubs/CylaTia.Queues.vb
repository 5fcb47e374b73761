' Stand-in for the host library CylaTia.Queues: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Queues
    Public Class MessageQueue
        Public Sub New()
        End Sub
        Public Sub CreateMessageFromTemplate(ByVal a0 As String, ByVal a1 As Object, ByVal a2 As String)
            Throw New NotImplementedException("MessageQueue.CreateMessageFromTemplate")
        End Sub
        Public Sub CreateQueueFile(ByVal a0 As Object, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String)
            Throw New NotImplementedException("MessageQueue.CreateQueueFile")
        End Sub
    End Class

End Namespace
