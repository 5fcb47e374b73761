' Stand-in for the host's folder sharing (CylaTia.Administration.Security): a shared folder is a
' section of the store's Shares.ini named by its URI ("SF:postoffice/mailbox/folder"), holding
' its description ($Description) and the rights ("R" read, "F" full) it grants, by
' "postoffice/mailbox". A user's connections to others' shares are the names of the section
' "postoffice/mailbox" of Connections.ini; session keys are kept in SessionKeys.ini.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Partial Public Class Security
        Private Const DescriptionKey As String = "$Description"

        Private Function OwnURI(ByVal sFolder As String) As String
            Return BuildURI(CurrentPostoffice, CurrentUser, If(sFolder, "").Replace("\", "/").Trim("/"c)).TrimEnd("/"c)
        End Function

        ''' <summary>Shares the user's folder: True when it was not shared yet.</summary>
        Public Function AddShare(ByVal sFolder As String, ByVal sDescription As String) As Boolean
            If String.IsNullOrEmpty(If(sFolder, "").Trim("/"c, "\"c)) OrElse sFolder.Contains("..") OrElse ShareExists(sFolder) Then Return False
            HostStore.SetValue("Shares.ini", OwnURI(sFolder), DescriptionKey, _
                If(String.IsNullOrEmpty(sDescription), sFolder.Replace("\", "/").Trim("/"c), sDescription))
            Return True
        End Function

        ''' <summary>The user's shared folders (RESOURCE, the folder path; DESCRIPTION); with bICSOnly only the published calendars (.ics).</summary>
        Public Function GetShares(ByVal sFilter As String, ByVal bICSOnly As Boolean) As DataView
            Dim oTable As New DataTable("Shares")
            oTable.Columns.Add("RESOURCE", GetType(String))
            oTable.Columns.Add("DESCRIPTION", GetType(String))
            Dim sPrefix As String = OwnURI("") & "/"
            For Each oShare As KeyValuePair(Of String, Dictionary(Of String, String)) In HostStore.ReadIni("Shares.ini")
                If Not oShare.Key.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim sResource As String = oShare.Key.Substring(sPrefix.Length)
                If bICSOnly AndAlso Not sResource.EndsWith(".ics", StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not String.IsNullOrEmpty(sFilter) AndAlso sResource.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                oTable.Rows.Add(sResource, If(oShare.Value.ContainsKey(DescriptionKey), oShare.Value(DescriptionKey), sResource))
            Next
            Return New DataView(oTable)
        End Function

        ''' <summary>Grants the rights on the shared resource (a URI) to "postoffice/mailbox".</summary>
        Public Sub SetAccess(ByVal sResource As String, ByVal sGrantee As String, ByVal sRights As String)
            HostStore.SetValue("Shares.ini", sResource.TrimEnd("/"c), sGrantee, sRights)
        End Sub

        ''' <summary>Takes the mailbox's (of the user's postoffice) rights on the shared resource away.</summary>
        Public Sub RemoveAccess(ByVal sResource As String, ByVal sMailbox As String)
            HostStore.SetValue("Shares.ini", sResource.TrimEnd("/"c), CurrentPostoffice & "/" & sMailbox, Nothing)
        End Sub

        ''' <summary>The shares of the postoffice that grant the user access, by mailbox, as MAILBOX elements.</summary>
        Public Function ListSharedMailboxesAsXML(ByVal sUser As String) As String
            Dim oMailboxes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim oXML As New Text.StringBuilder
            For Each sShared As String In SharedToUser()
                Dim sMailbox As String = GetMailboxFromURI(sShared)
                If oMailboxes.Add(sMailbox) Then oXML.Append("<MAILBOX><![CDATA[" & sMailbox & "]]></MAILBOX>")
            Next
            Return oXML.ToString()
        End Function

        ''' <summary>The folders of the mailbox shared with the user, as FOLDER elements with their URI and rights.</summary>
        Public Function GetSharedResourcesAsXML(ByVal sUser As Object, ByVal sMailbox As String) As String
            Dim oXML As New Text.StringBuilder
            For Each sShared As String In SharedToUser()
                If Not String.Equals(GetMailboxFromURI(sShared), sMailbox, StringComparison.OrdinalIgnoreCase) Then Continue For
                oXML.Append("<FOLDER><URI><![CDATA[" & sShared & "]]></URI><PATH><![CDATA[" & GetResourceFromURI(sShared) & "]]></PATH>" & _
                            "<ACCESS>" & GetUserAccess(sShared) & "</ACCESS></FOLDER>")
            Next
            Return oXML.ToString()
        End Function

        Private Function SharedToUser() As IEnumerable(Of String)
            Dim aShared As New List(Of String)
            For Each oShare As KeyValuePair(Of String, Dictionary(Of String, String)) In HostStore.ReadIni("Shares.ini")
                If Not String.Equals(GetPostofficeFromURI(oShare.Key), CurrentPostoffice, StringComparison.OrdinalIgnoreCase) Then Continue For
                If String.Equals(GetMailboxFromURI(oShare.Key), CurrentUser, StringComparison.OrdinalIgnoreCase) Then Continue For
                If oShare.Value.ContainsKey(CurrentPostoffice & "/" & CurrentUser) OrElse oShare.Value.ContainsKey("{$EVERYONE}") Then aShared.Add(oShare.Key)
            Next
            Return aShared
        End Function

        ''' <summary>Connects the user to a share: True when not connected yet.</summary>
        Public Function AddConnection(ByVal sURI As String, ByVal sDescription As String) As Boolean
            Dim oConnections = HostStore.GetSection("Connections.ini", CurrentPostoffice & "/" & CurrentUser)
            If String.IsNullOrEmpty(sURI) OrElse (oConnections IsNot Nothing AndAlso oConnections.ContainsKey(sURI)) Then Return False
            HostStore.SetValue("Connections.ini", CurrentPostoffice & "/" & CurrentUser, sURI, If(sDescription, ""))
            Return True
        End Function

        Public Function RemoveConnection(ByVal sURI As String) As Boolean
            Dim oConnections = HostStore.GetSection("Connections.ini", CurrentPostoffice & "/" & CurrentUser)
            If String.IsNullOrEmpty(sURI) OrElse oConnections Is Nothing OrElse Not oConnections.ContainsKey(sURI) Then Return False
            HostStore.SetValue("Connections.ini", CurrentPostoffice & "/" & CurrentUser, sURI, Nothing)
            Return True
        End Function

        ''' <summary>The user's connections to others' shares, by URI.</summary>
        Public Function GetConnections() As IEnumerable(Of String)
            Dim oConnections = HostStore.GetSection("Connections.ini", CurrentPostoffice & "/" & CurrentUser)
            Return If(oConnections Is Nothing, New List(Of String), New List(Of String)(oConnections.Keys))
        End Function

        ''' <summary>A key that lets a client outside the web session act for the mailbox (see ValidSession).</summary>
        Public Function GetSessionKey(ByVal sPostoffice As String, ByVal sMailbox As String) As String
            Dim sKey As String = Guid.NewGuid().ToString("N")
            HostStore.SetValue("SessionKeys.ini", sPostoffice & "/" & sMailbox, sKey, Date.UtcNow.ToString("o"))
            Return sKey
        End Function

        Public Function ValidSession(ByVal sKey As String, ByVal sPostoffice As Object, ByVal sMailbox As Object) As Boolean
            Dim oKeys = HostStore.GetSection("SessionKeys.ini", CStr(sPostoffice) & "/" & CStr(sMailbox))
            Return Not String.IsNullOrEmpty(sKey) AndAlso oKeys IsNot Nothing AndAlso oKeys.ContainsKey(sKey)
        End Function
    End Class

    Partial Public Class Mailbox
        Private mFound As List(Of String)
        Private mFoundIndex As Integer

        ''' <summary>The mailboxes of Postoffice (Mailbox, when set, names one), the first loaded: 1 (ResponseOK), else 0.</summary>
        Public ReadOnly Property FindFirstMailbox As Integer
            Get
                Dim sRoot As String = HostStore.StorePath("Postoffices", Postoffice, "MAILROOT")
                mFound = New List(Of String)
                If IO.Directory.Exists(sRoot) Then
                    For Each sDir As String In IO.Directory.GetDirectories(sRoot)
                        Dim sFound As String = Path.GetFileName(sDir)
                        If String.IsNullOrEmpty(Mailbox) OrElse String.Equals(sFound, Mailbox, StringComparison.OrdinalIgnoreCase) Then mFound.Add(sFound)
                    Next
                    mFound.Sort()
                End If
                mFoundIndex = -1
                Return FindNextMailbox
            End Get
        End Property

        Public ReadOnly Property FindNextMailbox As Integer
            Get
                mFoundIndex += 1
                If mFound Is Nothing OrElse mFoundIndex >= mFound.Count Then Return 0
                Mailbox = mFound(mFoundIndex)
                Return CInt(GetMailbox())
            End Get
        End Property

        Public Sub FindClose()
            mFound = Nothing
        End Sub
    End Class

End Namespace
