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
            HostStore.SetValue("Shares.ini", OwnURI(sFolder), DescriptionKey, If(String.IsNullOrEmpty(sDescription), sFolder.Replace("\", "/").Trim("/"c), sDescription))
            Return True
        End Function

        ''' <summary>The user's shared folders (RESOURCE, the folder path; DESCRIPTION); with bICSOnly only the published calendars (.ics).</summary>
        Public Function GetShares(ByVal sFilter As String, ByVal bICSOnly As Boolean) As DataView
            Dim oTable As New DataTable("Shares")
            oTable.Columns.Add("RESOURCE", GetType(String))
            oTable.Columns.Add("DESCRIPTION", GetType(String))
            Dim sPrefix As String = OwnURI("") & "/"
            For Each oShare In HostStore.ReadIni("Shares.ini").Where(Function(s) s.Key.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase))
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
            Dim aMailboxes = SharedToUser().Select(Function(s) GetMailboxFromURI(s)).Distinct(StringComparer.OrdinalIgnoreCase)
            Return String.Concat(aMailboxes.Select(Function(m) "<MAILBOX><![CDATA[" & m & "]]></MAILBOX>"))
        End Function

        ''' <summary>The folders of the mailbox shared with the user, as FOLDER elements with their URI and rights.</summary>
        Public Function GetSharedResourcesAsXML(ByVal sUser As Object, ByVal sMailbox As String) As String
            Return String.Concat(SharedToUser().Where(Function(s) String.Equals(GetMailboxFromURI(s), sMailbox, StringComparison.OrdinalIgnoreCase)).Select(
                Function(s) "<FOLDER><URI><![CDATA[" & s & "]]></URI><PATH><![CDATA[" & GetResourceFromURI(s) & "]]></PATH><ACCESS>" & GetUserAccess(s) & "</ACCESS></FOLDER>"))
        End Function

        Private Function SharedToUser() As IEnumerable(Of String)
            Return HostStore.ReadIni("Shares.ini").Where(Function(s) String.Equals(GetPostofficeFromURI(s.Key), CurrentPostoffice, StringComparison.OrdinalIgnoreCase) AndAlso
                                                            Not String.Equals(GetMailboxFromURI(s.Key), CurrentUser, StringComparison.OrdinalIgnoreCase) AndAlso
                                                            (s.Value.ContainsKey(CurrentPostoffice & "/" & CurrentUser) OrElse s.Value.ContainsKey("{$EVERYONE}"))).Select(Function(s) s.Key).ToList()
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
            Return If(oConnections Is Nothing, New List(Of String), oConnections.Keys.ToList())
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
                mFound = If(IO.Directory.Exists(sRoot), IO.Directory.GetDirectories(sRoot).Select(Function(d) Path.GetFileName(d)).Where(Function(m) String.IsNullOrEmpty(Mailbox) OrElse String.Equals(m, Mailbox, StringComparison.OrdinalIgnoreCase)).OrderBy(Function(m) m).ToList(), New List(Of String))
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
