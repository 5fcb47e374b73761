' Stand-in for the host library CylaTia.Clients.Recurrence: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Clients.Recurrence
    Public Module modRecurrence
        Public Function GetVCalDOWMaskFromString(ByVal sByDay As String) As Long
            Throw New NotImplementedException("modRecurrence.GetVCalDOWMaskFromString")
        End Function
    End Module

End Namespace
