Namespace Mondo
    ''' <summary>The bottom of a framed section opened by uscPageBorder_Start.</summary>
    Public Class uscPageBorder_End
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
