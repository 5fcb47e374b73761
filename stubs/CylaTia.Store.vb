' Stand-in for the host library CylaTia.Store: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Store
    Partial Public Class StoreFolders
        Public Sub New()
        End Sub
    End Class

    Public Class StoreItem
        Public Sub New()
        End Sub
        Public Function CloseFolder() As Object
            Throw New NotImplementedException("StoreItem.CloseFolder")
        End Function
        Public Function CreateItem(ByVal a0 As String) As Object
            Throw New NotImplementedException("StoreItem.CreateItem")
        End Function
        Public Function DeleteItem(ByVal a0 As String) As Object
            Throw New NotImplementedException("StoreItem.DeleteItem")
        End Function
        Public Property Folder As String
        Public Function GenerateUID() As String
            Throw New NotImplementedException("StoreItem.GenerateUID")
        End Function
        Public Function GetProperty(ByVal a0 As String, ByVal a1 As String) As Object
            Throw New NotImplementedException("StoreItem.GetProperty")
        End Function
        Public Property Mailbox As String
        Public Property MessageClass As Integer
        Public Function OpenFolder(ByVal a0 As Integer) As Object
            Throw New NotImplementedException("StoreItem.OpenFolder")
        End Function
        Public Property Postoffice As String
        Public Function Save(ByVal a0 As Integer) As Long
            Throw New NotImplementedException("StoreItem.Save")
        End Function
        Public Function SelectItem(ByVal a0 As String) As Long
            Throw New NotImplementedException("StoreItem.SelectItem")
        End Function
        Public Function SelectItemByField(ByVal a0 As String, ByVal a1 As String) As Object
            Throw New NotImplementedException("StoreItem.SelectItemByField")
        End Function
        Public Sub SetProperty(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Object, Optional ByVal a3 As Integer = Nothing)
            Throw New NotImplementedException("StoreItem.SetProperty")
        End Sub
        Public Enum StoreFlags
            FromStorageMailbox = 0
        End Enum
    End Class

End Namespace
