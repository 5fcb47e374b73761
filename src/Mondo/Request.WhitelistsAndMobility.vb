Imports System.Web
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Drawing
Imports CylaTia.Store
Imports System.Text.RegularExpressions
Imports CylaTia.Administration
Imports CylaTia.Clients.Web
Imports HtmlAgilityPack
Imports CylaTia
Imports CylaTia.MIME
Imports System.Security.Cryptography

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

#Region "securityvars"

#End Region

#Region "securityvars"

#End Region

#Region "Whitelist / Blacklist (Domain and User Level)"
    ''' <summary>
    ''' Marks the message named by ObjectID in the given folder using the mailbox's spam action. The
    ''' mail object takes the postoffice and user from the session, the root path, the folder and
    ''' the message ID, and then oMailMessage.Whitelist runs with the MessageSpamAction option. The
    ''' answer's RETURNVALUE is the constant 0, so the client learns nothing from the call's
    ''' outcome.
    ''' </summary>
    Public Sub Whitelist()
        Dim ReferenceID As String = MyValue("ID", Nothing, SessionValidation.ArgumentShape.Exact)

        Dim oMailMessage As New CylaTia.Messages.MailMessage


        oMailMessage.Postoffice = Session("POSTOFFICE")
        oMailMessage.UserName = Session("AUTH_USERNAME")

        ' Len of a missing session value is 0, so the message keeps its own root path in that
        ' case. Either way, the path in use is written back to the session so later requests start
        ' from it.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        Session("POSTOFFICE_ROOT_PATH") = oMailMessage.PostofficeRootPath


        ' The folder and message ID pass through MyValue with the ContainerPath and Exact shapes
        ' before they reach the mail object.
        oMailMessage.RelativeFolderPath = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.ContainerPath)

        oMailMessage.MessageID = MyValue("ObjectID", Nothing, SessionValidation.ArgumentShape.Exact)

        ' The RESULT header is written before the whitelist call, so anything that call writes to
        ' the response lands inside the answer element.
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

        ' The option is looked up for this postoffice and user, with 0 as the default when it is
        ' not set.
        Dim SpamAction As Integer = Options.GetOptionValue("MessageSpamAction", oMailMessage.Postoffice, oMailMessage.UserName, 0, "WebMail")

        oMailMessage.Whitelist(SpamAction, 0)




        Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Adds an address or domain to the selected user's mailbox-level list (Mode 0). The answer
    ''' carries Add's result. Only on a result of 1 is the address echoed back as ADDRESS and
    ''' DISPLAY, the same elements ListWhitelist writes for each entry, so the client can show the
    ''' new entry like a listed one.
    ''' </summary>
    Public Sub AddWhitelist()
        Dim Whitelist As New MailboxWhitelist
        Whitelist.Account = SelectedUser.Postoffice
        Whitelist.Mode = 0
        Whitelist.User = SelectedUser.Mailbox
        Whitelist.Value = MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim nResult As Long = Whitelist.Add()

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & nResult & "</RETURNVALUE>" & vbCrLf)
        ' Any result other than 1 is only reported in RETURNVALUE, with no address elements.
        If (nResult = 1) Then
            Response.Write("<ADDRESS>" & WebRequest.CDATA(MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</ADDRESS>" & vbCrLf)
            Response.Write("<DISPLAY>" & WebRequest.CDATA(MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</DISPLAY>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Replaces the entry Address with NewAddress in the same list. On a result of 1 the new value
    ''' is echoed, not the old one, so the client's row shows what is now stored.
    ''' </summary>
    Public Sub EditWhitelist()
        Dim Whitelist As New MailboxWhitelist
        Whitelist.Account = SelectedUser.Postoffice
        Whitelist.Mode = 0
        Whitelist.User = SelectedUser.Mailbox
        Whitelist.Value = MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim nResult As Long = Whitelist.Edit(MyValue("NewAddress", Nothing, SessionValidation.ArgumentShape.AnyNotNull))

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & nResult & "</RETURNVALUE>" & vbCrLf)
        If (nResult = 1) Then
            Response.Write("<ADDRESS>" & WebRequest.CDATA(MyValue("NewAddress", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</ADDRESS>" & vbCrLf)
            Response.Write("<DISPLAY>" & WebRequest.CDATA(MyValue("NewAddress", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</DISPLAY>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Removes the entry Address. The answer holds only the result, with no address elements.
    ''' </summary>
    Public Sub DeleteWhitelist()
        Dim Whitelist As New MailboxWhitelist
        Whitelist.Account = SelectedUser.Postoffice
        Whitelist.Mode = 0
        Whitelist.User = SelectedUser.Mailbox
        Whitelist.Value = MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim nResult As Long = Whitelist.Delete()

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & nResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub
    ''' <summary>
    ''' Lists the selected user's whitelist entries. RETURNVALUE is always 1, even for an empty
    ''' list. Each row's Value column becomes one ITEM, and the optional View argument can narrow
    ''' which rows are written.
    ''' </summary>
    Public Sub ListWhitelist()
        Dim Whitelist As New MailboxWhitelist
        Whitelist.Account = SelectedUser.Postoffice
        Whitelist.Mode = 0
        Whitelist.User = SelectedUser.Mailbox

        ' Mode 0 with Account and User set is the same key the add, edit and delete methods use,
        ' so this lists what they change.
        Dim oDataTable As DataTable = Whitelist.ListItems()

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)


        For Each oDataRow As DataRow In oDataTable.Rows
            Dim Value As String = oDataRow("Value")

            Dim bAllow As Boolean = True
            ' View is read again for each row. When it is missing or not numeric, every row is
            ' shown. The And here evaluates both sides, but IsNumeric of Nothing is False, so a
            ' missing View still shows all rows.
            If MyValue("View", Nothing, SessionValidation.ArgumentShape.AnyNotNull) IsNot Nothing And IsNumeric(MyValue("View", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) Then
                Select Case CInt(MyValue("View", Nothing, SessionValidation.ArgumentShape.AnyNotNull))
                    Case 0
                        bAllow = True
                    Case 1
                        bAllow = Regex.IsMatch(Value, "^[^@]+@[^.@][^@]*\.[A-Za-z]{2,}$", RegexOptions.IgnoreCase)
                    Case 2
                        bAllow = Regex.IsMatch(Value, "^[^.@][^@]*\.[A-Za-z]{2,}$", RegexOptions.IgnoreCase)
                End Select
            End If

            ' Address and display are the same stored value, each wrapped in CDATA so characters
            ' such as & or < cannot break the XML.
            If bAllow Then
                Response.Write("<ITEM>" & vbCrLf)
                Response.Write("<ADDRESS>" & WebRequest.CDATA(Value) & "</ADDRESS>" & vbCrLf)
                Response.Write("<DISPLAY>" & WebRequest.CDATA(Value) & "</DISPLAY>" & vbCrLf)
                Response.Write("</ITEM>" & vbCrLf)

            End If
        Next

        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Same flow as AddWhitelist but on the mailbox blacklist, with Mode 0 and the selected user's
    ''' postoffice and mailbox as the key. A result of 1 echoes the address as ADDRESS and DISPLAY.
    ''' </summary>
    Public Sub AddBlacklist()
        Dim Blacklist As New MailboxBlacklist
        Blacklist.Account = SelectedUser.Postoffice
        Blacklist.Mode = 0
        Blacklist.User = SelectedUser.Mailbox
        Blacklist.Value = MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim nResult As Long = Blacklist.Add()

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & nResult & "</RETURNVALUE>" & vbCrLf)
        If (nResult = 1) Then
            Response.Write("<ADDRESS>" & WebRequest.CDATA(MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</ADDRESS>" & vbCrLf)
            Response.Write("<DISPLAY>" & WebRequest.CDATA(MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</DISPLAY>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")
    End Sub


    ''' <summary>
    ''' Replaces Address with NewAddress in the blacklist. The new value is echoed only when Edit
    ''' returns 1.
    ''' </summary>
    Public Sub EditBlacklist()
        Dim Blacklist As New MailboxBlacklist
        Blacklist.Account = SelectedUser.Postoffice
        Blacklist.Mode = 0
        Blacklist.User = SelectedUser.Mailbox
        Blacklist.Value = MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim nResult As Long = Blacklist.Edit(MyValue("NewAddress", Nothing, SessionValidation.ArgumentShape.AnyNotNull))

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & nResult & "</RETURNVALUE>" & vbCrLf)
        If (nResult = 1) Then
            Response.Write("<ADDRESS>" & WebRequest.CDATA(MyValue("NewAddress", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</ADDRESS>" & vbCrLf)
            Response.Write("<DISPLAY>" & WebRequest.CDATA(MyValue("NewAddress", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) & "</DISPLAY>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Removes Address from the blacklist and answers only the result.
    ''' </summary>
    Public Sub DeleteBlacklist()
        Dim Blacklist As New MailboxBlacklist
        Blacklist.Account = SelectedUser.Postoffice
        Blacklist.Mode = 0
        Blacklist.User = SelectedUser.Mailbox
        Blacklist.Value = MyValue("Address", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim nResult As Long = Blacklist.Delete()

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & nResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Blacklist counterpart of ListWhitelist, with the same View filter. RETURNVALUE is always 1,
    ''' and one ITEM is written per row that passes the filter.
    ''' </summary>
    Public Sub ListBlacklist()
        Dim Blacklist As New MailboxBlacklist
        Blacklist.Account = SelectedUser.Postoffice
        Blacklist.Mode = 0
        Blacklist.User = SelectedUser.Mailbox

        Dim oDataTable As DataTable = Blacklist.ListItems()

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)

        For Each oDataRow As DataRow In oDataTable.Rows
            Dim Value As String = oDataRow("Value")

            Dim bAllow As Boolean = True
            ' View behaves as in ListWhitelist: missing or non-numeric shows all rows; 1 keeps
            ' addresses with a user part; 2 keeps domains only.
            If MyValue("View", Nothing, SessionValidation.ArgumentShape.AnyNotNull) IsNot Nothing And IsNumeric(MyValue("View", Nothing, SessionValidation.ArgumentShape.AnyNotNull)) Then
                Select Case CInt(MyValue("View", Nothing, SessionValidation.ArgumentShape.AnyNotNull))
                    Case 0
                        bAllow = True
                    Case 1
                        bAllow = Regex.IsMatch(Value, "^[^@]+@[^.@][^@]*\.[A-Za-z]{2,}$", RegexOptions.IgnoreCase)
                    Case 2
                        bAllow = Regex.IsMatch(Value, "^[^.@][^@]*\.[A-Za-z]{2,}$", RegexOptions.IgnoreCase)
                End Select
            End If

            If bAllow Then
                Response.Write("<ITEM>" & vbCrLf)
                Response.Write("<ADDRESS>" & WebRequest.CDATA(Value) & "</ADDRESS>" & vbCrLf)
                Response.Write("<DISPLAY>" & WebRequest.CDATA(Value) & "</DISPLAY>" & vbCrLf)
                Response.Write("</ITEM>" & vbCrLf)

            End If
        Next

        Response.Write("</BASEELEMENT>")
    End Sub
