' Stand-in for the host library CylaTia.MailboxContact: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxContact
    Public Class ContactGroup
        Public Sub New()
        End Sub
        Public Sub Fetch()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property GroupName As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property ListID As String
        Public Function ListMembers(Optional ByVal a0 As Object = Nothing, Optional ByVal a1 As Long = 0) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property ModifiedDate As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Postoffice As String
        Public Property RelativeFolderPath As String
        Public Sub SetMembers(ByVal a0 As String, ByVal a1 As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Property UserName As String
    End Class

    Public Class ContactGroups
        Public Sub New()
        End Sub
        Public Function AddGroup(ByVal a0 As String) As CylaTia.MailboxContact.ContactGroup
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property ErrorCode As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function ListGroups(ByVal a0 As String) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public Property Postoffice As Object
        Public Property RelativeFolderPath As String
        Public Function RemoveGroup(ByVal a0 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function UpdateGroup(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Property UserName As Object
    End Class

    Public Class ContactProperties
        Public Sub New()
        End Sub
        Public ReadOnly Property sAssistant As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sBirthday As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sBusiness As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sCountry As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sDepartment As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sEmail As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sEmailOther As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sEmailWork As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub SetFromCollection(ByVal a0 As System.Collections.Specialized.NameValueCollection)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property sFirstName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property sFullName As String
        Public ReadOnly Property sHomeCountry As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sHomeLocality As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sHomePage As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sHomePostalCode As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sHomeProvince As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sHomeStreetAddress As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sIM As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sJobTitle As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sLastName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sLocality As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sMiddleName As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sNickName As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sNote As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sOtherCountry As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sOtherLocality As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sOtherPostalCode As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sOtherProvince As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sOtherStreetAddress As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPhoneF As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPhoneH As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPhoneM As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPhoneP As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPhoneW As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPhotoFileName As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPostalCode As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sProvince As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sPublish As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sStreetAddress As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sTitle As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class Contacts
        Public Sub New()
        End Sub
        Public Function AllowGroups() As Boolean
            Throw New NotImplementedException()
        End Function
        Public Property Filter As String
        Public Property FilterParameters As String
        Public Shared Function GetPhotoData(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As Boolean) As String
            Throw New NotImplementedException()
        End Function
        Public Property GroupMode As Object
        Public ReadOnly Property IndexResult As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function ListContacts(ByVal a0 As Boolean) As System.Data.DataView
            Throw New NotImplementedException()
        End Function
        Public Property Password As String
        Public Property Postoffice As String
        Public Property PostofficeRootPath As String
        Public Property RecordsPerPage As Integer
        Public Property RelativeFolderPath As String
        Public Shared Sub SetContactProperties(ByVal a0 As CylaTia.Store.StoreItem, ByVal a1 As String, ByVal a2 As CylaTia.MailboxContact.ContactProperties, Optional ByVal a3 As Object = Nothing, Optional ByVal a4 As Object = Nothing)
            Throw New NotImplementedException()
        End Sub
        Public Property UserName As String
    End Class

    Public Enum GroupMode
        GroupAsCategory = 0
    End Enum

    Public Enum IndexResult
        IndexFailure = 0
    End Enum

End Namespace
