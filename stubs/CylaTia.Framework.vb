' Stand-in for the host library CylaTia.Framework: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Framework
    Public Class AppointmentItems
        Public Sub New()
        End Sub
    End Class

End Namespace
