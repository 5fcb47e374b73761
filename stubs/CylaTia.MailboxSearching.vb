' Stand-in for the host library CylaTia.MailboxSearching: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxSearching
    Public Enum IndexingOptions
        StoreIndex = 0
    End Enum

    Public Class MailboxSearch
        Public Sub New()
        End Sub
        ''' <summary>The stand-in searches the stored messages themselves, so there is never an index to update.</summary>
        Public Shared Function IndexUpdateRequired(ByVal sPostoffice As Object, ByVal sMailbox As Object) As Boolean
            Return False
        End Function
        ''' <summary>The stand-in searches the stored messages themselves, so every mailbox of the store can be searched.</summary>
        Public Shared Function MailboxIsIndexedForSearching(ByVal sPostoffice As String, ByVal sMailbox As String) As Boolean
            Return IO.Directory.Exists(HostStore.MailboxRoot(sPostoffice, sMailbox))
        End Function
        Public Shared Function MinorIndexUpdateRequired(ByVal sPostoffice As Object, ByVal sMailbox As Object) As Boolean
            Return IndexUpdateRequired(sPostoffice, sMailbox)
        End Function
        ''' <summary>
        ''' The messages of the folder (of every folder when none is given) whose fields (tab-separated:
        ''' Subject, Body) hold every word of the query, as JSON: {"total": n, "results": [{"id",
        ''' "folder", "subject", "from", "date", "score"}]}, best first, at most iMax.
        ''' </summary>
        Public Function SearchMailbox_JSON(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sFields As String, ByVal sQuery As String, _
            ByVal iMax As Integer, ByVal sOrder As String, ByVal sFolder As String) As String
            Dim aWords = If(sQuery, "").ToLowerInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sRoot As String = MessageStore.FolderPath(CStr(sPostoffice), CStr(sMailbox), "")
            Dim sStart As String = MessageStore.FolderPath(CStr(sPostoffice), CStr(sMailbox), sFolder)
            Dim aFolders As New List(Of String)
            If IO.Directory.Exists(sStart) Then
                aFolders.Add(sStart)
                If String.IsNullOrEmpty(sFolder) Then aFolders.AddRange(IO.Directory.GetDirectories(sStart, "*", SearchOption.AllDirectories))
            End If
            Dim aResults As New List(Of Dictionary(Of String, Object))
            For Each sPath As String In aFolders
                Dim sRelative As String = "\" & sPath.Substring(sRoot.Length).Trim(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "\"c)
                For Each sID As String In MessageStore.MessageIDs(sPath)
                    Dim oMessage As New CylaTia.Messages.MailMessage With {.Postoffice = CStr(sPostoffice), .UserName = CStr(sMailbox), _
                        .RelativeFolderPath = sRelative, .MessageID = sID, .HTMLFormattingEnabled = False}
                    If Not oMessage.GetMessage(True, True, False, False, False, False, False) Then Continue For
                    Dim sText As String = ""
                    For Each sField As String In If(sFields, "").Split(vbTab(0))
                        sText &= " " & If(sField = "Body", oMessage.Body, If(sField = "Subject", oMessage.Subject, "")).ToLowerInvariant()
                    Next
                    If aWords.Length = 0 Then Continue For
                    Dim iScore As Integer = 0
                    Dim bAll As Boolean = True
                    For Each sWord As String In aWords
                        If Not sText.Contains(sWord) Then bAll = False
                        iScore += (sText.Length - sText.Replace(sWord, "").Length) \ sWord.Length
                    Next
                    If Not bAll Then Continue For
                    aResults.Add(New Dictionary(Of String, Object) From {{"id", sID}, {"folder", sRelative}, {"subject", oMessage.Subject}, _
                        {"from", oMessage.FromRecipients}, {"date", oMessage.MessageDate}, {"score", iScore}})
                Next
            Next
            ' Best first; results of the same score keep the order they were found in.
            Dim aBest As New List(Of Dictionary(Of String, Object))
            For Each oResult As Dictionary(Of String, Object) In aResults
                Dim iAt As Integer = aBest.Count
                While iAt > 0 AndAlso CInt(aBest(iAt - 1)("score")) < CInt(oResult("score"))
                    iAt -= 1
                End While
                aBest.Insert(iAt, oResult)
            Next
            If aBest.Count > Math.Max(0, iMax) Then aBest.RemoveRange(Math.Max(0, iMax), aBest.Count - Math.Max(0, iMax))
            Return New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"total", _
                aResults.Count}, {"results", aBest}})
        End Function
        Public Shared Sub UpdateSearchIndex(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal iOptions As CylaTia.MailboxSearching.IndexingOptions)
            Throw New NotImplementedException("MailboxSearch.UpdateSearchIndex")
        End Sub
    End Class

End Namespace
