' Builds the sender choice for an appointment form. On load it fetches the user's DefaultAddress
' system option and sets the base path of the forms folder, using the configured forms web path
' or, when none is set, a path under the Mondo virtual directory. FillAndSelectFromAddress then
' walks the address maps that point at the Postoffice and Mailbox set from outside. It returns
' HTML option elements for each plain SMTP address and marks the one equal to the default address
' as selected.
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports CylaTia.Administration
Imports CylaTia.Administration.Mailbox
Imports CylaTia.Administration.Postoffice
Imports CylaTia.Clients.WebMail.Mondo

Partial Public Class AppointmentDetails
    Inherits System.Web.UI.UserControl

    Public Postoffice As String
    Public Mailbox As String
    Public gFormsPath As String
    Private gDefaultAddress As String


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim pPostoffice As String = 2
        ' The option is looked up under an "account/username" key taken from the session.
        Dim pMailbox As String = Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME")
        Dim pSetting As String = "DefaultAddress"
        gDefaultAddress = SystemOption.GetSystemOption(pPostoffice, pMailbox, pSetting, "", "", Nothing)
        Dim wp As New WebPath
        Dim FormsWebPath As String = wp.GetFormsWebPath(Request)
        If FormsWebPath Is Nothing Or FormsWebPath = "" Then
            gFormsPath = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath")) & "/Mondo/lang/sys/Forms/"
        Else
            gFormsPath = FormsWebPath
        End If

    End Sub

    Public Function FillAndSelectFromAddress() As String
        Dim FromAddress As String = ""
        Using AddressMap As New AddressMap
            ' With no Mailbox set, no lookup is made and the function returns an empty string.
            If String.IsNullOrEmpty(Mailbox) Then
            Else
                With AddressMap
                    .Account = Postoffice
                    ' Only maps whose destination is "[SF:postoffice/mailbox]" are searched; the
                    ' other criteria are blanked and Status is set to -1.
                    .DestinationAddress = "[SF:" & Postoffice & "/" & Mailbox & "]"
                    .SourceAddress = ""
                    .Scope = ""
                    .Status = -1
                    If .FindFirstAddressMap = 1 Then
                        Do
                            If InStr(1, .SourceAddress, "[SMTP:") > 0 And InStr(1, .SourceAddress, "*") = 0 Then
                                FromAddress += "<option value=" & """" & Mid(.SourceAddress, 7, Len(.SourceAddress) - 7) & """" & IIf(gDefaultAddress = Mid(.SourceAddress, 7, Len(.SourceAddress) - 7), " SELECTED", "") & ">" & Mid(.SourceAddress, 7, Len(.SourceAddress) - 7) & "</option>"
                            End If
                            ' Finding a record overwrites these properties with that record's
                            ' values, so the search criteria are put back before
                            ' FindNextAddressMap continues.
                            .Account = Postoffice
                            .DestinationAddress = "[SF:" & Postoffice & "/" & Mailbox & "]"
                            .SourceAddress = ""
                            .Scope = ""
                            .Status = -1
                        Loop Until .FindNextAddressMap <> 1
                    End If
                    ' FindClose runs whether or not the first search found a match.
                    .FindClose()
                End With
            End If
        End Using
        Return FromAddress
    End Function

End Class
