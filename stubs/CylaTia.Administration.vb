' Stand-in for the host library CylaTia.Administration: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration
    Public Class AddressMap
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Property Account As String
        Public Property DestinationAddress As String
        Public Sub FindClose()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property FindFirstAddressMap As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FindNextAddressMap As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetAddressMap() As Object
            Throw New NotImplementedException()
        End Function
        Public Property Host As String
        Public Shared Function ResolveMailboxFromEmailAddress(ByVal a0 As String, ByVal a1 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Property Scope As String
        Public Sub SetHost()
            Throw New NotImplementedException()
        End Sub
        Public Property SourceAddress As String
        Public Property Status As Object
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Attachments
        Public Shared Sub AddUploadedAttachments(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As System.Web.HttpRequest, ByVal a4 As System.Web.HttpResponse, ByVal a5 As String)
            Throw New NotImplementedException()
        End Sub
        Public Shared Sub RemoveAttachment(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As String, ByVal a3 As String, ByVal a4 As String(), ByVal a5 As System.Web.HttpResponse, ByVal a6 As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class AuthToken
    End Class

    Public Class Criteria
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub AddCriteria()
            Throw New NotImplementedException()
        End Sub
        Public Property CriteriaID As String
        Public Property CriteriaType As String
        Public Property Description As String
        Public Property Frequency As Integer
        Public Sub GetCriteria()
            Throw New NotImplementedException()
        End Sub
        Public Property Mailbox As String
        Public Property Postoffice As String
        Public Property RuleID As String
        Public Property Status As Long
        Public Property Values As String
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DefaultIdentity
        Public Function GetEmail() As String
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class DeviceCapabilities
    End Class

    Public Class Directory
        Public Sub New()
        End Sub
        Public Property Account As String
        Public ReadOnly Property Directory_ClearFilter As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Directory_CreateEntry As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Directory_GetEntry As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Directory_SetFilterProperty(ByVal a0 As String, ByVal a1 As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property DirectoryEntry_Clear As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub DirectoryEntry_Commit()
            Throw New NotImplementedException()
        End Sub
        Public Function DirectoryEntry_SetProperty(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Object) As Integer
            Throw New NotImplementedException()
        End Function
        Public Property DirectoryEntryID As String
        Public Property DirectoryLocatorID As String
        Public Property DisplayName As String
        Public Property EntryType As Integer
        Public Property Filter As String
        Public Property FilterParameters As String
        Public Sub FilterTable(ByVal a0 As System.Data.DataTable, ByVal a1 As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function ListDirectory(ByVal a0 As Object) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public Property MailAddress As String
        Public Property RecordsPerPage As Integer
        Public ReadOnly Property RemoveDirectory As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class Domain
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Property AccountName As String
        Public Property AliasMode As Integer
        Public Property AliasName As String
        Public Property DomainName As String
        Public Property DomainRedirectionHosts As String
        Public Property DomainRedirectionStatus As Integer
        Public Function FindFirstDomain() As Object
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property GetDomain As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Host As String
        Public Property PollForMessages As Integer
        Public Property Status As Integer
        Public Property UpStreamHost As String
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class EAS
        Public Sub New()
        End Sub
        Public Function DeleteDeviceCache() As Object
            Throw New NotImplementedException()
        End Function
        Public Property DeviceID As String
        Public Function ListDevices(ByVal a0 As String) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public Property MailboxName As String
        Public Property Postoffice As String
    End Class

    Public Class Filter
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Property ActionID As String
        Public ReadOnly Property AddFilter As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property CriteriaID As String
        Public Property DefaultOperator As Integer
        Public Property Description As String
        Public Property FilterEntryID As String
        Public Sub FindClose()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property FindFirstFilter As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FindNextFilter As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Mailbox As String
        Public Property Note As String
        Public Property Postoffice As String
        Public ReadOnly Property RemoveFilter As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Status As Integer
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class IdentitiesManager
        Public Sub New()
        End Sub
        Public Sub New(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException()
        End Sub
        Public Function DeSerializeIdentitiesData(ByVal a0 As CylaTia.Administration.IdentityCollection) As Object
            Throw New NotImplementedException()
        End Function
        Public Function DeSerializeSignaturesData(ByVal a0 As CylaTia.Administration.SignatureCollection) As Object
            Throw New NotImplementedException()
        End Function
        Public Function SerializeIdentitiesData(ByVal a0 As CylaTia.Administration.IdentityCollection) As Object
            Throw New NotImplementedException()
        End Function
        Public Function SerializeSignaturesData(ByVal a0 As CylaTia.Administration.SignatureCollection) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Identity
        Public Property DisplayName As String
        Public Property EmailAddress As String
        Public Function GetEmail() As Object
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property GetReplyToAddress As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property GetSignatureID As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function ID() As String
            Throw New NotImplementedException()
        End Function
        Public Property Mailbox As String
        Public Property Postoffice As String
        Public Property ReplyToAddress As String
        Public Sub SetDisplayName(ByVal a0 As String)
            Throw New NotImplementedException()
        End Sub
        Public Property SignatureID As String
        Public Function Update(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class IdentityCollection
        Public Function AddIdentity(ByVal a0 As CylaTia.Administration.Identity) As Object
            Throw New NotImplementedException()
        End Function
        Public Function DeleteIdentity(ByVal a0 As String, ByVal a1 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetIdentityByID(ByVal a0 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetIdentityByName(ByVal a0 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetMissingAddressMapIdentities() As IEnumerable(Of CylaTia.Administration.Identity)
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Identities As Dictionary(Of String, CylaTia.Administration.Identity)
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function IdentityExists(ByVal a0 As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class InteropTimeZoneInfo
        Public ReadOnly Property CurrentUtcOffset As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property DisplayName As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetUtcOffset(ByVal a0 As Date, ByVal a1 As DateTimeKind) As Object
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property StandardUtcOffset As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class iPhoneConfiguration
    End Class

    Partial Public Class Licensing
        Public Shared ReadOnly Property Features As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class Localization
        Public Shared Function GetCultureCodeFromLangId(ByVal a0 As Object) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Mailbox
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Shared ReadOnly Property ActionCriteriaOperator As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared Function BuildMailboxOptionNode(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function EditMailbox(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Long, ByVal a4 As Object, ByVal a5 As Object, ByVal a6 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub FindClose()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property FindFirstMailbox As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FindNextMailbox As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetAutoResponderContents() As String
            Throw New NotImplementedException()
        End Function
        Public Function GetAutoResponderStatus() As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function GetAutoResponderSubject() As String
            Throw New NotImplementedException()
        End Function
        Public Function GetAutoSignatureStatus(ByVal a0 As String, ByVal a1 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCharset() As String
            Throw New NotImplementedException()
        End Function
        Public Function GetCulture() As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetDefaultSender(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Integer) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetDisplayName(Optional ByVal a0 As String = Nothing, Optional ByVal a1 As String = Nothing, Optional ByVal a2 As String = Nothing, Optional ByVal a3 As Object = Nothing) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetMailbox() As Long
            Throw New NotImplementedException()
        End Function
        Public Function GetMailboxOptionsValues(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetSignature(ByVal a0 As String, ByVal a1 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetTimeZone() As String
            Throw New NotImplementedException()
        End Function
        Public Property Host As String
        Public Property Limit As Integer
        Public Property Mailbox As String
        Public Shared Function MailboxHasAddress(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Property MailboxName As String
        Public Property Postoffice As String
        Public Property PostofficeRootPath As String
        Public Shared Function ProcessFolderItems(ByVal a0 As CylaTia.Administration.Mailbox.ProcessResults, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As CylaTia.Administration.Mailbox.TargetActions, ByVal a5 As String, ByVal a6 As Object, ByVal a7 As CylaTia.Administration.Mailbox.ActionCriteriaMode, ByVal a8 As Date, ByVal a9 As Integer, ByVal a10 As Boolean, ByVal a11 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Property RedirectAddress As String
        Public Property RedirectStatus As Integer
        Public Shared Function RFC3501_DecodeMailbox(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function RFC3501_EncodeMailbox(ByVal a0 As String, ByVal a1 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub SetAutoResponderContents(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetAutoResponderStatus(ByVal a0 As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetAutoSignatureStatus(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetDisplayName(ByVal a0 As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetMailboxStringValue(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetSignature(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String)
            Throw New NotImplementedException()
        End Sub
        Public Property Size As Integer
        Public Property Status As Integer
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

    Public Class MailboxBlacklist
        Public Sub New()
        End Sub
        Public Property Account As Object
        Public Function Add() As Long
            Throw New NotImplementedException()
        End Function
        Public Function Delete() As Long
            Throw New NotImplementedException()
        End Function
        Public Function Edit(ByVal a0 As Object) As Long
            Throw New NotImplementedException()
        End Function
        Public Function ListItems() As System.Data.DataTable
            Throw New NotImplementedException()
        End Function
        Public Property Mode As Integer
        Public Property User As Object
        Public Property Value As Object
    End Class

    Public Class MailboxWhitelist
        Public Sub New()
        End Sub
        Public Property Account As Object
        Public Function Add() As Long
            Throw New NotImplementedException()
        End Function
        Public Function Delete() As Long
            Throw New NotImplementedException()
        End Function
        Public Function Edit(ByVal a0 As Object) As Long
            Throw New NotImplementedException()
        End Function
        Public Function ListItems() As System.Data.DataTable
            Throw New NotImplementedException()
        End Function
        Public Property Mode As Integer
        Public Property User As Object
        Public Property Value As Object
    End Class

    Public Class ManagedIdentity
        Inherits Identity
    End Class

    Public Module modAudit
        Public Sub AuditEntry(ByVal a0 As Integer, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, ByVal a4 As Integer, ByVal a5 As Integer)
            Throw New NotImplementedException()
        End Sub
    End Module

    Partial Public Module modConfig
        Public Function GetMailConfigDirectory(ByVal a0 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetSMTPAddress(ByVal a0 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function IsValidEmail(ByVal a0 As String) As Boolean
            Throw New NotImplementedException()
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

    Public Module modTimeZone
        Public Function GetCurrentTimeZone() As CylaTia.Administration.InteropTimeZoneInfo
            Throw New NotImplementedException()
        End Function
        Public Function GetTimeZonebyID(ByVal a0 As String) As CylaTia.Administration.InteropTimeZoneInfo
            Throw New NotImplementedException()
        End Function
    End Module

    Partial Public Class Options
        Public Shared Function CanChangePassword(ByVal a0 As String, ByVal a1 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Function CanConfigureAutoResponder(ByVal a0 As String, ByVal a1 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Function CanSend(ByVal a0 As String, ByVal a1 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetEditorFont(ByVal a0 As String, ByVal a1 As String, ByVal a2 As CylaTia.Administration.SystemOption) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetEditorFontSize(ByVal a0 As String, ByVal a1 As String, ByVal a2 As CylaTia.Administration.SystemOption) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetOptionString(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, Optional ByVal a3 As String = Nothing) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetOptionValue(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, Optional ByVal a3 As Long = Nothing, Optional ByVal a4 As String = Nothing, Optional ByVal a5 As Long = Nothing, Optional ByVal a6 As CylaTia.Administration.SystemOption = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetReplyAddress(ByVal a0 As String, ByVal a1 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetSingleUserOptionValue(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As String, Optional ByVal a4 As String = Nothing) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetSystemOptionStatus(ByVal a0 As String, Optional ByVal a1 As String = Nothing, Optional ByVal a2 As String = Nothing, Optional ByVal a3 As String = Nothing) As Integer
            Throw New NotImplementedException()
        End Function
        Public Shared Function IsDemoAccount(ByVal a0 As String, ByVal a1 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function UseDeletedItemsFolder(ByVal a0 As Object, ByVal a1 As Object) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class PasswordPolicy
        Public Sub New()
        End Sub
        Public Sub Load()
            Throw New NotImplementedException()
        End Sub
        Public Shared ReadOnly Property PasswordPolicyStatus As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function ValidatePasswordPolicy(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As CylaTia.Administration.PasswordPolicy.PasswordPolicyViolations
            Throw New NotImplementedException()
        End Function
        Public Enum PasswordPolicyReason
            None = 0
        End Enum
        Public Class PasswordPolicyViolations
            Inherits List(Of PasswordPolicyReason)
        End Class
    End Class

    Public Class POPRetriever
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Function AddPOPRetreiver() As Object
            Throw New NotImplementedException()
        End Function
        Public Property APOP As Integer
        Public Property CheckEvery As Integer
        Public Property DownloadNewOnly As Integer
        Public Function EditPOPRetreiver(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Integer, ByVal a4 As Object, ByVal a5 As Object, ByVal a6 As Object, ByVal a7 As String, ByVal a8 As String, ByVal a9 As Object, ByVal a10 As Integer, ByVal a11 As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub FindClose()
            Throw New NotImplementedException()
        End Sub
        Public Function FindFirstPOPRetreiver() As Object
            Throw New NotImplementedException()
        End Function
        Public Function FindNextPOPRetreiver() As Object
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property GetPOPRetreiver As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property LastUsed As Integer
        Public Property LeaveOnServer As Integer
        Public Property LocalMailbox As String
        Public Property LocalPostoffice As String
        Public Property MailServer As String
        Public Property Password As String
        Public Property Port As Integer
        Public ReadOnly Property RemovePOPRetreiver As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Status As Integer
        Public Property UserName As String
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Postoffice
        Public Shared ReadOnly Property GetDefaultPostoffice As String
            Get
                Throw New NotImplementedException()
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
            ResponseOK = 0
        End Enum
    End Class

    Partial Public Class RegistryAccess
    End Class

    Public Enum ResultCode
        SUCCESS = 0
    End Enum

    Partial Public Class Security
        Public Function AddConnection(ByVal a0 As String, ByVal a1 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function AddShare(ByVal a0 As String, ByVal a1 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function AllowArchiving() As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared ReadOnly Property AllowSharing As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared Function BuildURI(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Property CurrentPostoffice As String
        Public Property CurrentUser As String
        Public Shared Function GetMailboxFromURI(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetPostofficeFromURI(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetResourceFromURI(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetSessionKey(ByVal a0 As String, ByVal a1 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetSharedResourcesAsXML(ByVal a0 As Object, ByVal a1 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetShares(ByVal a0 As String, ByVal a1 As Boolean) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public Function GetUserAccess(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function HasAccess(ByVal a0 As String, ByVal a1 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function ListSharedMailboxesAsXML(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Sub RemoveAccess(ByVal a0 As String, ByVal a1 As String)
            Throw New NotImplementedException()
        End Sub
        Public Function RemoveConnection(ByVal a0 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function RemoveShare(ByVal a0 As String, ByVal a1 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Sub SetAccess(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String)
            Throw New NotImplementedException()
        End Sub
        Public Function ShareExists(ByVal a0 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function ValidSession(ByVal a0 As String, ByVal a1 As Object, ByVal a2 As Object) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class Settings
        Public Shared Function GetControl(ByVal a0 As String, ByVal a1 As Dictionary(Of String, String)) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetControlValue(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Dictionary(Of String, String)) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Sub GetSettingList(ByVal a0 As Dictionary(Of String, String))
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class Signature
        Public ReadOnly Property DisplayName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetText(ByVal a0 As Boolean) As String
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property ID As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub SetDisplayName(ByVal a0 As String)
            Throw New NotImplementedException()
        End Sub
        Public Function SetText(ByVal a0 As String, ByVal a1 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class SignatureCollection
        Public Function AddSignature(ByVal a0 As String, ByVal a1 As String, ByVal a2 As CylaTia.Administration.Signature, ByVal a3 As String, ByVal a4 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function DeleteSignature(ByVal a0 As String, ByVal a1 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetSignatureByID(ByVal a0 As String) As CylaTia.Administration.Signature
            Throw New NotImplementedException()
        End Function
        Public Function GetSignatureByName(ByVal a0 As String) As CylaTia.Administration.Signature
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Signatures As Dictionary(Of String, CylaTia.Administration.Signature)
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class StoreLibrary
        Public Shared Function getGUID() As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetValidItemFileName(ByVal a0 As Object, ByVal a1 As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class StoreUtilities
        Public Sub CloseDialog(ByVal a0 As System.Web.HttpResponse)
            Throw New NotImplementedException()
        End Sub
        Public Function Date_FormatMailTime(ByVal a0 As Date) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FileExists(ByVal a0 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetSubString(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function ValidMailEmailAddress(ByVal a0 As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class StringPredicate
    End Class

    Public Class SyncML
        Public Sub New()
        End Sub
        Public Function DeleteCache() As Object
            Throw New NotImplementedException()
        End Function
        Public Property DeviceID As String
        Public Function ListDevices(ByVal a0 As String) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public Property MailboxName As String
        Public Property Postoffice As String
    End Class

    Partial Public Class SystemOption
        Public Shared Function CountryIsPermitted(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As String, ByVal a3 As String) As Object
            Throw New NotImplementedException()
        End Function
        ''' <summary>The country the store's address table gives the address, or "".</summary>
        Public Shared Function GetCountryCodeByIPAddress(ByVal sAddress As String) As String
            Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\GeoIP", sAddress, "", "")
        End Function
        Public Sub GetOption()
            Throw New NotImplementedException()
        End Sub
        Public Property Query As String
        Public Property Scope As Integer
        Public Sub SetOption()
            Throw New NotImplementedException()
        End Sub
        Public Shared ReadOnly Property SystemOptionType As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Value As String
        Public Property ValueName As String
    End Class

    Public Enum SystemOptionStatus
        Any = 0
    End Enum

    Public Class Task
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Property ActionID As String
        Public Sub AddTask()
            Throw New NotImplementedException()
        End Sub
        Public Property Description As String
        Public Sub FindClose()
            Throw New NotImplementedException()
        End Sub
        Public Function FindFirstTask() As Object
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property FindNextTask As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Mailbox As String
        Public Property Postoffice As String
        Public Property Status As Integer
        Public Property TaskID As String
        Public Property TaskType As String
        Public Property Values As String
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class UseMobilePrompt
    End Class

    Partial Public Class WebMailLoginResult
    End Class

    Public Enum WebMailOptionSwitch
        ForceOnSearch = 0
        MinorOnSearch = 1
    End Enum

    Public Class Whitelist
        Public Sub New()
        End Sub
        Public Property Account As String
        Public Function GetItem() As Object
            Throw New NotImplementedException()
        End Function
        Public Property Mode As Integer
        Public Property User As String
        Public Property Value As String
    End Class

End Namespace
