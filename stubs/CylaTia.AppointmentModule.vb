' Stand-in for the host library CylaTia.AppointmentModule: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.AppointmentModule
    Public Class AppointmentItems
        Public Sub New()
        End Sub
        Public Property Mailbox As Object
        Public Property Postoffice As Object
    End Class

End Namespace
