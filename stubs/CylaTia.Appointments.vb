' Stand-in for the host library CylaTia.Appointments: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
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
        Public Shared Function CheckFreeBusy(ByVal a0 As Date, ByVal a1 As Date, ByVal a2 As Long, ByVal a3 As Integer, ByVal a4 As String) As Long
            Throw New NotImplementedException("AppointmentItems.CheckFreeBusy")
        End Function
        Public Shared Function GetFreeBusyMask(ByVal a0 As Date, ByVal a1 As Date, ByVal a2 As Long, ByVal a3 As Integer) As String
            Throw New NotImplementedException("AppointmentItems.GetFreeBusyMask")
        End Function
        Public Shared Property Mailbox As String
        Public Shared Property Postoffice As Object
    End Class

End Namespace
