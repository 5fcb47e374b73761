' Stand-in for the host's message library (CylaTia.Messages): the messages of a mailbox folder
' in the store, one MIME message per file (its id is the file name, <name>.MAI), parsed and written with MimeKit. The flags of a
' message (Read, Answered, FlagStatus ...) are kept in the folder's Flags.ini.
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports CylaTia.HostStandIn
Imports MimeKit

Namespace CylaTia.Messages

    Partial Public Class MailMessage

        Public Postoffice As String = ""
        Public UserName As String = ""
        Public Password As String = ""
        Public RelativeFolderPath As String = "\Inbox"
        Public MessageID As String = ""
        Public PostofficeRootPath As Object = ""
        Public HTMLFormattingEnabled As Boolean = True
        Public MarkAsRead As Object = 0

        Public Subject As String = ""
        Public Body As String = ""
        Public FromRecipients As String = ""
        Public FromRecipientsAlias As String = ""
        Public FromRecipientsEmail As String = ""
        Public ToRecipients As String = ""
        Public CCRecipients As String = ""
        Public BCCRecipients As String = ""
        Public ReplyTo As String = ""
        Public CharSet As String = ""
        Public HeaderContentType As String = ""
        Public ContentClass As String = ""
        Public FlagStatus As String = "0"
        Public Received As String = ""
        Private mMessage As MimeMessage
        Private mHeaderText As String = ""

        Private ReadOnly Property FolderPath As String
            Get
                Return MessageStore.FolderPath(Postoffice, UserName, RelativeFolderPath)
            End Get
        End Property

        Private Function FileOf(ByVal sFolderPath As String, ByVal sID As String) As String
            Return Path.Combine(sFolderPath, CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(sID, True, True))
        End Function

        ''' <summary>Forgets the loaded message and its fields.</summary>
        Public Sub Reset()
            mMessage = Nothing
            mHeaderText = ""
            Subject = "" : Body = "" : FromRecipients = "" : FromRecipientsAlias = "" : FromRecipientsEmail = ""
            ToRecipients = "" : CCRecipients = "" : BCCRecipients = "" : ReplyTo = "" : CharSet = ""
            HeaderContentType = "" : ContentClass = "" : FlagStatus = "0" : Received = ""
        End Sub
        Public Function GetPostofficeRootPath() As String
            Return HostStore.PostofficeRoot(Postoffice)
        End Function

        ''' <summary>Copies a message file (paths may use "\") to be the draft of a forward, in the named folder.</summary>
        Public Sub CopyForwardFile(ByVal sSource As String, ByVal sTarget As String, ByVal sFolder As String)
            Dim sTo As String = sTarget.Replace("\"c, Path.DirectorySeparatorChar)
            Directory.CreateDirectory(Path.GetDirectoryName(sTo))
            File.Copy(sSource.Replace("\"c, Path.DirectorySeparatorChar), sTo, True)
        End Sub

        ''' <summary>A new message id, unique in any folder.</summary>
        Public Shared Function GetUniqueMessageID() As String
            Return Date.UtcNow.ToString("yyyyMMddHHmmssfff") & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant() & ".MAI"
        End Function

        Private Shared Function AddressText(ByVal oList As InternetAddressList) As String
            Dim aAddresses As New List(Of String)
            For Each oMailbox As MailboxAddress In oList.Mailboxes
                aAddresses.Add(If(String.IsNullOrEmpty(oMailbox.Name), oMailbox.Address, """" & oMailbox.Name & """ <" & oMailbox.Address & ">"))
            Next
            Return String.Join(", ", aAddresses)
        End Function

        Private Shared Function AliasText(ByVal oList As InternetAddressList) As String
            Dim aNames As New List(Of String)
            For Each oMailbox As MailboxAddress In oList.Mailboxes
                aNames.Add(If(String.IsNullOrEmpty(oMailbox.Name), oMailbox.Address, oMailbox.Name))
            Next
            Return String.Join(", ", aNames)
        End Function

        Private Shared Function EmailText(ByVal oList As InternetAddressList) As String
            Dim aAddresses As New List(Of String)
            For Each oMailbox As MailboxAddress In oList.Mailboxes
                aAddresses.Add(oMailbox.Address)
            Next
            Return String.Join(";", aAddresses)
        End Function

        Private Function Load() As Boolean
            Dim sFile As String = FileOf(FolderPath, MessageID)
            If String.IsNullOrEmpty(MessageID) OrElse Not File.Exists(sFile) Then Return False
            mMessage = MimeMessage.Load(sFile)
            Using oHeaders As New MemoryStream
                HeaderList.Load(sFile).WriteTo(oHeaders)
                mHeaderText = System.Text.Encoding.UTF8.GetString(oHeaders.ToArray())
            End Using
            Subject = If(mMessage.Subject, "")
            FromRecipients = AddressText(mMessage.From)
            FromRecipientsAlias = AliasText(mMessage.From)
            FromRecipientsEmail = EmailText(mMessage.From)
            ToRecipients = AddressText(mMessage.To)
            CCRecipients = AddressText(mMessage.Cc)
            BCCRecipients = AddressText(mMessage.Bcc)
            ReplyTo = If(mMessage.ReplyTo.Count > 0, AddressText(mMessage.ReplyTo), FromRecipients)
            HeaderContentType = mMessage.Body.ContentType.MimeType
            ContentClass = If(mMessage.Headers("Content-Class"), "")
            ' The part the body is read from: the first HTML one when there is an HTML body, else the first text part.
            Dim bHTML As Boolean = mMessage.HtmlBody IsNot Nothing
            Dim oPart As TextPart = Nothing
            For Each oEntity As MimeEntity In mMessage.BodyParts
                Dim oText As TextPart = TryCast(oEntity, TextPart)
                If oPart Is Nothing AndAlso oText IsNot Nothing AndAlso (Not bHTML OrElse oText.IsHtml) Then oPart = oText
            Next
            CharSet = If(oPart IsNot Nothing AndAlso oPart.ContentType.Charset IsNot Nothing, oPart.ContentType.Charset, "utf-8")
            Received = MessageDate
            FlagStatus = If(MessageStore.GetFlag(FolderPath, MessageID, "FlagStatus"), "")
            If FlagStatus = "" Then FlagStatus = "0"
            Return True
        End Function

        ''' <summary>
        ''' Loads MessageID from the folder: headers, addresses and body (HTML when
        ''' HTMLFormattingEnabled and the message has it, else text); without bBody a body the
        ''' object already holds is kept. With bBlockImages the remote images of an HTML body are
        ''' left out. MarkAsRead marks the message read.
        ''' </summary>
        Public Function GetMessage(ByVal bHeaders As Boolean, ByVal bBody As Boolean, ByVal bAttachments As Boolean, ByVal bRecipients As Boolean, _
            ByVal bReplyTo As Boolean, ByVal bHeaderFields As Boolean, ByVal bBlockImages As Boolean, Optional ByVal sCharset As String = Nothing) As Boolean
            Dim sKeptBody As String = If(bBody, "", Body)
            If Not Load() Then Return False
            If Not String.IsNullOrEmpty(sKeptBody) Then
                Body = sKeptBody
            ElseIf HTMLFormattingEnabled AndAlso mMessage.HtmlBody IsNot Nothing Then
                Body = mMessage.HtmlBody
                If bBlockImages Then Body = Regex.Replace(Body, "(<img\b[^>]*?\bsrc\s*=\s*[""']?)https?://[^""'\s>]*", "$1", RegexOptions.IgnoreCase)
            ElseIf mMessage.TextBody IsNot Nothing Then
                Body = mMessage.TextBody
            Else
                Body = ARPDev.modStrings.StripTags(If(mMessage.HtmlBody, ""), True)
            End If
            If CBool(MarkAsRead) Then MessageStore.SetFlag(FolderPath, MessageID, "Read", "1")
            Return True
        End Function

        ''' <summary>Loads the message's headers only; MessageHeader holds them as text.</summary>
        Public Function GetMessageSummary() As Boolean
            Return Load()
        End Function

        Public ReadOnly Property MessageHeader As String
            Get
                Return mHeaderText
            End Get
        End Property

        Public ReadOnly Property MessageDate As String
            Get
                If mMessage Is Nothing OrElse mMessage.Date = DateTimeOffset.MinValue Then Return ""
                Return mMessage.Date.ToString("r", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property Importance As String
            Get
                If mMessage Is Nothing Then Return "1"
                Select Case mMessage.Importance
                    Case MessageImportance.High : Return "2"
                    Case MessageImportance.Low : Return "0"
                    Case Else : Return "1"
                End Select
            End Get
        End Property

        Public ReadOnly Property Attachment As Boolean
            Get
                If mMessage Is Nothing Then Return False
                For Each oPart As MimeEntity In mMessage.Attachments
                    Return True
                Next
                Return False
            End Get
        End Property

        Public ReadOnly Property ToRecipientsAlias As String
            Get
                Return If(mMessage Is Nothing, "", AliasText(mMessage.To))
            End Get
        End Property

        Public ReadOnly Property ToRecipientsEmail As String
            Get
                Return If(mMessage Is Nothing, "", EmailText(mMessage.To))
            End Get
        End Property

        Public ReadOnly Property CCRecipientsAlias As String
            Get
                Return If(mMessage Is Nothing, "", AliasText(mMessage.Cc))
            End Get
        End Property

        Public ReadOnly Property CCRecipientsEmail As String
            Get
                Return If(mMessage Is Nothing, "", EmailText(mMessage.Cc))
            End Get
        End Property

        ''' <summary>For a reply to all: the To addresses other than the mailbox's own and the sender's.</summary>
        Public ReadOnly Property ReplyToEmail As String
            Get
                If mMessage Is Nothing Then Return ""
                Dim oSkip As New HashSet(Of String)({Recipient, ReplyTo, FromRecipientsEmail}, StringComparer.OrdinalIgnoreCase)
                Dim aAddresses As New List(Of String)
                For Each oMailbox As MailboxAddress In mMessage.To.Mailboxes
                    If Not oSkip.Contains(oMailbox.Address) Then aAddresses.Add(oMailbox.Address)
                Next
                Return String.Join(";", aAddresses)
            End Get
        End Property

        ''' <summary>For a reply to all: the Cc addresses other than the mailbox's own.</summary>
        Public ReadOnly Property ReplyToCCEmail As String
            Get
                If mMessage Is Nothing Then Return ""
                Dim aAddresses As New List(Of String)
                For Each oMailbox As MailboxAddress In mMessage.Cc.Mailboxes
                    If Not String.Equals(oMailbox.Address, Recipient, StringComparison.OrdinalIgnoreCase) Then aAddresses.Add(oMailbox.Address)
                Next
                Return String.Join(";", aAddresses)
            End Get
        End Property
        Public ReadOnly Property Recipient As String
            Get
                Return UserName & "@" & Postoffice
            End Get
        End Property

        Public ReadOnly Property DispositionNotificationTo As String
            Get
                Return If(mMessage Is Nothing, "", If(mMessage.Headers("Disposition-Notification-To"), ""))
            End Get
        End Property

        Public ReadOnly Property DisplayCharset As String
            Get
                Return If(GetHeaderField("X-ME-Charset"), CharSet)
            End Get
        End Property

        ''' <summary>True when the message was changed after it arrived (its Updated flag).</summary>
        Public ReadOnly Property Updated As Boolean
            Get
                Return MessageStore.GetFlag(FolderPath, MessageID, "Updated") = "1"
            End Get
        End Property

        Public Function GetHeaderField(ByVal sName As String) As String
            If mMessage Is Nothing AndAlso Not Load() Then Return Nothing
            Return mMessage.Headers(sName)
        End Function

        ''' <summary>Sets a header of the stored message, replacing any of the same name.</summary>
        Public Sub AddHeader(ByVal sName As String, ByVal sValue As String)
            If mMessage Is Nothing AndAlso Not Load() Then Return
            mMessage.Headers.Replace(sName, sValue)
            mMessage.WriteTo(FileOf(FolderPath, MessageID))
        End Sub

        ''' <summary>Removes every header of that name from the stored message.</summary>
        Public Sub RemoveHeader(ByVal sName As String)
            If mMessage Is Nothing AndAlso Not Load() Then Return
            mMessage.Headers.RemoveAll(sName)
            mMessage.WriteTo(FileOf(FolderPath, MessageID))
        End Sub

        ''' <summary>Sets a flag of each message in the comma-separated MessageID; answers how many were set.</summary>
        Public Function SetProperty(ByVal sName As String, ByVal sValue As String, ByVal iOptions As Integer) As Integer
            Dim iCount As Integer = 0
            For Each sID As String In MessageID.Split(","c)
                If Not File.Exists(FileOf(FolderPath, sID.Trim())) Then Continue For
                MessageStore.SetFlag(FolderPath, sID.Trim(), sName, sValue)
                iCount += 1
            Next
            Return iCount
        End Function

        Private Shared Function Relocate(ByVal sFromFolder As String, ByVal sID As String, ByVal sToFolder As String, ByVal bKeepSource As Boolean) As Boolean
            Dim sSource As String = Path.Combine(sFromFolder, sID)
            If Not File.Exists(sSource) OrElse Not System.IO.Directory.Exists(sToFolder) Then Return False
            Dim sNewID As String = sID
            If File.Exists(Path.Combine(sToFolder, sNewID)) Then sNewID = GetUniqueMessageID()
            If bKeepSource Then File.Copy(sSource, Path.Combine(sToFolder, sNewID)) Else File.Move(sSource, Path.Combine(sToFolder, sNewID))
            For Each sFlag As String In New String() {"Read", "FlagStatus", "Answered", "$Forwarded"}
                Dim sValue As String = MessageStore.GetFlag(sFromFolder, sID, sFlag)
                If Not String.IsNullOrEmpty(sValue) Then MessageStore.SetFlag(sToFolder, sNewID, sFlag, sValue)
            Next
            If Not bKeepSource Then MessageStore.RemoveFlags(sFromFolder, sID)
            Return True
        End Function

        ''' <summary>
        ''' Puts the sender of the message on the mailbox's allow list and, when the message lies
        ''' in Junk E-Mail, moves it back to the Inbox. The spam action and mode are the host's
        ''' filtering settings; the stand-in has one way of handling spam.
        ''' </summary>
        Public Sub Whitelist(ByVal iSpamAction As Integer, ByVal iMode As Integer)
            If Not Load() Then Return
            Dim oList As New CylaTia.Administration.MailboxWhitelist With {.Account = Postoffice, .User = UserName, .Value = FromRecipientsEmail}
            oList.Add()
            If String.Equals(If(RelativeFolderPath, "").Trim("\"c, "/"c), "Junk E-Mail", StringComparison.OrdinalIgnoreCase) Then MoveMessage("\Inbox")
        End Sub

        ''' <summary>Moves each message of the comma-separated MessageID to the folder: 1 when all moved, else 0.</summary>
        Public Function MoveMessage(ByVal sTargetFolder As String) As Integer
            Dim sTarget As String = MessageStore.FolderPath(Postoffice, UserName, sTargetFolder)
            Dim bAll As Boolean = True
            For Each sID As String In MessageID.Split(","c)
                bAll = Relocate(FolderPath, sID.Trim(), sTarget, False) AndAlso bAll
            Next
            Return If(bAll, 1, 0)
        End Function

        ''' <summary>Copies the comma-separated messages from one folder of the mailbox to another: 1 when all copied, else 0.</summary>
        Public Function CopyMessage(ByVal sSourceFolder As String, ByVal sTargetFolder As String, ByVal sIDs As String) As Integer
            Dim sSource As String = MessageStore.FolderPath(Postoffice, UserName, sSourceFolder)
            Dim sTarget As String = MessageStore.FolderPath(Postoffice, UserName, sTargetFolder)
            Dim bAll As Boolean = True
            For Each sID As String In If(sIDs, "").Split(","c)
                bAll = Relocate(sSource, sID.Trim(), sTarget, True) AndAlso bAll
            Next
            Return If(bAll, 1, 0)
        End Function

        Private Function Remove(ByVal sID As String, ByVal bUseDeletedItems As Boolean) As Boolean
            Dim sDeleted As String = MessageStore.FolderPath(Postoffice, UserName, "\Deleted Items")
            If bUseDeletedItems AndAlso Not String.Equals(Path.GetFullPath(FolderPath), Path.GetFullPath(sDeleted), StringComparison.OrdinalIgnoreCase) Then
                System.IO.Directory.CreateDirectory(sDeleted)
                Return Relocate(FolderPath, sID, sDeleted, False)
            End If
            Dim sFile As String = FileOf(FolderPath, sID)
            If Not File.Exists(sFile) Then Return False
            File.Delete(sFile)
            MessageStore.RemoveFlags(FolderPath, sID)
            Return True
        End Function

        ''' <summary>Deletes MessageID, into Deleted Items when bUseDeletedItems: 1, or 0 when it is not there.</summary>
        Public Function DeleteMessage(ByVal bUseDeletedItems As Boolean, ByVal bNotify As Boolean) As Integer
            Return If(Remove(MessageID, bUseDeletedItems), 1, 0)
        End Function

        ''' <summary>Deletes every message of the folder, into Deleted Items when bUseDeletedItems; answers how many.</summary>
        Public Function DeleteMessages(ByVal bUseDeletedItems As Boolean) As Integer
            Dim iDeleted As Integer = 0
            For Each sID As String In MessageStore.MessageIDs(FolderPath)
                If Remove(sID, bUseDeletedItems) Then iDeleted += 1
            Next
            Return iDeleted
        End Function

        ''' <summary>Moves the message to Junk E-Mail, or to Quarantine when iAction is 2: 1 when moved, else 0.</summary>
        Public Function ReportAsSpam(ByVal iAction As Integer) As Integer
            Dim sTarget As String = MessageStore.FolderPath(Postoffice, UserName, If(iAction = 2, "\Quarantine", "\Junk E-Mail"))
            System.IO.Directory.CreateDirectory(sTarget)
            Return If(Relocate(FolderPath, MessageID, sTarget, False), 1, 0)
        End Function

        ''' <summary>
        ''' The message's attachments as a table: ContentCount (1-based), ContentTypeName,
        ''' ContentDepositionFileName, ContentType, ContentSize and ContentID.
        ''' </summary>
        Public Function GetAttachments(ByVal bIncludeInline As Boolean, ByVal bData As Boolean) As DataSet
            Dim oTable As New DataTable("Attachments")
            oTable.Columns.Add("ContentCount", GetType(Integer))
            oTable.Columns.Add("ContentTypeName", GetType(String))
            oTable.Columns.Add("ContentDepositionFileName", GetType(String))
            oTable.Columns.Add("ContentType", GetType(String))
            oTable.Columns.Add("ContentSize", GetType(Long))
            oTable.Columns.Add("ContentID", GetType(String))
            If mMessage IsNot Nothing OrElse Load() Then
                Dim iCount As Integer = 0
                For Each oEntity As MimeEntity In mMessage.BodyParts
                    Dim oPart As MimePart = TryCast(oEntity, MimePart)
                    If oPart Is Nothing OrElse Not (oPart.IsAttachment OrElse (bIncludeInline AndAlso Not TypeOf oPart Is TextPart)) Then Continue For
                    iCount += 1
                    Dim lSize As Long
                    Using oData As New MemoryStream
                        oPart.Content.DecodeTo(oData)
                        lSize = oData.Length
                    End Using
                    oTable.Rows.Add(iCount, If(oPart.ContentType.Name, oPart.FileName), If(oPart.FileName, ""), oPart.ContentType.MimeType, lSize, _
                        If(CObj(oPart.ContentId), DBNull.Value))
                Next
            End If
            Dim oSet As New DataSet
            oSet.Tables.Add(oTable)
            Return oSet
        End Function

        ''' <summary>The attachments as a JSON array for the page's script: name, type, size and sequence of each.</summary>
        Public Function GetAttachmentsJSList(ByVal sVirtualDirectory As Object, ByVal oRequest As HttpRequest) As String
            Dim aList As New List(Of Dictionary(Of String, Object))
            For Each oRow As DataRow In GetAttachments(False, False).Tables(0).Rows
                aList.Add(New Dictionary(Of String, Object) From {
                    {"name", oRow("ContentDepositionFileName")}, {"type", oRow("ContentType")}, {"size", oRow("ContentSize")}, _
                    {"sequence", oRow("ContentCount")}})
            Next
            Return New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(aList)
        End Function

        ' ---- composing and sending ----

        Public ComposeMode As Boolean
        Public SaveToSentItems As Integer
        Public Priority As Object
        Public TimezoneOffset As Object
        Public ClientIP As String = ""
        Public ResolvedRecipients As String = ""
        Private mUnresolved As New List(Of String)
        Private ReadOnly mNewAttachments As New List(Of MimePart)

        Private Shared Function ParseAddresses(ByVal sAddresses As String) As InternetAddressList
            Dim oList As New InternetAddressList
            For Each sPart As String In Regex.Split(If(sAddresses, ""), "[;,](?=(?:[^""]*""[^""]*"")*[^""]*$)")
                Dim oAddress As InternetAddress = Nothing
                If sPart.Trim() <> "" AndAlso InternetAddress.TryParse(sPart.Trim(), oAddress) Then oList.Add(oAddress)
            Next
            Return oList
        End Function

        ''' <summary>
        ''' The address list (";" or "," separated) in header form: "Name" &lt;address&gt;, address ...;
        ''' a part that is no address stays as it is, for ResolveRecipients to report.
        ''' </summary>
        Public Function FormatRecipientHeader(ByVal sAddresses As String, ByVal bQuote As Boolean, ByVal bUnique As Boolean) As String
            Dim aParts As New List(Of String)
            Dim oSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sSplit As String In Regex.Split(If(sAddresses, ""), "[;,](?=(?:[^""]*""[^""]*"")*[^""]*$)")
                Dim sPart As String = sSplit.Trim()
                If sPart = "" Then Continue For
                Dim oAddress As MailboxAddress = Nothing
                Dim sText As String = sPart
                If MailboxAddress.TryParse(sPart, oAddress) Then sText = If(String.IsNullOrEmpty(oAddress.Name), oAddress.Address, """" & _
                    oAddress.Name & """ <" & oAddress.Address & ">")
                If Not bUnique OrElse oSeen.Add(sText) Then aParts.Add(sText)
            Next
            Return String.Join(", ", aParts)
        End Function

        ''' <summary>The bare addresses of an address list, ";" separated.</summary>
        Public Function StripAddressList(ByVal sAddresses As String) As String
            Return EmailText(ParseAddresses(sAddresses))
        End Function

        ''' <summary>
        ''' Checks the To, Cc and Bcc addresses: ResolvedRecipients holds the valid ones as
        ''' [SMTP:address];..., UnResolvedRecipients the parts that are no address. True when there is
        ''' at least one and none is unresolved.
        ''' </summary>
        Public Function ResolveRecipients(ByVal bExpand As Boolean) As Boolean
            mUnresolved = New List(Of String)
            Dim aResolved As New List(Of String)
            Dim aUnique As New List(Of String)
            Dim oSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sSplit As String In Regex.Split(ToRecipients & ";" & CCRecipients & ";" & BCCRecipients, "[;,](?=(?:[^""]*""[^""]*"")*[^""]*$)")
                Dim sPart As String = sSplit.Trim()
                If sPart = "" Then Continue For
                Dim oAddress As MailboxAddress = Nothing
                If MailboxAddress.TryParse(sPart, oAddress) AndAlso _
                    oAddress.Address.Contains("@") Then aResolved.Add("[SMTP:" & oAddress.Address & "]") Else mUnresolved.Add(sPart)
            Next
            For Each sResolved As String In aResolved
                If oSeen.Add(sResolved) Then aUnique.Add(sResolved)
            Next
            ResolvedRecipients = String.Join(";", aUnique)
            Return aResolved.Count > 0 AndAlso mUnresolved.Count = 0
        End Function

        ''' <summary>
        ''' Splits an address list (";" separated, ";;" standing for a ";" in a quoted name, or ","
        ''' separated) into the valid addresses, bare and ";" separated, and the parts that are no
        ''' address: True when every part is an address.
        ''' </summary>
        Public Function ResolveAddressList(ByVal sList As String, ByRef sResolved As String, ByRef sUnresolved As String, ByVal bExpand As Boolean, _
            ByVal iMode As Integer, ByVal bUnique As Boolean) As Boolean
            Dim aGood As New List(Of String), aBad As New List(Of String)
            Dim oSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sSplit As String In Regex.Split(If(sList, ""), "(?<!;);(?!;)|,(?=(?:[^""]*""[^""]*"")*[^""]*$)")
                Dim sPart As String = sSplit.Replace(";;", ";").Trim()
                If sPart = "" Then Continue For
                Dim oAddress As MailboxAddress = Nothing
                If MailboxAddress.TryParse(sPart, oAddress) AndAlso oAddress.Address.Contains("@") Then
                    If Not bUnique OrElse oSeen.Add(oAddress.Address) Then aGood.Add(oAddress.Address)
                Else
                    aBad.Add(sPart)
                End If
            Next
            sResolved = String.Join(";", aGood)
            sUnresolved = String.Join(";", aBad)
            Return aBad.Count = 0
        End Function

        Public ReadOnly Property UnResolvedRecipients As String
            Get
                Return String.Join(";", mUnresolved)
            End Get
        End Property

        ''' <summary>The rule a recipient must meet: a full e-mail address.</summary>
        Public ReadOnly Property GetRecipientPolicy As String
            Get
                Return "name@domain"
            End Get
        End Property

        ''' <summary>The line that introduces the quoted original in a reply, as HTML or text.</summary>
        Public Function GetReplyPrefix(ByVal sBodyType As String, ByVal sFrom As String, ByVal sTo As String, ByVal sCc As String, _
            ByVal sDate As String) As String
            Dim sText As String = "-----Original Message-----" & vbCrLf & "From: " & sFrom & vbCrLf & "Sent: " & sDate & vbCrLf & "To: " & sTo & vbCrLf
            If Not String.IsNullOrEmpty(sCc) Then sText &= "Cc: " & sCc & vbCrLf
            sText &= "Subject: " & Subject & vbCrLf & vbCrLf
            If String.Equals(sBodyType, "HTML", StringComparison.OrdinalIgnoreCase) Then Return ARPDev.modStrings.HTMLFormatText(sText)
            Return sText
        End Function

        ''' <summary>Adds an attachment (an inline one when it has a content id) to the message the next save writes.</summary>
        Public Function AddAttachment(ByVal aData As Byte(), ByVal sFileName As String, ByVal sDescription As String, ByVal sMimeType As String, _
            ByVal sContentID As String) As Boolean
            Dim oPart As New MimePart(If(String.IsNullOrEmpty(sMimeType), "application/octet-stream", sMimeType)) With {
                .Content = New MimeContent(New MemoryStream(aData)), .ContentTransferEncoding = ContentEncoding.Base64}
            If Not String.IsNullOrEmpty(sFileName) Then oPart.FileName = sFileName
            If Not String.IsNullOrEmpty(sContentID) Then
                oPart.ContentId = sContentID
                oPart.ContentDisposition = New ContentDisposition(ContentDisposition.Inline)
            Else
                oPart.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment) With {.FileName = sFileName}
            End If
            mNewAttachments.Add(oPart)
            Return True
        End Function

        Public Sub AddHeaders(ByVal oHeaders As Dictionary(Of String, String))
            If mMessage Is Nothing AndAlso Not Load() Then Return
            For Each oHeader In oHeaders
                mMessage.Headers.Replace(oHeader.Key, oHeader.Value)
            Next
            mMessage.WriteTo(FileOf(FolderPath, MessageID))
        End Sub

        ''' <summary>
        ''' Writes the message as composed (From, To, Cc, Bcc, Reply-To, Subject and the body as HTML
        ''' or text) to MessageID in the folder, keeping the attachments the stored message already
        ''' has and adding the new ones: 1 when written, else 0.
        ''' </summary>
        Public Function Compose_SaveMessageDetails(ByVal bSave As Boolean, ByVal bHTML As Boolean, Optional ByVal iMode As Integer = 0) As Integer
            If String.IsNullOrEmpty(MessageID) OrElse Not System.IO.Directory.Exists(FolderPath) Then Return 0
            Dim sFile As String = FileOf(FolderPath, MessageID)
            Dim oOld As MimeMessage = If(File.Exists(sFile), MimeMessage.Load(sFile), Nothing)
            Dim oMessage As New MimeMessage
            If oOld IsNot Nothing Then
                For Each oHeader As Header In oOld.Headers
                    If oHeader.Field.Equals("X-Priority", StringComparison.OrdinalIgnoreCase) OrElse _
                        oHeader.Field.Equals("X-MSMail-Priority", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If oHeader.Field.StartsWith("X-", StringComparison.OrdinalIgnoreCase) OrElse _
                        oHeader.Field = "Disposition-Notification-To" Then oMessage.Headers.Add(oHeader.Field, oHeader.Value)
                Next
            End If
            oMessage.From.AddRange(ParseAddresses(FromRecipients))
            If oMessage.From.Count = 1 AndAlso Not String.IsNullOrEmpty(FromRecipientsAlias) Then CType(oMessage.From(0), _
                MailboxAddress).Name = FromRecipientsAlias
            oMessage.To.AddRange(ParseAddresses(ToRecipients))
            Dim bToMailbox As Boolean = False
            For Each oMailbox As MailboxAddress In oMessage.To.Mailboxes
                bToMailbox = True
            Next
            If Not bToMailbox AndAlso Not String.IsNullOrEmpty(ToRecipients) Then
                oMessage.To.Clear()
                oMessage.Headers.Replace("X-Mobile-Recipients", ToRecipients)
            End If
            If Not String.IsNullOrEmpty(ContentClass) Then oMessage.Headers.Replace("Content-Class", ContentClass)
            oMessage.Cc.AddRange(ParseAddresses(CCRecipients))
            oMessage.Bcc.AddRange(ParseAddresses(BCCRecipients))
            oMessage.ReplyTo.AddRange(ParseAddresses(ReplyTo))
            oMessage.Subject = If(Subject, "")
            oMessage.Date = DateTimeOffset.Now
            If CStr(If(Priority, "")) = "1" Then oMessage.Importance = MessageImportance.High
            If CStr(If(Priority, "")) = "5" Then oMessage.Importance = MessageImportance.Low
            Dim oBuilder As New BodyBuilder
            If bHTML Then oBuilder.HtmlBody = If(Body, "") Else oBuilder.TextBody = If(Body, "")
            If oOld IsNot Nothing Then
                For Each oPart As MimeEntity In oOld.Attachments
                    oBuilder.Attachments.Add(oPart)
                Next
            End If
            For Each oPart As MimePart In mNewAttachments
                If oPart.ContentId IsNot Nothing Then oBuilder.LinkedResources.Add(oPart) Else oBuilder.Attachments.Add(oPart)
            Next
            mNewAttachments.Clear()
            oMessage.Body = oBuilder.ToMessageBody()
            oMessage.WriteTo(sFile)
            mMessage = oMessage
            Return 1
        End Function

        ''' <summary>
        ''' Adds a part to the stored message: the data, given in its transfer encoding, of the
        ''' content type (with its method parameter for text/calendar) under the file name.
        ''' </summary>
        Public Sub Compose_AddMessagePart(ByVal iPosition As Integer, ByVal sContentType As String, ByVal sData As String, ByVal sCharset As String, _
            ByVal sFileName As String, ByVal sContentID As String, ByVal sMethod As String, ByVal sTransferEncoding As String)
            Dim sFile As String = FileOf(FolderPath, MessageID)
            If Not File.Exists(sFile) Then Return
            Dim oMessage As MimeMessage = MimeMessage.Load(sFile)
            Dim bEncoded As Boolean = String.Equals(sTransferEncoding, "quoted-printable", StringComparison.OrdinalIgnoreCase)
            Dim oPart As New MimePart(sContentType) With {
                .Content = New MimeContent(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(If(sData, ""))),
                                           If(bEncoded, ContentEncoding.QuotedPrintable, ContentEncoding.Default)),
                .ContentTransferEncoding = ContentEncoding.QuotedPrintable}
            oPart.ContentType.Charset = "utf-8"
            If Not String.IsNullOrEmpty(sMethod) Then oPart.ContentType.Parameters.Add("method", sMethod)
            If Not String.IsNullOrEmpty(sFileName) Then oPart.ContentType.Name = sFileName
            Dim oMixed As Multipart = TryCast(oMessage.Body, Multipart)
            If oMixed Is Nothing OrElse oMixed.ContentType.MediaSubtype.ToLowerInvariant() <> "mixed" Then
                oMixed = New Multipart("mixed") From {oMessage.Body}
                oMessage.Body = oMixed
            End If
            oMixed.Insert(Math.Max(0, Math.Min(iPosition, oMixed.Count)), oPart)
            oMessage.WriteTo(sFile)
            mMessage = oMessage
        End Sub

        ''' <summary>The text of the message's first text/calendar part; "" when it has none.</summary>
        Public Function GetFirstVCalendar() As String
            If Not Load() Then Return ""
            For Each oEntity As MimeEntity In mMessage.BodyParts
                Dim oPart As TextPart = TryCast(oEntity, TextPart)
                If oPart IsNot Nothing AndAlso oPart.ContentType.IsMimeType("text", "calendar") Then Return oPart.Text
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Delivers the stored message to its resolved recipients: into the Inbox of a mailbox of the
        ''' store, else into the store's outgoing queue (Queue\Outgoing). With SaveToSentItems the
        ''' message then moves from its folder to Sent Items (unless the mailbox's
        ''' WebMail-SaveToSentItems option is 0, when it is removed): 1 when delivered, else 0.
        ''' </summary>
        Public Function SendMessage(ByVal bDefaultIdentity As Boolean) As Long
            Dim sFile As String = FileOf(FolderPath, MessageID)
            If Not File.Exists(sFile) Then Return 0
            If String.IsNullOrEmpty(ResolvedRecipients) AndAlso Not ResolveRecipients(True) Then Return 0
            Dim sDelivered As String = sFile
            If mDeliveryHeaders.Count > 0 Then
                Dim oDelivered As MimeMessage = MimeMessage.Load(sFile)
                For Each oHeader As KeyValuePair(Of String, String) In mDeliveryHeaders
                    oDelivered.Headers.Replace(oHeader.Key, oHeader.Value)
                Next
                sDelivered = Path.GetTempFileName()
                oDelivered.WriteTo(sDelivered)
            End If
            For Each oMatch As Match In Regex.Matches(ResolvedRecipients, "\[SMTP:([^\]]+)\]")
                Delivery.Deliver(sDelivered, oMatch.Groups(1).Value)
            Next
            If sDelivered <> sFile Then File.Delete(sDelivered)
            Dim bKeep As Boolean = SaveToSentItems <> 0 AndAlso _
                CylaTia.Administration.SystemOption.GetSystemOption(2, Postoffice & "/" & UserName, "WebMail-SaveToSentItems", "1") <> "0"
            Dim sSent As String = MessageStore.FolderPath(Postoffice, UserName, "\Sent Items")
            If bKeep AndAlso Not String.Equals(Path.GetFullPath(FolderPath), Path.GetFullPath(sSent), StringComparison.OrdinalIgnoreCase) Then
                System.IO.Directory.CreateDirectory(sSent)
                MoveMessage("\Sent Items")
            ElseIf Not bKeep Then
                DeleteMessage(False, False)
            End If
            Return 1
        End Function

    End Class

    Partial Public Class MailMessages

        Public Postoffice As String = ""
        Public UserName As String = ""
        Public Password As String = ""
        Public RelativeFolderPath As String = "\Inbox"
        Public SortOrder As String = ""
        Public RecordsPerPage As Integer
        Public TimezoneOffset As Object
        Public IndexResult As Integer

        ''' <summary>
        ''' The folder's messages, one row each: MessageID, Subject, FromRecipients, FromAlias,
        ''' ToRecipients, Received (a date), Size, Read, FlagStatus, Attachment, Importance and
        ''' Sensitivity. iFilter 1 keeps the unread ones, 2 the flagged ones; sSearch keeps the
        ''' ones whose subject, sender or recipients hold it. IndexResult is 1 once the folder is read.
        ''' </summary>
        Public Function ListMessages(ByVal iFilter As Integer, ByVal sSearch As String) As DataView
            Dim oTable As New DataTable("Messages")
            For Each sColumn As String In New String() {"MessageID", "Subject", "FromRecipients", "FromAlias", "ToRecipients"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("Received", GetType(Date))
            oTable.Columns.Add("Size", GetType(Long))
            For Each sColumn As String In New String() {"Read", "FlagStatus", "Attachment", "Importance", "Sensitivity"}
                oTable.Columns.Add(sColumn, GetType(Integer))
            Next
            Dim sFolder As String = MessageStore.FolderPath(Postoffice, UserName, RelativeFolderPath)
            IndexResult = If(System.IO.Directory.Exists(sFolder), 1, 0)
            Dim oFlags = HostStore.ReadIni(MessageStore.FlagsPath(sFolder))
            For Each sID As String In MessageStore.MessageIDs(sFolder)
                Dim sFile As String = Path.Combine(sFolder, sID)
                Dim oHeaders As HeaderList = HeaderList.Load(sFile)
                Dim oMessage As New MailMessage With {.Postoffice = Postoffice, .UserName = UserName, .RelativeFolderPath = RelativeFolderPath, _
                    .MessageID = sID}
                oMessage.GetMessageSummary()
                Dim oMine As Dictionary(Of String, String) = Nothing
                oFlags.TryGetValue(sID, oMine)
                Dim dReceived As Date = File.GetLastWriteTimeUtc(sFile)
                Dim oDate As DateTimeOffset
                If DateTimeOffset.TryParse(oMessage.MessageDate, CultureInfo.InvariantCulture, DateTimeStyles.None, oDate) Then dReceived = oDate.UtcDateTime
                If iFilter = 1 AndAlso Flag(oMine, "Read") = 1 Then Continue For
                If iFilter = 2 AndAlso Flag(oMine, "FlagStatus") = 0 Then Continue For
                If Not String.IsNullOrEmpty(sSearch) AndAlso Not (oMessage.Subject & " " & oMessage.FromRecipients & " " & _
                    oMessage.ToRecipients).ToLowerInvariant().Contains(sSearch.ToLowerInvariant()) Then Continue For
                oTable.Rows.Add(sID, oMessage.Subject, oMessage.FromRecipientsEmail, oMessage.FromRecipientsAlias, oMessage.ToRecipients, dReceived, _
                    New FileInfo(sFile).Length,
                                Flag(oMine, "Read"), Flag(oMine, "FlagStatus"), If(oMessage.Attachment, 1, 0), CInt(oMessage.Importance), _
                                Flag(oMine, "Sensitivity"))
            Next
            Return New DataView(oTable, "", If(String.IsNullOrEmpty(SortOrder), "Received Desc", SortOrder), DataViewRowState.CurrentRows)
        End Function

        ''' <summary>A flag of the message's Flags.ini section as a number; 0 when it has none.</summary>
        Private Shared Function Flag(ByVal oFlags As Dictionary(Of String, String), ByVal sName As String) As Integer
            Return If(oFlags IsNot Nothing AndAlso oFlags.ContainsKey(sName), CInt(Val(oFlags(sName))), 0)
        End Function

        ''' <summary>A subject as shown: its encoded words decoded.</summary>
        Public Shared Function WebPrep_Subject(ByVal sSubject As String) As String
            Return ARPDev.TransferEncoding.DecodeMIMEHeader(If(sSubject, ""), "UTF-8")
        End Function

        ''' <summary>A size in bytes as shown: bytes, KB or MB.</summary>
        ''' <summary>A value for XML text or an attribute: the markup characters escaped.</summary>
        Public Function WebPrep_String(ByVal sValue As String) As String
            Return Security.SecurityElement.Escape(If(sValue, ""))
        End Function

        Public Shared Function WebPrep_Size(ByVal sBytes As String) As String
            Dim dBytes As Double = Val(sBytes)
            If dBytes < 1024 Then Return CLng(dBytes) & " B"
            If dBytes < 1048576 Then Return Math.Round(dBytes / 1024, 1).ToString(CultureInfo.InvariantCulture) & " KB"
            Return Math.Round(dBytes / 1048576, 1).ToString(CultureInfo.InvariantCulture) & " MB"
        End Function

        ''' <summary>A date as the client reads it: yyyy-MM-dd HH:mm:ss.</summary>
        Public Shared Function WebPrep_DateVal(ByVal dDate As Date) As String
            Return dDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date in the culture's short date and time.</summary>
        Public Function WebPrep_Date(ByVal oDate As Object, ByVal sCulture As String) As String
            If oDate Is Nothing OrElse IsDBNull(oDate) Then Return ""
            Dim oCulture As CultureInfo = CultureInfo.InvariantCulture
            Try
                oCulture = CultureInfo.GetCultureInfo(sCulture)
            Catch ex As CultureNotFoundException
            End Try
            Return CDate(oDate).ToString("g", oCulture)
        End Function

        ''' <summary>The display names of an address list, without the addresses.</summary>
        Public Shared Function WebPrep_AddressAlias(ByVal sAddresses As Object) As String
            Dim oList As InternetAddressList = Nothing
            If Not InternetAddressList.TryParse(CStr(If(sAddresses, "")), oList) Then Return CStr(If(sAddresses, ""))
            Dim aNames As New List(Of String)
            For Each oMailbox As MailboxAddress In oList.Mailboxes
                aNames.Add(If(String.IsNullOrEmpty(oMailbox.Name), oMailbox.Address, oMailbox.Name))
            Next
            Return String.Join(", ", aNames)
        End Function

    End Class

End Namespace

Namespace CylaTia.Messages

    Partial Public Class Message
        ''' <summary>One attachment of a stored message, found by its file name, content id or sequence (from 1).</summary>
        Partial Public Class Attachment
            Public Postoffice As String = ""
            Public UserName As String = ""
            Public MessageID As String = ""
            Public RelativeFolderPath As String = ""
            Public PostofficeRootPath As String = ""
            Public AttachmentFileName As String = ""
            Public ContentID As String = ""
            Public ContentLocation As String = ""
            Public SequenceID As String = ""

            Private Function Find() As MimePart
                Dim sFile As String = Path.Combine(MessageStore.FolderPath(Postoffice, UserName, RelativeFolderPath), MessageID)
                If String.IsNullOrEmpty(MessageID) OrElse Not File.Exists(sFile) Then Return Nothing
                Dim aParts As New List(Of MimePart)
                For Each oEntity As MimeEntity In MimeMessage.Load(sFile).BodyParts
                    Dim oPart As MimePart = TryCast(oEntity, MimePart)
                    If oPart IsNot Nothing AndAlso (oPart.IsAttachment OrElse oPart.ContentId IsNot Nothing OrElse _
                        oPart.FileName IsNot Nothing) Then aParts.Add(oPart)
                Next
                For Each oPart As MimePart In aParts
                    If Not String.IsNullOrEmpty(AttachmentFileName) AndAlso _
                        String.Equals(oPart.FileName, AttachmentFileName, StringComparison.OrdinalIgnoreCase) Then Return oPart
                    If String.IsNullOrEmpty(AttachmentFileName) AndAlso Not String.IsNullOrEmpty(ContentID) AndAlso
                        String.Equals(oPart.ContentId, ContentID.Trim("<"c, ">"c), StringComparison.OrdinalIgnoreCase) Then Return oPart
                Next
                If Not String.IsNullOrEmpty(AttachmentFileName) OrElse Not String.IsNullOrEmpty(ContentID) Then Return Nothing
                Dim iSequence As Integer = CInt(Val(SequenceID))
                If iSequence > 0 AndAlso iSequence <= aParts.Count Then Return aParts(iSequence - 1)
                Return Nothing
            End Function

            ''' <summary>The attachment's decoded bytes; sContentType is set to its content type.</summary>
            Public Function GetAttachmentAsBytes(Optional ByRef sContentType As String = "") As Byte()
                Dim oPart As MimePart = Find()
                If oPart Is Nothing Then Return New Byte() {}
                sContentType = oPart.ContentType.MimeType
                Using oData As New MemoryStream
                    oPart.Content.DecodeTo(oData)
                    Return oData.ToArray()
                End Using
            End Function

            Public Function GetAttachmentAsString() As String
                Dim oPart As MimePart = Find()
                If oPart Is Nothing Then Return ""
                If TypeOf oPart Is TextPart Then Return CType(oPart, TextPart).Text
                Return System.Text.Encoding.UTF8.GetString(GetAttachmentAsBytes())
            End Function
        End Class
    End Class

End Namespace
