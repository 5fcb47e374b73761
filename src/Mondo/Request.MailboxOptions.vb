#Region " Imports "

Imports System.Xml
Imports System.IO
Imports System.Web.UI
Imports CylaTia.Administration
Imports CylaTia.Framework.Utility
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net
Imports System.Web.UI.WebControls
Imports ARPDev.Core.Helper

Imports CylaTia.WebMail.Foldering
Imports CylaTia.Framework.FileSystem

#End Region


Namespace Mondo

    Partial Public Class Request
        Inherits System.Web.UI.Page

#Region "Support Functions"

        ''' <summary>
        ''' Saves one option for the selected user. The Prop name must appear in AllMailboxOptions;
        ''' Val is then stored through SystemOption at scope 2 under the key "postoffice/mailbox",
        ''' with a few names handled specially.
        ''' </summary>
        Public Sub SetMailboxOption()
            Dim sValue, sOption As String

            Dim lResult As WebRequest.RequestResult = WebRequest.RequestResult.Success

            'remove extra spaces and convert to lower case for comparison
            If (Array.IndexOf(AllMailboxOptions, Trim(MyValue("Prop", Nothing, SessionValidation.ArgumentShape.Any)).ToLowerInvariant) < 0) Then
                Response.Write(WebRequest.BaseElement.Header(Cmd, "VALUE", "") & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS>Invalid option</ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
                Exit Sub
            End If

            Using oOption As New CylaTia.Administration.SystemOption
                ' Val defaults to an empty string, so a missing value is saved as empty.
                sValue = MyValue("Val", "", SessionValidation.ArgumentShape.Any)
                ' The stored name keeps the client's casing (it is only trimmed), while the Select
                ' below compares a lowercased copy.
                sOption = Trim(MyValue("Prop", Nothing, SessionValidation.ArgumentShape.Any))
                oOption.Value = sValue
                oOption.ValueName = sOption
                oOption.Scope = 2
                oOption.Query = SelectedUser.Postoffice & "/" & SelectedUser.Mailbox

                Select Case oOption.ValueName.ToLowerInvariant().Trim()
                    ' These two names pass validation but are never saved; the reply reports
                    ' Failure instead.
                    Case "mailbox-dropeventstatus", "mailbox-dropevent"
                        lResult = WebRequest.RequestResult.Failure
                    Case "webmail-favourites"
                        ' Only CRLF pairs are removed before saving, so "a" CRLF "b" is stored as
                        ' "ab", while a lone CR or LF stays.
                        oOption.Value = oOption.Value.Replace(vbCrLf, "")
                        oOption.SetOption()
                    Case "theme"
                        'Need to special case this here so we refresh the theme on client immediately after posting back
                        ' we don't need to save the NUI update here as it is always set independently
                        Session("theme") = oOption.Value
                        ' Session("theme") is assigned before SetOption, so it already holds the
                        ' new value if the save throws.
                        oOption.SetOption()
                    Case Else
                        oOption.SetOption()
                End Select
            End Using

            Response.Write(WebRequest.BaseElement.Header(Cmd, "VALUE", "") & vbCrLf)
            ' lResult is written as its numeric enum value. It stays Success unless a drop-event
            ' name was given, and ERRORVALUE is 0 in both cases.
            Response.Write("<RETURNVALUE>" & lResult & "</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERROR>" & vbCrLf)
            Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
            Response.Write("<ERRORDETAILS></ERRORDETAILS>" & vbCrLf)
            Response.Write("</ERROR>" & vbCrLf)
            Response.Write("</BASEELEMENT>")

        End Sub

        ''' <summary>
        ''' Reads one option by its Prop name for the selected user, passing Val (empty when absent)
        ''' along to Options.GetMailboxOption. The echoed name and the value are both XML-escaped,
        ''' and RETURNVALUE is always Success.
        ''' </summary>
        Public Sub GetMailboxOption()
            ' The Mailbox object only carries the selected user's postoffice and mailbox into the
            ' lookup; Using disposes it after the reply is written.
            Using oMbx As New Mailbox
                oMbx.Mailbox = SelectedUser.Mailbox
                oMbx.Postoffice = SelectedUser.Postoffice
                Response.Write(WebRequest.BaseElement.Header(Cmd, "VALUE", "") & vbCrLf)
                Response.Write("<RETURNVALUE>" & WebRequest.RequestResult.Success & "</RETURNVALUE>" & vbCrLf)
                Response.Write("<OPTION>" & System.Security.SecurityElement.Escape(MyValue("Prop", Nothing, SessionValidation.ArgumentShape.Any)) & "</OPTION>" & vbCrLf)
                Response.Write("<VALUE>" & System.Security.SecurityElement.Escape(CylaTia.Administration.Options.GetMailboxOption(oMbx.Postoffice, oMbx.Mailbox, MyValue("Prop", Nothing, SessionValidation.ArgumentShape.Any), MyValue("Val", "", SessionValidation.ArgumentShape.Any), False)) & "</VALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS></ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
            End Using
        End Sub

        ''' <summary>
        ''' Same reply shape as GetMailboxOption but without the ERROR element. It reads the Option
        ''' argument and resolves it through GetOptionValue, with Nothing as the second argument.
        ''' </summary>
        Public Sub GetMailboxOptionValue()
            Response.Write(WebRequest.BaseElement.Header(Cmd, "VALUE", "") & vbCrLf)
            Response.Write("<RETURNVALUE>" & WebRequest.RequestResult.Success & "</RETURNVALUE>" & vbCrLf)
            Response.Write("<OPTION>" & System.Security.SecurityElement.Escape(MyValue("Option", Nothing, SessionValidation.ArgumentShape.Any)) & "</OPTION>" & vbCrLf)
            Response.Write("<VALUE>" & System.Security.SecurityElement.Escape(GetOptionValue(MyValue("Option", Nothing, SessionValidation.ArgumentShape.Any), Nothing)) & "</VALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' LoadData runs between the header and the closing tag, so anything it writes to the
        ''' response becomes content of the DIRECTORY-SOURCES element.
        ''' </summary>
        Public Sub GetDirectorySourceList()
            Response.Write(WebRequest.BaseElement.Header(Cmd, "DIRECTORY-SOURCES", "") & vbCrLf)
            Response.Write("<RETURNVALUE>" & WebRequest.RequestResult.Success & "</RETURNVALUE>" & vbCrLf)
            LoadData()
            Response.Write("</BASEELEMENT>")
        End Sub

        ''' <summary>
        ''' Returns 1 only when the license grant returns 1 and the "Media Player Enabled" registry
        ''' value under the WEBMAIL options key is also 1. A missing registry value reads as 0 and
        ''' so gives 0.
        ''' </summary>
        Public Function MediaPlayerEnabled() As Long
            If ((Licensing.GrantedLicense(13102) = 1) AndAlso (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Media Player Enabled", 0, "") = 1)) Then
                Return 1
            Else
                Return 0
            End If

        End Function

        ''' <summary>
        ''' Returns the user's WebMail-AddNewContactsOnSend setting, but only when the license grant
        ''' and the "Add New Recipients Enabled" registry flag both equal 1; otherwise it returns 0.
        ''' </summary>
        Public Function AddNewContactsOnSend(Optional ByVal oSO As SystemOption = Nothing) As Long
            Dim lAddNewContactOnSend As Long = 0

            Dim oLicense As New Licensing

            If ((Licensing.GrantedLicense(13105) = 1) AndAlso (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Add New Recipients Enabled", 0, "") = 1)) Then
                Try
                    Dim sValue As String = Options.GetMailboxOption(SelectedUser.Postoffice, SelectedUser.Mailbox, "WebMail-AddNewContactsOnSend", "", False)
                    ' An unset option stays 0, and "1" gives 1. A non-numeric value makes CLng
                    ' throw, and the Catch sets 0.
                    If Not String.IsNullOrEmpty(sValue) Then
                        lAddNewContactOnSend = CLng(sValue)
                    End If
                Catch ex As Exception
                    lAddNewContactOnSend = 0
                End Try
            End If

            Return lAddNewContactOnSend

        End Function

        ''' <summary>
        ''' Combines the license, a registry mode and, in mode 2, a system option and then a mailbox
        ''' option. Registry 0 gives 0, 1 gives 1, 2 defers to the user settings, and any other
        ''' registry value leaves 0.
        ''' </summary>
        Public Function SpellcheckEmailBeforeSend(Optional ByVal oSO As SystemOption = Nothing) As Long
            Dim lSpellCheckSystemOption As Long = 0

            Dim oLicense As New Licensing

            'Auto spellcheck will only be applied if licensed AND globally enabled
            If ((Licensing.GrantedLicense(13106) = 1)) Then

                Select Case RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Auto Spellcheck", 0, "")

                    Case 0  'Disabled
                        lSpellCheckSystemOption = 0

                    Case 1  'Enabled
                        lSpellCheckSystemOption = 1

                    Case 2  'NUI Controlled
                        'Get retrospective value first
                        Dim sValue As String = SystemOption.GetSystemOption(1, Session("AUTH_ACCOUNT"), "WebMail-" & Replace("SpellcheckEmailsBeforeSending", " ", "-"), "", "", oSO)

                        'Then look at new impl (on saving user prefs)
                        Select Case sValue
                            ' The system option is read for the AUTH_ACCOUNT session value; a
                            ' value of "1" enables the check without consulting the mailbox.
                            Case "1"    'Enabled
                                lSpellCheckSystemOption = 1

                            ' An empty or "2" system value falls through to the mailbox option.
                            ' For example, registry 2, system "" and mailbox "1" give 1; an empty
                            ' mailbox value makes CLng throw and yields 0.
                            Case "2", "" 'NUI Controlled (again??), or not set
                                Try
                                    Dim sMailboxValue As String = Options.GetMailboxOption(SelectedUser.Postoffice, SelectedUser.Mailbox, "WebMail-SpellcheckEmailsBeforeSending", "", False)
                                    lSpellCheckSystemOption = CLng(sMailboxValue)
                                Catch ex As Exception
                                    lSpellCheckSystemOption = 0
                                End Try

                            ' Any other system value, including "0", gives 0 without reading the
                            ' mailbox option.
                            Case Else 'Disabled, or unknown
                                lSpellCheckSystemOption = 0
                        End Select
                End Select
            End If

            Return lSpellCheckSystemOption

        End Function

        ''' <summary>
        ''' Type tags for option output. int and bool are aliases with the same values as integer
        ''' and boolean, so [Enum].GetName on those values may return either name; the TYPE text is
        ''' not tied to the spelling the caller used.
        ''' </summary>
        Public Enum OptionType
            [string]
            [integer]
            [boolean]
            other
            xml
            int = [integer]
            bool = [boolean]
        End Enum

        ''' <summary>
        ''' Appends one SYSOPTION element: PROP, a TYPE element only for non-string types, and the
        ''' value always in CDATA. Even an xml-typed value is sent as text here; WriteTypedOption is
        ''' the variant that embeds xml values as markup.
        ''' </summary>
        Public Sub WriteSystemOption(ByRef sbResponse As StringBuilder, ByVal sOptionName As String, ByVal sOptionValue As String, Optional ByVal IValueType As OptionType = OptionType.string)
            sbResponse.Append("<SYSOPTION>")
            sbResponse.Append("<PROP>" & sOptionName & "</PROP>" & vbCrLf)

            If IValueType <> OptionType.string Then
                sbResponse.Append("<TYPE>" & [Enum].GetName(GetType(OptionType), IValueType) & "</TYPE>")
            End If

            sbResponse.Append("<VALUE>" & WebRequest.CDATA(sOptionValue) & "</VALUE>" & vbCrLf)
            sbResponse.Append("</SYSOPTION>")
        End Sub

        Public Sub WriteTypedOption(ByRef sbResponse As StringBuilder, ByVal sOptionName As String, ByVal sOptionValue As String, Optional ByVal IValueType As OptionType = OptionType.string, Optional ByVal sElementName As String = "SYSOPTION")
            ' sElementName lets callers emit the same PROP/TYPE/VALUE layout under a tag other
            ' than SYSOPTION.
            sbResponse.Append("<" & sElementName & ">")
            Dim sType As String = ""

            'Moved up into parent element
            sbResponse.Append("<PROP>" & sOptionName & "</PROP>" & vbCrLf)
            ' As in WriteSystemOption, string is the implied default and gets no TYPE element.
            If IValueType <> OptionType.string Then
                sbResponse.Append("<TYPE>" & [Enum].GetName(GetType(OptionType), IValueType) & "</TYPE>")
            End If

            ' Only xml values are appended raw, so the caller must pass well-formed markup to keep
            ' the reply parseable; every other type is wrapped in CDATA.
            If IValueType <> OptionType.xml Then
                sbResponse.Append("<VALUE>" & WebRequest.CDATA(sOptionValue) & "</VALUE>" & vbCrLf)
            Else
                sbResponse.Append("<VALUE>" & sOptionValue & "</VALUE>" & vbCrLf)
            End If


            sbResponse.Append("</" & sElementName & ">")

        End Sub

        ''' <summary>
        ''' Untyped variant under an OPTION tag: there is no TYPE element, and the value is always
        ''' in CDATA.
        ''' </summary>
        Public Sub WriteStringOption(ByRef sbResponse As StringBuilder, ByVal sOptionName As String, ByVal sOptionValue As String)
            sbResponse.Append("<OPTION>")
            sbResponse.Append("<PROP>" & sOptionName & "</PROP>" & vbCrLf)
            sbResponse.Append("<VALUE>" & WebRequest.CDATA(sOptionValue) & "</VALUE>" & vbCrLf)
            sbResponse.Append("</OPTION>")
        End Sub

        ''' <summary>
        ''' Maps the stored calendar view names to the codes DAY, WEEK, MONTH and YEAR; any other
        ''' input, including an empty value, falls back to DAY.
        ''' </summary>
        Public Function GetEventCalendarViewFromOption(ByVal sCalendarView As String) As String
            Select Case sCalendarView
                Case "Daily"
                    Return "DAY"
                Case "Weekly"
                    Return "WEEK"
                Case "Monthly"
                    Return "MONTH"
                Case "Yearly"
                    Return "YEAR"
                Case Else
                    Return "DAY"
            End Select
        End Function


#End Region

#Region "Support Functions"

        ''' <summary>
        ''' Parses the URI into postoffice, mailbox and relative path and asks the folder layer for
        ''' that folder's container class. If parsing or the lookup throws, "IPF.Note" is returned.
        ''' GetFlagsFromFolderClass maps a class back to a default folder path.
        ''' </summary>
        Public Function GetFolderClassFromURI(ByVal sURI As String) As String
            Dim sFolderClass As String = "IPF.Note"

            Try
                Dim oItem As New ItemPathDetailsBase(sURI)

                sFolderClass = Folders.MailFolder.GetContainerClassFromRelativeFolderPath(oItem.RelativePath, oItem.Postoffice, oItem.Mailbox)

            Catch ex As Exception
                sFolderClass = "IPF.Note"
            End Try

            Return sFolderClass

        End Function

        ''' <summary>
        ''' Returns the last segment of the URI's relative path, passed through
        ''' Mailbox.RFC3501_DecodeMailbox, so "Inbox/Projects" yields the decoded "Projects". A path
        ''' without "/", or any exception, returns the whole URI unchanged rather than the relative
        ''' path.
        ''' </summary>
        Public Function GetDisplayNameFromURI(ByVal sURI As String) As String

            Dim sDisplayName As String

            Try

                Dim oItem As New ItemPathDetailsBase(sURI)

                'Convert to RFC decoded path and get readable foldername from last part of path
                Dim iPos As Integer = oItem.RelativePath.LastIndexOf("/")

                If iPos >= 0 Then
                    ' A trailing slash leaves an empty segment, so "Inbox/" yields the decoded
                    ' empty string.
                    sDisplayName = Mailbox.RFC3501_DecodeMailbox(oItem.RelativePath.Substring(iPos + 1))
                Else
                    sDisplayName = sURI
                End If

            Catch ex As Exception
                sDisplayName = sURI

            End Try

            Return sDisplayName

        End Function

#End Region

    End Class
End Namespace
