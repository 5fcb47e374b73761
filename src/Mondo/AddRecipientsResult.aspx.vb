' Shows the outcome of adding contacts. Page_Load reads the semicolon-separated Added and Failed
' query values and passes each through ParseArgument. It then hands the split lists to AddResult,
' which renders a heading and a bulleted list into phAdded or phFailed.
Imports System.Web.UI

Namespace Mondo
Public Class AddRecipientsResult
    Inherits SecurePage

    Protected WithEvents uscToken As uscLanguageToken
    Protected WithEvents UscStyleHeader1 As uscStyleHeader
    Protected WithEvents ScriptsInclude As ScriptsInclude
    Protected WithEvents phAdded As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents phFailed As System.Web.UI.WebControls.PlaceHolder

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sAdded, sFailed As String

        EnsureValidSession()

        sAdded = SessionValidation.ParseArgument(Request("Added"), SessionValidation.ArgumentShape.ParseType_Validate, "", True)
        sFailed = SessionValidation.ParseArgument(Request("Failed"), SessionValidation.ArgumentShape.ParseType_Validate, "", True)

        ' An empty value skips its section entirely, so no heading appears for it.
        If (sAdded <> "") Then
            ' Each list ends with ';', so Split leaves a trailing empty element that AddResult
            ' skips.
            Dim sAdds() As String = sAdded.Split(";")
            AddResult(sAdds, True)
        End If

        If (sFailed <> "") Then
            Dim sFailures() As String = sFailed.Split(";")
            AddResult(sFailures, False)
        End If

    End Sub

    ''' <summary>
    ''' Builds an h2 heading from a language token and a div holding a ul. The ul's class (ticks or
    ''' crosses) and the div's ID depend on bSuccess. Both elements go into the placeholder that
    ''' matches the outcome.
    ''' </summary>
    Private Sub AddResult(ByRef sArray() As String, ByVal bSuccess As Boolean)
        If sArray.Length = 0 Then Exit Sub

        Dim parentTable As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("div")
        If (bSuccess) Then
            parentTable.ID = "addToContacts_success_js"
        Else
            parentTable.ID = "addToContacts_failed_js"
        End If
        parentTable.Attributes.Add("class", "addToContacts_results")
        Dim header As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("h2")
        Dim table As HtmlControls.HtmlGenericControl
        Dim row As HtmlControls.HtmlGenericControl
        Dim headText = ""

        If (bSuccess) Then
            headText = uscToken.GetText("[ME_TXT-ContactsSuccessfullyAdded:]", True)
        Else
            headText = uscToken.GetText("[ME_TXT-ContactsThatFailedToBeAdded:]", True)
        End If

        header.InnerHtml = headText

        table = New HtmlControls.HtmlGenericControl("ul")
        If (bSuccess) Then
            table.Attributes.Add("class", "ticks")
        Else
            table.Attributes.Add("class", "crosses")
        End If

        Dim contact As String
        For Each contact In sArray
            ' Empty entries are skipped, and InnerText HTML-encodes each address.
            If contact <> "" Then
                row = New HtmlControls.HtmlGenericControl("li")
                row.InnerText = contact
                table.Controls.Add(row)
            End If
        Next

        parentTable.Controls.Add(table)
        If (bSuccess) Then
            phAdded.Controls.Add(header)
            phAdded.Controls.Add(parentTable)
        Else
            phFailed.Controls.Add(header)
            phFailed.Controls.Add(parentTable)
        End If
    End Sub

End Class
End Namespace
