' Stand-in for the host library CylaTia.Appointments: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Appointments
    Partial Public Class AppointmentItem
        Public Sub New()
        End Sub
        Public Property Mailbox As String
        Public Property Postoffice As Object
        Public Property RelativeFolderPath As String
    End Class

    Partial Public Class AppointmentItems
        Public Sub New()
        End Sub
        Public Shared Property Mailbox As String
        Public Shared Property Postoffice As Object
    End Class

End Namespace
