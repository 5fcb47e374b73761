' Stand-in for the mail server's own storage (the host's configuration and message store).
' It keeps the host's state in a folder tree, the store, found through the appSetting
' CylaTia_StoreRoot (relative paths from the web application's root).
Imports System.Configuration
Imports System.Text

Namespace CylaTia.HostStandIn

    Friend NotInheritable Class HostStore

        Private Shared ReadOnly FileLock As New Object

        Public Shared Function Root() As String
            Dim sRoot As String = ConfigurationManager.AppSettings("CylaTia_StoreRoot")
            If String.IsNullOrEmpty(sRoot) Then sRoot = "App_Data\Store"
            sRoot = sRoot.Replace("\"c, Path.DirectorySeparatorChar)
            If Not Path.IsPathRooted(sRoot) Then sRoot = Path.Combine(AppRoot(), sRoot)
            Return Path.GetFullPath(sRoot)
        End Function

        Public Shared Function AppRoot() As String
            If Not String.IsNullOrEmpty(HttpRuntime.AppDomainAppPath) Then Return HttpRuntime.AppDomainAppPath
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function

        Public Shared Function StorePath(ParamArray parts() As String) As String
            Dim sPath As String = Root()
            For Each sPart As String In parts
                For Each sPiece As String In sPart.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
                    sPath = Path.Combine(sPath, sPiece)
                Next
            Next
            Return sPath
        End Function

        Public Shared Function PostofficeRoot(ByVal sPostoffice As String) As String
            Return StorePath("Postoffices", sPostoffice)
        End Function

        Public Shared Function MailboxRoot(ByVal sPostoffice As String, ByVal sMailbox As String) As String
            Return StorePath("Postoffices", sPostoffice, "MAILROOT", sMailbox)
        End Function

        ' ---- plain settings files: [section] then name=value lines, names case-insensitive ----

        Private Shared Function Escape(ByVal s As String) As String
            Return s.Replace("%", "%25").Replace(vbCr, "%0D").Replace(vbLf, "%0A")
        End Function

        Private Shared Function Unescape(ByVal s As String) As String
            Return s.Replace("%0A", vbLf).Replace("%0D", vbCr).Replace("%25", "%")
        End Function

        Public Shared Function ReadIni(ByVal sFile As String) As Dictionary(Of String, Dictionary(Of String, String))
            Dim oResult As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim sPath As String = StorePath(sFile)
            SyncLock FileLock
                If Not File.Exists(sPath) Then Return oResult
                Dim oSection As Dictionary(Of String, String) = Nothing
                For Each sLine As String In File.ReadAllLines(sPath, Encoding.UTF8)
                    If sLine.StartsWith("[") AndAlso sLine.TrimEnd().EndsWith("]") Then
                        Dim sName As String = sLine.Trim().Substring(1, sLine.Trim().Length - 2)
                        If Not oResult.TryGetValue(sName, oSection) Then
                            oSection = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            oResult(sName) = oSection
                        End If
                    ElseIf oSection IsNot Nothing AndAlso sLine.Contains("=") Then
                        Dim iPos As Integer = sLine.IndexOf("="c)
                        oSection(sLine.Substring(0, iPos).Trim()) = Unescape(sLine.Substring(iPos + 1))
                    End If
                Next
            End SyncLock
            Return oResult
        End Function

        Public Shared Sub WriteIni(ByVal sFile As String, ByVal oData As Dictionary(Of String, Dictionary(Of String, String)))
            Dim oText As New StringBuilder
            For Each oSection In oData
                oText.Append("[").Append(oSection.Key).Append("]").Append(vbLf)
                For Each oValue In oSection.Value
                    oText.Append(oValue.Key).Append("=").Append(Escape(oValue.Value)).Append(vbLf)
                Next
            Next
            Dim sPath As String = StorePath(sFile)
            SyncLock FileLock
                IO.Directory.CreateDirectory(Path.GetDirectoryName(sPath))
                File.WriteAllText(sPath, oText.ToString(), New UTF8Encoding(False))
            End SyncLock
        End Sub

        Public Shared Function GetValue(ByVal sFile As String, ByVal sSection As String, ByVal sName As String, _
            Optional ByVal sDefault As String = Nothing) As String
            Dim oSection As Dictionary(Of String, String) = Nothing
            Dim sValue As String = Nothing
            If ReadIni(sFile).TryGetValue(If(sSection, ""), oSection) AndAlso oSection.TryGetValue(If(sName, ""), sValue) Then Return sValue
            Return sDefault
        End Function

        Public Shared Function GetSection(ByVal sFile As String, ByVal sSection As String) As Dictionary(Of String, String)
            Dim oSection As Dictionary(Of String, String) = Nothing
            If ReadIni(sFile).TryGetValue(If(sSection, ""), oSection) Then Return oSection
            Return Nothing
        End Function

        ''' <summary>A value of Nothing removes the name.</summary>
        Public Shared Sub SetValue(ByVal sFile As String, ByVal sSection As String, ByVal sName As String, ByVal sValue As String)
            SyncLock FileLock
                Dim oData = ReadIni(sFile)
                Dim oSection As Dictionary(Of String, String) = Nothing
                If Not oData.TryGetValue(sSection, oSection) Then
                    oSection = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    oData(sSection) = oSection
                End If
                If sValue Is Nothing Then oSection.Remove(sName) Else oSection(sName) = sValue
                WriteIni(sFile, oData)
            End SyncLock
        End Sub

        Public Shared Sub RemoveSection(ByVal sFile As String, ByVal sSection As String)
            SyncLock FileLock
                Dim oData = ReadIni(sFile)
                If oData.Remove(sSection) Then WriteIni(sFile, oData)
            End SyncLock
        End Sub

        ''' <summary>Splits "box@po" into its mailbox and postoffice; a bare name has no postoffice.</summary>
        Public Shared Sub SplitAddress(ByVal sAddress As String, ByRef sMailbox As String, ByRef sPostoffice As String)
            sAddress = If(sAddress, "").Trim()
            Dim iAt As Integer = sAddress.LastIndexOf("@"c)
            If iAt < 0 Then
                sMailbox = sAddress
                sPostoffice = ""
            Else
                sMailbox = sAddress.Substring(0, iAt)
                sPostoffice = sAddress.Substring(iAt + 1)
            End If
        End Sub

    End Class

End Namespace

Namespace CylaTia.HostStandIn

    ''' <summary>The host's log: one line per entry in the store's Logs\host.log.</summary>
    Friend NotInheritable Class HostLog
        Private Shared ReadOnly LogLock As New Object

        Public Shared Sub Write(ByVal sKind As String, ByVal sText As String)
            Dim sPath As String = HostStore.StorePath("Logs", "host.log")
            SyncLock LogLock
                IO.Directory.CreateDirectory(Path.GetDirectoryName(sPath))
                File.AppendAllText(sPath, Now.ToString("s") & vbTab & sKind & vbTab & sText & vbLf)
            End SyncLock
        End Sub
    End Class

End Namespace

Namespace CylaTia.HostStandIn

    ''' <summary>
    ''' The message store: a mailbox folder holds one MIME message per file, the message id being the file name (&lt;name&gt;.MAI); the flags
    ''' of its messages (Read, Flagged, Answered ...) are kept in the folder's Flags.ini, a section per id.
    ''' </summary>
    Friend NotInheritable Class MessageStore

        Public Const FlagsFile As String = "Flags.ini"

        ''' <summary>The folder's place in the store; a folder given as a URI "SF:postoffice/mailbox/folder" names its own mailbox.</summary>
        Public Shared Function FolderPath(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sRelativeFolder As String) As String
            If If(sRelativeFolder, "").StartsWith("SF:", StringComparison.OrdinalIgnoreCase) Then
                Return FolderPath(CylaTia.Administration.Security.GetPostofficeFromURI(sRelativeFolder), _
                    CylaTia.Administration.Security.GetMailboxFromURI(sRelativeFolder), CylaTia.Administration.Security.GetResourceFromURI(sRelativeFolder))
            End If
            Return HostStore.StorePath("Postoffices", sPostoffice, "MAILROOT", sMailbox, If(sRelativeFolder, ""))
        End Function

        Public Shared Function MessageIDs(ByVal sFolderPath As String) As List(Of String)
            If Not IO.Directory.Exists(sFolderPath) Then Return New List(Of String)
            Dim aIDs As New List(Of String)
            For Each sFile As String In IO.Directory.GetFiles(sFolderPath, "*.MAI")
                aIDs.Add(Path.GetFileName(sFile))
            Next
            Return aIDs
        End Function

        Public Shared Function FlagsPath(ByVal sFolderPath As String) As String
            Return Path.Combine(sFolderPath, FlagsFile).Substring(HostStore.Root().Length)
        End Function

        Public Shared Function GetFlag(ByVal sFolderPath As String, ByVal sID As String, ByVal sFlag As String) As String
            Return HostStore.GetValue(FlagsPath(sFolderPath), sID, sFlag, "")
        End Function

        Public Shared Sub SetFlag(ByVal sFolderPath As String, ByVal sID As String, ByVal sFlag As String, ByVal sValue As String)
            HostStore.SetValue(FlagsPath(sFolderPath), sID, sFlag, sValue)
        End Sub

        Public Shared Sub RemoveFlags(ByVal sFolderPath As String, ByVal sID As String)
            HostStore.RemoveSection(FlagsPath(sFolderPath), sID)
        End Sub

        Public Shared Function UnreadCount(ByVal sFolderPath As String) As Integer
            Dim oFlags = HostStore.ReadIni(FlagsPath(sFolderPath))
            Dim iUnread As Integer = 0
            For Each sID As String In MessageIDs(sFolderPath)
                If Not (oFlags.ContainsKey(sID) AndAlso oFlags(sID).ContainsKey("Read") AndAlso oFlags(sID)("Read") = "1") Then iUnread += 1
            Next
            Return iUnread
        End Function

        ''' <summary>The bytes the mailbox's files take up.</summary>
        Public Shared Function MailboxSize(ByVal sPostoffice As String, ByVal sMailbox As String) As Long
            Dim sRoot As String = HostStore.MailboxRoot(sPostoffice, sMailbox)
            If Not IO.Directory.Exists(sRoot) Then Return 0
            Dim lSize As Long = 0
            For Each sFile As String In IO.Directory.GetFiles(sRoot, "*", SearchOption.AllDirectories)
                If Path.GetFileName(sFile) <> ".keep" Then lSize += New FileInfo(sFile).Length
            Next
            Return lSize
        End Function

    End Class

End Namespace

Namespace CylaTia.HostStandIn

    ''' <summary>Mail delivery: into the Inbox of a mailbox of the store, else into the store's outgoing queue; nothing leaves the machine.</summary>
    Friend NotInheritable Class Delivery
        Public Shared Sub Deliver(ByVal sMessageFile As String, ByVal sAddress As String)
            Dim sMailbox As String = "", sPostoffice As String = ""
            HostStore.SplitAddress(sAddress, sMailbox, sPostoffice)
            Dim sTarget As String = HostStore.StorePath("Queue", "Outgoing")
            If sPostoffice <> "" AndAlso sMailbox <> "" AndAlso IO.Directory.Exists(HostStore.MailboxRoot(sPostoffice, sMailbox)) Then
                sTarget = MessageStore.FolderPath(sPostoffice, sMailbox, "\Inbox")
            End If
            IO.Directory.CreateDirectory(sTarget)
            Dim sID As String = CylaTia.Messages.MailMessage.GetUniqueMessageID()
            File.Copy(sMessageFile, Path.Combine(sTarget, sID))
            If sTarget.StartsWith(HostStore.StorePath("Queue")) Then File.WriteAllText(Path.Combine(sTarget, sID & ".rcpt"), sAddress)
        End Sub
    End Class

End Namespace
