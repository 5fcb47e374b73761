Imports CylaTia.Clients.WebMail.Mondo.Utils
Imports CylaTia.Framework.RapidSpell
Imports CylaTia.Administration
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Security.Cryptography
Imports CylaTia.Framework
Imports CylaTia.Web.Controls

Namespace Mondo
''' <summary>
''' Page for adding or editing an appointment, either in the signed-in user's calendar or in a
''' shared calendar named by ResourceID.
''' </summary>
Public Class ComposeAppointment
    Inherits SecurePage

    Public gPageTitle As String
    Public gDate As String
    Public gAppointmentID As String
    Public gMessageID As String
    Public gRelativeFolderPath As String
    Public gInstanceScope As String = String.Empty
    Dim gPostOffice, gUserName As String
    Public gAccessType As String = "F"
    Dim gDefaultAddress As String
    Public gAllowNewWindows As Boolean
    Public gPageMode, gFormsPath, gLanguageRootPath, gSourceURI, gResourceID As String

    Public oPaths As New WebPath

#Region " Web Form Designer Generated Code "

    'Required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Placeholder declaration required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim localXMLRoot As String
        Dim oOptions As New CylaTia.Administration.Options

        'Get the path of the language resources so that you can pass these to the calandar control
        gLanguageRootPath = oPaths.GetLanguageRootPath(Request)

        'Get the relative path to the Form templates
        Dim sTmpString As String = oPaths.GetFormsWebPath(Request)
        If sTmpString Is Nothing Or sTmpString = "" Then
            gFormsPath = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", CStr(Application("MEWebPath"))) & "/Mondo/lang/sys/Forms/"
        Else
            gFormsPath = sTmpString
        End If

        AppointmentDetailsFrameHeader.Caption = uscToken.GetText("[ME_TXT-AppointmentDetails]", True)

        ' Response.Redirect ends the response, so CheckAccess is never reached without a session
        ' user. If gLanguageRootPath is Nothing, no redirect happens.
        If String.IsNullOrEmpty(CStr(Session("AUTH_USERNAME"))) AndAlso Not IsNothing(gLanguageRootPath) Then
            Response.Redirect(gLanguageRootPath & "Timeout.aspx")
        End If
        uscAccess.CheckAccess()
        gPostOffice = uscAccess.SelectedPostoffice
        gUserName = uscAccess.SelectedMailbox
        gAccessType = uscAccess.AccessList

        'The resource id is specified where a shared appointment is entered 
        gResourceID = ParseRequestArgument("ResourceID", SessionValidation.ArgumentShape.String, "")

        Dim oItemPath As ItemPathDetailsBase = Nothing


        If (Not String.IsNullOrEmpty(gResourceID)) Then
            Dim oRecipient As New Framework.AppointmentItems
            oItemPath = New ItemPathDetailsBase(gResourceID)

            Dim strMailbox As String = oItemPath.Mailbox
            Dim strPostoffice As String = oItemPath.Postoffice
            ' A ResourceID without a folder defaults to the owner's Calendar folder.
            If (String.IsNullOrEmpty(oItemPath.RelativePath)) Then
                oItemPath.RelativePath = "Calendar"
            End If
            ' The page switches to the owner only when both mailbox and postoffice are present.
            ' Otherwise it keeps the signed-in user and the access list from uscAccess.
            If (Not String.IsNullOrEmpty(strMailbox) And Not String.IsNullOrEmpty(strPostoffice)) Then
                Dim oSecurity As New CylaTia.Administration.Security
                Dim path As String

                ' The Security object still carries the signed-in user here, so access to the
                ' owner's calendar is checked for the visitor. Reassigning gUserName before this
                ' point would check the owner's own access instead.
                oSecurity = New Security
                oSecurity.CurrentUser = gUserName
                oSecurity.CurrentPostoffice = gPostOffice

                ' For example, postoffice "po1", mailbox "ann" and no relative path give
                ' "SF:po1/ann" with "Calendar" appended.
                path = CylaTia.Folders.MailFolder.AppendRelativePath("SF:" + strPostoffice + "/" + strMailbox, oItemPath.RelativePath)

                'determine what type of access the currently logged on user has to the appointment
                gAccessType = oSecurity.GetUserAccess(path)
                'Change the current user to be the owner of the appointment 
                gUserName = strMailbox
                gPostOffice = strPostoffice
            End If
        End If

        gSourceURI = ParseRequestArgument("URI", SessionValidation.ArgumentShape.Url, "")
        If String.IsNullOrEmpty(gSourceURI) Then gSourceURI = ""

        'Get the Address that will appear in the address line of the email when it is
        gDefaultAddress = SystemOption.GetSystemOption(2, Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "DefaultAddress", "", "", Nothing)

        'Possible modes are "ADD", "READ"
        gPageMode = ParseRequestArgument("Mode", SessionValidation.ArgumentShape.String, "")

        'Possible IDs are AppointmentIDs or MessageIDs
        gAppointmentID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.Path, "")

        'remove the ''|'' from the end of the ID
        If Not String.IsNullOrEmpty(gAppointmentID) Then
            ' This keeps only the text before the first "|", so "123|" becomes "123". An ID
            ' without "|" is kept whole.
            gAppointmentID = gAppointmentID.Split("|"c)(0)
        End If

        'only in the scenario of cancelling a recurring appointment does this value have to be set 
        gInstanceScope = ParseRequestArgument("InstanceScope", SessionValidation.ArgumentShape.String, "")

        ' A value already stored in the session takes precedence over the system option. Only "1"
        ' enables new windows.
        If Not String.IsNullOrEmpty(CStr(Session("AllowNewWindows"))) Then
            gAllowNewWindows = (Session("AllowNewWindows") = "1")
        Else
            'Find out if New Windows are allowed
            gAllowNewWindows = SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows", "", "", Nothing) = "1"
        End If

        localXMLRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") & "\Webmail-Mondo.net-tokens-" & Session("lang") & ".map"

        ' On postback the message, folder, date, title and details mailbox are not set again.
        If Not Page.IsPostBack Then
            'Possible IDs are AppointmentIDs or MessageIDs
            gMessageID = ParseRequestArgument("MessageID", SessionValidation.ArgumentShape.Integer, "")
            'Possible FolderPaths are Inbox, Archive etc.
            gRelativeFolderPath = Replace(ParseRequestArgument("Folder", SessionValidation.ArgumentShape.FolderName, ""), "\", "/")

            ' When no Folder is given, the shared resource's folder is used.
            If (String.IsNullOrEmpty(gRelativeFolderPath)) Then
                If (oItemPath IsNot Nothing) Then
                    gRelativeFolderPath = oItemPath.RelativePath
                End If
            End If

            Try
                gDate = HttpUtility.UrlDecode(ParseRequestArgument("InstanceDate", SessionValidation.ArgumentShape.String, ""))
            Catch ex As Exception

            End Try

            ' InstanceDate takes precedence, and Date is used only when it is missing or could not
            ' be decoded.
            If (String.IsNullOrEmpty(gDate)) Then
                gDate = ParseRequestArgument("Date", SessionValidation.ArgumentShape.String, "")
            End If
            ' For a shared calendar this is the owner, not the signed-in user.
            uscApptDetails.Postoffice = gPostOffice
            uscApptDetails.Mailbox = gUserName

            If Not String.IsNullOrEmpty(ParseRequestArgument("Mode", SessionValidation.ArgumentShape.String, "")) Then
                ' The match ignores case. Any other mode leaves gPageTitle unset.
                Select Case ParseRequestArgument("Mode", SessionValidation.ArgumentShape.String, "").ToUpper
                    Case "ADD"
                        gPageTitle = uscToken.GetText("[ME_TXT-NewAppointment]", True)
                    Case "READ"
                        gPageTitle = uscToken.GetText("[ME_TXT-Edit]", True)
                End Select
            End If
        End If
    End Sub

End Class
End Namespace
