' Stand-in for the host library CylaTia.Migration: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Migration
    Public Class IMAPMigrationStrategy
        Public Sub New()
        End Sub
        Public Property Port As Integer
        Public Property RemoteAddressBookServerAddress As String
        Public Property RemoteCalendarServerAddress As String
        Public Property RemoteServerAddress As String
        Public Property UseSSL As Boolean
    End Class

    Public Class MailboxFolderMigration
        Public Shared Function ImportCalDAVCollection(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Object, ByVal a4 As Object, ByVal a5 As String, ByVal a6 As System.IO.StringWriter, ByVal a7 As Integer) As Object
            Throw New NotImplementedException("MailboxFolderMigration.ImportCalDAVCollection")
        End Function
        Public Shared Function ImportCardDAVCollection(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Object, ByVal a4 As Object, ByVal a5 As String, ByVal a6 As System.IO.StringWriter, ByVal a7 As Integer) As Object
            Throw New NotImplementedException("MailboxFolderMigration.ImportCardDAVCollection")
        End Function
        Public Shared Sub ImportIMAPMailbox(ByVal a0 As String, ByVal a1 As Integer, ByVal a2 As Object, ByVal a3 As Object, ByVal a4 As String, ByVal a5 As String, ByVal a6 As Integer, ByVal a7 As Integer)
            Throw New NotImplementedException("MailboxFolderMigration.ImportIMAPMailbox")
        End Sub
    End Class

    Public Class MailboxMigrationOperation
        Public Sub New()
        End Sub
        Public ReadOnly Property FailureMessage As Object
            Get
                Throw New NotImplementedException("MailboxMigrationOperation.FailureMessage")
            End Get
        End Property
        Public ReadOnly Property HasFailure As Boolean
            Get
                Throw New NotImplementedException("MailboxMigrationOperation.HasFailure")
            End Get
        End Property
        Public Property Mailbox As String
        Public Property OperationMigrationStrategy As CylaTia.Migration.IMAPMigrationStrategy
        Public Property Password As Object
        Public Property Postoffice As String
        Public ReadOnly Property Progress As Object
            Get
                Throw New NotImplementedException("MailboxMigrationOperation.Progress")
            End Get
        End Property
        Public Property Status As CylaTia.Migration.MigrationStatus
        Public Property Username As String
    End Class

    Public Class MigrationQueue
        Public Sub New()
        End Sub
        Public Sub CancelMigration(ByVal a0 As CylaTia.Migration.MailboxMigrationOperation)
            Throw New NotImplementedException("MigrationQueue.CancelMigration")
        End Sub
        Public Function FindMigrationOperation(ByVal a0 As String, ByVal a1 As String) As CylaTia.Migration.MailboxMigrationOperation
            Throw New NotImplementedException("MigrationQueue.FindMigrationOperation")
        End Function
        Public Sub LoadFromStorage()
            Throw New NotImplementedException("MigrationQueue.LoadFromStorage")
        End Sub
        Public Sub QueueMailboxForMigration(ByVal a0 As CylaTia.Migration.MailboxMigrationOperation)
            Throw New NotImplementedException("MigrationQueue.QueueMailboxForMigration")
        End Sub
    End Class

    Public Enum MigrationStatus
        None = 0
    End Enum

End Namespace
