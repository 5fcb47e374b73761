Option Strict On
Option Explicit On


Partial Public Class Mail

    '''<summary>
    '''Control uscToken.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscToken As Global.CylaTia.Clients.WebMail.Mondo.uscLanguageToken

    '''<summary>
    '''Control UscStyleHeader1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UscStyleHeader1 As Global.CylaTia.Clients.WebMail.Mondo.uscStyleHeader

    '''<summary>
    '''Control ScriptsInclude.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptsInclude As Global.CylaTia.Clients.WebMail.Mondo.ScriptsInclude

    '''<summary>
    '''Control genform.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents genform As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Control EditorFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditorFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control chkSpellcheck.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSpellcheck As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control optFont.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optFont As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control txtEditorFontSize.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEditorFontSize As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control chkAddNewContact.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAddNewContact As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control EditorFrameFooter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditorFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control AutoResponseFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoResponseFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control chkEnableAutoResponse.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEnableAutoResponse As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control txtSubject.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSubject As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txtAutoResponse.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAutoResponse As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control chkEnableOOFRestriction.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEnableOOFRestriction As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control AutoResponseFrameFooter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoResponseFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control MailboxRedirectionFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MailboxRedirectionFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control chkRedirect.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkRedirect As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control txtRedirect.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRedirect As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control chkKeepCopy.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkKeepCopy As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control MailboxRedirectionFrameFooter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MailboxRedirectionFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control IdentitiesFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IdentitiesFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control UscPageBorder_End1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UscPageBorder_End1 As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control IdentityPropsFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IdentityPropsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control UscPageBorder_End2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UscPageBorder_End2 As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control SignaturesFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SignaturesFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control UscPageBorder_End3.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UscPageBorder_End3 As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control SignaturePropsFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SignaturePropsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control txtIdentitySignatureText.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIdentitySignatureText As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control UscPageBorder_End4.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UscPageBorder_End4 As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control EmailSignatureFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EmailSignatureFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control chkAutoSignature.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutoSignature As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Control txtSignatureText.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSignatureText As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control EmailSignatureFrameFooter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EmailSignatureFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control WhiteListFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WhiteListFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control WhiteListFrameFooter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WhiteListFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''Control BlackListFrameHeader.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BlackListFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''Control BlackListFrameFooter.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BlackListFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End
End Class
