Namespace Mondo
    ''' <summary>
    ''' Works out which mailbox a page acts on: the owner of the URI argument's resource when the
    ''' user has rights on it, else the user's own mailbox; AccessList holds the user's rights there.
    ''' </summary>
    Public Class uscAccess
        Inherits System.Web.UI.UserControl

        Public SelectedPostoffice As String = ""
        Public SelectedMailbox As String = ""
        Public AccessList As String = ""

        Public Sub CheckAccess()
            SelectedPostoffice = CStr(Session("AUTH_ACCOUNT"))
            SelectedMailbox = CStr(Session("AUTH_USERNAME"))
            Dim oSecurity As New Security With {.CurrentPostoffice = SelectedPostoffice, .CurrentUser = SelectedMailbox}
            Dim sURI As String = SessionValidation.ParseArgument(Request, "URI", SessionValidation.ArgumentShape.ResourceUri, "")
            ' Without the sharing licence, as in CheckAccess, the page acts on the user's own mailbox.
            If Not sURI.StartsWith("SF:", StringComparison.OrdinalIgnoreCase) OrElse Not Licensing.AllowSharing() Then sURI = Security.BuildURI(SelectedPostoffice, SelectedMailbox, "")
            AccessList = oSecurity.GetUserAccess(sURI)
            If AccessList <> "" Then
                SelectedPostoffice = Security.GetPostofficeFromURI(sURI)
                SelectedMailbox = Security.GetMailboxFromURI(sURI)
            End If
        End Sub
    End Class
End Namespace
