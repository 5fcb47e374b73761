' Stand-in for the host's address map (CylaTia.Administration.AddressMap): which addresses
' deliver to which mailboxes, kept in the store's AddressMap.ini, a numbered section per entry
' with Account, Source ([SMTP:address]), Destination ([SF:postoffice/mailbox]), Scope and Status.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public Class AddressMap
        Implements IDisposable

        Public Account As String = ""
        Public SourceAddress As String = ""
        Public DestinationAddress As String = ""
        Public Scope As String = ""
        Public Status As Object = -1
        Public Host As String = ""
        Private mFound As List(Of Dictionary(Of String, String))
        Private mIndex As Integer

        ''' <summary>The server the entries are read from; the stand-in has only its own store.</summary>
        Public Sub SetHost()
            Host = ""
        End Sub

        Private Shared Function Field(ByVal oEntry As Dictionary(Of String, String), ByVal sName As String) As String
            Dim sValue As String = Nothing
            Return If(oEntry.TryGetValue(sName, sValue), sValue, "")
        End Function

        ''' <summary>The entries that match the set fields; an empty field, or a Status of -1, matches any.</summary>
        Private Function Matches() As List(Of Dictionary(Of String, String))
            Dim oMatches As New List(Of Dictionary(Of String, String))
            For Each oEntry As Dictionary(Of String, String) In HostStore.ReadIni("AddressMap.ini").Values
                If (Account = "" OrElse String.Equals(Field(oEntry, "Account"), Account, StringComparison.OrdinalIgnoreCase)) _
                    AndAlso (SourceAddress = "" OrElse String.Equals(Field(oEntry, "Source"), SourceAddress, StringComparison.OrdinalIgnoreCase)) _
                    AndAlso (DestinationAddress = "" OrElse String.Equals(Field(oEntry, "Destination"), DestinationAddress, _
                    StringComparison.OrdinalIgnoreCase)) _
                    AndAlso (Scope = "" OrElse Field(oEntry, "Scope") = Scope) _
                    AndAlso (CInt(Status) = -1 OrElse Field(oEntry, "Status") = CStr(Status)) Then oMatches.Add(oEntry)
            Next
            Return oMatches
        End Function

        Private Function Current() As Integer
            If mFound Is Nothing OrElse mIndex >= mFound.Count Then Return 0
            Dim oEntry = mFound(mIndex)
            Account = Field(oEntry, "Account")
            SourceAddress = Field(oEntry, "Source")
            DestinationAddress = Field(oEntry, "Destination")
            Scope = Field(oEntry, "Scope")
            Status = CInt(Val(Field(oEntry, "Status")))
            Return 1
        End Function

        ''' <summary>Starts a search with the set fields and loads the first entry found: 1, or 0 when there is none.</summary>
        Public ReadOnly Property FindFirstAddressMap As Integer
            Get
                mFound = Matches()
                mIndex = 0
                Return Current()
            End Get
        End Property

        Public ReadOnly Property FindNextAddressMap As Integer
            Get
                mIndex += 1
                Return Current()
            End Get
        End Property

        Public Sub FindClose()
            mFound = Nothing
        End Sub

        ''' <summary>Loads the first entry with these fields: 1, or 0 when there is none.</summary>
        Public Function GetAddressMap() As Integer
            Return FindFirstAddressMap
        End Function

        ''' <summary>The mailbox the address delivers to in the postoffice, or "".</summary>
        Public Shared Function ResolveMailboxFromEmailAddress(ByVal sAddress As String, ByVal sPostoffice As String) As String
            Dim oMap As New AddressMap With {.Account = sPostoffice, .SourceAddress = "[SMTP:" & If(sAddress, "").Trim() & "]"}
            If oMap.FindFirstAddressMap <> 1 Then Return ""
            Return Security.GetMailboxFromURI(oMap.DestinationAddress.Trim("["c, "]"c))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace CylaTia.Administration

    Partial Public Class Domain
        ''' <summary>
        ''' Finds the first mail domain of the account (AccountName) that matches DomainName (any
        ''' when empty): the domains of the account's [SMTP:...] address map entries. 1 when found,
        ''' with DomainName set to it, else 0.
        ''' </summary>
        Public Function FindFirstDomain() As Integer
            For Each oEntry As Dictionary(Of String, String) In HostStore.ReadIni("AddressMap.ini").Values
                If Not oEntry.ContainsKey("Account") OrElse Not oEntry.ContainsKey("Source") Then Continue For
                If Not String.Equals(oEntry("Account"), AccountName, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim sDomain As String = Text.RegularExpressions.Regex.Match(oEntry("Source"), "^\[SMTP:[^@\]]*@([^\]]+)\]$").Groups(1).Value
                If sDomain <> "" AndAlso (String.IsNullOrEmpty(DomainName) OrElse String.Equals(sDomain, DomainName, StringComparison.OrdinalIgnoreCase)) Then
                    DomainName = sDomain
                    Return 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>1 when DomainName is a mail domain of the account, else 0.</summary>
        Public ReadOnly Property GetDomain As Integer
            Get
                If String.IsNullOrEmpty(DomainName) Then Return 0
                Return FindFirstDomain()
            End Get
        End Property
    End Class

End Namespace
