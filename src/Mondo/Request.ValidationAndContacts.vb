' Partial page handlers that each answer one web-mail command by writing an XML BASEELEMENT
' straight to the page response, with the command name taken from the "Cmd" argument. One handler
' checks that a file exists inside the user's physical store folder, with a path guard beside it.
' Another checks that a message uid can be selected in an inbox-style store folder, and another
' writes a standard failure result. The contact handler validates input and access, then saves
' either to the user's own directory entry or to a contacts store folder, notifies connected
' clients and reports the outcome. They share the page's selected user, the global postoffice and
' user name, session login values and the relative folder path.
Imports System.XML, CylaTia.Clients.WebMail.Mondo.WebRequest
Imports CylaTia.MailboxContact
Imports System.Security.Cryptography
Imports CylaTia.Web
Imports CylaTia.Administration
Imports CylaTia.MIME


Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page




    ''' <summary>
    ''' Writes a RESULT element describing one file in the current relative store folder: name,
    ''' formatted size, raw byte count and last write time when it exists, otherwise a 0 return
    ''' value with a reason.
    ''' </summary>
    Private Function ProcessValidateFile(ByVal sItemId As String) As Integer

        Dim Response As String = ""
        Dim sPhysicalPath As String = ""
        Dim oMessages As New Messages.MailMessages

        Dim oFileSystemFolders As New StoreFolders

        ' The physical folder is resolved from RelativeFolderPath for the global user and
        ' postoffice, and the item id is appended to it as a file name.
        sPhysicalPath = oFileSystemFolders.GetPhysicalPath(RelativeFolderPath, gUserName, gPostoffice)

        ' The opening element is written before any checks, so every later branch only adds child
        ' elements to it.
        Me.Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any)), "RESULT", ""))

        If System.IO.Directory.Exists(sPhysicalPath) Then
            ' IsInsideFolder runs before File.Exists, so an item id that climbs out of the folder,
            ' such as "..\other.txt", reports "does not exist" without the file system being asked
            ' about the target.
            If IsInsideFolder(sPhysicalPath, sPhysicalPath & "\" & sItemId) AndAlso System.IO.File.Exists(sPhysicalPath & "\" & sItemId) = True Then
                Dim info As New System.IO.FileInfo(sPhysicalPath & "\" & sItemId)
                Me.Response.Write("<RETURNVALUE>1</RETURNVALUE>")
                Me.Response.Write("<NAME>" & WebRequest.CDATA(info.Name) & "</NAME>")
                ' SIZE carries the display form produced by WebPrep_Size, while SIZE_FULL below
                ' carries the plain byte count for the client to use numerically.
                Me.Response.Write("<SIZE>" & Messages.MailMessages.WebPrep_Size(CType(info.Length, String)) & "</SIZE>")
                Me.Response.Write("<SIZE_FULL>" & ARPDev.modStrings.SafeStringToLong(info.Length) & "</SIZE_FULL>")
                Me.Response.Write("<TYPE>Test File Type</TYPE>")

                Me.Response.Write("<MODIFIEDDATE>" & oMessages.WebPrep_DateVal(info.LastWriteTime) & "</MODIFIEDDATE>")
            Else
                Me.Response.Write("<RETURNVALUE>0</RETURNVALUE>")
                Me.Response.Write("<ERROR_DESCRIPTION>File does not exist on the server</ERROR_DESCRIPTION>")
            End If
        Else
            Me.Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Me.Response.Write("<ERROR_DESCRIPTION>Folder does not exist on the server</ERROR_DESCRIPTION>")
            Return 0
        End If


        ' The found and missing-file outcomes both reach this closing tag.
        Me.Response.Write("</BASEELEMENT>")
    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and tests whether the file path begins with the folder
    ''' plus one separator, compared without regard to case. For folder "C:\Data" the base becomes
    ''' "C:\Data\", so "C:\Data\a.txt" passes, "C:\Data\..\x" resolves to "C:\x" and fails, and
    ''' "C:\DataOther\f" fails because of the added separator.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sFolder As String, ByVal sFilePath As String) As Boolean
        Try
            ' Trailing separators of either kind are trimmed before exactly one is appended, so
            ' "C:\Data\" and "C:\Data" yield the same base.
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Return System.IO.Path.GetFullPath(sFilePath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the selected user's store folder with message class 4 and reports whether the given
    ''' uid can be selected there. It returns 0 only when the folder cannot be opened; otherwise it
    ''' returns 1, and whether the item was found is carried in RETURNVALUE.
    ''' </summary>
    Private Function ProcessValidateEMail(ByVal sUid As String) As Integer

        ' First thing we do is open the inbox,
        Dim oStoreItem As New StoreItem
        Dim nResult As Long

        oStoreItem.Postoffice = SelectedUser.Postoffice
        oStoreItem.Mailbox = SelectedUser.Mailbox
        oStoreItem.MessageClass = 4

        ' OpenFolder returns 0 on failure; this path writes and closes its own RESULT element, so
        ' no folder is left to close.
        nResult = oStoreItem.OpenFolder(1)
        If nResult = 0 Then
            Me.Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any)), "RESULT", ""))
            Me.Response.Write("<SOURCE>0</SOURCE>")

            Me.Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Me.Response.Write("</BASEELEMENT>")

            Return 0
        End If

        ' SelectItem returning 1 means the uid was found; any other value is reported as 0.
        nResult = oStoreItem.SelectItem(sUid)

        ' Unlike the failure path above, the answer here uses the FILES schema.
        Me.Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any)), "FILES", ""))

        If nResult = 1 Then
            Me.Response.Write("<RETURNVALUE>1</RETURNVALUE>")
        Else
            Me.Response.Write("<RETURNVALUE>0</RETURNVALUE>")
        End If

        Me.Response.Write("</BASEELEMENT>")
        ' The folder is closed only after the response element has been written.
        oStoreItem.CloseFolder()
        oStoreItem = Nothing

        Return 1
    End Function

    ''' <summary>
    ''' Writes a complete RESULT element with return value 0 and the description wrapped as CDATA,
    ''' so callers can write it and exit without closing anything themselves.
    ''' </summary>
    Private Sub ProcessError(ByVal nCode As WebRequest.RequestResult, ByVal SDescription As String)
        Me.Response.Write(WebRequest.BaseElement.Header(CType(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any), String), "RESULT", ""))

        Me.Response.Write("<RETURNVALUE>0</RETURNVALUE>")
        Me.Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(SDescription) & "</ERROR_DESCRIPTION>")

        Me.Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' True when the item id equals the logged-in user name in square brackets, ignoring case; for
    ''' a login of "user1", "[USER1]" matches and "[user2]" does not.
    ''' </summary>
    Function IsPersonalDirectoryEntry(ByVal ItemID As String) As Boolean
        Return ItemID.ToLowerInvariant = ("[" & Session("AUTH_USERNAME") & "]").ToLowerInvariant
    End Function

    ''' <summary>
    ''' Adds or edits a contact from the request parameters. Actioncode 0 means add and 1 means
    ''' edit. A uid equal to "[mailbox]" for the selected user updates that user's own directory
    ''' entry; any other uid saves a store item in sFolder. On success clients are notified and the
    ''' uid and modified date are returned.
    ''' </summary>
    Private Sub ProcessContacts(ByVal sUid As String, ByVal sFolder As String, ByVal Actioncode As Integer)

        ' Parameters: sID, sUID, sFullName, bWork
        ' Parameters: sEmail, sEmailWork, sEmailOther
        ' Parameters: sTitle, sFirstName, sMiddleName, sLastName, sNickName, sPhoneW, sPhoneM, sPhoneH
        ' Parameters: sPhoneF, sPhoneP, sDepartment, sJobTitle, sBusiness
        ' Parameters: sHomeStreetAddress, sHomePostalCode, sHomeLocality, sHomeProvince, sHomeCountry
        ' Parameters: sStreetAddress, sPostalCode, sLocality, sProvince, sCountry
        ' Parameters: sOtherStreetAddress, sOtherPostalCode, sOtherLocality, sOtherProvince, sOtherCountry
        ' Parameters: sIM, sAssistant, sHomePage, sBirthday, sNote

        Dim nResult As Integer
        Dim sModifiedDate As String = "0"
        Dim oCp As New ContactProperties
        ' All contact fields come from the request collection; a field absent from the request
        ' stays Nothing, and later steps use that to skip it.
        oCp.SetFromCollection(Request.Params)

        ' An e-mail address that would need transfer encoding is refused before any permission
        ' check or write.
        If ARPDev.TransferEncoding.StringNeedsEncoding(oCp.sEmail) Then
            ProcessError(WebRequest.RequestResult.Failure, "The e-mail address supplied contains invalid characters")
            Exit Sub
        End If

        Dim oPerm As New Security
        oPerm.CurrentPostoffice = gPostoffice
        oPerm.CurrentUser = gUserName
        ' The caller must hold the "F" right on the request's URI; otherwise a localized
        ' access-denied error is written.
        If oPerm.HasAccess(CType(MyValue("URI", Nothing, SessionValidation.ArgumentShape.Any), String), "F") = False Then
            ProcessError(WebRequest.RequestResult.Failure, oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]"))
            Exit Sub
        End If

        If String.IsNullOrEmpty(sUid) = False Then
            ' Uids with "..", "/" or "\" are refused so they cannot act as paths. A bracketed uid
            ' must name the logged-in user, so one user cannot write another user's personal
            ' directory entry.
            If sUid.Contains("..") Or sUid.Contains("/") Or sUid.Contains("\") Then
                ProcessError(WebRequest.RequestResult.Failure, "Invalid Target. Access denied")
                Exit Sub
            End If
            If sUid.StartsWith("[") Then
                If Not IsPersonalDirectoryEntry(sUid) Then
                    ProcessError(WebRequest.RequestResult.Failure, "Invalid Target. Access denied")
                    Exit Sub
                End If

            End If
        End If
        ' A blank full name is built from first and last name, so "Ann" and "Lee" give "Ann Lee";
        ' when both are blank the result is a single space.
        If Len(Trim(oCp.sFullName)) = 0 Then
            oCp.sFullName = Trim(oCp.sFirstName) + " " + Trim(oCp.sLastName)
        End If


        Dim bIsPublishedDirectoryEntry As Boolean = False
        ' Only a publish value that converts to 1 marks the entry as published. "1" publishes, "0"
        ' and "2" do not, and a non-numeric value such as "yes" is logged and treated as 0.
        If oCp.sPublish IsNot Nothing Then
            Dim nIsPublished As Integer
            Try
                nIsPublished = CInt(oCp.sPublish)
            Catch ex As Exception
                LogException(ex, "CylaTia")
                nIsPublished = 0
            End Try

            bIsPublishedDirectoryEntry = nIsPublished = 1
        End If

        Dim oDirectory As New Directory

        Dim bIsPersonalDirectoryEntry As Boolean = False
        ' This check compares against the selected user's mailbox, whereas the earlier bracket
        ' check compares against the session login name.
        If Not String.IsNullOrEmpty(sUid) AndAlso
            sUid.ToUpper = "[" + SelectedUser.Mailbox.ToUpper + "]" Then
            bIsPersonalDirectoryEntry = True
        End If

        If bIsPersonalDirectoryEntry Then

            Dim sEntryUri As String = "VCF://" & SelectedUser.Postoffice & "/" &
                SelectedUser.Mailbox & "/$VCFROOT/[" & SelectedUser.Mailbox & "]"
            ' Handle directory entry
            nResult = oDirectory.DirectoryEntry_Clear
            ' The filter is reset and narrowed to postoffice, mailbox and directory id, so
            ' Directory_GetEntry returning 1 means this exact entry already exists.
            nResult = oDirectory.Directory_ClearFilter
            nResult = oDirectory.Directory_SetFilterProperty("POSTOFFICE", SelectedUser.Postoffice)
            nResult = oDirectory.Directory_SetFilterProperty("MAILBOX", SelectedUser.Mailbox)
            nResult = oDirectory.Directory_SetFilterProperty("DIRECTORYID", sUid)

            Dim bExists As Boolean = oDirectory.Directory_GetEntry = 1

            Dim sEntry As String = ""

            ' The key properties are always set. Each later field is written only when the request
            ' supplied it, so fields missing from the request are skipped rather than blanked.
            nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "POSTOFFICE", SelectedUser.Postoffice)
            nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "MAILBOX", SelectedUser.Mailbox)
            nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "DIRECTORYID", sUid)

            If oCp.sFullName IsNot Nothing Then

                ' The full name is stored under three property names: display name, MAPI display
                ' name and subject.
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "DISPLAYNAME", oCp.sFullName)
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_DISPLAY_NAME", oCp.sFullName)
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_SUBJECT", oCp.sFullName)
            End If

            If oCp.sEmail IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "EMAIL", oCp.sEmail)
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_EMAIL_ADDRESS", oCp.sEmail)
            End If

            If oCp.sEmailWork IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_BNP_Email2Address", oCp.sEmailWork)
            End If

            If oCp.sEmailOther IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_BNP_Email3Address", oCp.sEmailOther)
            End If

            If oCp.sTitle IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_DISPLAY_NAME_PREFIX", oCp.sTitle)
            End If

            If oCp.sFirstName IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_GIVEN_NAME", oCp.sFirstName)
            End If

            If oCp.sMiddleName IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_MIDDLE_NAME", oCp.sMiddleName)
            End If

            If oCp.sLastName IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_SURNAME", oCp.sLastName)
            End If

            If oCp.sNickName IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_NICKNAME", oCp.sNickName)
            End If

            If oCp.sPhoneW IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_OFFICE_TELEPHONE_NUMBER", oCp.sPhoneW)
            End If

            If oCp.sPhoneM IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_CELLULAR_TELEPHONE_NUMBER", oCp.sPhoneM)
            End If

            If oCp.sPhoneH IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_HOME_TELEPHONE_NUMBER", oCp.sPhoneH)
            End If


            If oCp.sDepartment IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_DEPARTMENT_NAME", oCp.sDepartment)
            End If

            If oCp.sJobTitle IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_TITLE", oCp.sJobTitle)
            End If

            If oCp.sBusiness IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_COMPANY_NAME", oCp.sBusiness)
            End If


            If oCp.sPhotoFileName IsNot Nothing Then
                Dim sPhotoData As String
                ' The photo file name is turned into stored photo data by Contacts.GetPhotoData
                ' before it is attached to the entry.
                sPhotoData = Contacts.GetPhotoData(SelectedUser.Postoffice, SelectedUser.Mailbox, oCp.sPhotoFileName, True)
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_ATTACHMENT_CONTACTPHOTO", sPhotoData)
            End If

            If oCp.sNote IsNot Nothing Then
                ' The note is MIME-header encoded as UTF-8 before it is stored.
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_NOTE", ARPDev.TransferEncoding.EncodeMIMEHeader(oCp.sNote, "UTF-8", False, False))
            End If

            If oCp.sStreetAddress IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_STREET_ADDRESS", oCp.sStreetAddress)
            End If

            If oCp.sPostalCode IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_POSTAL_CODE", oCp.sPostalCode)
            End If

            If oCp.sLocality IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_LOCALITY", oCp.sLocality)
            End If

            If oCp.sCountry IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_COUNTRY", oCp.sCountry)
            End If

            If oCp.sProvince IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_STATE_OR_PROVINCE", oCp.sProvince)
            End If

            If oCp.sHomeStreetAddress IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_HOME_STREET_ADDRESS", oCp.sHomeStreetAddress)
            End If

            If oCp.sHomePostalCode IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_HOME_POSTAL_CODE", oCp.sHomePostalCode)
            End If

            If oCp.sHomeLocality IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_HOME_LOCALITY", oCp.sHomeLocality)
            End If


            If oCp.sHomeCountry IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_HOME_COUNTRY", oCp.sHomeCountry)
            End If

            If oCp.sHomeProvince IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_HOME_STATE_OR_PROVINCE", oCp.sHomeProvince)
            End If

            If oCp.sOtherStreetAddress IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_OTHER_STREET_ADDRESS", oCp.sOtherStreetAddress)
            End If

            If oCp.sOtherPostalCode IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_OTHER_POSTAL_CODE", oCp.sOtherPostalCode)
            End If

            If oCp.sOtherLocality IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_OTHER_LOCALITY", oCp.sOtherLocality)
            End If

            If oCp.sOtherCountry IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_OTHER_COUNTRY", oCp.sOtherCountry)
            End If

            If oCp.sOtherProvince IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_OTHER_STATE_OR_PROVINCE", oCp.sOtherProvince)
            End If

            If oCp.sAssistant IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_ASSISTANT", oCp.sAssistant)
            End If

            If oCp.sHomePage IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_BUSINESS_HOME_PAGE", oCp.sHomePage)
            End If

            If oCp.sPhoneF IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_BUSINESS_FAX_NUMBER", oCp.sPhoneF)
            End If

            If oCp.sPhoneP IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_PAGER_TELEPHONE_NUMBER", oCp.sPhoneP)
            End If

            If oCp.sIM IsNot Nothing Then
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_MSMESSENGER", oCp.sIM)
            End If

            ' The birthday is expected as year-month-day split on "-", so "1980-07-15" becomes 15
            ' July 1980. A value not in that three-part numeric form makes CInt or the Date
            ' constructor throw, and nothing in this method catches it.
            If Not (oCp.sBirthday Is Nothing) And
               Not (oCp.sBirthday = "") Then
                Dim MyDateAsArray() As String = Split(oCp.sBirthday, "-")
                Dim MyDate As DateTime = New Date(CInt(MyDateAsArray(0)), CInt(MyDateAsArray(1)), CInt(MyDateAsArray(2)))
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_BIRTHDAY", MyDate)
            Else
                ' An absent or empty birthday is still written, as an empty value.
                nResult = oDirectory.DirectoryEntry_SetProperty(sEntry, "PR_BIRTHDAY", "")
            End If

            ' An existing entry is committed in place, while a new one is created. bExists is then
            ' set True, so the unpublished-removal step below also applies to newly created
            ' entries.
            If bExists Then
                oDirectory.DirectoryEntry_Commit()
            Else
                nResult = oDirectory.Directory_CreateEntry

                bExists = True
            End If

            oDirectory.Account = SelectedUser.Postoffice
            oDirectory.DirectoryLocatorID = ""
            oDirectory.DirectoryEntryID = sUid

            ' An unpublished entry is removed from the published directory by its entry id, with
            ' display name, address and type cleared first.
            If Not bIsPublishedDirectoryEntry Then
                If bExists Then
                    oDirectory.DisplayName = ""
                    oDirectory.MailAddress = ""
                    oDirectory.EntryType = -1
                    nResult = oDirectory.RemoveDirectory
                End If
            End If

            oDirectory = Nothing
        Else
            ' Handle storage entry
            Dim oStoreItem As New StoreItem
            ' An empty folder falls back to "\Contacts"; items here use message class 1.
            If String.IsNullOrEmpty(sFolder) Then sFolder = "\Contacts"
            oStoreItem.Folder = sFolder
            oStoreItem.Postoffice = SelectedUser.Postoffice
            oStoreItem.Mailbox = SelectedUser.Mailbox
            oStoreItem.MessageClass = 1

            ' A non-zero OpenFolder result means the folder opened. When it fails, nResult keeps
            ' that failure value and the failure response is written below.
            nResult = oStoreItem.OpenFolder(1)

            If nResult <> 0 Then
                If sUid Is Nothing Or sUid = "" Then
                    ' With no uid supplied, a new one is generated; it is the uid returned to the
                    ' client.
                    sUid = oStoreItem.GenerateUID()
                End If


                Try

                    ' Only an add creates a new item; an edit writes properties onto the existing
                    ' item with this uid.
                    If Actioncode = 0 Then
                        oStoreItem.CreateItem(sUid)
                    End If

                    If sUid IsNot Nothing Then
                        oStoreItem.SetProperty(sUid, "ME_ITEM_ID", sUid)
                    End If

                    ' Set contact properties
                    If String.IsNullOrEmpty(oStoreItem.Postoffice) Then oStoreItem.Postoffice = Session("AUTH_ACCOUNT")
                    ' When the selected user carries no postoffice or mailbox, the session login
                    ' values fill them in.
                    If String.IsNullOrEmpty(oStoreItem.Mailbox) Then oStoreItem.Mailbox = Session("AUTH_USERNAME")

                    ' The overload that receives account and user name is used only when both
                    ' session values are present.
                    If Not String.IsNullOrEmpty(Session("AUTH_ACCOUNT")) And Not String.IsNullOrEmpty(Session("AUTH_USERNAME")) Then
                        Contacts.SetContactProperties(oStoreItem, sUid, oCp, Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))
                    Else
                        Contacts.SetContactProperties(oStoreItem, sUid, oCp)
                    End If

                    ' Save returning 1 is success, and only then is the stored modified date read
                    ' back for the response.
                    nResult = oStoreItem.Save(1)
                    If nResult = 1 Then
                        sModifiedDate = oStoreItem.GetProperty(sUid, "ME_MODIFIED_DATE")
                    End If

                Catch ex As Exception
                    ' Any exception while writing the contact is logged and reported as failure,
                    ' and the folder is still closed below.
                    LogException(ex, "CylaTia")
                    nResult = 0
                End Try

                oStoreItem.CloseFolder()
            End If
        End If



        ' Actioncode 0 writes an ADD-CONTACT element and 1 an EDIT-CONTACT element with mode MOD.
        ' Any other code writes no opening element here and leaves the mode as ADD.
        Dim sMode As String = "ADD"

        If Actioncode = 0 Then
            Me.Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""ADD-CONTACT"">" & vbCrLf)
        ElseIf Actioncode = 1 Then
            Me.Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""EDIT-CONTACT"">" & vbCrLf)
            sMode = "MOD"
        End If


        ' nResult holds whatever the branch assigned last. In the directory branch that is the
        ' final SetProperty, CreateEntry or RemoveDirectory call. In the store branch it is Save, 0
        ' when writing the contact threw, or the OpenFolder result when the folder did not open.
        If nResult = 1 Then

            Dim oNotify As New Connections.Notify
            Dim NotifyResponse As String
            Dim nNotifyResult As Integer

            ' Notifications for directory folders name "$VCFROOT"; every other folder is reported
            ' to clients as "Contacts". Each notification lists the single uid.
            If sFolder.ToUpper = "$DIRECTORY" Or sFolder.ToUpper = "$VCFROOT" Then
                NotifyResponse = oNotify.BuildGenericResponseHeader(sMode, "MSG", SelectedUser.Postoffice, SelectedUser.Mailbox, "$VCFROOT", "", oNotify.FormatDelimitedMessageList(sUid, ","))
            Else
                NotifyResponse = oNotify.BuildGenericResponseHeader(sMode, "MSG", SelectedUser.Postoffice, SelectedUser.Mailbox, "Contacts", "", oNotify.FormatDelimitedMessageList(sUid, ","))
            End If
            ' The notification goes to all of the selected user's connected web-mail clients for
            ' the current relative folder.
            nNotifyResult = oNotify.SendToAllClients(SelectedUser.Postoffice, SelectedUser.Mailbox, RelativeFolderPath, "WEBMAIL", NotifyResponse, NotifyResponse.Length)

            Me.Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            Me.Response.Write("<UID>" & sUid & "</UID>" & vbCrLf)
            ' In the directory branch sModifiedDate is never read from storage, so it is returned
            ' as "0".
            Me.Response.Write("<MODIFIEDDATE>" & sModifiedDate & "</MODIFIEDDATE>" & vbCrLf)


        Else
            Me.Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            ' Every failure reaches the client as error code 3 with the localized
            ' internal-server-error text.
            Me.Response.Write("<ERROR_CODE>3</ERROR_CODE>" & vbCrLf)
            Me.Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
        End If

        Me.Response.Write("</BASEELEMENT>")
    End Sub

End Class
End Namespace
