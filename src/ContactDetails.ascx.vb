''' <summary>The signed-in user's own name and address, as the directory lists them.</summary>
Public Class ContactDetails
    Inherits System.Web.UI.UserControl

    Public Function GetAddress() As String
        Return Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")
    End Function

    Public Function GetDisplayName() As String
        Dim oDirectory As New Directory With {.Account = CStr(Session("AUTH_ACCOUNT")), .Filter = GetAddress()}
        For Each oRow As DataRowView In oDirectory.ListDirectory("CYLATIA")
            Return CStr(oRow("FullName"))
        Next
        Return Nothing
    End Function
End Class
