' Stand-in for the host library CylaTia.Administration: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public Class Attachments
        ''' <summary>Adds the files posted with the request to the draft as attachments and answers their names.</summary>
        Public Shared Sub AddUploadedAttachments(ByVal sMailbox As Object, ByVal sPostoffice As Object, ByVal sMessageID As Object, _
            ByVal oRequest As System.Web.HttpRequest, ByVal oResponse As System.Web.HttpResponse, ByVal sRootPath As String)
            Dim sFile As String = Path.Combine(MessageStore.FolderPath(CStr(sPostoffice), CStr(sMailbox), "\Drafts"), CStr(If(sMessageID, "")))
            Dim aNames As New List(Of String)
            If Not String.IsNullOrEmpty(CStr(sMessageID)) AndAlso File.Exists(sFile) AndAlso oRequest.Files.Count > 0 Then
                Dim oMessage As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(sFile)
                Dim oMixed As MimeKit.Multipart = TryCast(oMessage.Body, MimeKit.Multipart)
                If oMixed Is Nothing OrElse oMixed.ContentType.MediaSubtype.ToLowerInvariant() <> "mixed" Then
                    oMixed = New MimeKit.Multipart("mixed") From {oMessage.Body}
                    oMessage.Body = oMixed
                End If
                For i As Integer = 0 To oRequest.Files.Count - 1
                    Dim oFile As System.Web.HttpPostedFile = oRequest.Files(i)
                    Dim sName As String = Path.GetFileName(oFile.FileName)
                    Dim oData As New MemoryStream
                    oFile.InputStream.CopyTo(oData)
                    oData.Position = 0
                    oMixed.Add(New MimeKit.MimePart(If(String.IsNullOrEmpty(oFile.ContentType), "application/octet-stream", oFile.ContentType)) With {
                        .Content = New MimeKit.MimeContent(oData), .ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment),
                        .ContentTransferEncoding = MimeKit.ContentEncoding.Base64, .FileName = sName})
                    aNames.Add(sName)
                Next
                oMessage.WriteTo(sFile)
            End If
            oResponse.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""ATTACH-FILES""><RETURNVALUE>" & If(aNames.Count > 0, 1, 0) & "</RETURNVALUE>")
            For Each sName As String In aNames
                oResponse.Write("<ATTACHMENT><![CDATA[" & sName & "]]></ATTACHMENT>")
            Next
            oResponse.Write("</BASEELEMENT>")
        End Sub
        ''' <summary>Removes the attachments of those names from the stored message and answers how many it removed.</summary>
        Public Shared Sub RemoveAttachment(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sFolder As String, _
            ByVal sMessageID As String, ByVal aNames As String(), ByVal oResponse As System.Web.HttpResponse, ByVal sRootPath As String)
            Dim sFile As String = Path.Combine(MessageStore.FolderPath(CStr(sPostoffice), CStr(sMailbox), sFolder), If(sMessageID, ""))
            Dim iRemoved As Integer = 0
            If Not String.IsNullOrEmpty(sMessageID) AndAlso File.Exists(sFile) Then
                Dim oMessage As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(sFile)
                Dim oNames As New HashSet(Of String)(aNames, StringComparer.OrdinalIgnoreCase)
                For Each oPart As MimeKit.MimeEntity In New List(Of MimeKit.MimeEntity)(oMessage.Attachments)
                    Dim sName As String = If(TryCast(oPart, MimeKit.MimePart)?.FileName, oPart.ContentType.Name)
                    If oNames.Contains(sName) Then
                        Dim oIterator As New MimeKit.MimeIterator(oMessage)
                        While oIterator.MoveNext()
                            If oIterator.Current Is oPart Then
                                CType(oIterator.Parent, MimeKit.Multipart).Remove(oPart)
                                iRemoved += 1
                                Exit While
                            End If
                        End While
                    End If
                Next
                If iRemoved > 0 Then oMessage.WriteTo(sFile)
            End If
            oResponse.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""REMOVE-ATTACHMENT"">")
            oResponse.Write("<RETURNVALUE>" & If(iRemoved > 0, 1, 0) & "</RETURNVALUE><COUNT>" & iRemoved & "</COUNT>")
            oResponse.Write("</BASEELEMENT>")
        End Sub
    End Class

    ''' <summary>
    ''' The directory: a mailbox's own entry is the section "postoffice/mailbox" of the store's
    ''' Directory.ini, holding the properties set on it (PR_DISPLAY_NAME, PR_EMAIL_ADDRESS ...) and
    ''' Unpublished=1 once it is taken out of the directory.
    ''' </summary>
    Partial Public Class Directory
        Public Sub New()
        End Sub
        Public Property Account As String
        Private ReadOnly mFilter As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mEntry As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend Const EntriesFile As String = "Directory.ini"

        ''' <summary>The section of the entry that the filter's POSTOFFICE and MAILBOX name.</summary>
        Private Function FilterSection() As String
            Dim sPostoffice As String = Nothing, sMailbox As String = Nothing
            mFilter.TryGetValue("POSTOFFICE", sPostoffice)
            mFilter.TryGetValue("MAILBOX", sMailbox)
            Return sPostoffice & "/" & sMailbox
        End Function
        ''' <summary>Writes the properties set over those of the filter's entry, which is published again.</summary>
        Private Sub WriteEntry()
            Dim oData = HostStore.ReadIni(EntriesFile)
            Dim oEntry As Dictionary(Of String, String) = Nothing
            If Not oData.TryGetValue(FilterSection(), oEntry) Then
                oEntry = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                oData(FilterSection()) = oEntry
            End If
            For Each oProperty As KeyValuePair(Of String, String) In mEntry
                oEntry(oProperty.Key) = oProperty.Value
            Next
            oEntry.Remove("Unpublished")
            HostStore.WriteIni(EntriesFile, oData)
        End Sub
        Public ReadOnly Property Directory_ClearFilter As Integer
            Get
                mFilter.Clear()
                Return 1
            End Get
        End Property
        ''' <summary>Creates the filter's entry from the properties set: 1.</summary>
        Public ReadOnly Property Directory_CreateEntry As Integer
            Get
                WriteEntry()
                Return 1
            End Get
        End Property
        ''' <summary>1 when the filter's entry exists, else 0.</summary>
        Public ReadOnly Property Directory_GetEntry As Object
            Get
                Return If(HostStore.GetSection(EntriesFile, FilterSection()) Is Nothing, 0, 1)
            End Get
        End Property
        Public Function Directory_SetFilterProperty(ByVal sName As String, ByVal sValue As String) As Integer
            mFilter(sName) = sValue
            Return 1
        End Function
        ''' <summary>Forgets the properties set so far: 1.</summary>
        Public ReadOnly Property DirectoryEntry_Clear As Integer
            Get
                mEntry.Clear()
                Return 1
            End Get
        End Property
        ''' <summary>Writes the properties set into the filter's entry.</summary>
        Public Sub DirectoryEntry_Commit()
            WriteEntry()
        End Sub
        ''' <summary>Sets a property of the entry the next commit writes (a date as yyyy-MM-dd): 1.</summary>
        Public Function DirectoryEntry_SetProperty(ByVal sEntry As String, ByVal sName As String, ByVal oValue As Object) As Integer
            mEntry(sName) = If(TypeOf oValue Is Date, CDate(oValue).ToString("yyyy-MM-dd"), CStr(If(oValue, "")))
            Return 1
        End Function
        Public Property DirectoryEntryID As String
        Public Property DirectoryLocatorID As String
        Public Property DisplayName As String
        Public Property EntryType As Integer
        Public Property Filter As String
        Public Property FilterParameters As String
        Public Property MailAddress As String
        Public Property RecordsPerPage As Integer
        ''' <summary>Takes the Account's entry DirectoryEntryID ("[mailbox]") out of the directory: 1, or 0 when there is no such entry.</summary>
        Public ReadOnly Property RemoveDirectory As Integer
            Get
                Dim sSection As String = Account & "/" & If(DirectoryEntryID, "").Trim("["c, "]"c)
                If HostStore.GetSection(EntriesFile, sSection) Is Nothing Then Return 0
                HostStore.SetValue(EntriesFile, sSection, "Unpublished", "1")
                Return 1
            End Get
        End Property
    End Class

    Partial Public Class Domain
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Property AccountName As String
        Public Property AliasMode As Integer
        Public Property AliasName As String
        Public Property DomainName As String
        Public Property DomainRedirectionHosts As String
        Public Property DomainRedirectionStatus As Integer
        Public Property Host As String
        Public Property PollForMessages As Integer
        Public Property Status As Integer
        Public Property UpStreamHost As String
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class Licensing
        Public Shared ReadOnly Property Features As Object
            Get
                Throw New NotImplementedException("Licensing.Features")
            End Get
        End Property
    End Class

    Public Class Localization
        ''' <summary>The culture name for a language id, e.g. "en" gives "en-US".</summary>
        Public Shared Function GetCultureCodeFromLangId(ByVal sLangId As Object) As String
            Return ARPDev.modTime.ConvertLanguageToCulture(CStr(sLangId))
        End Function
    End Class

    Partial Public Class Mailbox
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Enum ActionCriteriaOperator
            Include = 0
        End Enum
        Public Property Host As String
        ''' <summary>True when the address is the mailbox's own (mailbox@postoffice) or its DefaultAddress option.</summary>
        Public Shared Function MailboxHasAddress(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sAddress As String) As Boolean
            Dim sEmail As String = If(sAddress, "").Trim().Trim("<"c, ">"c)
            Return String.Equals(sEmail, sMailbox & "@" & sPostoffice, StringComparison.OrdinalIgnoreCase) OrElse _
                String.Equals(sEmail, GetDefaultSender(sPostoffice, sMailbox, 0), StringComparison.OrdinalIgnoreCase)
        End Function
        ''' <summary>
        ''' Finds the folder's messages that meet the criterion (older than dAge, subject or sender
        ''' holding sCriteria, at least iSize bytes, or marked bulk) and counts them in oResults.
        ''' Compute only counts; HardDelete deletes them, SoftDelete moves them to Deleted Items and
        ''' DoNothing files them in the archive folder.
        ''' </summary>
        Public Shared Function ProcessFolderItems(ByVal oResults As ProcessResults, ByVal sMailbox As String, ByVal sPostoffice As String, _
            ByVal sFolder As String, ByVal iAction As TargetActions, ByVal sArchiveFolder As String, ByVal oOperator As Object, _
            ByVal iCriteria As ActionCriteriaMode, ByVal dAge As Date, ByVal iSize As Integer, ByVal bRecursive As Boolean, _
            ByVal sCriteria As String) As Boolean
            Dim sFolderPath As String = MessageStore.FolderPath(sPostoffice, sMailbox, sFolder)
            If Not IO.Directory.Exists(sFolderPath) OrElse iCriteria = ActionCriteriaMode.DoNothing Then Return False
            Dim sText As String = If(sCriteria, "").ToLowerInvariant()
            For Each sID As String In MessageStore.MessageIDs(sFolderPath)
                Dim oMessage As New CylaTia.Messages.MailMessage With {.Postoffice = sPostoffice, .UserName = sMailbox, _
                    .RelativeFolderPath = sFolder, .MessageID = sID}
                oMessage.GetMessageSummary()
                Dim bMatch As Boolean
                Select Case iCriteria
                    Case ActionCriteriaMode.Age
                        Dim oDate As DateTimeOffset
                        bMatch = DateTimeOffset.TryParse(oMessage.MessageDate, Globalization.CultureInfo.InvariantCulture, _
                            Globalization.DateTimeStyles.None, oDate) AndAlso oDate.LocalDateTime < dAge
                    Case ActionCriteriaMode.Subject
                        bMatch = oMessage.Subject.ToLowerInvariant().Contains(sText)
                    Case ActionCriteriaMode.Sender
                        bMatch = oMessage.FromRecipients.ToLowerInvariant().Contains(sText)
                    Case ActionCriteriaMode.Size
                        bMatch = New FileInfo(Path.Combine(sFolderPath, sID)).Length >= iSize
                    Case Else
                        bMatch = String.Equals(oMessage.GetHeaderField("Precedence"), "bulk", StringComparison.OrdinalIgnoreCase)
                End Select
                If Not bMatch Then Continue For
                oResults.ItemCount += 1
                Select Case iAction
                    Case TargetActions.HardDelete
                        oMessage.DeleteMessage(False, False)
                    Case TargetActions.SoftDelete
                        oMessage.DeleteMessage(True, False)
                    Case TargetActions.DoNothing
                        IO.Directory.CreateDirectory(MessageStore.FolderPath(sPostoffice, sMailbox, sArchiveFolder))
                        oMessage.MoveMessage(sArchiveFolder)
                End Select
            Next
            Return True
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Public Enum ActionCriteriaMode
            Age = 0
            BulkProcessCriteria = 1
            DoNothing = 2
            Sender = 3
            Size = 4
            Subject = 5
        End Enum
        Public Class ProcessResults
            Public Sub New()
            End Sub
            Public Property ItemCount As Integer
        End Class
        Public Enum TargetActions
            Compute = 0
            DoNothing = 1
            HardDelete = 2
            SoftDelete = 3
        End Enum
    End Class

    Partial Public Module modConfig
        ''' <summary>The address of a stored "[SMTP:address]" form; a value without that form as it is.</summary>
        Public Function GetSMTPAddress(ByVal sValue As Object) As Object
            Dim oMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(CStr(If(sValue, "")), "\[SMTP:([^\]]*)\]", _
                Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return If(oMatch.Success, oMatch.Groups(1).Value, CStr(If(sValue, "")))
        End Function
    End Module

    Partial Public Module modLibrary
        Public Sub LogErrorString(ByVal sMessage As String, Optional ByVal sSource As String = Nothing)
            HostLog.Write("ERROR", If(sSource, "") & " " & sMessage)
        End Sub
        Public Sub LogException(ByVal ex As Exception, Optional ByVal sSource As String = Nothing, Optional ByVal sDetails As String = Nothing)
            HostLog.Write("EXCEPTION", If(sSource, "") & " " & If(sDetails, "") & " " & ex.ToString())
        End Sub
    End Module

    ''' <summary>
    ''' The password policy, in the registry key SOFTWARE\CylaTia\CylaTia\Services\WebMail\Password Policy:
    ''' Status 1 turns it on; Minimum Length and Require Digits (1) are its rules.
    ''' </summary>
    Public Class PasswordPolicy
        Private Const PolicyKey As String = "SOFTWARE\CylaTia\CylaTia\Services\WebMail\Password Policy"
        Private mMinimumLength As Long
        Private mRequireDigits As Boolean

        Public Sub Load()
            mMinimumLength = RegistryAccess.GetRegistryLong(PolicyKey, "Minimum Length", 0, "")
            mRequireDigits = RegistryAccess.GetRegistryLong(PolicyKey, "Require Digits", 0, "") = 1
        End Sub

        Public Shared ReadOnly Property PasswordPolicyStatus As Boolean
            Get
                Return RegistryAccess.GetRegistryLong(PolicyKey, "Status", 0, "") = 1
            End Get
        End Property

        Public Function ValidatePasswordPolicy(ByVal sPassword As String, ByVal sPostoffice As String, ByVal sMailbox As String) As PasswordPolicyViolations
            Dim oViolations As New PasswordPolicyViolations
            If Len(sPassword) < mMinimumLength Then oViolations.Add(PasswordPolicyReason.MinimumLength)
            Dim bDigit As Boolean = False
            For Each cCharacter As Char In If(sPassword, "")
                If Char.IsDigit(cCharacter) Then bDigit = True
            Next
            If mRequireDigits AndAlso Not bDigit Then oViolations.Add(PasswordPolicyReason.RequireDigits)
            Return oViolations
        End Function

        Public Enum PasswordPolicyReason
            MinimumLength = 1
            RequireDigits = 2
        End Enum

        Public Class PasswordPolicyViolations
            Inherits List(Of PasswordPolicyReason)
        End Class
    End Class

    Public Class Postoffice
        ''' <summary>The postoffice of the site the request came to: its host name, without the port, in the registry's sites.</summary>
        Public Shared ReadOnly Property GetDefaultPostoffice As String
            Get
                Return MEWebMail.Features.GetSitePostoffice(HttpContext.Current.Request.Url.Host)
            End Get
        End Property
    End Class

    Public Class Providers
        Public Enum ApplicationInstance
            SHAREDFOLDERS = 0
        End Enum
        Public Enum GrantedLicenseEnum
            SECUREEMAIL = 0
        End Enum
        Public Enum ServerResponse
            ResponseOK = 1
        End Enum
    End Class

    Public Enum ResultCode
        SUCCESS = 1
    End Enum

    Partial Public Class Security
        ''' <summary>Archiving is allowed when the registry's "Allow Archiving" option is 1.</summary>
        Public Shared Function AllowArchiving() As Boolean
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Allow Archiving", 0, "") = 1
        End Function
        ''' <summary>Sharing needs its licence, which the licence server refuses.</summary>
        Public Shared ReadOnly Property AllowSharing As Boolean
            Get
                Return Licensing.AllowSharing()
            End Get
        End Property
    End Class

    Public Class StoreLibrary
        Public Shared Function getGUID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function
        ''' <summary>
        ''' The id as a file name of the store: only letters, digits, "-", "_" and "."; with the extension
        ''' added when missing; "" when nothing is left.
        ''' </summary>
        Public Shared Function GetValidItemFileName(ByVal sID As Object, ByVal sExtension As String) As String
            Dim sName As String = Text.RegularExpressions.Regex.Replace(CStr(If(sID, "")), "[^A-Za-z0-9_.\-]", "").Trim("."c)
            If sName = "" Then Return ""
            If Not sName.EndsWith(sExtension, StringComparison.OrdinalIgnoreCase) Then sName &= sExtension
            Return sName
        End Function
    End Class

    Partial Public Class StoreUtilities
        ''' <summary>Answers the script that closes the dialog's window, and nothing after it.</summary>
        Public Sub CloseDialog(ByVal oResponse As System.Web.HttpResponse)
            oResponse.Write("<html><body><script type=""text/javascript"">window.close();</script></body></html>")
            oResponse.End()
        End Sub
        Public Function FileExists(ByVal sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function
    End Class

    Partial Public Class SystemOption
        ''' <summary>
        ''' 0 when the country is in the comma-separated "Blocked Countries" option of the service's
        ''' section (e.g. "Login-Blocked Countries"; the mailbox's, else its postoffice's, else the
        ''' global one), else 1.
        ''' </summary>
        Public Shared Function CountryIsPermitted(ByVal sCountry As Object, ByVal sPostoffice As Object, ByVal sMailbox As String, _
            ByVal sService As String) As Object
            For Each sCode As String In Options.GetOptionString("Blocked Countries", CStr(sPostoffice), sMailbox, sService).Split(","c)
                If String.Equals(sCode.Trim(), CStr(sCountry), StringComparison.OrdinalIgnoreCase) Then Return 0
            Next
            Return 1
        End Function
        ''' <summary>The country the store's address table gives the address, or "".</summary>
        Public Shared Function GetCountryCodeByIPAddress(ByVal sAddress As String) As String
            Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\GeoIP", sAddress, "", "")
        End Function
        ''' <summary>Reads Value for ValueName in Scope and Query.</summary>
        Public Sub GetOption()
            Value = GetSystemOption(Scope, Query, ValueName, "")
        End Sub
        Public Property Query As String
        Public Property Scope As Integer
        ''' <summary>Stores Value as ValueName in Scope and Query.</summary>
        Public Sub SetOption()
            SetSystemOption(Scope, Query, ValueName, Value)
        End Sub
        Public Property Value As String
        Public Property ValueName As String
    End Class

    Public Enum SystemOptionStatus
        Any = -1
    End Enum

    Public Enum WebMailOptionSwitch
        ForceOnSearch = 2
        MinorOnSearch = 1
    End Enum

    ''' <summary>The mailbox's allow list (MailboxWhitelist), asked about one sender.</summary>
    Public Class Whitelist
        Inherits MailboxWhitelist
        ''' <summary>True when the list holds the address Value or its domain.</summary>
        Public Function GetItem() As Object
            Dim sAddress As String = If(Value, "").Trim()
            Return Contains(sAddress) OrElse Contains(sAddress.Substring(sAddress.LastIndexOf("@"c) + 1))
        End Function
    End Class

End Namespace
