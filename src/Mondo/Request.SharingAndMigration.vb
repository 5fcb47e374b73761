' Sharing, device-cache, mailbox-migration and log-off commands for the Request page. Each handler
' reads its request arguments through MyValue and acts on the signed-in user's postoffice and
' mailbox (gPostoffice, gUserName). It then writes one XML result block: BaseElement.Header, some
' child elements, a RETURNVALUE, and a closing </BASEELEMENT>. The folder-sharing handlers first
' point the shared oSecurity object at the current postoffice and user, and address shared folders
' with keys of the form "SF:postoffice/user/path". The migration handlers load a fresh
' MigrationQueue from storage on every call, so no queue state is kept between requests.
Imports System.Text.RegularExpressions, CylaTia.Clients.WebMail.Mondo.WebRequest
Imports CylaTia.Administration
Imports CylaTia.Folders
Imports System.Net.Mail
Imports CylaTia.MIME
Imports System.IO
Imports CylaTia.Indexing
Imports ARPDEV.Core.Common.Utils
Imports ARPDEV.Core.Helper.Security
Imports CylaTia.ContentConverters
Imports CylaTia.CoreProviders
Imports CylaTia.Core
Imports System.Text
Imports CylaTia.MailboxHandlers
Imports CylaTia.MailboxSearching
Imports CylaTia.Migration
Imports CylaTia.Utilities
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports CylaTia.Clients.Converters
Imports ARPDEV.Core.Helper
Imports System.Web

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

    'Generic declaractions, many of these used by most sub-procedures.


    Public Sub RevokeAccess()
        'Revokes access to the specified folder
        Dim sMailbox As String = MyValue("ME_MAILBOX_NAME", Nothing, SessionValidation.ArgumentShape.Any)
        Dim sAccess As String = MyValue("ME_ACCESS", Nothing, SessionValidation.ArgumentShape.Any)

        Dim sFolderPath As String = RelativeFolderPath
        Dim sSharedFolder As String
        ' oSecurity is shared by the page, so its current postoffice and user are set here, before
        ' any share call, to make the removal act on this user's shares.
        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gUserName

        ' The key is built with "/" separators and without a leading one, as GrantAccess stores
        ' it, so "\Inbox\Work" is "SF:po/user/Inbox/Work". Only one leading separator is stripped.
        If sFolderPath <> "" Then
            sFolderPath = Replace(sFolderPath, "\", "/")
            If Left(sFolderPath, 1) = "/" Then
                sFolderPath = Mid(sFolderPath, 2)
            End If
        End If

        ' The header goes out before the removal runs. The response reports True whatever
        ' RemoveAccess does, and echoes the normalised path as RESOURCE.
        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
        sSharedFolder = "SF:" & gPostoffice & "/" & gUserName & "/" & sFolderPath

        oSecurity.RemoveAccess(sSharedFolder, sMailbox)

        Response.Write("<RETURNVALUE>" & True & "</RETURNVALUE>")
        Response.Write("<RESOURCE>" & CDATA(sFolderPath) & "</RESOURCE>")
        Response.Write("</BASEELEMENT>")

    End Sub


    ''' <summary>
    ''' The grantee is named by ME_ACE. EVERYONE and ANONYMOUS map to placeholder mailbox names and
    ''' skip every mailbox check. Any other grantee comes from ME_MAILBOX_NAME and must resolve to
    ''' an existing local mailbox.
    ''' </summary>
    Public Sub GrantAccess()
        'Grants access to the specified folder
        Dim sFolderPath As String = RelativeFolderPath
        Dim sUsername As String = MyValue("ME_ACE", Nothing, SessionValidation.ArgumentShape.Any)
        Dim sMailbox As String
        Dim sQueryFile As String
        Dim sSharedFolder As String
        Dim sAccess As String
        Dim iResult As Long
        ' iResult starts at 1 and only changes when an address lookup fails to yield a mailbox or
        ' when GetMailbox runs, so a plain local name goes straight to the GetMailbox check.
        iResult = 1
        sAccess = MyValue("ME_ACCESS", Nothing, SessionValidation.ArgumentShape.Any)


        ' Any path containing ".." is refused with a bare False result, before any grantee lookup
        ' or share change.
        If InStr(sFolderPath, "..") > 0 Then
            Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
            Response.Write("<RETURNVALUE>" & False & "</RETURNVALUE>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        If sUsername = "EVERYONE" Then
            sMailbox = "{$EVERYONE}"
        Else
            If sUsername = "ANONYMOUS" Then
                sMailbox = "{$ANONYMOUS}"
            Else
                'If the user is being shared with a remote address (otherwise local)
                'Then we'll need to determine the mailbox identified by the alias.
                sMailbox = MyValue("ME_MAILBOX_NAME", Nothing, SessionValidation.ArgumentShape.Any)
                ' A value containing "@" is treated as an SMTP address and looked up in the
                ' postoffice's address map to find the local mailbox it points to.
                If InStr(1, sMailbox, "@") > 0 Then
                    Using oAliases As New AddressMap
                        oAliases.Account = gPostoffice
                        oAliases.SourceAddress = "[SMTP:" & sMailbox & "]"
                        oAliases.DestinationAddress = ""
                        oAliases.Status = -1
                        oAliases.Scope = ""

                        ' Only a lookup returning 1 is examined. Group 1 of the pattern match on
                        ' the destination address becomes the mailbox name, and no match sets
                        ' iResult to 0. If the lookup does not return 1, the raw address is left
                        ' as the mailbox name for GetMailbox to test.
                        If oAliases.GetAddressMap() = 1 Then
                            Dim gRegExMatch As Match
                            Dim gRegEx As New Regex("[SF:[^/]*/([^\]]*)]")
                            gRegExMatch = gRegEx.Match(oAliases.DestinationAddress)
                            If gRegExMatch.Success Then
                                sMailbox = gRegExMatch.Groups(1).ToString()
                            Else
                                iResult = 0
                            End If
                        End If
                    End Using
                End If

                If iResult = 1 Then
                    ' The -1 and empty values are set before GetMailbox runs. iResult takes its
                    ' return value, and only 1 counts as found in the check below.
                    Using oMailbox As New Mailbox
                        oMailbox.Postoffice = gPostoffice
                        oMailbox.Mailbox = sMailbox
                        oMailbox.Size = -1
                        oMailbox.Limit = -1
                        oMailbox.RedirectStatus = -1
                        oMailbox.RedirectAddress = ""
                        oMailbox.Status = 1
                        iResult = oMailbox.GetMailbox()
                    End Using
                End If


                'The user to grant access to must be a local user.
                'Ensure the user exists, is not the user issuing the request
                If iResult <> 1 Or sMailbox.ToUpperInvariant() = gUserName.ToUpperInvariant Then
                    Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
                    Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-TheMailboxSpecifiedIsIncorrect]", True)) & "</ERROR_DESCRIPTION>")
                    Response.Write("<RETURNVALUE>" & False & "</RETURNVALUE>")
                    Response.Write("</BASEELEMENT>")
                    Exit Sub
                End If
            End If
        End If


        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gUserName


        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))

        ' Share the root directory
        If sFolderPath <> "" Then
            sFolderPath = Replace(sFolderPath, "\", "/")

            ' The leading separator is stripped except when the path is exactly "/", so "\Inbox"
            ' shares "Inbox" while a lone "\" stays "/". The SF key is then built from the
            ' stripped form.
            If Left(sFolderPath, 1) = "/" And sFolderPath <> "/" Then
                sFolderPath = Mid(sFolderPath, 2)
            End If

            ' The share entry is added before the access entry. Its Boolean result is not checked,
            ' so an existing share does not stop SetAccess.
            oSecurity.AddShare(sFolderPath, "")
            sSharedFolder = "SF:" & gPostoffice & "/" & gUserName & "/" & sFolderPath
            ' The grantee key is upper-cased, for example postoffice "po1" and mailbox "bob" give
            ' "PO1/BOB". Placeholders such as {$EVERYONE} are upper-cased the same way.
            sQueryFile = gPostoffice.ToUpperInvariant() & "/" & sMailbox.ToUpperInvariant

            If sMailbox <> "" Then
                'Failure here can be avoided if an invalid share is removed before growing the tree (adding an ACE).  that said, its not treated as a major error.
                If UCase(sAccess) = "FULL" Then
                    oSecurity.SetAccess(sSharedFolder, sQueryFile, "F")
                Else
                    oSecurity.SetAccess(sSharedFolder, sQueryFile, "R")
                End If
            End If
        End If


        Response.Write("<RETURNVALUE>" & True & "</RETURNVALUE>")
        ' RESOURCE echoes the request's original RelativeFolderPath with only backslashes swapped,
        ' so it may still carry the leading "/" that was stripped for the key.
        Response.Write("<RESOURCE>" & CDATA(Replace(Me.RelativeFolderPath, "\", "/")) & "</RESOURCE>")
        Response.Write("</BASEELEMENT>")
    End Sub


    Public Sub AddShare()
        ' Without the WebMail shares licence, nothing is written and the request is handed to
        ' Redirect.
        If Licensing.IsFeatureLicensed(CylaTia.LicensingOptions.WebMail_Shares) Then


            Dim iResult As Boolean
            Dim oDataView As DataView
            Dim iShareIndex As Integer
            Dim sPath, sDescription As String
            sPath = MyValue("Resource", Nothing, SessionValidation.ArgumentShape.Any)
            sPath = Replace(sPath, "\", "/")
            sDescription = MyValue("Description", Nothing, SessionValidation.ArgumentShape.Any)
            sDescription = Replace(sDescription, "\", "/")

            oSecurity.CurrentPostoffice = gPostoffice
            oSecurity.CurrentUser = gUserName

            ' AddShare's Boolean result alone decides between the success block and the "may
            ' already be shared out" error.
            iResult = oSecurity.AddShare(sPath, "")

            'Lookup the res index
            oDataView = oSecurity.GetShares("", False)
            ' The reported index is the position of the last row in the share list read back after
            ' the add. An empty list gives -1.
            iShareIndex = oDataView.Count - 1

            Dim FolderPath As String = ""
            FolderPath = MyValue("Resource", Nothing, SessionValidation.ArgumentShape.Any)

            Response.Write(BaseElement.Header(Cmd, "RESULT", ""))

            Response.Write("<FOLDER_PATH>" & CDATA(FolderPath) & "</FOLDER_PATH>")

            If iResult Then
                Response.Write("<RETURNVALUE>" & True & "</RETURNVALUE>")
                Response.Write("<RESOURCE_INDEX>" & iShareIndex & "</RESOURCE_INDEX>")
            Else
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-TheResourceMayAlreadyBeSharedOut]", True)) & "</ERROR_DESCRIPTION>")
                Response.Write("<RETURNVALUE>" & False & "</RETURNVALUE>")
            End If

            Response.Write("</BASEELEMENT>")

        Else
            Me.Redirect()
        End If
    End Sub

    ''' <summary>
    ''' Builds the inner XML for the migration status response. EXISTS is 1 or 0. When no operation
    ''' is queued for this postoffice and mailbox, nothing else is added.
    ''' </summary>
    Private Function GetMailboxMigrationStatus() As String
        Dim oMigrationQueue As New MigrationQueue
        oMigrationQueue.LoadFromStorage()
        Dim oMigration As MailboxMigrationOperation = oMigrationQueue.FindMigrationOperation(Me.gPostoffice, Me.gUserName)

        Dim sb = New StringBuilder()
        sb.Append("<EXISTS>" & IIf(oMigration IsNot Nothing, 1, 0) & "</EXISTS>")

        If oMigration IsNot Nothing Then
            sb.Append("<STATUS>" & CDATA(oMigration.Status.ToString()) & "</STATUS>")
            sb.Append("<HASFAILURE>" & IIf(oMigration.HasFailure, "1", "0") & "</HASFAILURE>")
            ' Connection details, including USERNAME, are written only when the operation carries
            ' a strategy. The SSL flag is written as "1" or "0".
            If oMigration.OperationMigrationStrategy IsNot Nothing Then
                sb.Append("<USERNAME>" & CDATA(oMigration.Username) & "</USERNAME>")
                Dim oStrategy As IMAPMigrationStrategy = oMigration.OperationMigrationStrategy
                sb.Append("<PORT>" & CDATA(oMigration.OperationMigrationStrategy.Port.ToString()) & "</PORT>")
                sb.Append("<REMOTESERVERADDRESS>" & CDATA(oMigration.OperationMigrationStrategy.RemoteServerAddress) & "</REMOTESERVERADDRESS>")
                sb.Append("<REMOTEADDRESSBOOKSERVERADDRESS>" & CDATA(oMigration.OperationMigrationStrategy.RemoteAddressBookServerAddress) & "</REMOTEADDRESSBOOKSERVERADDRESS>")
                sb.Append("<REMOTECALENDARSERVERADDRESS>" & CDATA(oMigration.OperationMigrationStrategy.RemoteCalendarServerAddress) & "</REMOTECALENDARSERVERADDRESS>")
                sb.Append("<USESSL>" & CDATA(CStr(IIf(oMigration.OperationMigrationStrategy.UseSSL, "1", "0"))) & "</USESSL>")
                oStrategy = Nothing
            End If

            If oMigration.HasFailure Then
                ' If reading the failure message throws, the error is swallowed and the
                ' FAILUREMESSAGE element is simply left out.
                Try
                    sb.Append("<FAILUREMESSAGE>" & CDATA((oMigration.FailureMessage)) & "</FAILUREMESSAGE>")
                Catch ex As Exception

                End Try
            End If
            ' Progress is formatted as a whole percentage in the current culture, so a Progress of
            ' 0.42 is written as 42 with that culture's percent sign.
            sb.Append("<PROGRESS>" & CDATA((String.Format("{0:p0}", oMigration.Progress))) & "</PROGRESS>")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' RETURNVALUE is always True here; whether a migration exists is carried by the EXISTS element
    ''' inside the status block.
    ''' </summary>
    Private Sub mailboxMigrationStatus()

        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
        Response.Write(GetMailboxMigrationStatus())
        Response.Write("<RETURNVALUE>True</RETURNVALUE>")
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' A new operation is built with only this user's postoffice, mailbox and status None set, and
    ''' CancelMigration receives it. Unlike the other handlers, RETURNVALUE is numeric: 1 if the
    ''' call returned, 0 if it threw.
    ''' </summary>
    Private Sub cancelMigration()

        Dim rc As Integer

        Dim oMigrationQueue As New MigrationQueue
        oMigrationQueue.LoadFromStorage()

        Dim oDummy As New MailboxMigrationOperation
        oDummy.Postoffice = Me.gPostoffice
        oDummy.Mailbox = Me.gUserName
        oDummy.Status = CylaTia.Migration.MigrationStatus.None

        rc = 1
        Try
            oMigrationQueue.CancelMigration(oDummy)
        Catch ex As Exception
            rc = 0
        End Try

        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
        Response.Write("<RETURNVALUE>" & rc & "</RETURNVALUE>")
        Response.Write("</BASEELEMENT>")
    End Sub

    Private Sub startMailboxMigration()
        Dim sRemoteServerAddress As String = MyValue("ServerAddress", Nothing, SessionValidation.ArgumentShape.Any)
        Dim sRemoteAddressBookServerAddress As String = MyValue("AddressBookServerAddress", Nothing, SessionValidation.ArgumentShape.Any)
        Dim sRemoteCalendarServerAddress As String = MyValue("CalendarServerAddress", Nothing, SessionValidation.ArgumentShape.Any)
        Dim sRemoteServerPort As String = MyValue("Port", Nothing, SessionValidation.ArgumentShape.Any)

        Dim nPort As Integer = 143
        ' Integer.TryParse overwrites nPort with 0 on failure, so the 143 default does not survive
        ' a missing or non-numeric Port. The check below restores it.
        Integer.TryParse(sRemoteServerPort, nPort)

        Dim bUseSSL = False

        ' Only the exact strings "true" and "1" turn SSL on; "True" or "yes" leave it off.
        If MyValue("UseSSL", Nothing, SessionValidation.ArgumentShape.Any) = "true" Or MyValue("UseSSL", Nothing, SessionValidation.ArgumentShape.Any) = "1" Then
            bUseSSL = True
        End If

        Dim oMigrationQueue As New MigrationQueue
        oMigrationQueue.LoadFromStorage()


        ' The operation is keyed to the signed-in user's postoffice and mailbox. The source
        ' account's user name and password come from the request and are stored on the operation.
        Dim oMBOp As New MailboxMigrationOperation
        oMBOp.Postoffice = Me.gPostoffice
        oMBOp.Mailbox = Me.gUserName
        oMBOp.Username = MyValue("SourceUserName", Nothing, SessionValidation.ArgumentShape.Any)
        oMBOp.Password = MyValue("SourcePassword", Nothing, SessionValidation.ArgumentShape.Any)

        Dim oStrategy As New IMAPMigrationStrategy
        With oStrategy
            .Port = nPort
            .RemoteServerAddress = sRemoteServerAddress
            .UseSSL = bUseSSL
            .RemoteAddressBookServerAddress = sRemoteAddressBookServerAddress
            .RemoteCalendarServerAddress = sRemoteCalendarServerAddress
        End With

        ' Catches both a failed parse and a non-positive number: "abc" parses to 0 and "-5" stays
        ' -5, and both become 143.
        If oStrategy.Port <= 0 Then
            oStrategy.Port = 143
        End If

        oMBOp.OperationMigrationStrategy = oStrategy
        oMigrationQueue.QueueMailboxForMigration(oMBOp)

        ' The response reports True once QueueMailboxForMigration returns; nothing here checks
        ' whether queueing succeeded.
        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
        Response.Write("<RETURNVALUE>" & CBool(1) & "</RETURNVALUE>")
        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub RemoveSyncMLCache()
        Dim bResult As Boolean
        Dim sDeviceId As String = MyValue("DeviceID", Nothing, SessionValidation.ArgumentShape.Any)

        Dim oSync As New SyncML()
        oSync.Postoffice = Me.gPostoffice
        oSync.MailboxName = Me.gUserName
        oSync.DeviceID = sDeviceId
        ' Only a return value of 1 from DeleteCache counts as success.
        bResult = (oSync.DeleteCache() = 1)


        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))

        If bResult Then
            Response.Write("<RETURNVALUE>" & True & "</RETURNVALUE>")
            ' FOLDER_PATH echoes the Resource argument, which plays no part in the cache deletion
            ' itself.
            Response.Write("<FOLDER_PATH>" & CDATA(MyValue("Resource", Nothing, SessionValidation.ArgumentShape.Any)) & "</FOLDER_PATH>")
        Else
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-TheResourceShareCouldNotBeRemoved]", True)) & "</ERROR_DESCRIPTION>")
            Response.Write("<RETURNVALUE>" & False & "</RETURNVALUE>")
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub RemoveEASCache()
        Dim bResult As Boolean
        Dim sDeviceId As String = MyValue("DeviceID", Nothing, SessionValidation.ArgumentShape.Any)

        Dim oEAS As New EAS()
        oEAS.Postoffice = Me.gPostoffice
        oEAS.MailboxName = Me.gUserName
        oEAS.DeviceID = sDeviceId
        ' As with the SyncML cache, success means DeleteDeviceCache returned exactly 1. The
        ' failure text reuses the share-removal message token.
        bResult = (oEAS.DeleteDeviceCache() = 1)

        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))

        If bResult Then
            Response.Write("<RETURNVALUE>" & True & "</RETURNVALUE>")
            Response.Write("<FOLDER_PATH>" & CDATA(MyValue("Resource", Nothing, SessionValidation.ArgumentShape.Any)) & "</FOLDER_PATH>")
        Else
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-TheResourceShareCouldNotBeRemoved]", True)) & "</ERROR_DESCRIPTION>")
            Response.Write("<RETURNVALUE>" & False & "</RETURNVALUE>")
        End If

        Response.Write("</BASEELEMENT>")

    End Sub

    Public Sub RemoveShare()
        Dim bRemoveACLs As Boolean
        Dim bResult As Boolean
        Dim sPath As String
        ' ACL entries are removed along with the share only when RemoveACLs is exactly "1"; any
        ' other value keeps them.
        bRemoveACLs = (MyValue("RemoveACLs", Nothing, SessionValidation.ArgumentShape.Any) = "1")
        sPath = Replace(MyValue("Resource", Nothing, SessionValidation.ArgumentShape.Any), "\", "/")

        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gUserName

        bResult = oSecurity.RemoveShare(sPath, bRemoveACLs)

        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))

        If bResult Then
            Response.Write("<RETURNVALUE>" & True & "</RETURNVALUE>")
            Response.Write("<FOLDER_PATH>" & CDATA(MyValue("Resource", Nothing, SessionValidation.ArgumentShape.Any)) & "</FOLDER_PATH>")
        Else
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-TheResourceShareCouldNotBeRemoved]", True)) & "</ERROR_DESCRIPTION>")
            Response.Write("<RETURNVALUE>" & False & "</RETURNVALUE>")
        End If
        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub LogOff()


        'obsolete cookie user context
        Cache.Remove(Session.SessionID)

        Dim ck As HttpCookie = Nothing

        ' The "CylaTia-SessionId" cookie is overwritten with an empty value that expires a year
        ' from now, so the browser keeps an empty value rather than dropping the cookie.
        ck = New HttpCookie("CylaTia-SessionId")
        ck.Value = ""
        ck.Expires = DateAdd(DateInterval.Year, 1, Now)
        Response.Cookies.Add(ck)

        ' The session cookie named in the application setting is blanked and dated 20 months in
        ' the past, so the browser discards it.
        Response.Cookies(Application("SessionCookieName")).Value = String.Empty
        Response.Cookies(Application("SessionCookieName")).Expires = DateTime.Now.AddMonths(-20)

        WebSecurityTokenRepository.ClearPeristentLogin(Me.Context, True)

        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))
        ' The ClearDeletedOnLogOff option is read only if the session does not already hold it,
        ' and the value is then kept in the session. This has to happen before the session values
        ' are blanked below.
        If IsNothing(Session("ClearDeletedOnLogOff")) Then Session("ClearDeletedOnLogOff") = _
            SystemOption.GetSystemOption("2", SelectedUser.Postoffice & "/" & SelectedUser.Mailbox, "WebMail-ClearDeletedOnLogOff", "", "", Nothing)

        ' When the option is "1", Deleted Items is emptied through the shared EmptyFolder call
        ' using the user's password. This runs before AUTH_PASSWORD and the other session values
        ' are cleared.
        If Session("ClearDeletedOnLogOff") = "1" Then
            Dim oFolder As New MailFolder()
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oFolder.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            MailFolder.EmptyFolder(SelectedUser.Postoffice, SelectedUser.Mailbox, gPassword, "\Deleted Items")
            oFolder = Nothing
        End If

        ' The authentication and postoffice values are blanked explicitly before the session is
        ' abandoned and cleared, so later reads in this request see empty strings.
        Session("AUTH_PASSWORD") = ""
        Session("AUTH_RIGHTS") = ""
        Session("AUTH_ACCOUNT") = ""
        Session("POSTOFFICE") = ""
        Session("POSTOFFICE_ROOT_PATH") = ""
        Session("SharedCals") = ""

        Response.Write("</BASEELEMENT>")

        Session.Abandon()
        Session.Clear()
        Session.RemoveAll()
    End Sub

    Public Sub QuickReply()
        ' A quick reply is the normal send path, given the text of the Reply argument.
        SendMessage(MyValue("Reply", Nothing, SessionValidation.ArgumentShape.Any))
    End Sub

    Public Function SearchChat_JSON(ByVal Postoffice As String, ByVal Mailbox As String, ByVal SearchFieldsTabDelimited As String, ByVal Query As String, ByVal MaxRecords As Integer, ByVal SearchOrder As String, Optional ByVal sFolderRestriction As String = "") As String
        Dim result As String = "{}"

        Return result
    End Function

    ''' <summary>
    ''' Creates a fresh ItemPathDetailsBase and lets its ParseResource fill it from the URI,
    ''' mailbox, postoffice and default folder.
    ''' </summary>
    Public Function GetFolder(ByVal sURI As String, ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sDefaultFolder As String) As ItemPathDetailsBase
        Dim oItemDetails As New ItemPathDetailsBase
        oItemDetails.ParseResource(sURI, sMailbox, sPostoffice, sDefaultFolder)

        Return oItemDetails
    End Function


End Class

End Namespace
