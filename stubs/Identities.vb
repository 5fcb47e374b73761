' Stand-in for the host's sender identities and signatures (CylaTia.Administration): a mailbox's
' identities and signatures are kept in the store's Identities.ini, a section per item named
' "postoffice/mailbox|I|id" or "postoffice/mailbox|S|id".
Imports System.Text.RegularExpressions
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    ''' <summary>Reads and writes a mailbox's identities and signatures.</summary>
    Public Class IdentitiesManager
        Private ReadOnly mPostoffice As String
        Private ReadOnly mMailbox As String

        Public Sub New(ByVal sPostoffice As String, ByVal sMailbox As String)
            mPostoffice = sPostoffice
            mMailbox = sMailbox
        End Sub

        Private Function Prefix(ByVal sKind As String) As String
            Return mPostoffice & "/" & mMailbox & "|" & sKind & "|"
        End Function

        Private Function Read(ByVal sKind As String) As IEnumerable(Of KeyValuePair(Of String, Dictionary(Of String, String)))
            Dim oItems As New List(Of KeyValuePair(Of String, Dictionary(Of String, String)))
            For Each oSection As KeyValuePair(Of String, Dictionary(Of String, String)) In HostStore.ReadIni("Identities.ini")
                If oSection.Key.StartsWith(Prefix(sKind), StringComparison.OrdinalIgnoreCase) Then oItems.Add(oSection)
            Next
            Return oItems
        End Function

        Private Sub Write(ByVal sKind As String, ByVal oItems As IEnumerable(Of KeyValuePair(Of String, Dictionary(Of String, String))))
            Dim oData = HostStore.ReadIni("Identities.ini")
            For Each sKey As String In New List(Of String)(oData.Keys)
                If sKey.StartsWith(Prefix(sKind), StringComparison.OrdinalIgnoreCase) Then oData.Remove(sKey)
            Next
            For Each oItem As KeyValuePair(Of String, Dictionary(Of String, String)) In oItems
                oData(Prefix(sKind) & oItem.Key) = oItem.Value
            Next
            HostStore.WriteIni("Identities.ini", oData)
        End Sub

        Public Function DeSerializeIdentitiesData(ByRef oIdentities As IdentityCollection) As Integer
            oIdentities = New IdentityCollection(mPostoffice, mMailbox)
            For Each oItem In Read("I")
                Dim oIdentity As New ManagedIdentity With {.Postoffice = mPostoffice, .Mailbox = mMailbox, .DisplayName = oItem.Value("Name"), _
                    .EmailAddress = oItem.Value("Email"), .ReplyToAddress = oItem.Value("ReplyTo"), .SignatureID = oItem.Value("Signature")}
                oIdentity.SetID(oItem.Key.Substring(Prefix("I").Length))
                oIdentities.Identities(oIdentity.ID()) = oIdentity
            Next
            Return 1
        End Function

        Public Function SerializeIdentitiesData(ByVal oIdentities As IdentityCollection) As Integer
            Dim oItems As New List(Of KeyValuePair(Of String, Dictionary(Of String, String)))
            For Each oIdentity As Identity In oIdentities.Identities.Values
                oItems.Add(New KeyValuePair(Of String, Dictionary(Of String, String))(oIdentity.ID(), New Dictionary(Of String, String) From {
                    {"Name", oIdentity.DisplayName}, {"Email", oIdentity.EmailAddress}, {"ReplyTo", If(oIdentity.ReplyToAddress, "")}, _
                    {"Signature", If(oIdentity.SignatureID, "")}}))
            Next
            Write("I", oItems)
            Return 1
        End Function

        Public Function DeSerializeSignaturesData(ByRef oSignatures As SignatureCollection) As Integer
            oSignatures = New SignatureCollection
            For Each oItem In Read("S")
                Dim oSignature As New Signature(oItem.Key.Substring(Prefix("S").Length))
                oSignature.SetDisplayName(oItem.Value("Name"))
                oSignature.SetText(oItem.Value("Text"), oItem.Value("HTML") = "1")
                oSignatures.Signatures(oSignature.ID) = oSignature
            Next
            Return 1
        End Function

        Public Function SerializeSignaturesData(ByVal oSignatures As SignatureCollection) As Integer
            Dim oItems As New List(Of KeyValuePair(Of String, Dictionary(Of String, String)))
            For Each oSignature As Signature In oSignatures.Signatures.Values
                oItems.Add(New KeyValuePair(Of String, Dictionary(Of String, String))(oSignature.ID, New Dictionary(Of String, String) From {
                    {"Name", oSignature.DisplayName}, {"Text", oSignature.Text}, {"HTML", If(oSignature.IsHTML, "1", "0")}}))
            Next
            Write("S", oItems)
            Return 1
        End Function
    End Class

    ''' <summary>A sender identity: the name and address mail is sent as, its reply-to address and signature.</summary>
    Public Class Identity
        Public Property Postoffice As String
        Public Property Mailbox As String
        Public Property DisplayName As String = ""
        Public Property EmailAddress As String = ""
        Public Property ReplyToAddress As String = ""
        Public Property SignatureID As String = ""
        Private mID As String = ""

        Public Function ID() As String
            Return mID
        End Function

        Friend Sub SetID(ByVal sID As String)
            mID = sID
        End Sub

        ''' <summary>The From address: "Name" &lt;address&gt;, or the bare address without a name.</summary>
        Public Overridable Function GetEmail() As String
            Return If(String.IsNullOrEmpty(DisplayName), EmailAddress, """" & DisplayName.Replace("""", "") & """ <" & EmailAddress & ">")
        End Function

        Public ReadOnly Property GetReplyToAddress As String
            Get
                Return ReplyToAddress
            End Get
        End Property

        Public ReadOnly Property GetSignatureID As String
            Get
                Return SignatureID
            End Get
        End Property

        Public Sub SetDisplayName(ByVal sName As String)
            DisplayName = sName
        End Sub

        Public Function Update(ByVal sName As String, ByVal sEmail As String, ByVal sReplyTo As String, ByVal sSignatureID As String) As Integer
            DisplayName = sName
            EmailAddress = sEmail
            ReplyToAddress = sReplyTo
            SignatureID = sSignatureID
            Return 1
        End Function
    End Class

    ''' <summary>An identity the user made.</summary>
    Public Class ManagedIdentity
        Inherits Identity
    End Class

    ''' <summary>The mailbox's own identity, "[DEFAULT]": its default sender address.</summary>
    Public Class DefaultIdentity
        Inherits Identity

        Public Overrides Function GetEmail() As String
            Return CylaTia.Administration.Mailbox.GetDefaultSender(Postoffice, MyBase.Mailbox, 0)
        End Function
    End Class

    Public Class IdentityCollection
        Private ReadOnly mPostoffice As String
        Private ReadOnly mMailbox As String
        Public ReadOnly Property Identities As New Dictionary(Of String, Identity)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal sPostoffice As String, ByVal sMailbox As String)
            mPostoffice = sPostoffice
            mMailbox = sMailbox
        End Sub

        ''' <summary>Adds the identity with a new ID: 1, or 0 when one of that name exists.</summary>
        Public Function AddIdentity(ByVal oIdentity As Identity) As Integer
            If IdentityExists(oIdentity.DisplayName) Then Return 0
            oIdentity.SetID(Guid.NewGuid().ToString("N").ToUpperInvariant())
            Identities(oIdentity.ID()) = oIdentity
            Return 1
        End Function

        Public Function DeleteIdentity(ByVal sID As String, ByVal bSave As Boolean) As Integer
            Return If(Identities.Remove(If(sID, "")), 1, 0)
        End Function

        ''' <summary>The identity of that ID; "[DEFAULT]" is the mailbox's own.</summary>
        Public Function GetIdentityByID(ByVal sID As String) As Identity
            If String.Equals(sID, "[DEFAULT]", StringComparison.OrdinalIgnoreCase) Then
                Dim oDefault As New DefaultIdentity With {.Postoffice = mPostoffice, .Mailbox = mMailbox}
                oDefault.SetID("[DEFAULT]")
                Return oDefault
            End If
            Dim oIdentity As Identity = Nothing
            Return If(Identities.TryGetValue(If(sID, ""), oIdentity), oIdentity, Nothing)
        End Function

        Public Function GetIdentityByName(ByVal sName As String) As Identity
            For Each oIdentity As Identity In Identities.Values
                If String.Equals(oIdentity.DisplayName, sName, StringComparison.OrdinalIgnoreCase) Then Return oIdentity
            Next
            Return Nothing
        End Function

        Public Function IdentityExists(ByVal sName As String) As Boolean
            Return GetIdentityByName(sName) IsNot Nothing
        End Function

        ''' <summary>An identity for each address the address map delivers to the mailbox that no identity uses, named as the mailbox.</summary>
        Public Function GetMissingAddressMapIdentities() As IEnumerable(Of Identity)
            Dim oList As New List(Of Identity)
            Dim sName As String = Mailbox.GetDisplayName(mMailbox, mPostoffice)
            Dim oUsed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each oIdentity As Identity In Identities.Values
                oUsed.Add(oIdentity.EmailAddress)
            Next
            For Each oEntry As Dictionary(Of String, String) In HostStore.ReadIni("AddressMap.ini").Values
                If Not oEntry.ContainsKey("Destination") Then Continue For
                If Not String.Equals(oEntry("Destination"), "[SF:" & mPostoffice & "/" & mMailbox & "]", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim sAddress As String = Regex.Match(If(oEntry.ContainsKey("Source"), oEntry("Source"), ""), "^\[SMTP:([^\]*]+)\]$").Groups(1).Value
                If sAddress = "" OrElse oUsed.Contains(sAddress) Then Continue For
                Dim oIdentity As New Identity With {.Postoffice = mPostoffice, .Mailbox = mMailbox, .DisplayName = sName, .EmailAddress = sAddress}
                oIdentity.SetID(sAddress)
                oList.Add(oIdentity)
            Next
            Return oList
        End Function
    End Class

    ''' <summary>A named signature, kept as text or HTML.</summary>
    Public Class Signature
        Public ReadOnly Property ID As String
        Public ReadOnly Property DisplayName As String = ""
        Friend Text As String = ""
        Friend IsHTML As Boolean

        Friend Sub New(ByVal sID As String)
            ID = sID
        End Sub

        Public Sub SetDisplayName(ByVal sName As String)
            _DisplayName = sName
        End Sub

        Public Function SetText(ByVal sText As String, ByVal bHTML As Boolean) As Integer
            Text = If(sText, "")
            IsHTML = bHTML
            Return 1
        End Function

        ''' <summary>The text as HTML, or as plain text (tags removed, breaks as new lines).</summary>
        Public Function GetText(ByVal bHTML As Boolean) As String
            If bHTML OrElse Not IsHTML Then Return If(bHTML AndAlso Not IsHTML, _
                HttpUtility.HtmlEncode(Text).Replace(vbCrLf, "<br />").Replace(vbLf, "<br />"), Text)
            Return HttpUtility.HtmlDecode(Regex.Replace(Regex.Replace(Text, "<br\s*/?>|</p>", vbCrLf, RegexOptions.IgnoreCase), "<[^>]*>", ""))
        End Function
    End Class

    Public Class SignatureCollection
        Public ReadOnly Property Signatures As New Dictionary(Of String, Signature)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Adds a signature of that name and text (HTML when bHTML) with a new ID, or sID when given: 1.</summary>
        Public Function AddSignature(ByVal sName As String, ByVal sText As String, ByRef oSignature As Signature, ByVal sID As String, _
            ByVal bHTML As Boolean) As Integer
            oSignature = New Signature(If(String.IsNullOrEmpty(sID), Guid.NewGuid().ToString("N").ToUpperInvariant(), sID))
            oSignature.SetDisplayName(sName)
            oSignature.SetText(sText, bHTML)
            Signatures(oSignature.ID) = oSignature
            Return 1
        End Function

        Public Function DeleteSignature(ByVal sID As String, ByVal bSave As Boolean) As Integer
            Return If(Signatures.Remove(If(sID, "")), 1, 0)
        End Function

        Public Function GetSignatureByID(ByVal sID As String) As Signature
            Dim oSignature As Signature = Nothing
            Return If(Signatures.TryGetValue(If(sID, ""), oSignature), oSignature, Nothing)
        End Function

        Public Function GetSignatureByName(ByVal sName As String) As Signature
            For Each oSignature As Signature In Signatures.Values
                If String.Equals(oSignature.DisplayName, sName, StringComparison.OrdinalIgnoreCase) Then Return oSignature
            Next
            Return Nothing
        End Function
    End Class

End Namespace
