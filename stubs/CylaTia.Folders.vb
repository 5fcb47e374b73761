' Stand-in for the host library CylaTia.Folders: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace CylaTia.Folders
    Partial Public Class MailFolder
        Public Sub New()
        End Sub
        ''' <summary>The folder's class, by the standard folder it lies in: Calendar, Contacts, Tasks and Notes hold items, the rest mail.</summary>
        Public Shared Function GetContainerClassFromRelativeFolderPath(ByVal sFolder As Object, ByVal sPostoffice As Object, ByVal sMailbox As Object) As String
            Select Case CStr(If(sFolder, "")).Replace("/", "\").Trim("\"c).Split("\"c)(0).ToLowerInvariant()
                Case "calendar" : Return "IPF.Appointment"
                Case "contacts" : Return "IPF.Contact"
                Case "tasks" : Return "IPF.Task"
                Case "notes" : Return "IPF.StickyNote"
                Case Else : Return "IPF.Note"
            End Select
        End Function
    End Class

End Namespace
