' Stand-in for the host library CylaTia.Connections: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Connections
    Public Class Notify
        Public Sub New()
        End Sub
        Public Function BuildGenericResponseHeader(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Object, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As String) As String
            Throw New NotImplementedException("Notify.BuildGenericResponseHeader")
        End Function
        Public Function FormatDelimitedMessageList(ByVal a0 As String, ByVal a1 As String) As Object
            Throw New NotImplementedException("Notify.FormatDelimitedMessageList")
        End Function
        Public Function SendToAllClients(ByVal a0 As Object, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String, ByVal a5 As Integer) As Integer
            Throw New NotImplementedException("Notify.SendToAllClients")
        End Function
    End Class

End Namespace
