' Lets a signed-in user view and change mailbox redirection, the auto-responder and the email
' signature, and shows editor, spellcheck-on-send and add-contact preferences read from stored
' options. Page_Load checks the session, sets captions and the editor choice, then on a postback
' that passes form validation writes redirection, auto-response and signature before reading all
' three back into the controls, so the form shows what was stored. Every Set and Get method
' receives one shared dictionary of errors keyed by section. Its entries become client-side
' Feedback calls, and a postback with no entries registers OnSubmitSuccess instead. Each read or
' write opens its own Mailbox object, and registry values and license checks decide which options
' are offered.
Imports System.Drawing
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Configuration

Imports ARPDev.TransferEncoding
Imports CylaTia.Administration
Imports CylaTia.Clients.WebMail.Mondo
Imports CylaTia.WebMail

''' <summary>
''' Code-behind for the mailbox settings page. Its field state is rebuilt on every request in
''' Page_Load, so the public helpers below depend on Load having run first.
''' </summary>
Public Class Mail
    Inherits SecurePage
    ''' <summary>
    ''' Created in Page_Load before any Set method runs. The Set methods use it for their error
    ''' text, so that order must be kept.
    ''' </summary>
    Dim oLanguageTokens As LanguageTokens
    ''' <summary>
    ''' When True, GetEmailSignature and SetEmailSignature skip the signature controls entirely.
    ''' </summary>
    Public bIdentitiesEnabled As Boolean = False
    ''' <summary>
    ''' Chosen in Page_Load: RapidSpell by default, TinyMCE when its files are present under the
    ''' application path.
    ''' </summary>
    Public SelectedEditor As CylaTia.WebMail.Configuration.EditorSelection

    Public oPaths As New WebPath

    ''' <summary>
    ''' Returns True only when the stored registry value equals exactly 1. Any other number gives
    ''' False.
    ''' </summary>
    Public Function AutoResponderRestrictionsEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoResponder Restriction State", 0, "") = 1)
    End Function

    ''' <summary>
    ''' Returns the TinyMCE setup script aimed at textareas with class sig_edit when TinyMCE is the
    ''' selected editor, and an empty string otherwise. It reads SelectedEditor, so it is only
    ''' meaningful after Page_Load has set that field.
    ''' </summary>
    Public Function Editor_PageVariableInitialisation(Optional ByVal bInitialiseRapidSpell As Boolean = True) As String
        Dim sEditorSettings As String = ""

        Select Case Me.SelectedEditor
            Case CylaTia.WebMail.Configuration.EditorSelection.TinyMCE
                sEditorSettings = CylaTia.WebMail.Configuration.Editor_TinyMCE_Library(Me.Server, Me.Request, "textarea.sig_edit", Session("lang"), False, False, Options.GetEditorFontSize(Session("POSTOFFICE"), Session("AUTH_USERNAME"), Nothing), Options.GetEditorFont(Session("POSTOFFICE"), Session("AUTH_USERNAME"), Nothing), "", "", Application("Editor_RTLSupport"), Application("Editor_PasteWebKitStyles"))
            Case Else
                sEditorSettings = ""
        End Select

        Return sEditorSettings
    End Function

    ''' <summary>
    ''' Resolves the virtual directory for the "Mondo" application, with the configured web path
    ''' from application state passed in.
    ''' </summary>
    Public Function GetVirtualApplicationPath() As String
        Return WebPath.GetVirtualDirectoryName(request, "Mondo", Application("MEWebPath"))
    End Function

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Len of a missing session value is 0, so an absent or empty username redirects to the
        ' language root's Timeout page. Response.Redirect with a single argument ends the
        ' response, so the rest of the method does not run.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oISPath As New WebPath
            Dim sRedirect As String
            sRedirect = oISPath.GetLanguageRootPath(request)
            Response.Redirect(sRedirect & "Timeout.aspx")
        End If
        
        ' Captions are localised on every request, including postbacks.
        EditorFrameHeader.Caption = uscToken.GetText("[ME_TXT-Compose]", True)
        AutoResponseFrameHeader.Caption = uscToken.GetText("[ME_TXT-AutoResponse]", True)
        MailboxRedirectionFrameHeader.Caption = uscToken.GetText("[ME_TXT-MailboxRedirection]", True)
        EmailSignatureFrameHeader.Caption = uscToken.GetText("[ME_TXT-EmailSignature]", True)
        WhiteListFrameHeader.Caption = uscToken.GetText("[ME_TXT-Whitelist]", True)
        BlackListFrameHeader.Caption = uscToken.GetText("[ME_TXT-Blacklist]", True)
        IdentitiesFrameHeader.Caption = uscToken.GetText("[ME_TXT-Identities]", True)
        IdentityPropsFrameHeader.Caption = uscToken.GetText("[ME_TXT-IdentityProperties]", True)
        SignaturesFrameHeader.Caption = uscToken.GetText("[ME_TXT-Signatures]", True)
        SignaturePropsFrameHeader.Caption = uscToken.GetText("[ME_TXT-SignatureProperties]", True)

        ' Starts from the fallback editor and upgrades to TinyMCE only when it is installed.
        SelectedEditor = CylaTia.WebMail.Configuration.EditorSelection.RapidSpell
        If CylaTia.WebMail.Configuration.IsTinyMCEAvailable(Request.PhysicalApplicationPath) Then
            SelectedEditor = CylaTia.WebMail.Configuration.EditorSelection.TinyMCE
        End If

        ' Identities count as enabled only when the registry value is exactly 1.
        bIdentitiesEnabled = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Identities Enabled", 0, "") = 1

        ' These fill the spellcheck, add-contact and font-size controls from stored settings on
        ' every request, postbacks included.
        SetSpellcheckSettings()
        SetAddNewContactSettings()
        SetEditorSettings()

        ' Must be built before the postback branch, because SetRedirection and SetAutoResponse use
        ' it to word their errors.
        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), False)

        oLanguageTokens.LanguageManager = Application("LanguageManager")

        Dim sbErrorOutput As System.Text.StringBuilder
        ' Keyed by section name ("Redirection", "AutoResponse"). Dictionary.Add throws on a
        ' duplicate key, so each section adds at most one entry per request.
        Dim dictErrorList As New Dictionary(Of String, String)

        ' The font list is built only on first load. View state keeps the items and the user's
        ' choice across postbacks.
        If Not Page.IsPostBack Then

            ' Put the fonts into the font list
            optFont.Items.Clear()
            ' Each value is a CSS font-family list. The stored font is matched against these
            ' values exactly, so a stored value must match one character for character, including
            ' the trailing semicolon on Courier New.
            optFont.Items.Add(New ListItem("Andale Mono", "andale mono,times"))
            optFont.Items.Add(New ListItem("Arial", "arial,helvetica,sans-serif"))
            optFont.Items.Add(New ListItem("Arial Black", "arial black,avant garde"))
            optFont.Items.Add(New ListItem("Book Antiqua", "book antiqua,palatino"))
            optFont.Items.Add(New ListItem("Comic Sans MS", "comic sans ms,sans-serif"))
            optFont.Items.Add(New ListItem("Courier New", "courier new,courier;"))
            optFont.Items.Add(New ListItem("Georgia", "georgia,palatino"))
            optFont.Items.Add(New ListItem("Helvetica", "helvetica"))
            optFont.Items.Add(New ListItem("Impact", "impact,chicago"))
            optFont.Items.Add(New ListItem("Symbol", "symbol"))
            optFont.Items.Add(New ListItem("Tahoma", "tahoma,arial,helvetica,sans-serif"))
            optFont.Items.Add(New ListItem("Terminal", "terminal,monaco"))
            optFont.Items.Add(New ListItem("Times New Roman", "times new roman,times"))
            optFont.Items.Add(New ListItem("Trebuchet MS", "trebuchet ms,geneva"))
            optFont.Items.Add(New ListItem("Verdana", "verdana,geneva"))
            optFont.Items.Add(New ListItem("Webdings", "webdings"))
            optFont.Items.Add(New ListItem("Wingdings", "wingdings,zapf dingbats"))

            ' FindByValue returns Nothing when no item matches, and the list is then left with no
            ' item selected.
            Dim li As ListItem = optFont.Items.FindByValue(Options.GetEditorFont(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), Nothing))
            If Not li Is Nothing Then
                li.Selected = True
            End If
        Else
            ' Saves happen only when the posted form passes validation against the session's SID
            ' and validation token.
            If Not WebRequest.FormValidationFailed(Request, Session("ME_SID"), Session("ME_VALIDATIONTOKEN")) Then
                ' The three saves are independent. A demo account or an invalid value in one
                ' section adds an error entry but does not stop the others.
                SetRedirection(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), dictErrorList)
                SetAutoResponse(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), dictErrorList)
                SetEmailSignature(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), dictErrorList)
            End If
        End If

        ' Reads run after any writes, so the controls are overwritten with what was actually
        ' stored. For example, a rejected redirect address is replaced by the previously stored
        ' one.
        GetRedirection(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), dictErrorList)
        GetAutoResponder(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), dictErrorList)
        GetEmailSignature(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), dictErrorList)

        If dictErrorList.Count > 0 Then
            sbErrorOutput = New System.Text.StringBuilder

            For Each de As KeyValuePair(Of String, String) In dictErrorList
                ' Each entry becomes one line, for example Feedback('Redirection', '<localised
                ' text>', true);. The third argument tells the script whether this was a postback.
                sbErrorOutput.AppendLine("Feedback('" & de.Key & "', '" & de.Value & "', " & IIf(Page.IsPostBack, "true", "false") & ");")
            Next

            ' Both branches use the same script key "PopupScript", so at most one startup script
            ' is registered per page.
            Page.ClientScript.RegisterStartupScript(Me.GetType, "PopupScript", sbErrorOutput.ToString, True)
        ElseIf Page.IsPostBack Then
            Page.ClientScript.RegisterStartupScript(Me.GetType, "PopupScript", "OnSubmitSuccess();", True)
        End If
    End Sub

    ''' <summary>
    ''' Combines a license check with the registry's spellcheck mode: 0 gives False and 1 gives
    ''' True. Mode 2 defers to the account's system option, where "1", "2" or empty give True and
    ''' any other value gives False. A mode outside 0 to 2 falls through to True.
    ''' </summary>
    Public Function SpellcheckOnSendLicensed() As Boolean
        Dim oLicense As New Licensing()

        If Licensing.GrantedLicense(13106) = 1 Then

            Select Case RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Auto Spellcheck", 0, "")
                Case 0
                    Return False
                Case 1
                    Return True
                Case 2
                    Select Case SystemOption.GetSystemOption(1, Session("AUTH_ACCOUNT"), "WebMail-" & Replace("SpellcheckEmailsBeforeSending", " ", "-"), "", "", Nothing)
                        Case "1"
                            Return True
                        Case "2", ""
                            ' Return the default option
                            Return True
                        Case Else
                            Return False
                    End Select

            End Select

            ' Reached only for registry modes other than 0, 1 and 2.
            Return True
            
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True only when the license check returns exactly 1.
    ''' </summary>
    Public Function AddNewContactsLicensed() As Boolean
        Dim oLicense As New Licensing()

        If Licensing.GrantedLicense(13105) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Mirrors the mode mapping in SpellcheckOnSendLicensed, but drives the checkbox instead. Mode
    ''' 1, or mode 2 with account option "1", forces it on and locks it. Option "2" or empty lets
    ''' the user choose from their mailbox option. When unlicensed, the checkbox is left as the
    ''' markup set it.
    ''' </summary>
    Private Sub SetSpellcheckSettings()

        If SpellcheckOnSendLicensed() Then
            Select Case RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Auto Spellcheck", 0, "")
                Case 1
                    chkSpellcheck.Checked = True
                    chkSpellcheck.Enabled = False
                Case 2
                    Select Case SystemOption.GetSystemOption(1, Session("AUTH_ACCOUNT"), "WebMail-" & Replace("SpellcheckEmailsBeforeSending", " ", "-"), "", "", Nothing)
                        Case "1"
                            chkSpellcheck.Checked = True
                            chkSpellcheck.Enabled = False
                        Case "2", ""
                            Try
                                chkSpellcheck.Enabled = True
                                ' Checked only when the stored mailbox option equals 1. Any
                                ' exception while reading or comparing leaves it unchecked but
                                ' still editable.
                                chkSpellcheck.Checked = (CylaTia.Administration.Options.GetMailboxOption(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "WebMail-SpellcheckEmailsBeforeSending", "", False) = 1)
                            Catch ex As Exception
                                chkSpellcheck.Checked = False
                            End Try
                        Case Else
                            chkSpellcheck.Checked = False
                            chkSpellcheck.Enabled = False
                    End Select
                Case Else
                    chkSpellcheck.Checked = False
                    chkSpellcheck.Enabled = False
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Only when licensed does this read the mailbox option. A value of 1 checks the box, and a
    ''' failed read clears it.
    ''' </summary>
    Private Sub SetAddNewContactSettings()

        If AddNewContactsLicensed() Then
            Try
                chkAddNewContact.Checked = (CylaTia.Administration.Options.GetMailboxOption(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "WebMail-AddNewContactsOnSend", "", False) = 1)
            Catch ex As Exception
                chkAddNewContact.Checked = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The font size is reloaded from stored options on every request, so the text box never keeps
    ''' a posted value past this point.
    ''' </summary>
    Private Sub SetEditorSettings()
        txtEditorFontSize.Text = Options.GetEditorFontSize(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), Nothing)
    End Sub

    ''' <summary>
    ''' Fills the auto-response checkbox, subject and body from the mailbox's stored auto-responder.
    ''' </summary>
    Private Sub GetAutoResponder(ByVal sPostoffice As String, ByVal sMailboxName As String, ByVal dictErrorList As Dictionary(Of String, String))
        Using oMailbox As New Mailbox

            oMailbox.Postoffice = sPostoffice
            oMailbox.Mailbox = sMailboxName

            chkEnableAutoResponse.Checked = oMailbox.GetAutoResponderStatus
            txtSubject.Text = oMailbox.GetAutoResponderSubject
            txtAutoResponse.Text = oMailbox.GetAutoResponderContents
        End Using

    End Sub

    ''' <summary>
    ''' Demo accounts get an error entry and nothing is written. Otherwise the method builds a
    ''' header block from the reply address and display name, then stores it with the body and the
    ''' enabled state.
    ''' </summary>
    Private Sub SetAutoResponse(ByVal sPostoffice As String, ByVal sMailboxName As String, ByVal dictErrorList As Dictionary(Of String, String))

        If Options.IsDemoAccount(sMailboxName, sPostoffice) Then
            dictErrorList.Add("AutoResponse", oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True))
            Exit Sub
        End If


        Dim sFrom As String = Options.GetReplyAddress(sPostoffice, sMailboxName)

        ' The display name is looked up by the key "postoffice/mailbox". When it is empty, the
        ' From header carries the bare address.
        Dim sFromName As String = SystemOption.GetSystemOption(2, sPostoffice & "/" & sMailboxName, "DisplayName", "", "", Nothing)

        Dim sHeaders As String = String.Empty

        If System.String.IsNullOrEmpty(sFromName) Then
            sHeaders = "From: " & sFrom
        Else
            sHeaders = "From: """ & sFromName & """ <" & sFrom & ">"
        End If

        ' The subject is MIME-encoded as UTF-8 so non-ASCII text is valid in a header. CRLF
        ' separates the header lines.
        sHeaders &= vbCrLf & "Subject: " & ARPDev.TransferEncoding.EncodeMIMEHeader(txtSubject.Text, "UTF-8", False, False)
        sHeaders &= vbCrLf & "Reply-To: <" & sFrom & ">"

        Using oMailbox As New Mailbox
            oMailbox.Postoffice = sPostoffice
            oMailbox.Mailbox = sMailboxName
            ' Disabling changes only the status, so the previously stored headers and body stay in
            ' place.
            If chkEnableAutoResponse.Checked Then
                oMailbox.SetAutoResponderContents(sHeaders, txtAutoResponse.Text)
                oMailbox.SetAutoResponderStatus(True)
            Else
                oMailbox.SetAutoResponderStatus(False)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Loads the mailbox after priming its fields with blanks and -1, and fills the controls only
    ''' when GetMailbox returns 1. RedirectStatus 1 means redirect and 2 means redirect and keep a
    ''' copy, matching how SetRedirection encodes it.
    ''' </summary>
    Private Sub GetRedirection(ByVal sPostoffice As String, ByVal sMailboxName As String, ByVal dictErrorList As Dictionary(Of String, String))
        Dim iCount As Integer
        Dim sAddresses() As String

        Using oMailbox As New Mailbox

            oMailbox.Postoffice = sPostoffice
            oMailbox.Mailbox = sMailboxName
            oMailbox.RedirectAddress = ""
            oMailbox.RedirectStatus = -1
            oMailbox.Size = -1
            oMailbox.Limit = -1
            oMailbox.Status = -1

            Dim sRedirectAddress As String = ""

            If oMailbox.GetMailbox = 1 Then

                If oMailbox.RedirectStatus >= 1 Then
                    chkRedirect.Checked = True

                    If oMailbox.RedirectStatus = 2 Then
                        chkKeepCopy.Checked = True
                    End If
                Else
                    chkRedirect.Checked = False
                    chkKeepCopy.Checked = False
                End If

                ' Stored form "[SMTP:a@x];[SMTP:b@y]" is split on semicolons. The address inside
                ' each [SMTP:...] wrapper is extracted and joined with commas, giving "a@x,b@y"
                ' for the text box.
                sAddresses = Split(oMailbox.RedirectAddress, ";")

                For iCount = 0 To UBound(sAddresses)
                    If Len(sRedirectAddress) = 0 Then
                        sRedirectAddress = StoreUtilities.GetSubString(sAddresses(iCount), "[SMTP:", "]")
                    Else
                        sRedirectAddress = sRedirectAddress & "," & StoreUtilities.GetSubString(sAddresses(iCount), "[SMTP:", "]")
                    End If
                Next

                txtRedirect.Text = sRedirectAddress

            End If

        End Using

    End Sub

    ''' <summary>
    ''' True when the address map already holds a mapping between this mailbox's source address and
    ''' the given SMTP address in either direction. Redirecting to such an address would send mail
    ''' back to the mailbox. The function name is used as the result variable, so the second lookup
    ''' runs only when the first finds nothing.
    ''' </summary>
    Private Function IsAddressLoopbackAddress(ByVal sAccount As String, ByVal sMailboxName As String, _
                                              ByVal sSMTPAddress As String) As Boolean

        Dim sDeliveryAddress As String
        Dim sSourceAddress As String

        sDeliveryAddress = "[SMTP:" & sSMTPAddress & "]"

        sSourceAddress = "[SF:" & sAccount & "/" & sMailboxName & "]"

        Using oAddressMap As New CylaTia.Administration.AddressMap
            oAddressMap.Host = ""
            oAddressMap.SetHost()
            oAddressMap.Account = sAccount
            oAddressMap.DestinationAddress = sDeliveryAddress
            oAddressMap.Scope = ""
            oAddressMap.SourceAddress = sSourceAddress
            oAddressMap.Status = -1

            ' GetAddressMap returning 1 is treated as "mapping exists" for the exact source and
            ' destination set above.
            IsAddressLoopbackAddress = (oAddressMap.GetAddressMap = 1)

            If Not IsAddressLoopbackAddress Then
                ' The SMTP address corresponds to a delivery address, we now need to 
                ' check we don't override the delivery address mapping
                oAddressMap.SourceAddress = sDeliveryAddress
                oAddressMap.DestinationAddress = sSourceAddress
                oAddressMap.Scope = ""
                oAddressMap.Status = -1

                IsAddressLoopbackAddress = (oAddressMap.GetAddressMap = 1)
            End If
        End Using

    End Function

    ''' <summary>
    ''' Turns the checkboxes into a status of 0, 1 or 2 and the comma-separated text into the stored
    ''' "[SMTP:...]" list. It writes only if every address is valid and not a loopback. Unticking
    ''' redirect also clears keep-copy and stores status 0 with an empty address.
    ''' </summary>
    Private Sub SetRedirection(ByVal sPostoffice As String, ByVal sMailboxName As String, ByVal dictErrorList As Dictionary(Of String, String))
        Dim iCount As Integer
        Dim sAddresses() As String

        If Options.IsDemoAccount(sMailboxName, sPostoffice) Then
            dictErrorList.Add("Redirection", oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True))
            Exit Sub
        End If


        Using oMailbox As New Mailbox

            oMailbox.Postoffice = sPostoffice
            oMailbox.Mailbox = sMailboxName
            oMailbox.RedirectAddress = ""
            oMailbox.RedirectStatus = -1
            oMailbox.Size = -1
            oMailbox.Limit = -1
            oMailbox.Status = -1

            Dim sRedirectAddress As String = ""
            Dim lStatus As Long
            Dim bValid As Boolean

            If oMailbox.GetMailbox = 1 Then
                bValid = True
                sRedirectAddress = ""
                lStatus = 0

                If chkRedirect.Checked Then
                    lStatus = 1

                    If chkKeepCopy.Checked Then
                        lStatus = lStatus + 1
                    End If
                Else
                    ' Clearing keep-copy here means the later GetRedirection read and the stored
                    ' status agree.
                    chkKeepCopy.Checked = False
                End If

                If lStatus > 0 Then
                    Dim sEmails As String
                    sEmails = String.Empty
                    sEmails = txtRedirect.Text.Trim
                    sAddresses = Split(sEmails, ",")

                    For iCount = 0 To UBound(sAddresses)
                        ' OrElse skips the address-map lookup for syntactically invalid addresses.
                        ' One bad address marks the whole list invalid, but the loop continues.
                        If Not StoreUtilities.ValidMailEmailAddress(Trim(sAddresses(iCount))) OrElse IsAddressLoopbackAddress(sPostoffice, sMailboxName, Trim(sAddresses(iCount))) Then
                            bValid = False
                        ElseIf Len(sRedirectAddress) = 0 Then
                            sRedirectAddress = "[SMTP:" & Trim(sAddresses(iCount)) & "]"
                        Else
                            sRedirectAddress = sRedirectAddress & ";[SMTP:" & Trim(sAddresses(iCount)) & "]"

                        End If
                    Next

                    ' The limit applies to the stored form, including the wrappers. For example,
                    ' two 20-character addresses give 7+20+1+7+20 = 55 characters.
                    If Len(sRedirectAddress) >= 512 Then
                        bValid = False
                    End If

                End If

                If bValid Then
                    ' Passes back the status, limit and size that GetMailbox loaded, so only the
                    ' redirect address and redirect status change. Any result other than 1 is
                    ' reported as a failure.
                    If oMailbox.EditMailbox(sPostoffice, sMailboxName, sRedirectAddress, lStatus, oMailbox.Status, oMailbox.Limit, oMailbox.Size) <> 1 Then
                        dictErrorList.Add("Redirection", oLanguageTokens.GetTokenValue("[ME_TXT-Unabletosetredirection.CheckSMTPAddresssetting.]", True))
                    End If
                Else
                    dictErrorList.Add("Redirection", oLanguageTokens.GetTokenValue("[ME_TXT-Unabletosetmailboxredirection.YourSMTPaddressisnotvalid.]", True))
                End If

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Skipped entirely when identities are enabled. A postoffice root path cached in the session
    ''' is reused if present, and the path the Mailbox ends up with is cached for later calls.
    ''' </summary>
    Private Sub GetEmailSignature(ByVal sPostoffice As String, ByVal sMailboxName As String, ByVal dictErrorList As Dictionary(Of String, String))

        Using oMailbox As New Mailbox

            oMailbox.Postoffice = sPostoffice
            oMailbox.Mailbox = sMailboxName
            If Not String.IsNullOrEmpty(Session("POSTOFFICE_ROOT_PATH")) Then
                oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            If Not bIdentitiesEnabled Then
                chkAutoSignature.Checked = (oMailbox.GetAutoSignatureStatus(sPostoffice, sMailboxName) = 1)

                Dim sSignature As String = oMailbox.GetSignature(sPostoffice, sMailboxName)
                Select Case Me.SelectedEditor
                    Case CylaTia.WebMail.Configuration.EditorSelection.TinyMCE
                        txtSignatureText.Text = sSignature
                    Case Else
                        txtSignatureText.Text = sSignature
                End Select
            End If

            ' Caching the path means a later SetEmailSignature on postback can reuse it.
            Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath
        End Using
    End Sub

    ''' <summary>
    ''' Runs before GetEmailSignature on a postback, so it relies on the root path cached by an
    ''' earlier request's GetEmailSignature. When none is cached, PostofficeRootPath is left unset.
    ''' </summary>
    Private Sub SetEmailSignature(ByVal sPostoffice As String, ByVal sMailboxName As String, ByVal dictErrorList As Dictionary(Of String, String))

        Using oMailbox As New Mailbox

            oMailbox.Postoffice = sPostoffice
            oMailbox.Mailbox = sMailboxName

            If Not String.IsNullOrEmpty(Session("POSTOFFICE_ROOT_PATH")) Then
                oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            If Not bIdentitiesEnabled Then
                ' Stores the auto-signature flag as 1 or 0, matching GetEmailSignature's
                ' comparison with 1.
                oMailbox.SetAutoSignatureStatus(sPostoffice, sMailboxName, IIf(chkAutoSignature.Checked, 1, 0))

                Dim sSignature As String
                Select Case Me.SelectedEditor
                    Case CylaTia.WebMail.Configuration.EditorSelection.TinyMCE
                        sSignature = txtSignatureText.Text
                    Case Else
                        sSignature = txtSignatureText.Text
                End Select
                oMailbox.SetSignature(sPostoffice, sMailboxName, sSignature)
            End If

        End Using

    End Sub

End Class
