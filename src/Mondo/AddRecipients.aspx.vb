' Lets a user save, as contacts, those recipients of a message being composed that are not yet
' known. On first load BindGrid gathers the To, Cc and Bcc addresses from the Compose handler. It
' keeps only the addresses found in neither the mailbox's contacts nor the postoffice directory.
' AddRow renders a checkbox and two name boxes for each one, and stores the address and the row
' count in ViewState. On postback, after form validation, AddSelectedContacts reads the ticked
' rows by their indexed control names, calls AddItem for each, and redirects to the result page
' with the added and failed addresses.
Imports System.Web.UI.WebControls
Imports Keyoti.RapidSpell.Web
Imports CylaTia.Administration

Namespace Mondo
    ''' <summary>
    ''' The g-prefixed fields carry per-request state from Page_Load into the helper methods;
    ''' nothing here survives between requests except what is put in ViewState.
    ''' </summary>
    Public Class AddRecipients
        Inherits SecurePage

        Protected WithEvents uscToken As uscLanguageToken
        Protected WithEvents UscStyleHeader1 As uscStyleHeader
        Protected WithEvents ScriptsInclude As ScriptsInclude
        Protected WithEvents frmMain As System.Web.UI.HtmlControls.HtmlForm
        Protected WithEvents tblSelectAll As System.Web.UI.HtmlControls.HtmlTable
        Protected WithEvents phEntries As System.Web.UI.WebControls.PlaceHolder
        Protected WithEvents LinkBtn As System.Web.UI.WebControls.LinkButton

        ''' <summary>
        ''' Credentials of the signed-in session, read from Session on every load.
        ''' </summary>
        Private gPostOffice As String
        Private gUserName As String
        Private gPassword As String
        ''' <summary>
        ''' Target mailbox for the new contacts, taken from the URI argument or defaulting to the
        ''' session's own postoffice and user.
        ''' </summary>
        Private gSelectedPostoffice As String = ""
        Private gSelectedMailbox As String = ""
        Private gSelectedPassord As String = ""
        Private gSelectedRelativeFolderPath As String = ""
        ''' <summary>
        ''' Number of rendered address rows. It is written to ViewState as NUM_ENTRIES on first load
        ''' and read back on postback, so the loop knows which indexed form fields to check.
        ''' </summary>
        Private gNumEntries As Integer = 0

        Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Entry point for the page.  On first load the list of new addresses is built,
            'on postback the ticked addresses are added as contacts.
            '
            EnsureValidSession()

            gPostOffice = Session("POSTOFFICE")
            gUserName = Session("AUTH_USERNAME")
            gPassword = Session("AUTH_PASSWORD")
            ' An optional URI argument points the page at another mailbox. Its postoffice, mailbox
            ' and resource are split out, and no password is kept for it.
            Dim selectedURI = ParseRequestArgument("URI", SessionValidation.ArgumentShape.ParseType_Validate, "")
            If Not String.IsNullOrEmpty(selectedURI) Then
                gSelectedPostoffice = Security.GetPostofficeFromURI(selectedURI)
                gSelectedMailbox = Security.GetMailboxFromURI(selectedURI)
                gSelectedRelativeFolderPath = "\" & Security.GetResourceFromURI(selectedURI)
                gSelectedPassord = ""
            Else
                ' Without a URI, the session's own mailbox and credentials are the target.
                gSelectedPostoffice = gPostOffice
                gSelectedMailbox = gUserName
                gSelectedPassord = gPassword
            End If

            If Not Page.IsPostBack Then
                'Page load.
                BindGrid()
            Else
                'If form validation failed, do nothing
                If WebRequest.FormValidationFailed(Request, Session("ME_SID"), Session("ME_VALIDATIONTOKEN")) Then
                    Exit Sub
                End If

                ' ViewState restores the row count set by BindGrid. The rows themselves are not
                ' rebuilt on postback, so their values come straight from Request.Form.
                gNumEntries = ViewState("NUM_ENTRIES")

                AddSelectedContacts()
            End If
        End Sub

        ''' <summary>
        ''' Creates one contact item in the target mailbox's \Contacts folder and returns a nonzero
        ''' value on success. It returns zero when the folder cannot be opened, and otherwise the
        ''' result of Save.
        ''' </summary>
        Private Function AddItem(ByVal sAddress As String, ByVal sFirstName As String, ByVal sLastName As String) As Integer
            Dim lRes As Integer = 0
            Dim oStoreItem As New StoreItem
            Dim sDispname As String = ""

            ' Names are MIME header encoded as UTF-8 before they are stored, so non-ASCII names
            ' are kept as encoded words.
            sFirstName = ARPDev.TransferEncoding.EncodeMIMEHeader(sFirstName, "UTF-8", False, False)
            sLastName = ARPDev.TransferEncoding.EncodeMIMEHeader(sLastName, "UTF-8", False, False)

            oStoreItem.Folder = "\Contacts"
            oStoreItem.Postoffice = gSelectedPostoffice
            oStoreItem.Mailbox = gSelectedMailbox
            oStoreItem.MessageClass = 1

            ' OpenFolder returns nonzero on success; only then is an item created, given its
            ' properties, saved and the folder closed.
            lRes = oStoreItem.OpenFolder(1)

            If lRes <> 0 Then
                ' The generated UID is used both as the item key and as the stored ME_ITEM_ID.
                Dim sUniqueID As String = oStoreItem.GenerateUID

                oStoreItem.CreateItem(sUniqueID)

                'Add required ME-specific metadata.
                oStoreItem.SetProperty(sUniqueID, "ME_ITEM_ID", sUniqueID, -1)
                oStoreItem.SetProperty(sUniqueID, "PR_EMAIL_ADDRESS", sAddress, -1)

                'Add metadata.
                If Not IsNothing(sFirstName) Then
                    sDispname = sFirstName
                End If

                ' The display name joins first and last name with a space, e.g. "Ann" and "Lee"
                ' give "Ann Lee". A Nothing first name leaves a leading space, as in " Lee".
                If Not IsNothing(sLastName) Then
                    sDispname &= " " & sLastName
                End If

                oStoreItem.SetProperty(sUniqueID, "PR_GIVEN_NAME", sFirstName, -1)
                oStoreItem.SetProperty(sUniqueID, "PR_MIDDLE_NAME", "", -1)
                oStoreItem.SetProperty(sUniqueID, "PR_SURNAME", sLastName, -1)
                oStoreItem.SetProperty(sUniqueID, "PR_DISPLAY_NAME", sDispname, -1)

                lRes = oStoreItem.Save(1)
                oStoreItem.CloseFolder()
            End If

            Return lRes
        End Function

        ''' <summary>
        ''' Walks rows 0 to gNumEntries-1 and adds each ticked row through AddItem. Addresses are
        ''' collected into semicolon-terminated success and failure lists.
        ''' </summary>
        Private Sub AddSelectedContacts()
            'Adds the ticked addresses as contacts.

            Dim lRes As Integer
            Dim lNumAdded As Long
            Dim i As Integer
            Dim sFailuresAdd As String
            Dim sSuccessAdd As String

            Dim sChecked As String = ""

            sFailuresAdd = ""
            sSuccessAdd = ""
            lNumAdded = 0

            i = 0
            ' With no stored count, gNumEntries is 0 and the loop body never runs, so the redirect
            ' carries two empty lists.
            Do While i <= gNumEntries - 1
                sChecked = Request.Form("chkEntry_" & i)
                ' A ticked ASP.NET checkbox posts the value "on"; an unticked one posts nothing,
                ' so the comparison fails.
                If sChecked = "on" Then
                    ' If we got here, we have to add that contact
                    Dim contactAddress As String
                    Dim contactFirst As String
                    Dim contactLast As String

                    ' The address comes from ViewState, as set by AddRow, not from the form. Only
                    ' the names are typed by the user, and they are passed through ParseArgument.
                    contactAddress = ViewState("txtEmail_" & i)
                    contactFirst = SessionValidation.ParseArgument(Request.Form("txtFirst_" & i), SessionValidation.ArgumentShape.ParseType_Validate, "", True)
                    contactLast = SessionValidation.ParseArgument(Request.Form("txtLast_" & i), SessionValidation.ArgumentShape.ParseType_Validate, "", True)

                    lRes = AddItem(contactAddress, contactFirst, contactLast)

                    ' Any nonzero result from AddItem counts as success.
                    If lRes Then
                        lNumAdded = lNumAdded + 1
                        sSuccessAdd = sSuccessAdd & contactAddress & ";"
                    Else
                        sFailuresAdd = sFailuresAdd & contactAddress & ";"
                    End If

                End If
                i = i + 1
            Loop

            Response.Redirect("AddRecipientsResult.aspx?Added=" & Server.UrlEncode(sSuccessAdd) & "&Failed=" & Server.UrlEncode(sFailuresAdd))

        End Sub

        Private Function StripTrailingChars(ByVal strProcess As String) As String
            If strProcess = "" Then
                Return ""
            End If

            Dim sTemp, sRight As String
            sTemp = Trim(strProcess)

            sRight = Right(strProcess, 1)

            If sRight = ";" Then
                sTemp = Left(strProcess, strProcess.Length - 1)
            End If

            If sRight = "," Then
                sTemp = Left(strProcess, strProcess.Length - 1)
            End If

            Return sTemp
        End Function

        ' Unlike Message View, we don't allow editing of the contacts.  We should only add them.

        Private Sub BindGrid()
            'Collect the recipients of the message being composed that are neither contacts nor
            'directory entries, and display them.
            Dim i As Integer
            Dim ds As DataSet
            Dim dtNew As DataTable
            Dim drNew As DataRow

            Dim compose As Compose
            Dim strAddresses As String = ""

            Dim contacts As CylaTia.MailboxContact.Contacts
            Dim adrRes As CylaTia.Administration.Directory

            Dim dvListContacts As DataView
            Dim dvListUsers As DataView
            Dim dv As DataView

            Dim sTo, sCc, sBcc As String
            ' Context.Handler must be the Compose page, as it is when this page is reached through
            ' Server.Transfer from it. Its To, Cc and Bcc fields supply the addresses.
            compose = Context.Handler

            sTo = StripTrailingChars(compose.FrmMsgTo)
            sCc = StripTrailingChars(compose.FrmMsgCc)
            sBcc = StripTrailingChars(compose.FrmMsgBcc)

            strAddresses = sTo & ";" & sCc & ";" & sBcc

            'Fixup addresses
            strAddresses = Replace(Trim(strAddresses), ",", ";")
            ' Tabs also act as separators.
            strAddresses = Replace(strAddresses, vbTab, ";")

            Dim sTemp As String
            Dim bContainsSemicolon, bContainsComma As Boolean

            bContainsSemicolon = InStr(1, strAddresses, ";") > 0
            bContainsComma = InStr(1, strAddresses, ",") > 0


            If Not (bContainsSemicolon Or bContainsComma) Then
                If InStr(1, strAddresses, "@") > 0 Then
                    strAddresses = Replace(strAddresses, " ", ";")
                End If
            End If


            Dim bIsNewAddress As Boolean
            Dim strSplit() As String

            bIsNewAddress = False
            i = 0
            strSplit = strAddresses.Split(";")

            ' The target mailbox's existing contacts, filtered on Email, are the first list an
            ' address is checked against.
            contacts = New CylaTia.MailboxContact.Contacts
            contacts.Postoffice = gSelectedPostoffice
            contacts.UserName = gSelectedMailbox
            contacts.RelativeFolderPath = "\Contacts"
            contacts.Filter = ""
            contacts.GroupMode = CylaTia.MailboxContact.GroupMode.GroupAsCategory
            contacts.FilterParameters = "Email"
            dvListContacts = contacts.ListContacts(False)


            ' Directory entries of the target postoffice are the second list.
            adrRes = New Directory
            adrRes.Account = gSelectedPostoffice
            adrRes.FilterParameters = "Email"
            adrRes.Filter = ""

            dvListUsers = adrRes.ListDirectory("CYLATIA")

            ' Addresses that pass both checks go into a one-column table.
            ds = New DataSet("Addresses")
            dtNew = ds.Tables.Add("Additions")
            dtNew.Columns.Add("Email", GetType(String))

            For i = 0 To strSplit.Length - 1
                bIsNewAddress = False

                sTemp = Trim(strSplit(i))

                If sTemp = "" Then
                    Continue For
                End If

                ' An address counts as new only if it is in neither the directory nor the
                ' contacts; both checks ignore case.
                If Not ListViewContains(dvListUsers, sTemp) Then
                    If Not ListViewContains(dvListContacts, sTemp) Then
                        bIsNewAddress = True
                    End If
                End If

                If bIsNewAddress Then
                    ' Repeats of the same address within the message are dropped here.
                    If Not ListViewContains(dtNew, sTemp) Then
                        drNew = dtNew.NewRow
                        drNew("Email") = sTemp
                        dtNew.Rows.Add(drNew)
                    End If
                End If
            Next

            dv = New DataView(ds.Tables(0))
            dv.Sort = "Email"

            gNumEntries = 0
            ' With nothing new to offer, a client script calling CloseWindow is registered and
            ' NUM_ENTRIES is not stored.
            If dv.Table.Rows.Count = 0 Then
                Dim scriptString = ""
                scriptString = "<script language=""javascript"" type=""text/javascript"">" & vbCrLf

                scriptString += "<!--" & vbCrLf
                scriptString += "   CloseWindow();"
                scriptString += "// -->" & vbCrLf

                scriptString += "</script>" & vbCrLf
                ClientScript.RegisterClientScriptBlock(Me.[GetType](), "Finish", scriptString)
                Return
            End If

            ' Row index i becomes the suffix of every control ID and ViewState key for that
            ' address, and AddSelectedContacts relies on this.
            For i = 0 To dv.Table.Rows.Count - 1
                AddRow(dv.Table.Rows(i)("Email"), i)
                gNumEntries = gNumEntries + 1
            Next

            ViewState("NUM_ENTRIES") = gNumEntries
        End Sub

        ''' <summary>
        ''' Appends a two-row table for one address: a checkbox beside the HTML-encoded address,
        ''' then first and last name boxes below an empty cell. IDs end in lItemCount so the posted
        ''' fields can be found by index.
        ''' </summary>
        Private Sub AddRow(ByVal sEmail As String, ByVal lItemCount As Integer)
            Dim chkEntry As System.Web.UI.WebControls.CheckBox

            Dim table As New Table
            table.CssClass = "addToContacts_table"
            table.ID = "tblEntry_" & lItemCount
            table.BorderWidth = 0
            table.CellPadding = 0
            table.CellSpacing = 0

            Dim tr As New TableRow
            Dim cell As TableCell

            ' Checkbox

            cell = New TableCell
            chkEntry = New System.Web.UI.WebControls.CheckBox
            ' Each tick calls the client-side CheckboxClick function.
            chkEntry.Attributes.Add("onclick", "CheckboxClick()")
            chkEntry.ID = "chkEntry_" & lItemCount
            cell.CssClass = "addToContacts_tickbox"
            cell.Controls.Add(chkEntry)
            tr.Cells.Add(cell)

            ' Display name

            cell = New TableCell
            cell.CssClass = "addToContacts_noWidth"
            cell.Text = Server.HtmlEncode(sEmail)
            tr.Cells.Add(cell)
            table.Rows.Add(tr)

            tr = New TableRow

            ' Empty cell below the checkbox

            cell = New TableCell
            cell.CssClass = "addToContacts_tickbox"
            tr.Cells.Add(cell)

            cell = New TableCell
            Dim textbox As New TextBox
            textbox.ID = "txtFirst_" & lItemCount
            textbox.CssClass = "defaultText"
            ' Tooltips are localised text fetched through uscToken.
            textbox.ToolTip = uscToken.GetText("[ME_TXT-FirstName]", True)
            cell.Controls.Add(textbox)
            Dim textbox2 As New TextBox
            textbox2.ID = "txtLast_" & lItemCount
            textbox2.CssClass = "defaultText"
            textbox2.ToolTip = uscToken.GetText("[ME_TXT-LastName]", True)
            cell.Controls.Add(textbox2)


            tr.Cells.Add(cell)
            table.Rows.Add(tr)

            phEntries.Controls.Add(table)
            ' The raw address is kept in ViewState because only its encoded text is rendered and
            ' no form field carries it back.
            ViewState("txtEmail_" & lItemCount) = sEmail
        End Sub

        Private Function ListViewContains(ByRef dvListUsers As DataView, ByVal sEmail As String) As Boolean
            'Check to see if a string exists inside a DataView with an "Email" attribute.  Such functionality is basic to the ICollection
            'specification, but because DataViews are evil, we have to manually check them.

            If dvListUsers.Count = 0 Then
                Return False
            End If

            Dim lIndex As Integer

            Dim drRow As DataRow
            Dim sRowName As String = ""

            For lIndex = 0 To dvListUsers.Count - 1
                drRow = dvListUsers.Item(lIndex).Row
                sRowName = drRow("Email")

                If sRowName.Length > 0 And String.Compare(sRowName, sEmail, True) = 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Overload for the list of new addresses. It compares Email values with =, which is
        ''' case-sensitive under Option Compare Binary, unlike the DataView overload.
        ''' </summary>
        Private Function ListViewContains(ByRef dsList As DataTable, ByVal sEmail As String) As Boolean
            If dsList.Rows.Count = 0 Then
                Return False
            End If

            Dim dr As DataRow

            For Each dr In dsList.Rows
                If sEmail = dr("Email") Then
                    Return True
                End If
            Next

            Return False
        End Function

    End Class
End Namespace
