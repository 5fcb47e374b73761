' Stand-in for the host library CylaTia.MailboxContact: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.MailboxContact
    Public Class ContactGroup
        Public Sub New()
        End Sub
        Public Sub Fetch()
            Throw New NotImplementedException("ContactGroup.Fetch")
        End Sub
        Public ReadOnly Property GroupName As Object
            Get
                Throw New NotImplementedException("ContactGroup.GroupName")
            End Get
        End Property
        Public Property ListID As String
        Public Function ListMembers(Optional ByVal a0 As Object = Nothing, Optional ByVal a1 As Long = 0) As System.Data.DataView
            Throw New NotImplementedException("ContactGroup.ListMembers")
        End Function
        Public ReadOnly Property ModifiedDate As Object
            Get
                Throw New NotImplementedException("ContactGroup.ModifiedDate")
            End Get
        End Property
        Public Property Postoffice As String
        Public Property RelativeFolderPath As String
        Public Sub SetMembers(ByVal a0 As String, ByVal a1 As Boolean)
            Throw New NotImplementedException("ContactGroup.SetMembers")
        End Sub
        Public Property UserName As String
    End Class

    Public Class ContactGroups
        Public Sub New()
        End Sub
        Public Function AddGroup(ByVal a0 As String) As CylaTia.MailboxContact.ContactGroup
            Throw New NotImplementedException("ContactGroups.AddGroup")
        End Function
        Public ReadOnly Property ErrorCode As Object
            Get
                Throw New NotImplementedException("ContactGroups.ErrorCode")
            End Get
        End Property
        Public Function ListGroups(ByVal a0 As String) As System.Data.DataView
            Throw New NotImplementedException("ContactGroups.ListGroups")
        End Function
        Public Property Postoffice As Object
        Public Property RelativeFolderPath As String
        Public Function RemoveGroup(ByVal a0 As String) As Boolean
            Throw New NotImplementedException("ContactGroups.RemoveGroup")
        End Function
        Public Function UpdateGroup(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As Object
            Throw New NotImplementedException("ContactGroups.UpdateGroup")
        End Function
        Public Property UserName As Object
    End Class

    Public Class ContactProperties
        Public Sub New()
        End Sub
        Public ReadOnly Property sAssistant As Object
            Get
                Throw New NotImplementedException("ContactProperties.sAssistant")
            End Get
        End Property
        Public ReadOnly Property sBirthday As String
            Get
                Throw New NotImplementedException("ContactProperties.sBirthday")
            End Get
        End Property
        Public ReadOnly Property sBusiness As Object
            Get
                Throw New NotImplementedException("ContactProperties.sBusiness")
            End Get
        End Property
        Public ReadOnly Property sCountry As Object
            Get
                Throw New NotImplementedException("ContactProperties.sCountry")
            End Get
        End Property
        Public ReadOnly Property sDepartment As Object
            Get
                Throw New NotImplementedException("ContactProperties.sDepartment")
            End Get
        End Property
        Public ReadOnly Property sEmail As Object
            Get
                Throw New NotImplementedException("ContactProperties.sEmail")
            End Get
        End Property
        Public ReadOnly Property sEmailOther As Object
            Get
                Throw New NotImplementedException("ContactProperties.sEmailOther")
            End Get
        End Property
        Public ReadOnly Property sEmailWork As Object
            Get
                Throw New NotImplementedException("ContactProperties.sEmailWork")
            End Get
        End Property
        Public Sub SetFromCollection(ByVal a0 As System.Collections.Specialized.NameValueCollection)
            Throw New NotImplementedException("ContactProperties.SetFromCollection")
        End Sub
        Public ReadOnly Property sFirstName As String
            Get
                Throw New NotImplementedException("ContactProperties.sFirstName")
            End Get
        End Property
        Public Property sFullName As String
        Public ReadOnly Property sHomeCountry As Object
            Get
                Throw New NotImplementedException("ContactProperties.sHomeCountry")
            End Get
        End Property
        Public ReadOnly Property sHomeLocality As Object
            Get
                Throw New NotImplementedException("ContactProperties.sHomeLocality")
            End Get
        End Property
        Public ReadOnly Property sHomePage As Object
            Get
                Throw New NotImplementedException("ContactProperties.sHomePage")
            End Get
        End Property
        Public ReadOnly Property sHomePostalCode As Object
            Get
                Throw New NotImplementedException("ContactProperties.sHomePostalCode")
            End Get
        End Property
        Public ReadOnly Property sHomeProvince As Object
            Get
                Throw New NotImplementedException("ContactProperties.sHomeProvince")
            End Get
        End Property
        Public ReadOnly Property sHomeStreetAddress As Object
            Get
                Throw New NotImplementedException("ContactProperties.sHomeStreetAddress")
            End Get
        End Property
        Public ReadOnly Property sIM As Object
            Get
                Throw New NotImplementedException("ContactProperties.sIM")
            End Get
        End Property
        Public ReadOnly Property sJobTitle As Object
            Get
                Throw New NotImplementedException("ContactProperties.sJobTitle")
            End Get
        End Property
        Public ReadOnly Property sLastName As String
            Get
                Throw New NotImplementedException("ContactProperties.sLastName")
            End Get
        End Property
        Public ReadOnly Property sLocality As Object
            Get
                Throw New NotImplementedException("ContactProperties.sLocality")
            End Get
        End Property
        Public ReadOnly Property sMiddleName As Object
            Get
                Throw New NotImplementedException("ContactProperties.sMiddleName")
            End Get
        End Property
        Public ReadOnly Property sNickName As Object
            Get
                Throw New NotImplementedException("ContactProperties.sNickName")
            End Get
        End Property
        Public ReadOnly Property sNote As Object
            Get
                Throw New NotImplementedException("ContactProperties.sNote")
            End Get
        End Property
        Public ReadOnly Property sOtherCountry As Object
            Get
                Throw New NotImplementedException("ContactProperties.sOtherCountry")
            End Get
        End Property
        Public ReadOnly Property sOtherLocality As Object
            Get
                Throw New NotImplementedException("ContactProperties.sOtherLocality")
            End Get
        End Property
        Public ReadOnly Property sOtherPostalCode As Object
            Get
                Throw New NotImplementedException("ContactProperties.sOtherPostalCode")
            End Get
        End Property
        Public ReadOnly Property sOtherProvince As Object
            Get
                Throw New NotImplementedException("ContactProperties.sOtherProvince")
            End Get
        End Property
        Public ReadOnly Property sOtherStreetAddress As Object
            Get
                Throw New NotImplementedException("ContactProperties.sOtherStreetAddress")
            End Get
        End Property
        Public ReadOnly Property sPhoneF As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPhoneF")
            End Get
        End Property
        Public ReadOnly Property sPhoneH As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPhoneH")
            End Get
        End Property
        Public ReadOnly Property sPhoneM As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPhoneM")
            End Get
        End Property
        Public ReadOnly Property sPhoneP As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPhoneP")
            End Get
        End Property
        Public ReadOnly Property sPhoneW As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPhoneW")
            End Get
        End Property
        Public ReadOnly Property sPhotoFileName As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPhotoFileName")
            End Get
        End Property
        Public ReadOnly Property sPostalCode As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPostalCode")
            End Get
        End Property
        Public ReadOnly Property sProvince As Object
            Get
                Throw New NotImplementedException("ContactProperties.sProvince")
            End Get
        End Property
        Public ReadOnly Property sPublish As Object
            Get
                Throw New NotImplementedException("ContactProperties.sPublish")
            End Get
        End Property
        Public ReadOnly Property sStreetAddress As Object
            Get
                Throw New NotImplementedException("ContactProperties.sStreetAddress")
            End Get
        End Property
        Public ReadOnly Property sTitle As Object
            Get
                Throw New NotImplementedException("ContactProperties.sTitle")
            End Get
        End Property
    End Class

    Partial Public Class Contacts
        Public Sub New()
        End Sub
        ''' <summary>Contact groups are on unless the global "Contact Groups" option is 0.</summary>
        Public Function AllowGroups() As Boolean
            Return CylaTia.Administration.Options.GetOptionString("Contact Groups", "", "") <> "0"
        End Function
        Public Property Filter As String
        Public Property FilterParameters As String
        Public Shared Function GetPhotoData(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As Boolean) As String
            Throw New NotImplementedException("Contacts.GetPhotoData")
        End Function
        Public Property GroupMode As Object
        Public Property Password As String
        Public Property Postoffice As String
        Public Property PostofficeRootPath As String
        Public Property RecordsPerPage As Integer
        Public Property RelativeFolderPath As String
        Public Shared Sub SetContactProperties(ByVal a0 As CylaTia.Store.StoreItem, ByVal a1 As String, ByVal a2 As CylaTia.MailboxContact.ContactProperties, Optional ByVal a3 As Object = Nothing, Optional ByVal a4 As Object = Nothing)
            Throw New NotImplementedException("Contacts.SetContactProperties")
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
