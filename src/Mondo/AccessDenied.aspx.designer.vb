Option Strict On
Option Explicit On


Namespace Mondo
Partial Public Class AccessDenied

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
    '''ScriptTranslationsArray control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptTranslationsArray As Global.CylaTia.Clients.WebMail.Mondo.ScriptTranslationsArray
End Class
End Namespace
