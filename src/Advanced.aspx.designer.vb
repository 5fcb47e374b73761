Option Strict On
Option Explicit On


Partial Public Class Advanced

    '''<summary>
    '''uscToken control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscToken As Global.CylaTia.Clients.WebMail.Mondo.uscLanguageToken

    '''<summary>
    '''Head1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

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
    '''SpamFilteringFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SpamFilteringFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''SpamFilteringFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SpamFilteringFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''MailboxFilteringFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MailboxFilteringFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''MailboxFilteringFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MailboxFilteringFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''MailboxFilteringPropertiesFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MailboxFilteringPropertiesFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''MailboxFilteringPropertiesFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MailboxFilteringPropertiesFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''POPRetrievalAccountsFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents POPRetrievalAccountsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''POPRetrievalAccountsFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents POPRetrievalAccountsFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''POPRetrievalPropertiesFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents POPRetrievalPropertiesFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''POPRetrievalPropertiesFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents POPRetrievalPropertiesFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''SyncMLDevicesFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SyncMLDevicesFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''SyncMLDevicesFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SyncMLDevicesFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''ActiveSyncDevicesFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ActiveSyncDevicesFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''ActiveSyncDevicesFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ActiveSyncDevicesFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''DeviceDetectionFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeviceDetectionFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''DeviceDetectionFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeviceDetectionFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    '''<summary>
    '''ImportFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ImportFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''ImportFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ImportFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End
End Class
