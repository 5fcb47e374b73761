' Stand-in for the host library CylaTia.Migration. Folder imports fetch from the remote server
' into the mailbox: IMAP through the MailKit package, CalDAV and CardDAV collections through a
' WebDAV REPORT request. Whole-mailbox migrations are queued in the store's Migrations.ini, a
' section per "postoffice/mailbox", for the host's migration service, which is not run here.
Imports System.Net.Http
Imports System.Text
Imports System.Xml.Linq
Imports CylaTia.HostStandIn
Imports CylaTia.Store

Namespace CylaTia.Migration

    Public Enum MigrationStatus
        None = 0
        Queued = 1
        Running = 2
        Completed = 3
        Failed = 4
    End Enum

    Public Class IMAPMigrationStrategy
        Public Property Port As Integer
        Public Property RemoteServerAddress As String = ""
        Public Property RemoteAddressBookServerAddress As String = ""
        Public Property RemoteCalendarServerAddress As String = ""
        Public Property UseSSL As Boolean
    End Class

    Public Class MailboxMigrationOperation
        Public Property Postoffice As String = ""
        Public Property Mailbox As String = ""
        Public Property Username As String = ""
        Public Property Password As Object = ""
        Public Property Status As MigrationStatus = MigrationStatus.None
        Public Property OperationMigrationStrategy As IMAPMigrationStrategy
        Public Property FailureMessage As String = ""
        ''' <summary>The part done, 0 to 1.</summary>
        Public Property Progress As Double

        Public ReadOnly Property HasFailure As Boolean
            Get
                Return Not String.IsNullOrEmpty(FailureMessage)
            End Get
        End Property
    End Class

    Public Class MigrationQueue
        Private ReadOnly mOperations As New List(Of MailboxMigrationOperation)

        Public Sub LoadFromStorage()
            mOperations.Clear()
            For Each oSection As KeyValuePair(Of String, Dictionary(Of String, String)) In HostStore.ReadIni("Migrations.ini")
                Dim oValues As Dictionary(Of String, String) = oSection.Value
                Dim aKey As String() = oSection.Key.Split("/"c)
                mOperations.Add(New MailboxMigrationOperation With {
                    .Postoffice = aKey(0), .Mailbox = aKey(1), .Username = Setting(oValues, "Username"), .Password = Setting(oValues, "Password"),
                    .Status = CType(CInt(Val(Setting(oValues, "Status"))), MigrationStatus),
                    .FailureMessage = Setting(oValues, "FailureMessage"), .Progress = Val(Setting(oValues, "Progress")),
                    .OperationMigrationStrategy = New IMAPMigrationStrategy With {
                        .RemoteServerAddress = Setting(oValues, "Server"), .Port = CInt(Val(Setting(oValues, "Port"))), _
                        .UseSSL = Setting(oValues, "UseSSL") = "1",
                        .RemoteAddressBookServerAddress = Setting(oValues, "AddressBookServer"), _
                        .RemoteCalendarServerAddress = Setting(oValues, "CalendarServer")}})
            Next
        End Sub

        Private Shared Function Setting(ByVal oValues As Dictionary(Of String, String), ByVal sName As String) As String
            Return If(oValues.ContainsKey(sName), oValues(sName), "")
        End Function

        Public Function FindMigrationOperation(ByVal sPostoffice As String, ByVal sMailbox As String) As MailboxMigrationOperation
            For Each oOperation As MailboxMigrationOperation In mOperations
                If String.Equals(oOperation.Postoffice, sPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(oOperation.Mailbox, sMailbox, StringComparison.OrdinalIgnoreCase) Then Return oOperation
            Next
            Return Nothing
        End Function

        ''' <summary>Takes the operations of that postoffice/mailbox key off the list (the key's case counts only with bExactCase).</summary>
        Private Sub RemoveOperations(ByVal sKey As String, ByVal bExactCase As Boolean)
            For i As Integer = mOperations.Count - 1 To 0 Step -1
                Dim sOperationKey As String = mOperations(i).Postoffice & "/" & mOperations(i).Mailbox
                If String.Equals(sOperationKey, sKey, If(bExactCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) Then mOperations.RemoveAt(i)
            Next
        End Sub

        ''' <summary>Queues the mailbox's migration, replacing one queued before.</summary>
        Public Sub QueueMailboxForMigration(ByVal oOperation As MailboxMigrationOperation)
            Dim sKey As String = oOperation.Postoffice & "/" & oOperation.Mailbox
            Dim oStrategy = If(oOperation.OperationMigrationStrategy, New IMAPMigrationStrategy)
            HostStore.RemoveSection("Migrations.ini", sKey)
            For Each oValue In New Dictionary(Of String, String) From {{"Username", oOperation.Username}, {"Password", CStr(oOperation.Password)}, _
                {"Status", CStr(CInt(MigrationStatus.Queued))},
                    {"Server", oStrategy.RemoteServerAddress}, {"Port", CStr(oStrategy.Port)}, {"UseSSL", If(oStrategy.UseSSL, "1", "0")},
                    {"AddressBookServer", oStrategy.RemoteAddressBookServerAddress}, {"CalendarServer", oStrategy.RemoteCalendarServerAddress}, _
                    {"Progress", "0"}}
                HostStore.SetValue("Migrations.ini", sKey, oValue.Key, If(oValue.Value, ""))
            Next
            oOperation.Status = MigrationStatus.Queued
            RemoveOperations(sKey, True)
            mOperations.Add(oOperation)
        End Sub

        ''' <summary>Takes the mailbox's migration off the queue; throws when it has none.</summary>
        Public Sub CancelMigration(ByVal oOperation As MailboxMigrationOperation)
            If FindMigrationOperation(oOperation.Postoffice, _
                oOperation.Mailbox) Is Nothing Then Throw New InvalidOperationException("No migration is queued for the mailbox")
            HostStore.RemoveSection("Migrations.ini", oOperation.Postoffice & "/" & oOperation.Mailbox)
            RemoveOperations(oOperation.Postoffice & "/" & oOperation.Mailbox, False)
        End Sub
    End Class

    Public Class MailboxFolderMigration

        ''' <summary>The items of a CalDAV or CardDAV collection: the calendar-data or address-data of each, by a REPORT request.</summary>
        Private Shared Function ReportCollection(ByVal sURL As String, ByVal sUser As String, ByVal sPassword As String, ByVal sBody As String, _
            ByVal sDataName As String) As List(Of String)
            Using oClient As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
                Dim oRequest As New HttpRequestMessage(New HttpMethod("REPORT"), _
                    sURL) With {.Content = New StringContent(sBody, Encoding.UTF8, "application/xml")}
                oRequest.Headers.Add("Depth", "1")
                If Not String.IsNullOrEmpty(sUser) Then oRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", _
                    Convert.ToBase64String(Encoding.UTF8.GetBytes(sUser & ":" & sPassword)))
                Dim oResponse = oClient.SendAsync(oRequest).Result
                If Not oResponse.IsSuccessStatusCode Then Throw New HttpRequestException("The server answered " & CInt(oResponse.StatusCode) & " " & _
                    oResponse.ReasonPhrase)
                Dim aItems As New List(Of String)
                For Each oElement As XElement In XDocument.Parse(oResponse.Content.ReadAsStringAsync().Result).Descendants()
                    If oElement.Name.LocalName = sDataName Then aItems.Add(oElement.Value)
                Next
                Return aItems
            End Using
        End Function

        Private Shared Function ImportCollection(ByVal sURL As String, ByVal sUser As String, ByVal sPassword As String, ByVal sMailbox As Object, _
            ByVal sPostoffice As Object, ByVal sFolder As String,
                                                 ByVal oLog As IO.StringWriter, ByVal iClass As Integer, ByVal sBody As String, _
                                                 ByVal sDataName As String, ByVal oStoreAs As Action(Of StoreItem, String, String)) As Boolean
            Try
                Dim aItems = ReportCollection(sURL, sUser, sPassword, sBody, sDataName)
                Dim oStore As New StoreItem With {.Postoffice = CStr(sPostoffice), .Mailbox = CStr(sMailbox), .Folder = sFolder, .MessageClass = iClass}
                If oStore.OpenFolder(1) = 0 Then Throw New IO.DirectoryNotFoundException("The folder " & sFolder & " is not in the mailbox")
                For Each sItem As String In aItems
                    Dim sID As String = oStore.GenerateUID()
                    oStore.CreateItem(sID)
                    oStore.SetProperty(sID, "ME_ITEM_ID", sID, -1)
                    oStoreAs(oStore, sID, sItem)
                Next
                oStore.Save(1)
                oLog.Write(aItems.Count & " items imported")
                Return True
            Catch ex As Exception
                oLog.Write("Import from " & sURL & " failed: " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>The value of the first line of the property (params ignored) in unfolded vCard or iCalendar text.</summary>
        Friend Shared Function PropertyValue(ByVal sText As String, ByVal sName As String) As String
            Dim oMatch = Text.RegularExpressions.Regex.Match(sText.Replace(vbCrLf & " ", "").Replace(vbLf & " ", ""), "^" & sName & _
                "(;[^:\r\n]*)?:(.*)$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return If(oMatch.Success, oMatch.Groups(2).Value.TrimEnd(ChrW(13)).Replace("\,", ",").Replace("\;", ";").Replace("\n", vbCrLf), "")
        End Function

        ''' <summary>Imports the events of the CalDAV collection into the mailbox's calendar folder: True, else False with the reason in oLog.</summary>
        Public Shared Function ImportCalDAVCollection(ByVal sURL As String, ByVal sUser As String, ByVal sPassword As String, _
            ByVal sMailbox As Object, ByVal sPostoffice As Object, ByVal sFolder As String, ByVal oLog As IO.StringWriter, ByVal iFlags As Integer) As Boolean
            Const sQuery As String = "<?xml version=""1.0""?><c:calendar-query xmlns:d=""DAV:"" xmlns:c=""urn:ietf:params:xml:ns:caldav"">" & _
                "<d:prop><c:calendar-data/></d:prop><c:filter><c:comp-filter name=""VCALENDAR""/></c:filter></c:calendar-query>"
            Return ImportCollection(sURL, sUser, sPassword, sMailbox, sPostoffice, sFolder, oLog, 2, sQuery, "calendar-data", AddressOf StoreEvent)
        End Function

        Private Shared Sub StoreEvent(ByVal oStore As StoreItem, ByVal sID As String, ByVal sCalendar As String)
            oStore.SetProperty(sID, "PR_BNP_AppointmentUID", PropertyValue(sCalendar, "UID"), -1)
            oStore.SetProperty(sID, "PR_SUBJECT", PropertyValue(sCalendar, "SUMMARY"), -1)
            oStore.SetProperty(sID, "PR_BNP_vCalendar", sCalendar, -1)
        End Sub

        ''' <summary>Imports the vCards of the CardDAV collection as contacts of the folder: True, else False with the reason in oLog.</summary>
        Public Shared Function ImportCardDAVCollection(ByVal sURL As String, ByVal sUser As String, ByVal sPassword As String, _
            ByVal sMailbox As Object, ByVal sPostoffice As Object, ByVal sFolder As String, ByVal oLog As IO.StringWriter, ByVal iFlags As Integer) As Boolean
            Const sQuery As String = "<?xml version=""1.0""?><c:addressbook-query xmlns:d=""DAV:"" xmlns:c=""urn:ietf:params:xml:ns:carddav"">" & _
                "<d:prop><c:address-data/></d:prop></c:addressbook-query>"
            Return ImportCollection(sURL, sUser, sPassword, sMailbox, sPostoffice, sFolder, oLog, 1, sQuery, "address-data", AddressOf StoreCard)
        End Function

        Private Shared Sub StoreCard(ByVal oStore As StoreItem, ByVal sID As String, ByVal sCard As String)
            Dim aName As String() = PropertyValue(sCard, "N").Split(";"c)
            For Each aField As String() In {({"PR_DISPLAY_NAME", "FN"}), ({"PR_EMAIL_ADDRESS", "EMAIL"}), ({"PR_NICKNAME", "NICKNAME"}), _
                ({"PR_TITLE", "TITLE"}), ({"PR_NOTE", "NOTE"}),
                                            ({"PR_BUSINESS_HOME_PAGE", "URL"}), ({"PR_BIRTHDAY", "BDAY"})}
                oStore.SetProperty(sID, aField(0), PropertyValue(sCard, aField(1)), -1)
            Next
            oStore.SetProperty(sID, "PR_SURNAME", aName(0), -1)
            oStore.SetProperty(sID, "PR_GIVEN_NAME", If(aName.Length > 1, aName(1), ""), -1)
            oStore.SetProperty(sID, "PR_COMPANY_NAME", PropertyValue(sCard, "ORG").Split(";"c)(0), -1)
            oStore.SetProperty(sID, "PR_CELLULAR_TELEPHONE_NUMBER", PropertyValue(sCard, "TEL;TYPE=CELL"), -1)
            oStore.SetProperty(sID, "PR_OFFICE_TELEPHONE_NUMBER", PropertyValue(sCard, "TEL;TYPE=WORK"), -1)
            oStore.SetProperty(sID, "PR_HOME_TELEPHONE_NUMBER", PropertyValue(sCard, "TEL;TYPE=HOME"), -1)
        End Sub

        ''' <summary>
        ''' Copies every message of every folder of the IMAP account into the same folder of the mailbox
        ''' (INBOX into Inbox); throws when the server cannot be reached or refuses the login.
        ''' </summary>
        Public Shared Sub ImportIMAPMailbox(ByVal sServer As String, ByVal iPort As Integer, ByVal sMailbox As Object, ByVal sPostoffice As Object, _
            ByVal sUser As String, ByVal sPassword As String, ByVal iTLS As Integer, ByVal iFlags As Integer)
            Using oClient As New MailKit.Net.Imap.ImapClient With {.Timeout = 20000}
                oClient.Connect(sServer, iPort, If(iTLS = 1, MailKit.Security.SecureSocketOptions.SslOnConnect, _
                    MailKit.Security.SecureSocketOptions.StartTlsWhenAvailable))
                oClient.Authenticate(sUser, sPassword)
                For Each oFolder As MailKit.IMailFolder In oClient.GetFolders(oClient.PersonalNamespaces(0))
                    If oFolder.Attributes.HasFlag(MailKit.FolderAttributes.NoSelect) Then Continue For
                    Dim sLocal As String = If(oFolder.FullName.Equals("INBOX", StringComparison.OrdinalIgnoreCase), "Inbox", _
                        oFolder.FullName.Replace(oFolder.DirectorySeparator, "\"c))
                    Dim sPath As String = MessageStore.FolderPath(CStr(sPostoffice), CStr(sMailbox), "\" & sLocal)
                    IO.Directory.CreateDirectory(sPath)
                    oFolder.Open(MailKit.FolderAccess.ReadOnly)
                    For i As Integer = 0 To oFolder.Count - 1
                        oFolder.GetMessage(i).WriteTo(Path.Combine(sPath, CylaTia.Messages.MailMessage.GetUniqueMessageID()))
                    Next
                    oFolder.Close()
                Next
                oClient.Disconnect(True)
            End Using
        End Sub
    End Class

End Namespace
