Option Strict On
Option Explicit On


Partial Public Class General

    '''<summary>
    '''uscToken control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscToken As Global.CylaTia.Clients.WebMail.Mondo.uscLanguageToken

    '''<summary>
    '''UscStyleHeader1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UscStyleHeader1 As Global.CylaTia.Clients.WebMail.Mondo.uscStyleHeader

    '''<summary>
    '''ScriptsInclude control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptsInclude As Global.CylaTia.Clients.WebMail.Mondo.ScriptsInclude

    '''<summary>
    '''uscFileUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscFileUpload As Global.CylaTia.Clients.WebMail.Mondo.uscFileUpload

    '''<summary>
    '''generalform control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents generalform As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''AccountSettingsFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AccountSettingsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''dlDefaultAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlDefaultAddress As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''AccountSettingsFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AccountSettingsFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''PasswordRecoveryFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PasswordRecoveryFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''PasswordRecoveryFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PasswordRecoveryFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''RegionalSettingsFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RegionalSettingsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''dlCharSet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlCharSet As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dlTimeZone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlTimeZone As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dlCulture control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlCulture As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''RegionalSettingsFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RegionalSettingsFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''ContactDetailsFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDetailsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''ContactDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDetails As Global.CylaTia.Clients.WebMail.ContactDetails

    '''<summary>
    '''ContactDetailsFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContactDetailsFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''PersonaliseFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PersonaliseFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''PersonaliseFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PersonaliseFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End
End Class
