Namespace Mondo
    ''' <summary>A file chooser for a page's upload; its markup holds it.</summary>
    Public Class uscFileUpload
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
