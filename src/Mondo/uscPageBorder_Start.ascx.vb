Namespace Mondo
    ''' <summary>The top of a framed section, with its caption; uscPageBorder_End closes it.</summary>
    Public Class uscPageBorder_Start
        Inherits System.Web.UI.UserControl

        Public Caption As String = ""
    End Class
End Namespace
