' Stand-in for the host library CylaTia.MailboxTaskList: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxTaskList
    Public Class TaskList
        Public Sub New()
        End Sub
        Public ReadOnly Property IndexResult As Integer
            Get
                Throw New NotImplementedException("TaskList.IndexResult")
            End Get
        End Property
        Public Function ListTasks(ByVal a0 As Integer) As System.Data.DataView
            Throw New NotImplementedException("TaskList.ListTasks")
        End Function
        Public Property Postoffice As Object
        Public Property RelativeFolderPath As String
        Public Property UserName As Object
    End Class

End Namespace
