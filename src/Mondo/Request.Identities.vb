' Handles the identity, signature and POP retriever commands of a mail web request, each one
' writing an XML reply straight to the Response stream. Each handler writes the BaseElement header
' first, then any payload and ERROR_DESCRIPTION or ERRORMESSAGE elements, then RETURNVALUE, and
' always writes the closing BASEELEMENT tag last, so the reply stays well formed on every path.
' Identity and signature data are loaded per call through a new IdentitiesManager for the current
' postoffice and user, changed in a local collection, and written back. A change is kept only when
' the matching Serialize call returns 1. Most changing handlers first refuse demo accounts with a
' localized message.
#Region "Imports"

Imports System
Imports System.Web
Imports system.Data
Imports CylaTia.Administration

Imports System.Text.RegularExpressions
#End Region

Namespace Mondo
    Partial Public Class Request
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Reads POP settings from the request arguments into the ByRef locals, and only when
        ''' server, user name and port pass the check does it build a POPRetriever and call
        ''' RemovePOPRetreiver. RETURNVALUE is 1 only when that call returns 1. The APOP, polling
        ''' and new-only values that are read are not passed on: those retriever fields, with Status
        ''' and LastUsed, are set to -1 here.
        ''' </summary>
        Private Sub MeWM_EmailAccounts_RetrieverCreate()
            Dim sError As String
            Dim bStatus As Boolean

            Dim sUsername As String
            Dim sPassword As String
            Dim sServer As String
            Dim iPort As Integer

            Dim bAPOP As Boolean
            Dim bPolling As Boolean
            Dim bNewOnly As Boolean

            '  Sanitise
            sServer = String.Empty
            ' Starts every ByRef argument at a known empty value, so a setting the parser does not
            ' fill still fails the check below.
            iPort = 0
            sUsername = String.Empty
            sPassword = String.Empty
            bAPOP = False
            bPolling = False
            bNewOnly = False

            sError = String.Empty

            ' Demo account password tampering.
            Dim result As Boolean = False
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                result = False
                sError = oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)
            Else
                result = GetPOPSettingsFromArguments(sServer, iPort, sUsername, sPassword, bAPOP, bPolling, bNewOnly, sError)
                ' Success is judged from the filled values, not from the parser's return value.
                ' With a server, a user name and port 110 the result is True. With port 0, or an
                ' empty server or user name, it is False and any parser message in sError is
                ' reported.
                result = (Not String.IsNullOrEmpty(sServer)) And Not String.IsNullOrEmpty(sUsername) And (iPort > 0)
                If result Then
                    ' Clears any parser message on the success path, so ERRORMESSAGE appears only
                    ' if the removal itself fails.
                    sError = String.Empty
                End If
            End If

            ' Send complete data
            bStatus = False
            ' The header is written on every path, including the demo and bad-argument cases,
            ' before RETURNVALUE is written.
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            If result Then

                ' Using disposes the retriever even if RemovePOPRetreiver throws.
                Using oPOP3 As New POPRetriever

                    With oPOP3
                        .APOP = -1
                        .CheckEvery = -1
                        .DownloadNewOnly = -1
                        .LastUsed = -1
                        .LeaveOnServer = -1

                        .LocalMailbox = gUserName
                        .LocalPostoffice = gPostoffice
                        .MailServer = sServer
                        .Password = ""
                        .Port = iPort
                        .Status = -1
                        .UserName = sUsername
                    End With

                    ' Only a return of 1 counts as success. Any other value leaves bStatus False
                    ' and sets the localized failure text.
                    If oPOP3.RemovePOPRetreiver = 1 Then
                        bStatus = True
                    Else
                        sError = oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotremovethePOPRetrieveraccount.Oneofthefieldsisincorrect.]", True)
                    End If
                End Using

            End If
            ' IIf turns the Boolean into the text "1" or "0" for the client.
            Response.Write("<RETURNVALUE>" & IIf(bStatus, "1", "0") & "</RETURNVALUE>" & vbCrLf)
            ' ERRORMESSAGE is written only when some step set sError: the demo account, the
            ' argument parser or the failed removal.
            If (Not String.IsNullOrEmpty(sError)) Then
                Response.Write("<ERRORMESSAGE>" & CDATA(sError) & "</ERRORMESSAGE>" & vbCrLf)
            End If
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Comparison delegate for List.Sort. String.Compare compares display names with the
        ''' current culture and case. It returns a negative, zero or positive value, and a Nothing
        ''' name sorts before any text.
        ''' </summary>
        Private Shared Function SortIdentity(ByVal item1 As Identity, ByVal item2 As Identity) As Integer
            Return String.Compare(item1.DisplayName, item2.DisplayName)
        End Function

        ''' <summary>
        ''' Same ordering rule as SortIdentity, applied to signature display names for
        ''' MeWM_SignaturesList.
        ''' </summary>
        Private Shared Function SortSignature(ByVal item1 As Signature, ByVal item2 As Signature) As Integer
            Return String.Compare(item1.DisplayName, item2.DisplayName)
        End Function

        ''' <summary>
        ''' Lists every identity of the current mailbox, sorted by display name. RETURNVALUE is 1
        ''' whenever the data loads, even when there are no IDENTITY elements. It is 0 for a demo
        ''' account or a failed load.
        ''' </summary>
        Private Sub MeWM_IdentitiesList()
            ' Get
            Dim bStatus As Long = 0
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Else
                Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)
                Dim oIdentities As IdentityCollection = Nothing

                ' VB's And does not short-circuit and evaluates left to right, so
                ' DeSerializeIdentitiesData fills oIdentities before the Nothing test reads it.
                ' Both must hold before any identity is written.
                If (oManagedIdentities.DeSerializeIdentitiesData(oIdentities) And (Not oIdentities Is Nothing)) Then
                    Dim oIdentity As Identity = Nothing
                    ' The dictionary values are copied into a list because Values has no defined
                    ' order, and only a List can be sorted with the comparer.
                    Dim aSortedIdentity As List(Of Identity) = New List(Of Identity)(oIdentities.Identities.Values)

                    aSortedIdentity.Sort(AddressOf SortIdentity)

                    For Each oIdentity In aSortedIdentity
                        ' The ID goes into an attribute without CDATA, while the user-entered text
                        ' fields below are each wrapped in CDATA.
                        Response.Write("<IDENTITY ID=""" & oIdentity.ID & """>" & vbCrLf)
                        Response.Write("<NAME>" & CDATA(oIdentity.DisplayName) & "</NAME>" & vbCrLf)
                        Response.Write("<EMAIL>" & CDATA(oIdentity.EmailAddress) & "</EMAIL>" & vbCrLf)
                        Response.Write("<REPLY_TO_ADDRESS>" & CDATA(oIdentity.ReplyToAddress) & "</REPLY_TO_ADDRESS>" & vbCrLf)
                        Response.Write("<SIGNATURE_ID>" & CDATA(oIdentity.GetSignatureID) & "</SIGNATURE_ID>" & vbCrLf)
                        Response.Write("</IDENTITY>" & vbCrLf)
                    Next
                    bStatus = 1
                End If
            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Writes one identity selected by the IdentityID argument. This handler has no
        ''' demo-account check. RETURNVALUE is 1 only when the ID is given, the data loads and the
        ''' identity is found.
        ''' </summary>
        Private Sub MeWM_IdentityList()
            Dim sIdentityID As String = CType(MyValue("IdentityID", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim bStatus As Long = 0

            Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)
            Dim oIdentities As IdentityCollection = Nothing

            Dim oIdentity As Identity = Nothing


            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            ' The empty branch is deliberate: an empty or missing IdentityID skips loading
            ' altogether and leaves RETURNVALUE at 0.
            If (String.IsNullOrEmpty(sIdentityID)) Then

            ElseIf (oManagedIdentities.DeSerializeIdentitiesData(oIdentities)) Then

                ' An unknown ID yields Nothing here, which writes no IDENTITY element and leaves
                ' status 0.
                oIdentity = oIdentities.GetIdentityByID(sIdentityID)
                If (Not oIdentity Is Nothing) Then
                    Response.Write("<IDENTITY ID=""" & oIdentity.ID & """>" & vbCrLf)
                    Response.Write("<NAME>" & CDATA(oIdentity.DisplayName) & "</NAME>" & vbCrLf)
                    Response.Write("<EMAIL>" & CDATA(oIdentity.EmailAddress) & "</EMAIL>" & vbCrLf)
                    Response.Write("<REPLY_TO_ADDRESS>" & CDATA(oIdentity.ReplyToAddress) & "</REPLY_TO_ADDRESS>" & vbCrLf)
                    Response.Write("<SIGNATURE_ID>" & CDATA(oIdentity.GetSignatureID) & "</SIGNATURE_ID>" & vbCrLf)
                    Response.Write("</IDENTITY>" & vbCrLf)
                    bStatus = 1
                End If

            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Returns True only when the part of the address after its first '@' is a domain known to
        ''' the current postoffice. A null, empty or '@'-less address gives False without any
        ''' lookup.
        ''' </summary>
        Private Function IsAddressInLocalDomains(ByVal sAddress As String) As Boolean
            If (String.IsNullOrEmpty(sAddress)) Then
                IsAddressInLocalDomains = False
                Exit Function
            End If
            Dim sDomain As Match

            IsAddressInLocalDomains = False

            sDomain = Regex.Match(sAddress, "@(.*)$")
            If sDomain.Success() Then
                ' A Domain object is filled with the postoffice as account and the extracted
                ' domain name, and Using disposes it after the single lookup.
                Using oDomain As New Domain
                    With oDomain
                        .AccountName = gPostoffice
                        .DomainName = sDomain.Groups(1).Value
                        .DomainRedirectionStatus = -1
                        .DomainRedirectionHosts = ""
                        .Host = ""
                        .Status = 1
                        ' GetDomain is treated as a numeric result, where any nonzero value means
                        ' the domain was found for this postoffice.
                        IsAddressInLocalDomains = 0 <> .GetDomain
                    End With
                End Using
            End If
        End Function

        ''' <summary>
        ''' Creates an identity from the Name, Email, ReplyToAddr and SignatureID arguments. The
        ''' name must be free, and both addresses must be in the postoffice's domains. RETURNVALUE
        ''' is 1 with the new IDENTITY_ID on a stored add, 2 when the name already exists, and 0 for
        ''' every other outcome.
        ''' </summary>
        Private Sub MeWM_IdentityNew()
            Dim sName As String = CType(MyValue("Name", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sEmail As String = CType(MyValue("Email", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sReplyTo As String = CType(MyValue("ReplyToAddr", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sSignatureID As String = CType(MyValue("SignatureID", Nothing, SessionValidation.ArgumentShape.Any), String)

            Dim bStatus As Long = 0

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Else
                Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)

                Dim oIdentities As IdentityCollection = Nothing
                Dim oIdentity As Identity = Nothing

                ' If loading fails, no error element is written and RETURNVALUE stays 0.
                If (oManagedIdentities.DeSerializeIdentitiesData(oIdentities)) Then

                    If (Not oIdentities.IdentityExists(sName)) Then

                        ' VB's And evaluates both checks, so two domain lookups always run. An
                        ' empty reply-to address fails the check just as an outside domain does,
                        ' and gives the domain error.
                        If ((Me.IsAddressInLocalDomains(sEmail)) And (Me.IsAddressInLocalDomains(sReplyTo))) Then
                            ' The identity is built as a ManagedIdentity and bound to this
                            ' postoffice and mailbox before it is added to the collection.
                            oIdentity = New ManagedIdentity
                            oIdentity.Postoffice = gPostoffice
                            oIdentity.Mailbox = gUserName
                            oIdentity.DisplayName = sName
                            oIdentity.EmailAddress = sEmail
                            oIdentity.ReplyToAddress = sReplyTo
                            oIdentity.SignatureID = sSignatureID

                            ' AddIdentity must return exactly 1. The collection is only local, so
                            ' nothing reaches storage until SerializeIdentitiesData below
                            ' succeeds.
                            If (oIdentities.AddIdentity(oIdentity) = 1) Then

                                ' If writing back fails, the add made in memory is discarded with
                                ' the local collection, and the client gets an internal error with
                                ' status 0.
                                If (oManagedIdentities.SerializeIdentitiesData(oIdentities) = 1) Then
                                    Response.Write("<IDENTITY_ID>" & oIdentity.ID & "</IDENTITY_ID>" & vbCrLf)
                                    bStatus = 1
                                Else
                                    'Internal error; failed to serialise?
                                    Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                                End If
                            Else
                                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToAdd!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                            End If

                        Else
                            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AddressDomainNotAssociatedWithPostoffice]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        End If
                    Else
                        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-IdentityWithSameNameAlreadyExists!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        ' Status 2 lets the client tell a duplicate name apart from other
                        ' failures, which all report 0.
                        bStatus = 2
                    End If

                End If
            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Updates an identity's name, addresses and signature. RETURNVALUE is 1 on a saved update.
        ''' It is 0 for a demo account, a missing identity, a taken name, an address outside this
        ''' postoffice's domains or an update that is not stored.
        ''' </summary>
        Private Sub MeWM_IdentityUpdate()
            Dim sID As String = CType(MyValue("IdentityID", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sName As String = CType(MyValue("Name", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sEmail As String = CType(MyValue("Email", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sReplyTo As String = CType(MyValue("ReplyToAddr", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sSignatureID As String = CType(MyValue("SignatureID", Nothing, SessionValidation.ArgumentShape.Any), String)

            Dim bStatus As Long = 0

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Else

                Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)

                Dim oIdentities As IdentityCollection = Nothing
                Dim oIdentity As Identity = Nothing

                If (oManagedIdentities.DeSerializeIdentitiesData(oIdentities)) Then

                    ' A missing or unknown IdentityID yields Nothing and leads to the NotFound
                    ' message.
                    oIdentity = oIdentities.GetIdentityByID(sID)
                    If (Not oIdentity Is Nothing) Then
                        ' Bug #2562
                        If sName.ToUpper = oIdentity.DisplayName.ToUpper Then
                            bStatus = 1
                        Else
                            ' A different name is applied only when no identity already has it. In
                            ' that case status becomes 2, which marks the name as accepted for the
                            ' step below.
                            If oIdentities.GetIdentityByName(sName) Is Nothing Then
                                oIdentity.SetDisplayName(sName)
                                bStatus = 2
                            Else
                                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-IdentityWithSameNameAlreadyExists!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                            End If
                        End If
                        ' A nonzero status at this point means the name was accepted. A taken name
                        ' skips the address check and the write entirely.
                        If (bStatus <> 0) Then
                            If ((Me.IsAddressInLocalDomains(sEmail)) And (Me.IsAddressInLocalDomains(sReplyTo))) Then
                                ' AndAlso writes the collection only when Update returns nonzero.
                                ' Either step failing sets status back to 0 and reports an
                                ' internal error.
                                If (oIdentity.Update(sName, sEmail, sReplyTo, sSignatureID) <> 0) AndAlso (oManagedIdentities.SerializeIdentitiesData(oIdentities) = 1) Then
                                    Response.Write("<IDENTITY_ID>" & sID & "</IDENTITY_ID>" & vbCrLf)
                                    bStatus = 1
                                Else
                                    'Internal error; failed to update or serialise?
                                    Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                                    bStatus = 0
                                End If
                            Else
                                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AddressDomainNotAssociatedWithPostoffice]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                                bStatus = 0
                            End If
                        End If
                    Else
                        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotFound!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                    End If
                End If
            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Deletes the identity named by the IdentityID argument and writes the collection back.
        ''' RETURNVALUE is 1 only when both DeleteIdentity and the write succeed. Demo accounts and
        ''' failed loads give 0.
        ''' </summary>
        Private Sub MeWM_IdentityRemove()
            Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)

            Dim oIdentities As IdentityCollection = Nothing

            Dim sIdentityID As String = ""
            Dim bStatus As Long = 0

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Else


                If (oManagedIdentities.DeSerializeIdentitiesData(oIdentities) And (Not oIdentities Is Nothing)) Then
                    ' The ID is read only after the data has loaded, so a failed load returns 0
                    ' without reading it or writing any message.
                    sIdentityID = CType(MyValue("IdentityID", Nothing, SessionValidation.ArgumentShape.Any), String)
                    ' Any nonzero result from DeleteIdentity counts as deleted. Zero gives the
                    ' FailedToRemove message.
                    If (oIdentities.DeleteIdentity(sIdentityID, True) <> 0) Then
                        If (oManagedIdentities.SerializeIdentitiesData(oIdentities) = 1) Then
                            Response.Write("<IDENTITY_ID>" & sIdentityID & "</IDENTITY_ID>" & vbCrLf)
                            bStatus = 1
                        Else
                            'Internal error; failed to serialise?
                            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        End If
                    Else
                        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToRemove!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                    End If

                End If
            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Lists the signatures by ID and display name, sorted with SortSignature. The signature
        ''' text is not included; MeWM_SignaturesFetch returns it. RETURNVALUE is 1 whenever the
        ''' data loads, even if no signatures are listed.
        ''' </summary>
        Private Sub MeWM_SignaturesList()
            ' Get
            Dim bStatus As Long = 0
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then

                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)

            Else

                ' Load the signatures data
                Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)
                Dim oSignatures As SignatureCollection = Nothing

                If (oManagedIdentities.DeSerializeSignaturesData(oSignatures) And (Not oSignatures Is Nothing)) Then

                    Dim oSignature As Signature = Nothing
                    ' As with identities, the dictionary values are copied into a list so they can
                    ' be sorted by name.
                    Dim aSortedSignatures As List(Of Signature) = New List(Of Signature)(oSignatures.Signatures.Values)

                    aSortedSignatures.Sort(AddressOf SortSignature)

                    For Each oSignature In aSortedSignatures
                        Response.Write("<SIGNATURE ID=""" & oSignature.ID & """>" & vbCrLf)
                        Response.Write("<NAME>" & CDATA(oSignature.DisplayName) & "</NAME>" & vbCrLf)
                        Response.Write("</SIGNATURE>" & vbCrLf)
                    Next
                    bStatus = 1

                End If

            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Adds a signature from the Name and Text arguments if no signature already has that name.
        ''' RETURNVALUE is 1 with the new SIGNATURE_ID only after a stored add. A duplicate name
        ''' reports 0 here, not 2 as for identities.
        ''' </summary>
        Private Sub MeWM_SignatureNew()
            Dim sName As String = CType(MyValue("Name", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sText As String = CType(MyValue("Text", Nothing, SessionValidation.ArgumentShape.Any), String)

            Dim bStatus As Long = 0

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then

                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)

            Else

                Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)
                Dim oSignatures As SignatureCollection = Nothing
                Dim oSignature As Signature = Nothing

                If (oManagedIdentities.DeSerializeSignaturesData(oSignatures) And (Not oSignatures Is Nothing)) Then
                    ' The name lookup doubles as the uniqueness check: only a Nothing result lets
                    ' the add go ahead.
                    oSignature = oSignatures.GetSignatureByName(sName)
                    If (oSignature Is Nothing) Then

                        ' oSignature is Nothing before this call and its ID is read after it, so
                        ' the ID written below depends on AddSignature setting it through the
                        ' ByRef argument when it returns 1.
                        If (oSignatures.AddSignature(sName, sText, oSignature, "", True) = 1) Then
                            ' Only a write-back that returns 1 makes the new signature permanent.
                            ' Otherwise the in-memory add is dropped with the local collection.
                            If (oManagedIdentities.SerializeSignaturesData(oSignatures) = 1) Then
                                Response.Write("<SIGNATURE_ID>" & oSignature.ID & "</SIGNATURE_ID>" & vbCrLf)
                                bStatus = 1
                            Else
                                'Internal error; failed to serialise?
                                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                            End If
                        Else
                            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToAdd!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        End If

                    Else
                        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-SignatureWithSameNameAlreadyExists!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                    End If
                End If
            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Updates a signature's name and text. RETURNVALUE 1 means the name was unchanged ignoring
        ''' case, and 2 that a free new name was applied. It is 0 when the signature is not found,
        ''' the name is taken or the change is not stored.
        ''' </summary>
        Private Sub MeWM_SignatureUpdate()
            ' Looks up the signature by SignatureID, checks the new name, then sets the text and
            ' writes the signatures back. This handler has no demo-account check.
            Dim oManagedIdentities As IdentitiesManager
            Dim oSignatures As SignatureCollection
            Dim oSignature As Signature

            Dim sID As String = CType(MyValue("SignatureID", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sName As String = CType(MyValue("Name", Nothing, SessionValidation.ArgumentShape.Any), String)
            Dim sText As String = CType(MyValue("Text", Nothing, SessionValidation.ArgumentShape.Any), String)

            Dim bStatus As Long = 0


            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

            ' Deserialise
            oManagedIdentities = New IdentitiesManager(gPostoffice, gUserName)
            oSignatures = Nothing
            oSignature = Nothing

            ' If loading fails, oSignature stays Nothing and the reply is NotFound, the same as
            ' for an unknown ID.
            If (oManagedIdentities.DeSerializeSignaturesData(oSignatures) And (Not oSignatures Is Nothing)) Then
                oSignature = oSignatures.GetSignatureByID(sID)
            End If
            If (Not oSignature Is Nothing) Then
                ' SIGNATURE_ID is written as soon as the signature is found, so it appears even
                ' when the update later ends with status 0.
                Response.Write("<SIGNATURE_ID>" & sID & "</SIGNATURE_ID>" & vbCrLf)

                ' The "[DEFAULT]" signature, matched in any case, never has its name changed. It
                ' goes straight to status 1, so only its text is updated.
                If (sID.ToUpper <> "[DEFAULT]") Then
                    ' Does this name already exist
                    If sName.ToUpper = oSignature.DisplayName.ToUpper Then
                        bStatus = 1
                    Else
                        If oSignatures.GetSignatureByName(sName) Is Nothing Then
                            oSignature.SetDisplayName(sName)
                            bStatus = 2
                        Else
                            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-SignatureWithSameNameAlreadyExists!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        End If
                    End If
                Else
                    bStatus = 1
                End If

                If bStatus <> 0 Then
                    ' OrElse skips the write when SetText does not return 1. Either failure
                    ' reports an internal error and resets the status to 0.
                    If (oSignature.SetText(sText, True) <> 1) OrElse (oManagedIdentities.SerializeSignaturesData(oSignatures) <> 1) Then
                        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        bStatus = 0
                    End If
                End If


            Else
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotFound!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            End If

            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Deletes the signature named by the SignatureID argument and writes the collection back.
        ''' RETURNVALUE is 1 only when both DeleteSignature and the write succeed.
        ''' </summary>
        Private Sub MeWM_SignatureRemove()
            Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)
            Dim oSignatures As SignatureCollection = Nothing

            Dim sSignatureID As String = ""
            Dim bStatus As Long = 0

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            ' Demo account password tampering.
            If Options.IsDemoAccount(gUserName, gPostoffice) Then
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Else
                If (oManagedIdentities.DeSerializeSignaturesData(oSignatures) And (Not oSignatures Is Nothing)) Then
                    sSignatureID = CType(MyValue("SignatureID", Nothing, SessionValidation.ArgumentShape.Any), String)
                    ' Any nonzero result from DeleteSignature counts as deleted, and zero reports
                    ' FailedToRemove.
                    If (oSignatures.DeleteSignature(sSignatureID, True) <> 0) Then
                        If (oManagedIdentities.SerializeSignaturesData(oSignatures) = 1) Then
                            Response.Write("<SIGNATURE_ID>" & sSignatureID & "</SIGNATURE_ID>" & vbCrLf)
                            bStatus = 1
                        Else
                            'Internal error; failed to serialise?
                            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        End If
                    Else
                        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToRemove!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                    End If
                End If
            End If
            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub


        ''' <summary>
        ''' Returns the text of one signature, as HTML or plain text. The format is chosen by the
        ''' HTMLFormat argument or, when that is absent, by the user's message-format option.
        ''' </summary>
        Private Sub MeWM_SignaturesFetch()
            Dim sSignatureID As String = ""
            Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)
            Dim oSignatures As SignatureCollection = Nothing
            Dim oSignature As Signature = Nothing

            Dim bIsHTML As Boolean
            Dim sHTMLFormat As String

            sHTMLFormat = MyValue("HTMLFormat", Nothing, SessionValidation.ArgumentShape.Any)
            If (String.IsNullOrEmpty(sHTMLFormat)) Then
                ' With no HTMLFormat argument, HTML is chosen when the user's MsgFormat option
                ' value read from the session account equals "HTML".
                bIsHTML = Options.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "HTML", "") = "HTML"
            Else
                ' Any non-empty value other than "1", such as "0" or "yes", selects plain text.
                bIsHTML = (sHTMLFormat = "1") 'One = HTML, Zero = Text
            End If

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            ' If the signatures fail to load, this reply has no RETURNVALUE element at all, only
            ' the header and the closing tag.
            If (oManagedIdentities.DeSerializeSignaturesData(oSignatures) And (Not oSignatures Is Nothing)) Then
                sSignatureID = CType(MyValue("SignatureID", Nothing, SessionValidation.ArgumentShape.Any), String)
                oSignature = oSignatures.GetSignatureByID(sSignatureID)
                If (Not oSignature Is Nothing) Then
                    ' Unlike the other handlers, RETURNVALUE is written before the payload here.
                    Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<TEXT>" & CDATA(oSignature.GetText(bIsHTML)) & "</TEXT>" & vbCrLf)
                Else
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                End If
            End If

            Response.Write("</BASEELEMENT>")

        End Sub


        ''' <summary>
        ''' Follows the IdentityID argument to that identity's SignatureID, then loads the
        ''' signatures and returns that signature's text in the chosen format. RETURNVALUE is 1 only
        ''' when the identity, both loads and the signature all succeed, and a failure at any step
        ''' gives 0 with no error text.
        ''' </summary>
        Private Sub MeWM_SignatureFetch()
            Dim bIsHTML As Boolean

            Dim sSignatureID As String = ""
            Dim bStatus As Long = 0

            Dim sIdentityID As String

            sIdentityID = CType(MyValue("IdentityID", Nothing, SessionValidation.ArgumentShape.Any), String)

            Dim oManagedIdentities As New IdentitiesManager(gPostoffice, gUserName)

            Dim oIdentities As IdentityCollection = Nothing
            Dim oIdentity As Identity = Nothing

            Dim oSignatures As SignatureCollection = Nothing
            Dim oSignature As Signature = Nothing

            ' The format is chosen the same way as in MeWM_SignaturesFetch: an empty argument
            ' falls back to the user's MsgFormat option, and only "1" means HTML.
            Dim sHTMLFormat As String = MyValue("HTMLFormat", Nothing, SessionValidation.ArgumentShape.Any)
            If (String.IsNullOrEmpty(sHTMLFormat)) Then
                bIsHTML = Options.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "HTML", "") = "HTML"
            Else
                bIsHTML = (sHTMLFormat = "1")
            End If

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
            If (oManagedIdentities.DeSerializeIdentitiesData(oIdentities) And (Not oIdentities Is Nothing)) Then

                oIdentity = oIdentities.GetIdentityByID(sIdentityID)
                If (Not oIdentity Is Nothing) Then
                    ' The identity stores only a signature ID, so a second load, this time of the
                    ' signatures, is needed to get its text.
                    sSignatureID = oIdentity.SignatureID

                    If (oManagedIdentities.DeSerializeSignaturesData(oSignatures) And (Not oSignatures Is Nothing)) Then
                        ' A signature ID on the identity that matches no stored signature yields
                        ' Nothing and leaves status 0.
                        oSignature = oSignatures.GetSignatureByID(sSignatureID)
                        If (Not oSignature Is Nothing) Then
                            Response.Write("<TEXT>" & CDATA(oSignature.GetText(bIsHTML)) & "</TEXT>" & vbCrLf)
                            bStatus = 1
                        End If
                    End If
                End If
            End If

            Response.Write("<RETURNVALUE>" & bStatus & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub


    End Class

End Namespace
