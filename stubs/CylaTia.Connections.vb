' Stand-in for the host library CylaTia.Connections: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Connections
    Partial Public Class Notify
        Public Sub New()
        End Sub
    End Class

End Namespace