#End Region

    ''' <summary>
    ''' Lists the signed-in user's POP retrieval accounts. A demo account gets RETURNVALUE 0 and a
    ''' translated error instead. Otherwise RETURNVALUE is 1 and one ACCOUNT element is written per
    ''' retriever found, with its server, port, user name, APOP, leave and status values. The
    ''' PASSWORD element is always written empty.
    ''' </summary>
    Private Sub Mobility()
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

        Dim bDemoAccount As Boolean = Options.IsDemoAccount(gUserName, gPostoffice)
        Response.Write("<RETURNVALUE>" & IIf(bDemoAccount, "0", "1") & "</RETURNVALUE>" & vbCrLf)
        If (bDemoAccount) Then
            Response.Write("<ERRORMESSAGE>" & oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True) & "</ERRORMESSAGE>" & vbCrLf)
        Else
            Using oPOP As New POPRetriever()

                ' The search object carries the signed-in mailbox and postoffice. Every other
                ' field is set to -1 or an empty string before the first search.
                With oPOP
                    .APOP = -1
                    .CheckEvery = -1
                    .DownloadNewOnly = -1
                    .LastUsed = -1
                    .LeaveOnServer = -1
                    .LocalMailbox = gUserName
                    .LocalPostoffice = gPostoffice
                    .MailServer = ""
                    .Password = ""
                    .Port = -1
                    .Status = -1
                End With

                ' FindFirst and FindNext return 1 while a record was found and load it into the
                ' same object. Its fields are read out, then reset before the next search.
                If oPOP.FindFirstPOPRetreiver() = 1 Then
                    Do
                        Response.Write("<ACCOUNT>" & vbCrLf)
                        Response.Write("<SERVER>" & WebRequest.CDATA(oPOP.MailServer) & "</SERVER>" & vbCrLf)
                        Response.Write("<PORT>" & WebRequest.CDATA(oPOP.Port) & "</PORT>" & vbCrLf)
                        Response.Write("<USERNAME>" & WebRequest.CDATA(oPOP.UserName) & "</USERNAME>" & vbCrLf)
                        Response.Write("<PASSWORD></PASSWORD>" & vbCrLf)
                        Response.Write("<APOP>" & WebRequest.CDATA(oPOP.APOP) & "</APOP>" & vbCrLf)
                        Response.Write("<LEAVE>" & WebRequest.CDATA(oPOP.LeaveOnServer) & "</LEAVE>" & vbCrLf)
                        Response.Write("<STATUS>" & WebRequest.CDATA(oPOP.Status) & "</STATUS>" & vbCrLf)
                        Response.Write("</ACCOUNT>" & vbCrLf)
                        ' This reset also clears UserName, which the setup before the first search
                        ' leaves alone.
                        With oPOP
                            .APOP = -1
                            .CheckEvery = -1
                            .DownloadNewOnly = -1
                            .LastUsed = -1
                            .LeaveOnServer = -1
                            .LocalMailbox = gUserName
                            .LocalPostoffice = gPostoffice
                            .MailServer = ""
                            .Password = ""
                            .Port = -1
                            .Status = -1
                            .UserName = ""
                        End With
                    Loop While oPOP.FindNextPOPRetreiver() = 1
                End If
                ' FindClose runs whether or not any retriever was found, while the object is still
                ' inside its Using block.
                oPOP.FindClose()
            End Using
        End If
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Reads and checks the POP settings posted for AddMobility and EditMobility. The checks run in
    ''' this order: server, port present, port an integer, user name, password. Only the first
    ''' failure sets ErrorMessage. All ByRef outputs are assigned even when the result is False.
    ''' </summary>
    Private Function GetPOPSettingsFromArguments(ByRef Server As String, ByRef Port As Integer, ByRef Username As String, ByRef Password As String, ByRef Apop As Boolean, ByRef Leave As Boolean, ByRef Enabled As Boolean, ByRef ErrorMessage As String) As Boolean
        Dim bIsValid As Boolean

        Dim sServer As String = MyValue("Server", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        Dim sPort As String = MyValue("Port", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
        Dim iPort As Integer = 0

        Dim sUsername As String = MyValue("POPUsername", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
        Dim sPassword As String = MyValue("POPPassword", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
        Dim sAPOP As String = MyValue("APOP", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
        Dim sLeave As String = MyValue("Leave", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
        Dim sEnabled As String = MyValue("Enabled", Nothing, SessionValidation.ArgumentShape.AnyNotNull)

        bIsValid = True

        If (String.IsNullOrEmpty(sServer)) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-YoumustenteramailservernameorIPaddress]", True)
        ElseIf String.IsNullOrEmpty(sPort) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenteraportnumber]", True)

        ElseIf Not Integer.TryParse(sPort, iPort) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-Theportmustbeanumber]", True)
        ElseIf String.IsNullOrEmpty(sUsername) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenterausername]", True)
        ElseIf String.IsNullOrEmpty(sPassword) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenterapassword]", True)
        End If

        Server = sServer
        Port = iPort
        Username = sUsername
        Password = sPassword
        ' Each flag is True only for exactly "1". A missing argument, "true" or "yes" all give
        ' False.
        Apop = sAPOP = "1"
        Leave = sLeave = "1"
        Enabled = sEnabled = "1"
        Return bIsValid
    End Function


    ''' <summary>
    ''' Adds a POP retriever for the signed-in user. The demo check comes first, then the arguments
    ''' are validated through GetPOPSettingsFromArguments. A retriever is added only when both pass,
    ''' and bResult stays False on every other path.
    ''' </summary>
    Private Sub AddMobility()
        Dim Server, Username, Password As String
        Dim Port As Integer
        Dim Apop, Leave, Enabled As Boolean
        Dim ErrorMessage As String

        Server = String.Empty
        Port = 0
        Username = String.Empty
        Password = String.Empty
        Apop = False
        Leave = False
        Enabled = False
        ErrorMessage = String.Empty

        Dim bIsValid As Boolean = False

        If Options.IsDemoAccount(gUserName, gPostoffice) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)
        Else
            bIsValid = GetPOPSettingsFromArguments(Server, Port, Username, Password, Apop, Leave, Enabled, ErrorMessage)

        End If
        Dim bResult As Boolean = False
        ' The header is written after validation but before the add, so the answer is framed the
        ' same way whether or not the add runs.
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        If bIsValid Then
            Using oPOP As New POPRetriever
                With oPOP
                    ' IIf returns Object, so each 1 or 0 reaches the property through late
                    ' conversion.
                    .APOP = IIf(Apop, 1, 0)
                    .CheckEvery = -1
                    ' DownloadNewOnly and LeaveOnServer are both taken from the single Leave
                    ' argument. CheckEvery and LastUsed are given -1.
                    .DownloadNewOnly = IIf(Leave, 1, 0)
                    .LastUsed = -1
                    .LeaveOnServer = IIf(Leave, 1, 0)
                    .LocalMailbox = gUserName
                    .LocalPostoffice = gPostoffice
                    .MailServer = Server
                    .Password = Password
                    .Port = Port
                    .Status = IIf(Enabled, 1, 0)
                    .UserName = Username
                End With
                ' Any return other than 1 counts as failure and sets the translated message, which
                ' suggests the account may already be configured.
                bResult = oPOP.AddPOPRetreiver() = 1
                If bResult = False Then
                    ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-Couldnotaddthisconfiguration.Makesureyouhaven'talreadyconfiguredthisaccount.]", True)
                End If
            End Using
        End If

        ' RETURNVALUE is 1 only when the add succeeded. ERRORMESSAGE is written only when some
        ' step set a message, and in CDATA because translations may hold markup characters.
        Response.Write("<RETURNVALUE>" & IIf(bResult, "1", "0") & "</RETURNVALUE>" & vbCrLf)
        If (String.IsNullOrEmpty(ErrorMessage) = False) Then
            Response.Write("<ERRORMESSAGE>" & WebRequest.CDATA(ErrorMessage) & "</ERRORMESSAGE>" & vbCrLf)
        End If

        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Changes an existing POP retriever. The retriever is located by the OriginalServer,
    ''' OriginalUsername and OriginalPort arguments, together with the signed-in mailbox, and then
    ''' rewritten with the validated new settings. The answer has the same RETURNVALUE and
    ''' ERRORMESSAGE shape as AddMobility.
    ''' </summary>
    Private Sub EditMobility()

        Dim Server, Username, Password As String
        Dim Port As Integer
        Dim Apop, Leave, Enabled As Boolean
        Dim ErrorMessage As String

        Server = String.Empty
        Port = 0
        Username = String.Empty
        Password = String.Empty
        Apop = False
        Leave = False
        Enabled = False
        ErrorMessage = String.Empty

        Dim bIsValid As Boolean = False

        If Options.IsDemoAccount(gUserName, gPostoffice) Then
            bIsValid = False
            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-NotEnabledForDemoAccount]", True)
        Else
            bIsValid = GetPOPSettingsFromArguments(Server, Port, Username, Password, Apop, Leave, Enabled, ErrorMessage)

        End If
        Dim bResult As Boolean = False
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
        If bIsValid Then
            Dim OriginalServer As String = MyValue("OriginalServer", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
            Dim OriginalUsername As String = MyValue("OriginalUsername", Nothing, SessionValidation.ArgumentShape.AnyNotNull)
            Dim OriginalPort As Integer = 0
            ' A missing or non-numeric OriginalPort leaves OriginalPort at 0, which then becomes
            ' part of the lookup key.
            Integer.TryParse(MyValue("OriginalPort", Nothing, SessionValidation.ArgumentShape.AnyNotNull), OriginalPort)

            If bIsValid Then
                Using oPOP As New POPRetriever

                    ' The lookup key is the user's postoffice and mailbox plus the original
                    ' server, port and user name. The remaining fields are set to -1 or an empty
                    ' string.
                    With oPOP
                        .APOP = -1
                        .CheckEvery = -1
                        .DownloadNewOnly = -1
                        .LastUsed = -1
                        .LeaveOnServer = -1
                        .LocalPostoffice = gPostoffice
                        .LocalMailbox = gUserName
                        .MailServer = OriginalServer
                        .Password = ""
                        .Port = OriginalPort
                        .Status = -1
                        .UserName = OriginalUsername
                    End With

                    ' GetPOPRetreiver returns 1 when the original record exists. Otherwise the
                    ' "could not locate" message is answered and nothing is edited. The edit call
                    ' passes the Leave flag in two places, just as AddMobility fills two fields
                    ' from it.
                    If oPOP.GetPOPRetreiver = 1 Then
                        ' Re-assign the potentially edited values.
                        If oPOP.EditPOPRetreiver(gPostoffice, gUserName, Server, Port, IIf(Enabled, 1, 0), IIf(Leave, 1, 0), IIf(Apop, 1, 0), Username, Password, IIf(Leave, 1, 0), 0, 0) = 1 Then
                            bResult = True
                        Else
                            ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-Couldnoteditthisconfiguration!Makesureyouhaven'talreadyconfiguredthisaccount.]", True)
                        End If
                    Else
                        ErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotlocatethespecifiedPOPRetrieveraccount.]", True)
                    End If
                End Using
            End If
        End If

        ' bResult is True only after both the lookup and the edit returned 1, so a demo account or
        ' failed validation also answers 0.
        Response.Write("<RETURNVALUE>" & IIf(bResult, "1", "0") & "</RETURNVALUE>" & vbCrLf)
        If (String.IsNullOrEmpty(ErrorMessage) = False) Then
            Response.Write("<ERRORMESSAGE>" & WebRequest.CDATA(ErrorMessage) & "</ERRORMESSAGE>" & vbCrLf)
        End If

        Response.Write("</BASEELEMENT>")
    End Sub


End Class
End Namespace
