Namespace Mondo
    ''' <summary>The scripts a page includes; its markup holds them.</summary>
    Public Class ScriptsInclude
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
