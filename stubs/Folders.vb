' Stand-in for the host's folder, sharing and notification libraries: the folders of a mailbox
' are the folder tree under its MAILROOT in the store; names are kept in modified UTF-7
' (RFC 3501); shares in the store's Shares.ini; notifications for connected clients are appended
' to the store's Logs\notify.log.
Imports System.Text
Imports CylaTia.HostStandIn

Namespace CylaTia.Folders
    Partial Public Class MailFolder
        ''' <summary>
        ''' The stand-in keeps no folder index (folders are read from disk): the change is told to the
        ''' mailbox's connected clients through the host's log, as notifications are.
        ''' </summary>
        Public Shared Sub UpdateIndexCache(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String, ByVal sFolder As String, _
            ByVal sAction As String, ByVal sItem As String, ByVal sNewItem As String, ByVal sClient As String)
            HostLog.Write("NOTIFY", String.Join(" ", sClient, sAction, sPostoffice & "/" & sMailbox, """" & sFolder & """", sItem, sNewItem).Trim())
        End Sub

        Public PostofficeRootPath As Object

        ''' <summary>A resource and a folder joined with one "/", e.g. "SF:po/mb" and "\Calendar" give "SF:po/mb/Calendar".</summary>
        Public Shared Function AppendRelativePath(ByVal sBase As String, ByVal sFolder As String) As String
            Return If(sBase, "").TrimEnd("/"c, "\"c) & "/" & If(sFolder, "").Replace("\", "/").TrimStart("/"c)
        End Function

        Public Shared Function CreateFolder(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String, _
            ByVal sParent As String, ByVal sName As Object, ByVal sFolderClass As String) As Boolean
            Dim sParentPath As String = MessageStore.FolderPath(sPostoffice, sMailbox, sParent)
            Dim sPath As String = Path.Combine(sParentPath, CStr(sName))
            If Not IO.Directory.Exists(sParentPath) OrElse IO.Directory.Exists(sPath) Then Return False
            IO.Directory.CreateDirectory(sPath)
            Return True
        End Function

        Public Shared Function DeleteFolder(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String, _
            ByVal sFolder As String) As Boolean
            Dim sPath As String = MessageStore.FolderPath(sPostoffice, sMailbox, sFolder)
            If String.IsNullOrEmpty(If(sFolder, "").Trim("\"c, "/"c)) OrElse Not IO.Directory.Exists(sPath) Then Return False
            IO.Directory.Delete(sPath, True)
            Return True
        End Function

        ''' <summary>Renames the folder within its parent.</summary>
        Public Shared Function RenameFolder(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String, _
            ByVal sFolder As String, ByVal sNewName As Object) As Boolean
            Dim sPath As String = MessageStore.FolderPath(sPostoffice, sMailbox, sFolder)
            If String.IsNullOrEmpty(If(sFolder, "").Trim("\"c, "/"c)) OrElse Not IO.Directory.Exists(sPath) Then Return False
            Dim sNewPath As String = Path.Combine(Path.GetDirectoryName(sPath.TrimEnd(Path.DirectorySeparatorChar)), CStr(sNewName))
            If IO.Directory.Exists(sNewPath) Then Return False
            IO.Directory.Move(sPath, sNewPath)
            Return True
        End Function

        Public Shared Sub EmptyFolder(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sPassword As String, ByVal sFolder As String)
            Dim oMessage As New CylaTia.Messages.MailMessage With {.Postoffice = CStr(sPostoffice), .UserName = CStr(sMailbox), .RelativeFolderPath = sFolder}
            oMessage.DeleteMessages(False)
        End Sub
    End Class
End Namespace

Namespace CylaTia.Store
    Partial Public Class StoreFolders
        ''' <summary>The folder's place in the store: a mail folder of the mailbox, or with "$FILEROOT" a folder of its My Files.</summary>
        Public Function GetPhysicalPath(ByVal sFolder As String, ByVal sMailbox As String, ByVal sPostoffice As String) As String
            If If(sFolder, "").StartsWith("$FILEROOT", StringComparison.OrdinalIgnoreCase) Then
                Return HostStore.StorePath("Postoffices", sPostoffice, "FILEROOT", sMailbox, sFolder.Substring("$FILEROOT".Length))
            End If
            Return MessageStore.FolderPath(sPostoffice, sMailbox, sFolder)
        End Function
    End Class
End Namespace

Namespace CylaTia
    Partial Public Class Common
        ''' <summary>The host's configuration folder (autodiscover answers, device records): the store's MailConfig.</summary>
        Public Shared Function GetMailConfigDirectory(ByVal sServer As String) As String
            Return HostStore.StorePath("MailConfig")
        End Function

        Public Shared Function GetPostofficeRoot(ByVal sPostoffice As String) As String
            Return HostStore.PostofficeRoot(sPostoffice)
        End Function
    End Class
End Namespace

Namespace CylaTia.Clients.Web
    Partial Public Class ItemPathDetailsBase
        ''' <summary>
        ''' Reads a folder given as a path of the mailbox ("\Contacts") or as a URI of another
        ''' mailbox's folder ("SF:postoffice/mailbox/folder"); an empty one is sDefaultFolder.
        ''' </summary>
        Public Sub ParseResource(ByVal sURI As String, ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sDefaultFolder As String)
            Postoffice = sPostoffice
            Mailbox = sMailbox
            RelativePath = If(String.IsNullOrEmpty(sURI), sDefaultFolder, sURI.Replace("/", "\"))
            If If(sURI, "").Contains(":") Then
                Postoffice = CylaTia.Administration.Security.GetPostofficeFromURI(sURI)
                Mailbox = CylaTia.Administration.Security.GetMailboxFromURI(sURI)
                RelativePath = "\" & CylaTia.Administration.Security.GetResourceFromURI(sURI).Replace("/", "\")
            End If
        End Sub
        ''' <summary>The path without parent ("..") parts, and with bNoSeparators without any folder separators either.</summary>
        Public Shared Function SecurePath(ByVal sPath As String, ByVal bNoParents As Boolean, ByVal bNoSeparators As Boolean) As String
            Dim sResult As String = If(sPath, "")
            If bNoParents Then sResult = sResult.Replace("..", "")
            If bNoSeparators Then sResult = sResult.Replace("\", "").Replace("/", "")
            Return sResult
        End Function
    End Class
End Namespace

Namespace CylaTia.Connections
    ''' <summary>Notifications for a mailbox's connected clients, kept in the store's Logs\notify.log.</summary>
    Partial Public Class Notify
        Public Function BuildGenericResponseHeader(ByVal sAction As String, ByVal sType As String, ByVal sPostoffice As Object, _
            ByVal sMailbox As String, ByVal sPath As String, ByVal sFlags As String, ByVal sIDs As String) As String
            Return String.Join(" ", sAction, sType, CStr(sPostoffice) & "/" & sMailbox, """" & sPath & """", sFlags, sIDs).Trim()
        End Function

        Public Function FormatDelimitedMessageList(ByVal sIDs As String, ByVal sSeparator As String) As String
            Dim aIDs As New List(Of String)
            For Each sID As String In If(sIDs, "").Split(New String() {sSeparator}, StringSplitOptions.RemoveEmptyEntries)
                aIDs.Add(sID.Trim())
            Next
            Return String.Join(" ", aIDs)
        End Function

        Public Function SendToAllClients(ByVal sPostoffice As Object, ByVal sMailbox As String, ByVal sPath As String, ByVal sClient As String, _
            ByVal sMessage As String, ByVal iLength As Integer) As Integer
            HostLog.Write("NOTIFY", sClient & " " & Left(sMessage, iLength))
            Return 1
        End Function
    End Class
End Namespace

Namespace CylaTia.Administration
    Partial Public Module modAudit
        Public Sub AuditEntry(ByVal iEvent As Integer, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sText As String, _
            ByVal iLevel As Integer, ByVal iCategory As Integer)
            HostLog.Write("AUDIT", String.Join(" ", iEvent, sPostoffice, sMailbox, sText, iLevel, iCategory))
        End Sub
    End Module

    Partial Public Class Mailbox
        ''' <summary>
        ''' A folder name in modified UTF-7 (RFC 3501): printable ASCII stays, "&amp;" becomes "&amp;-",
        ''' other text a "&amp;...-" run of modified base64 UTF-16.
        ''' </summary>
        Public Shared Function RFC3501_EncodeMailbox(ByVal sName As String, ByVal bEncode As Boolean) As String
            If Not bEncode Then Return sName
            Dim oText As New StringBuilder
            Dim i As Integer = 0
            While i < sName.Length
                Dim c As Char = sName(i)
                If c = "&"c Then
                    oText.Append("&-")
                    i += 1
                ElseIf AscW(c) >= &H20 AndAlso AscW(c) <= &H7E Then
                    oText.Append(c)
                    i += 1
                Else
                    Dim iStart As Integer = i
                    While i < sName.Length AndAlso (AscW(sName(i)) < &H20 OrElse AscW(sName(i)) > &H7E)
                        i += 1
                    End While
                    Dim sBase64 As String = Convert.ToBase64String(Encoding.BigEndianUnicode.GetBytes(sName.Substring(iStart, _
                        i - iStart))).TrimEnd("="c).Replace("/", ",")
                    oText.Append("&").Append(sBase64).Append("-")
                End If
            End While
            Return oText.ToString()
        End Function

        Public Shared Function RFC3501_DecodeMailbox(ByVal sName As String) As String
            Return Text.RegularExpressions.Regex.Replace(If(sName, ""), "&([^-]*)-", AddressOf DecodeShiftedPart)
        End Function

        ''' <summary>One "&amp;...-" part of a folder name: "&amp;" for an empty one, else its modified base64 as UTF-16 text.</summary>
        Private Shared Function DecodeShiftedPart(ByVal oMatch As Text.RegularExpressions.Match) As String
            If oMatch.Groups(1).Value = "" Then Return "&"
            Dim sBase64 As String = oMatch.Groups(1).Value.Replace(",", "/")
            sBase64 = sBase64.PadRight(sBase64.Length + (4 - sBase64.Length Mod 4) Mod 4, "="c)
            Return Encoding.BigEndianUnicode.GetString(Convert.FromBase64String(sBase64))
        End Function
    End Class

    ''' <summary>
    ''' Access to mailboxes and their folders. A resource is a URI "SF:postoffice/mailbox/folder".
    ''' The current user has every right on the folders of their own mailbox; a share in the store's
    ''' Shares.ini (a section per shared resource, "postoffice/mailbox=rights") grants the rest.
    ''' </summary>
    Partial Public Class Security
        Public CurrentUser As String = ""
        Public CurrentPostoffice As String = ""

        Public Shared Function BuildURI(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String) As String
            Return "SF:" & sPostoffice & "/" & sMailbox & "/" & If(sFolder, "").Replace("\", "/").TrimStart("/"c)
        End Function

        Private Shared Function UriPart(ByVal sURI As String, ByVal iPart As Integer) As String
            Dim sBody As String = If(sURI, "")
            If sBody.StartsWith("SF:", StringComparison.OrdinalIgnoreCase) Then sBody = sBody.Substring(3)
            Dim aParts As String() = sBody.Split(New Char() {"/"c}, 3)
            If iPart < 2 Then Return If(aParts.Length > iPart, aParts(iPart), "")
            Return "/" & If(aParts.Length > 2, aParts(2), "")
        End Function

        Public Shared Function GetPostofficeFromURI(ByVal sURI As String) As String
            Return UriPart(sURI, 0)
        End Function

        Public Shared Function GetMailboxFromURI(ByVal sURI As String) As String
            Return UriPart(sURI, 1)
        End Function

        ''' <summary>The folder part of the URI, e.g. "/Inbox".</summary>
        Public Shared Function GetResourceFromURI(ByVal sURI As String) As String
            Return UriPart(sURI, 2)
        End Function

        ''' <summary>True when the current user holds every right letter asked for (R read, W write, F full ...) on the resource.</summary>
        Public Function HasAccess(ByVal sURI As String, ByVal sRights As String) As Boolean
            Dim sGranted As String = GetUserAccess(sURI)
            If sGranted = "" Then Return False
            If sGranted.Contains("F") Then Return True
            For Each cRight As Char In If(sRights, "")
                If Not sGranted.Contains(cRight) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The current user's rights on the resource: "F" on their own mailbox (which no URI names), else
        ''' the rights a share grants, else "".
        ''' </summary>
        Public Function GetUserAccess(ByVal sURI As String) As String
            If String.IsNullOrEmpty(sURI) Then Return "F"
            If String.Equals(GetMailboxFromURI(sURI), CurrentUser, StringComparison.OrdinalIgnoreCase) AndAlso _
                String.Equals(GetPostofficeFromURI(sURI), CurrentPostoffice, StringComparison.OrdinalIgnoreCase) Then Return "F"
            Dim sResource As String = BuildURI(GetPostofficeFromURI(sURI), GetMailboxFromURI(sURI), GetResourceFromURI(sURI)).TrimEnd("/"c)
            While sResource.Contains("/")
                Dim sGranted As String = HostStore.GetValue("Shares.ini", sResource, CurrentPostoffice & "/" & CurrentUser, "")
                If sGranted <> "" Then Return sGranted
                sResource = sResource.Substring(0, sResource.LastIndexOf("/"c))
            End While
            Return ""
        End Function
        ''' <summary>True when the current user's folder is shared with anyone.</summary>
        Public Function ShareExists(ByVal sFolder As String) As Boolean
            Return HostStore.GetSection("Shares.ini", BuildURI(CurrentPostoffice, CurrentUser, sFolder).TrimEnd("/"c)) IsNot Nothing
        End Function

        ''' <summary>Removes the shares of the current user's folder, and with bSubfolders those below it.</summary>
        Public Function RemoveShare(ByVal sFolder As String, ByVal bSubfolders As Boolean) As Boolean
            Dim sResource As String = BuildURI(CurrentPostoffice, CurrentUser, sFolder).TrimEnd("/"c)
            Dim bRemoved As Boolean = False
            For Each sShared As String In New List(Of String)(HostStore.ReadIni("Shares.ini").Keys)
                If String.Equals(sShared, sResource, StringComparison.OrdinalIgnoreCase) OrElse _
                    (bSubfolders AndAlso sShared.StartsWith(sResource & "/", StringComparison.OrdinalIgnoreCase)) Then
                    HostStore.RemoveSection("Shares.ini", sShared)
                    bRemoved = True
                End If
            Next
            Return bRemoved
        End Function
    End Class
End Namespace
