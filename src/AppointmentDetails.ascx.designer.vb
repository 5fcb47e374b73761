Option Strict On
Option Explicit On


Partial Public Class AppointmentDetails

    '''<summary>
    '''uscToken control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscToken As Global.CylaTia.Clients.WebMail.Mondo.uscLanguageToken
End Class
