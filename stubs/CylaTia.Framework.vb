' Stand-in for the host library CylaTia.Framework: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Framework
    Public Class AppointmentItems
        Public Sub New()
        End Sub
    End Class

End Namespace
