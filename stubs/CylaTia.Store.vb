' Stand-in for the host library CylaTia.Store: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Store
    Partial Public Class StoreFolders
        Public Sub New()
        End Sub
    End Class


End Namespace
