' Stand-in for the host library CylaTia.Informa.Graymail: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Informa.Graymail
    Public Class Options
        Public Shared Function UserCanConfigureGreyListing(ByVal sPostoffice As Object, ByVal sMailbox As Object) As Boolean
            Throw New NotImplementedException("Options.UserCanConfigureGreyListing")
        End Function
    End Class

End Namespace
