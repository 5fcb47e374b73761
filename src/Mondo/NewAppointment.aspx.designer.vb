Namespace Mondo
'''<summary>
'''ComposeAppointment class.
'''</summary>
'''<remarks>
'''Auto-generated class.
'''</remarks>
Partial Public Class ComposeAppointment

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
    '''uscAccess control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscAccess As Global.CylaTia.Clients.WebMail.Mondo.uscAccess

    '''<summary>
    '''AppointmentDetailsFrameHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentDetailsFrameHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start

    '''<summary>
    '''uscApptDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscApptDetails As Global.CylaTia.Clients.WebMail.AppointmentDetails

    '''<summary>
    '''AppointmentDetailsFrameFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AppointmentDetailsFrameFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End
End Class
End Namespace
