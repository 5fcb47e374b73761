' Stand-in for the host library CylaTia.MailboxFileList: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxFileList
    Public Class FileList
        Public Sub New()
        End Sub
        Public ReadOnly Property IndexResult As Object
            Get
                Throw New NotImplementedException("FileList.IndexResult")
            End Get
        End Property
        Public Function ListFiles() As System.Data.DataView
            Throw New NotImplementedException("FileList.ListFiles")
        End Function
        Public Property Postoffice As Object
        Public Property RelativeFolderPath As String
        Public Property UserName As Object
    End Class

End Namespace
