' Stand-in for the host library types of the global namespace: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn


Public Module modLogging
    Public Sub LogAction(ByVal lLevel As Long, ByVal sAction As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sDetails As String, ByVal iCode As Integer, ByVal iStatus As Integer)
        CylaTia.HostStandIn.HostLog.Write(sAction, String.Join(" ", sPostoffice, sMailbox, sDetails, iCode, iStatus))
    End Sub
End Module

Public Module modCalendar
    Public Function DataStringNeedsEncoding(ByVal a0 As String) As Boolean
        Throw New NotImplementedException("modCalendar.DataStringNeedsEncoding")
    End Function
    Public Function EncodeDataString(ByVal a0 As Object, ByVal a1 As String, ByVal a2 As Boolean) As String
        Throw New NotImplementedException("modCalendar.EncodeDataString")
    End Function
    Public Function GetVCalTimeString(ByVal a0 As Date, ByVal a1 As Boolean, ByVal a2 As String) As Object
        Throw New NotImplementedException("modCalendar.GetVCalTimeString")
    End Function
End Module

Partial Public Class WebSecurityTokenRepository
End Class


