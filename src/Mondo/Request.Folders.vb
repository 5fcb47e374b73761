' Handlers on the Request page that answer client commands for mail folders, shares and sync
' devices, each writing one XML reply to the response. Every handler writes
' WebRequest.BaseElement.Header(Cmd) first and must finish with </BASEELEMENT>, so each early exit
' writes that tag itself. The create, delete and rename handlers read arguments through MyValue
' and turn forward slashes into backslashes. They reject illegal paths, and Public paths when the
' account may not change them. A path under Root-Shares\Mailbox-<name> is sent to that mailbox
' after a write check through oSecurity; any other path acts on the signed-in user's mailbox with
' gPassword. After a successful change the handlers log, audit and broadcast a Notify message.
' oSecurity gets CurrentPostoffice and CurrentUser before each of its checks.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Imports ARPDev.Core.Helper
Imports Keyoti.RapidSpell
Imports CylaTia.Administration
Imports CylaTia.Messages.Parts
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports CylaTia.Structures
Imports CylaTia.Web.Core
Imports System.IO


Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Creates a folder named by the Name argument under the Parent argument, with an optional
    ''' FolderClass. The name is encoded with RFC3501_EncodeMailbox(…, True) for storage, logging
    ''' and sync, and the reply echoes it encoded with False.
    ''' </summary>
    Public Sub CreateFolder()
        Dim ParentPath As String = MyValue("Parent", "", SessionValidation.ArgumentShape.FolderPath)
        Dim FolderName As String = MyValue("Name", "", SessionValidation.ArgumentShape.LabelName)
        Dim folderClass As String = MyValue("FolderClass", Nothing)

        ' Both values are normalised to backslash separators because the share regexes and
        ' IllegalParentPath match on backslashes; "Inbox/Work" becomes "Inbox\Work".
        ParentPath = Replace(ParentPath, "/", "\")
        FolderName = Replace(FolderName, "/", "\")

        ' The header goes out before any check, so the failure branches below only add
        ' RETURNVALUE, ERROR_DESCRIPTION and the closing tag.
        Response.Write(WebRequest.BaseElement.Header(Cmd))

        ' The name is tested with IllegalParentPath as well as the parent. The Public test matches
        ' wherever a backslash is followed by "Public", in any case, and only denies when
        ' PublicFoldersModificationPermitted returns False for the session's account and user
        ' name.
        If (WebPath.IllegalParentPath(ParentPath) _
            Or WebPath.IllegalParentPath(FolderName) _
            Or (WebRequest.PublicFoldersModificationPermitted(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = False _
                    And Regex.IsMatch(ParentPath, "\\Public", RegexOptions.IgnoreCase))) Then

            ' A denied request reports 0 with the AccessDenied token and stops before any folder
            ' is touched.
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub

        End If

        ' An empty name skips all work and reports NoNameProvided.
        If (FolderName.Length > 0) Then

            Dim AccessDenied As String = ""
            Dim bSuccessfulCreate As Boolean = True

            ' Group 1 is the mailbox name and group 2, the folder path under it, may match
            ' nothing; an empty parent is treated below as the shared mailbox root.
            Dim sharedRegex As New Regex("Root-Shares\\Mailbox-([^\\]+)(\\.+)*", RegexOptions.IgnoreCase)
            ' Defaults to the signed-in user, so logging and notifications name that user unless
            ' the parent lies inside a shared mailbox.
            Dim sharedUserName As String = gUserName

            ' The match is not anchored, so a leading backslash is allowed. Example:
            ' "\Root-Shares\Mailbox-sales\Inbox" gives group 1 "sales" and group 2 "\Inbox".
            Dim sharedMatch As Match = sharedRegex.Match(ParentPath)
            Dim bSharedMailboxAccess = False
            If (sharedMatch.Success) Then
                sharedUserName = sharedMatch.Groups(1).ToString()
                Dim sharedParentPath As String = sharedMatch.Groups(2).ToString()

                ' HasAccess is evaluated against the current postoffice and user, so these are set
                ' before the share URI is checked.
                oSecurity.CurrentPostoffice = gPostoffice
                oSecurity.CurrentUser = gUserName

                ' For the parent "\Root-Shares\Mailbox-sales" group 2 is empty, so the check is
                ' made on the shared mailbox root "\".
                If (sharedParentPath = "") Then sharedParentPath = "\"

                Dim shareUri As String = Security.BuildURI(gPostoffice, sharedUserName, sharedParentPath)

                ' Write access ("W") on the share URI is required; without it the request is
                ' denied and nothing is created.
                If (oSecurity.HasAccess(shareUri, "W")) Then
                    ' The Root-Shares\Mailbox-<name> prefix is replaced by a backslash so the path
                    ' is relative to the shared mailbox. That mailbox is then opened with an empty
                    ' password, and the write check above is what permits it.
                    ParentPath = ParentPath.Replace("Root-Shares\Mailbox-" & sharedUserName, "\")
                    bSharedMailboxAccess = CylaTia.Folders.MailFolder.CreateFolder(gPostoffice, sharedUserName, "", ParentPath, Mailbox.RFC3501_EncodeMailbox(FolderName, True), folderClass)
                Else
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                    Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))) & "</ERROR_DESCRIPTION>")
                    Response.Write("</BASEELEMENT>")
                    Exit Sub
                End If

            Else
                ' Outside a share, the folder is created in the signed-in user's own mailbox with
                ' the session password.
                bSharedMailboxAccess = CylaTia.Folders.MailFolder.CreateFolder(gPostoffice, gUserName, gPassword, ParentPath, Mailbox.RFC3501_EncodeMailbox(FolderName, True), folderClass)
            End If
            If (bSharedMailboxAccess) Then
                ' The log records the owning mailbox and the rewritten parent path joined to the
                ' encoded name.
                modLogging.LogAction(3, "FOLDER-CREATE", gPostoffice, sharedUserName, ParentPath & "\" & Mailbox.RFC3501_EncodeMailbox(FolderName, True), 0, 0)
                ' The raw Parent argument is echoed, not the normalised or rewritten path, so the
                ' reply carries the client's own value.
                Response.Write("<PARENTPATH>" & WebRequest.CDATA(MyValue("Parent", Nothing)) & "</PARENTPATH>")
                Response.Write("<NAME>" & WebRequest.CDATA(Mailbox.RFC3501_EncodeMailbox(MyValue("Name", Nothing), False)) & "</NAME>")
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")

                Dim sSyncName As String
                Dim sAuditMsg As String

                sSyncName = ParentPath
                ' A separator is added only when missing, so "\Inbox" and "\Inbox\" both become
                ' "\Inbox\" before the encoded name is appended.
                If (Not sSyncName.EndsWith("\") And Not sSyncName.EndsWith("/")) Then sSyncName = sSyncName & "\"

                sSyncName = sSyncName & Mailbox.RFC3501_EncodeMailbox(FolderName, True)
                sAuditMsg = "WEBMAIL CREATE FOLDER " & sSyncName
                ' The audit entry is filed under the signed-in user, even when the folder was made
                ' in a shared mailbox.
                CylaTia.Administration.modAudit.AuditEntry(30, gPostoffice, gUserName, sAuditMsg, 5, 13)
                Dim oNotify As New CylaTia.Connections.Notify, msg As String
                Dim Result As Integer
                ' The ADD/FLD message is sent for the owning mailbox with flags derived from the
                ' folder class. Success has already been written, so the broadcast result does not
                ' change the reply.
                msg = oNotify.BuildGenericResponseHeader("ADD", "FLD", SelectedUser.Postoffice, sharedUserName, sSyncName, GetFlagsFromFolderClass(folderClass), "")
                Result = oNotify.SendToAllClients(SelectedUser.Postoffice, sharedUserName, sSyncName, "WEBMAIL", msg, msg.Length)

            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FolderCreationFailed]"))) & "</ERROR_DESCRIPTION>")
            End If

        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NoNameProvided]"))) & "</ERROR_DESCRIPTION>")
        End If

        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Deletes all messages in the folder given by Path in SelectedUser's mailbox and returns the
    ''' count removed.
    ''' </summary>
    Public Sub EmptyFolder()
        Response.Write(WebRequest.BaseElement.Header(Cmd))

        Dim oHelper As New CylaTia.Messages.MailMessage
        oHelper.Postoffice = SelectedUser.Postoffice
        oHelper.UserName = SelectedUser.Mailbox
        oHelper.RelativeFolderPath = MyValue("Path", "", SessionValidation.ArgumentShape.FolderPath)

        ' A root path cached in the session from an earlier request is reused. After the delete it
        ' is stored back, so the value the helper ended with is kept for later requests.
        If (Len(Session("POSTOFFICE_ROOT_PATH")) > 0) Then
            oHelper.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        ' The mailbox option decides the flag passed to DeleteMessages, which governs whether
        ' messages go through the deleted-items folder.
        Dim bUseDeletedItemsFolder As Boolean = Options.UseDeletedItemsFolder(oHelper.Postoffice, oHelper.UserName)
        Dim Count As Integer = oHelper.DeleteMessages(bUseDeletedItemsFolder)
        Session("POSTOFFICE_ROOT_PATH") = oHelper.PostofficeRootPath
        oHelper = Nothing

        Response.Write("<RETURNVALUE>" & Count & "</RETURNVALUE>")

        Response.Write("<PATH>" & WebRequest.CDATA(MyValue("Path", "", SessionValidation.ArgumentShape.None)) & "</PATH>")

        ' A count of 0 is reported as a failure, and an already empty folder also gives 0.
        If (Count = 0) Then
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToEmptyFolder]"))) & "</ERROR_DESCRIPTION>")
        End If

        ' Mailbox usage is refreshed with True before the closing tag is written.
        oWebRequest.GetMailboxUsage(True)
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Deletes the folder named by Path, either in a shared mailbox the user may write to or in the
    ''' user's own mailbox. Top-level shared mailboxes are refused.
    ''' </summary>
    Public Sub DeleteFolder()

        Dim Path As String = MyValue("Path", Nothing, SessionValidation.ArgumentShape.FolderPath)
        Path = Replace(Path, "/", "\")

        Response.Write(WebRequest.BaseElement.Header(Cmd))

        ' Same Public-folder rule as in CreateFolder, applied to the path being deleted.
        If (WebPath.IllegalParentPath(Path) _
            Or (WebRequest.PublicFoldersModificationPermitted(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = False _
                    And Regex.IsMatch(Path, "\\Public", RegexOptions.IgnoreCase))) Then

            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))) & "</ERROR_DESCRIPTION>")
            oWebRequest.GetMailboxUsage(True)
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        Dim shareUri As String = ""
        Dim bDeleteSuccessful As Boolean = True

        'Check the path points to the Shared Mailbox on the server
        Dim sharedRegex As New Regex("Root-Shares\\Mailbox-([^\\]+)(\\.+)", RegexOptions.IgnoreCase)
        Dim sharedUserName As String = gUserName
        Dim sharedFolderPath As String = Path
        Dim sharedMatch As Match = sharedRegex.Match(Path)
        Dim bSharedMailboxAccess As Boolean = False
        If (sharedMatch.Success) Then
            sharedUserName = sharedMatch.Groups(1).ToString()
            sharedFolderPath = sharedMatch.Groups(2).ToString()
            oSecurity.CurrentPostoffice = gPostoffice
            oSecurity.CurrentUser = gUserName
            shareUri = Security.BuildURI(gPostoffice, sharedUserName, sharedFolderPath)
            If (oSecurity.HasAccess(shareUri, "W")) Then
                bSharedMailboxAccess = CylaTia.Folders.MailFolder.DeleteFolder(gPostoffice, sharedUserName, "", sharedFolderPath)
                ' The action is logged whether or not DeleteFolder succeeded.
                modLogging.LogAction(3, "FOLDER-DELETE", gPostoffice, sharedUserName, sharedFolderPath, 0, 0)
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))) & "</ERROR_DESCRIPTION>")
                Response.Write("</BASEELEMENT>")
                Exit Sub
            End If
        Else
            ' This catches a bare Root-Shares\Mailbox-<name> path, which would delete the whole
            ' shared mailbox, and answers FolderDeletionFailed.
            Dim sharedRegex2 As New Regex("Root-Shares\\Mailbox-[^\\]+", RegexOptions.IgnoreCase)
            Dim sharedDeleteMatch As Match = sharedRegex2.Match(Path)
            If (sharedDeleteMatch.Success) Then
                'Deleting a Top Level shared Mailbox  - Return a fail
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FolderDeletionFailed]"))) & "</ERROR_DESCRIPTION>")
                Response.Write("</BASEELEMENT>")
                Exit Sub
            End If

            bSharedMailboxAccess = CylaTia.Folders.MailFolder.DeleteFolder(gPostoffice, gUserName, gPassword, Path)
            ' For the user's own mailbox the log names gUserName and the full Path, because the
            ' shared defaults were never overwritten.
            modLogging.LogAction(3, "FOLDER-DELETE", gPostoffice, sharedUserName, sharedFolderPath, 0, 0)
        End If

        ' An empty path reports NoPathProvided. Otherwise the delete result decides between
        ' success and FolderDeletionFailed.
        If (Path.Length > 0) Then

            If (bSharedMailboxAccess) Then
                Response.Write("<PATH>" & WebRequest.CDATA(MyValue("Path", Nothing, SessionValidation.ArgumentShape.None)) & "</PATH>")
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                Dim oNotify As New CylaTia.Connections.Notify, msg As String
                Dim Result As Integer
                ' The DEL/FLD message carries the path inside the owning mailbox; that is the full
                ' Path for the user's own mailbox.
                msg = oNotify.BuildGenericResponseHeader("DEL", "FLD", SelectedUser.Postoffice, sharedUserName, sharedFolderPath, "", "")
                Result = oNotify.SendToAllClients(SelectedUser.Postoffice, sharedUserName, sharedFolderPath, "WEBMAIL", msg, msg.Length)

                Dim sAuditMsg As String
                Dim sFolderName As String = sharedFolderPath

                sAuditMsg = "WEBMAIL DELETE FOLDER deleted " & sFolderName
                CylaTia.Administration.modAudit.AuditEntry(30, gPostoffice, gUserName, sAuditMsg, 5, 5)
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FolderDeletionFailed]"))) & "</ERROR_DESCRIPTION>")
            End If
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NoPathProvided]"))) & "</ERROR_DESCRIPTION>")
        End If

        oWebRequest.GetMailboxUsage(True)
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Renames the folder at Path to the Name argument, with the same share routing as the other
    ''' folder handlers. On success it also returns the new path and whether a share exists for it.
    ''' </summary>
    Public Sub RenameFolder()
        Dim Path As String = MyValue("Path", "", SessionValidation.ArgumentShape.FolderPath)
        Dim NewFolderName As String = MyValue("Name", "", SessionValidation.ArgumentShape.LabelName)
        Path = Replace(Path, "/", "\")
        NewFolderName = Replace(NewFolderName, "/", "\")

        Response.Write(WebRequest.BaseElement.Header(Cmd))
        ' Unlike the other handlers, this order tests illegal paths before checking for an empty
        ' path. The empty-argument errors come later.
        If (WebPath.IllegalParentPath(Path) _
            Or WebPath.IllegalParentPath(NewFolderName) _
            Or (WebRequest.PublicFoldersModificationPermitted(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = False _
                And Regex.IsMatch(Path, "\\Public", RegexOptions.IgnoreCase))) Then
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        If (Path.Length > 0) Then

            'Check the path points to the Shared Mailbox on the server
            If (NewFolderName.Length > 0) Then
                Dim folderPath As String = Path
                ' One leading backslash is dropped for the share lookup; "\Inbox\Old" becomes
                ' "Inbox\Old".
                If (Left(folderPath, 1) = "\") Then
                    folderPath = Mid(folderPath, 2)
                End If
                oSecurity.CurrentPostoffice = gPostoffice
                oSecurity.CurrentUser = gUserName

                Dim bSharedMailboxAccess As Boolean = False
                Dim shareUri As String = ""
                Dim bRenameSuccessful As Boolean = True
                Dim sharedRegex As New Regex("Root-Shares\\Mailbox-([^\\]+)(\\.+)", RegexOptions.IgnoreCase)
                Dim sharedMatch As Match = sharedRegex.Match(Path)
                Dim sharedUserName = gUserName
                Dim sharedFolderPath = Path
                If (sharedMatch.Success) Then
                    sharedUserName = sharedMatch.Groups(1).ToString()
                    sharedFolderPath = sharedMatch.Groups(2).ToString()
                    shareUri = Security.BuildURI(gPostoffice, sharedUserName, sharedFolderPath)
                    If (oSecurity.HasAccess(shareUri, "W")) Then
                        bSharedMailboxAccess = CylaTia.Folders.MailFolder.RenameFolder(gPostoffice, sharedUserName, "", sharedFolderPath, Mailbox.RFC3501_EncodeMailbox(NewFolderName, True))
                    Else
                        Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                        Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))) & "</ERROR_DESCRIPTION>")
                        Response.Write("</BASEELEMENT>")
                        Exit Sub
                    End If
                Else
                    'Disallow renaming of the shared mailbox folder
                    Dim sharedRegex2 As New Regex("Root-Shares\\Mailbox-[^\\]+", RegexOptions.IgnoreCase)
                    Dim sharedRegexMatch As Match = sharedRegex2.Match(Path)
                    If (sharedRegexMatch.Success) Then
                        Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                        Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FolderRenameFailed]"))) & "</ERROR_DESCRIPTION>")
                        Response.Write("</BASEELEMENT>")
                        Exit Sub
                    End If

                    ' In the user's own mailbox, any share on the old path is removed before the
                    ' rename is tried. It stays removed if the rename fails.
                    oSecurity.RemoveShare(folderPath, True)
                    bSharedMailboxAccess = CylaTia.Folders.MailFolder.RenameFolder(gPostoffice, gUserName, gPassword, Path, Mailbox.RFC3501_EncodeMailbox(NewFolderName, True))
                End If
                If (bSharedMailboxAccess) Then

                    ' The reply echoes the raw Path argument, plus the new name both encoded with
                    ' False and exactly as sent.
                    Response.Write("<OLD_PATH>" & WebRequest.CDATA(MyValue("Path", Nothing, SessionValidation.ArgumentShape.None)) & "</OLD_PATH>")
                    Response.Write("<NEW_PHYSICAL_FOLDER_NAME>" & WebRequest.CDATA(Mailbox.RFC3501_EncodeMailbox(MyValue("Name", Nothing), False)) & "</NEW_PHYSICAL_FOLDER_NAME>")
                    Response.Write("<NEW_FOLDER_NAME>" & WebRequest.CDATA(MyValue("Name", Nothing)) & "</NEW_FOLDER_NAME>")

                    ' InStrRev finds the last backslash and Left keeps it. For "\Inbox\Old"
                    ' SlashPos is 7 and the parent is "\Inbox\", so the relative path becomes
                    ' "\Inbox\" + NewFolderName. With no backslash SlashPos is 0 and the parent is
                    ' empty.
                    Dim SlashPos As Integer = InStrRev(Path, "\", -1, CompareMethod.Text)
                    Dim ParentRelativePath As String = Left(Path, SlashPos)
                    Dim ParentDecodedRelativePath As String = Mailbox.RFC3501_DecodeMailbox(ParentRelativePath)

                    Response.Write("<RELATIVE_FOLDER_PATH>" & WebRequest.CDATA(ParentDecodedRelativePath & NewFolderName) & "</RELATIVE_FOLDER_PATH>")

                    oSecurity.CurrentPostoffice = gPostoffice
                    oSecurity.CurrentUser = gUserName

                    ' The share lookup uses the undecoded parent plus the encoded new name,
                    ' matching how folders are stored. SHARE_STATUS is 1 if a share already exists
                    ' at that path.
                    Dim sFolderName = ParentRelativePath & Mailbox.RFC3501_EncodeMailbox(NewFolderName, True)
                    If (oSecurity.ShareExists(sFolderName)) Then
                        Response.Write("<SHARE_STATUS>1</SHARE_STATUS>")
                    Else
                        Response.Write("<SHARE_STATUS>0</SHARE_STATUS>")
                    End If

                    Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                    Dim oNotify As New CylaTia.Connections.Notify, msg As String
                    Dim Result As Integer
                    ' The MOD/FLD message carries both the old path inside the owning mailbox and
                    ' the new stored path.
                    msg = oNotify.BuildGenericResponseHeader("MOD", "FLD", SelectedUser.Postoffice, sharedUserName, sharedFolderPath, sFolderName, "")
                    Result = oNotify.SendToAllClients(SelectedUser.Postoffice, sharedUserName, sharedFolderPath, "WEBMAIL", msg, msg.Length)
                Else
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                    Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FolderRenameFailed]"))) & "</ERROR_DESCRIPTION>")
                End If
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NoNameProvided]"))) & "</ERROR_DESCRIPTION>")
            End If
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & (WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NoPathProvided]"))) & "</ERROR_DESCRIPTION>")
        End If

        Response.Write("</BASEELEMENT>")

    End Sub


    ''' <summary>
    ''' Lists SyncML devices for the signed-in mailbox. Each row's DEVICE, DISPLAY and DESCRIPTION
    ''' become one ITEM. RETURNVALUE is 1 even when ListDevices returns Nothing and no items are
    ''' written.
    ''' </summary>
    Public Sub ListSyncMLDevices()
        Dim o As New CylaTia.Administration.SyncML

        o.Postoffice = gPostoffice
        o.MailboxName = gUserName

        Dim oData As DataView
        oData = o.ListDevices("")

        Response.Write(WebRequest.BaseElement.Header(Cmd))
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")

        If (Not oData Is Nothing) Then
            For Each r As DataRow In oData.Table.Rows
                Response.Write("<ITEM>")
                Response.Write("<DEVICE>" & WebRequest.CDATA(r("DEVICE")) & "</DEVICE>")
                Response.Write("<DISPLAY>" & WebRequest.CDATA(r("DISPLAY")) & "</DISPLAY>")
                Response.Write("<DESCRIPTION>" & WebRequest.CDATA(r("DESCRIPTION")) & "</DESCRIPTION>")
                Response.Write("</ITEM>")

            Next
        End If


        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Same reply shape as ListSyncMLDevices, filled from the EAS device list of the signed-in
    ''' mailbox.
    ''' </summary>
    Public Sub ListEASDevices()
        Dim o As New CylaTia.Administration.EAS

        o.Postoffice = gPostoffice
        o.MailboxName = gUserName

        Dim oData As DataView
        oData = o.ListDevices("")

        Response.Write(WebRequest.BaseElement.Header(Cmd))
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")

        If (Not oData Is Nothing) Then
            For Each r As DataRow In oData.Table.Rows
                Response.Write("<ITEM>")
                Response.Write("<DEVICE>" & WebRequest.CDATA(r("DEVICE")) & "</DEVICE>")
                Response.Write("<DISPLAY>" & WebRequest.CDATA(r("DISPLAY")) & "</DISPLAY>")
                Response.Write("<DESCRIPTION>" & WebRequest.CDATA(r("DESCRIPTION")) & "</DESCRIPTION>")
                Response.Write("</ITEM>")

            Next
        End If


        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Lists the signed-in user's shares. A Type argument of "1" sets the second GetShares argument
    ''' to True; any other value, or none, sets it to False.
    ''' </summary>
    Public Sub ListShares(Optional ByVal bExcludeICS As Boolean = True)
        Dim sShareType As String = MyValue("Type", Nothing)

        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gUserName

        Dim oData As DataView
        oData = oSecurity.GetShares("", sShareType = "1")

        Response.Write(WebRequest.BaseElement.Header(Cmd))
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")

        Dim bIsShare As Boolean

        Dim sShare As String = ""

        If (Not oData Is Nothing) Then

            For Each r As DataRow In oData.Table.Rows
                sShare = r("RESOURCE")
                bIsShare = True
                ' When bExcludeICS is set, resources whose last four characters are ".ics", in any
                ' case, are left out; "Team.ICS" is excluded.
                If (bExcludeICS AndAlso Right(sShare, 4).ToLowerInvariant = ".ics") Then bIsShare = False
                ' Any resource containing ".." is left out of the list.
                If (InStr(sShare, "..") > 0) Then bIsShare = False

                If (bIsShare) Then
                    Response.Write("<ITEM>")
                    ' RESOURCE keeps the stored name and DISPLAY shows it decoded with
                    ' RFC3501_DecodeMailbox.
                    Response.Write("<RESOURCE>" & WebRequest.CDATA(sShare) & "</RESOURCE>")
                    Response.Write("<DISPLAY>" & WebRequest.CDATA(Mailbox.RFC3501_DecodeMailbox(sShare)) & "</DISPLAY>")
                    Response.Write("<DESCRIPTION>" & WebRequest.CDATA(r("DESCRIPTION")) & "</DESCRIPTION>")
                    Response.Write("</ITEM>")
                End If
            Next
        End If
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Lists only shares whose resource ends in ".ics", in any case, using the same Type rule and
    ''' item shape as ListShares. It has no ".." filter.
    ''' </summary>
    Public Sub ListCalendarShares()
        Dim sShareType As String = MyValue("Type", Nothing)
        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gUserName

        Dim oData As DataView
        oData = oSecurity.GetShares("", sShareType = "1")

        Response.Write(WebRequest.BaseElement.Header(Cmd))
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")

        Dim sShare As String = ""

        If (Not oData Is Nothing) Then

            For Each r As DataRow In oData.Table.Rows
                sShare = r("RESOURCE")
                If (Right(sShare, 4).ToLowerInvariant = ".ics") Then

                    Response.Write("<ITEM>")
                    Response.Write("<RESOURCE>" & WebRequest.CDATA(sShare) & "</RESOURCE>")
                    Response.Write("<DISPLAY>" & WebRequest.CDATA(Mailbox.RFC3501_DecodeMailbox(sShare)) & "</DISPLAY>")
                    Response.Write("<DESCRIPTION>" & WebRequest.CDATA(r("DESCRIPTION")) & "</DESCRIPTION>")
                    Response.Write("</ITEM>")

                End If
            Next
        End If
        Response.Write("</BASEELEMENT>")

    End Sub

End Class
End Namespace
