' Stand-in for the host's mailbox administration (CylaTia.Administration.Mailbox). A mailbox's
' settings are kept in the store's Mailboxes.ini, one section per "postoffice/mailbox"; its display
' name and options are the scope 2 system options of the same key.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Partial Public Class Mailbox

        Public Postoffice As String = ""
        Public PostofficeRootPath As String = ""
        Public RedirectAddress As String = ""
        Public RedirectStatus As Integer
        Public Size As Integer
        Public Limit As Integer
        Public Status As Integer = 1
        Private mMailbox As String = ""

        Public Property Mailbox As String
            Get
                Return mMailbox
            End Get
            Set(ByVal value As String)
                mMailbox = value
            End Set
        End Property

        ''' <summary>The same mailbox name as Mailbox.</summary>
        Public Property MailboxName As String
            Get
                Return mMailbox
            End Get
            Set(ByVal value As String)
                mMailbox = value
            End Set
        End Property

        Private ReadOnly Property Key As String
            Get
                Return Postoffice & "/" & mMailbox
            End Get
        End Property

        Private Function GetValue(ByVal sName As String, Optional ByVal sDefault As String = "") As String
            Return HostStore.GetValue("Mailboxes.ini", Key, sName, sDefault)
        End Function

        Private Sub SetValue(ByVal sName As String, ByVal sValue As String)
            HostStore.SetValue("Mailboxes.ini", Key, sName, sValue)
        End Sub

        ''' <summary>
        ''' Loads redirection, status, size (the KB its files take up) and limit (KB, 0 for none);
        ''' 1 when the mailbox is in the store, else 0.
        ''' </summary>
        Public Function GetMailbox() As Long
            If Not IO.Directory.Exists(HostStore.MailboxRoot(Postoffice, mMailbox)) Then Return 0
            RedirectAddress = GetValue("RedirectAddress")
            RedirectStatus = CInt(Val(GetValue("RedirectStatus", "0")))
            Status = CInt(Val(GetValue("Status", "1")))
            Size = CInt(MessageStore.MailboxSize(Postoffice, mMailbox) \ 1024)
            Limit = CInt(Val(GetValue("Limit", "0")))
            Return 1
        End Function

        Public Function EditMailbox(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sRedirectAddress As String, _
            ByVal lRedirectStatus As Long, ByVal iStatus As Object, ByVal iLimit As Object, ByVal iSize As Object) As Long
            Postoffice = sPostoffice
            mMailbox = sMailbox
            If Not IO.Directory.Exists(HostStore.MailboxRoot(Postoffice, mMailbox)) Then Return 0
            SetValue("RedirectAddress", sRedirectAddress)
            SetValue("RedirectStatus", CStr(lRedirectStatus))
            SetValue("Status", CStr(iStatus))
            SetValue("Limit", CStr(iLimit))
            Return 1
        End Function

        Public Function GetAutoResponderStatus() As Boolean
            Return GetValue("AutoResponderStatus", "0") = "1"
        End Function

        Public Sub SetAutoResponderStatus(ByVal bEnabled As Boolean)
            SetValue("AutoResponderStatus", If(bEnabled, "1", "0"))
        End Sub

        ''' <summary>Keeps the responder's header block (From, Subject, Reply-To lines) and its text.</summary>
        Public Sub SetAutoResponderContents(ByVal sHeaders As String, ByVal sText As String)
            SetValue("AutoResponderHeaders", If(sHeaders, ""))
            SetValue("AutoResponderText", If(sText, ""))
        End Sub

        Public Function GetAutoResponderContents() As String
            Return GetValue("AutoResponderText")
        End Function

        ''' <summary>The decoded Subject line of the stored header block.</summary>
        Public Function GetAutoResponderSubject() As String
            For Each sLine As String In GetValue("AutoResponderHeaders").Split(New String() {vbCrLf}, StringSplitOptions.None)
                If sLine.StartsWith("Subject:", StringComparison.OrdinalIgnoreCase) Then
                    Return ARPDev.TransferEncoding.DecodeMIMEHeader(sLine.Substring(8).Trim(), "UTF-8")
                End If
            Next
            Return ""
        End Function

        Public Function GetSignature(ByVal sPostoffice As String, ByVal sMailbox As String) As String
            Return HostStore.GetValue("Mailboxes.ini", sPostoffice & "/" & sMailbox, "Signature", "")
        End Function

        Public Sub SetSignature(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sSignature As String)
            HostStore.SetValue("Mailboxes.ini", sPostoffice & "/" & sMailbox, "Signature", If(sSignature, ""))
        End Sub

        ''' <summary>1 when the mailbox's signature is added to new messages, else 0.</summary>
        Public Function GetAutoSignatureStatus(ByVal sPostoffice As String, ByVal sMailbox As String) As Integer
            Return If(HostStore.GetValue("Mailboxes.ini", sPostoffice & "/" & sMailbox, "AutoSignatureStatus", "0") = "1", 1, 0)
        End Function

        Public Sub SetAutoSignatureStatus(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal bEnabled As Object)
            HostStore.SetValue("Mailboxes.ini", sPostoffice & "/" & sMailbox, "AutoSignatureStatus", If(CBool(bEnabled), "1", "0"))
        End Sub

        ''' <summary>The mailbox's display name (its DisplayName option).</summary>
        Public Function GetDisplayName() As String
            Return GetDisplayName(mMailbox, Postoffice)
        End Function

        Public Shared Function GetDisplayName(ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal sHost As String = "", _
            Optional ByVal oOption As Object = Nothing) As String
            Return SystemOption.GetSystemOption(2, sPostoffice & "/" & sMailbox, "DisplayName", "")
        End Function

        Public Sub SetDisplayName(ByVal sName As Object)
            SystemOption.SetSystemOption(2, Key, "DisplayName", CStr(sName))
        End Sub

        Public Sub SetMailboxStringValue(ByVal sName As String, ByVal sValue As String)
            SystemOption.SetSystemOption(2, Key, sName, sValue)
        End Sub

        Public Function GetCulture() As String
            Return SystemOption.GetSystemOption(2, Key, "Culture", "")
        End Function

        Public Function GetTimeZone() As String
            Return SystemOption.GetSystemOption(2, Key, "TimeZone", "")
        End Function

        Public Function GetCharset() As String
            Return SystemOption.GetSystemOption(2, Key, "Charset", "")
        End Function

        ''' <summary>The mailbox's default sender: its DefaultAddress option, else mailbox@postoffice.</summary>
        Public Shared Function GetDefaultSender(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal iType As Integer) As String
            Dim sAddress As String = SystemOption.GetSystemOption(2, sPostoffice & "/" & sMailbox, "DefaultAddress", "")
            If String.IsNullOrEmpty(sAddress) Then sAddress = sMailbox & "@" & sPostoffice
            Return sAddress
        End Function

        ''' <summary>
        ''' One option as the client reads it:
        ''' &lt;OPTION&gt;&lt;PROP&gt;name&lt;/PROP&gt;&lt;TYPE&gt;type&lt;/TYPE&gt;&lt;VALUE&gt;value&lt;/VALUE&gt;&lt;/OPTION&gt;.
        ''' </summary>
        Public Shared Function BuildMailboxOptionNode(ByVal sName As String, ByVal sType As String, ByVal oValue As Object) As String
            Dim sValue As String = If(TypeOf oValue Is Boolean, If(CBool(oValue), "1", "0"), CStr(oValue))
            Return "<OPTION><PROP>" & HttpUtility.HtmlEncode(sName) & "</PROP><TYPE>" & sType & "</TYPE><VALUE><![CDATA[" & _
                If(sValue, "").Replace("]]>", "]]]]><![CDATA[>") & "]]></VALUE></OPTION>" & vbCrLf
        End Function

        ''' <summary>Every stored option of the mailbox as option nodes; sFilter, when given, keeps the names that start with it.</summary>
        Public Function GetMailboxOptionsValues(ByVal sMailbox As Object, ByVal sPostoffice As Object, ByVal sFilter As String) As String
            Dim oOptions = HostStore.GetSection("Options.ini", "2:" & CStr(sPostoffice) & "/" & CStr(sMailbox))
            If oOptions Is Nothing Then Return ""
            Dim oText As New Text.StringBuilder
            For Each oOption In oOptions
                If String.IsNullOrEmpty(sFilter) OrElse oOption.Key.StartsWith(sFilter, StringComparison.OrdinalIgnoreCase) Then
                    oText.Append(BuildMailboxOptionNode(oOption.Key, "string", oOption.Value))
                End If
            Next
            Return oText.ToString()
        End Function

    End Class

End Namespace
