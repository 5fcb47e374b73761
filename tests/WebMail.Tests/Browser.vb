Imports System.Text.RegularExpressions

''' <summary>
''' A browser session against the running web client: keeps its cookies, follows no redirects
''' by itself and posts ASP.NET forms with their hidden state. The test script passes the
''' server's address in WEBMAIL_URL.
''' </summary>
Public Class Browser
    Implements IDisposable

    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("WEBMAIL_URL"), "http://127.0.0.1:8080").TrimEnd("/"c)
    Public Const Sys As String = "/Mondo/lang/sys/"

    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly mClient As HttpClient

    Public Sub New()
        mClient = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False})
    End Sub

    ''' <summary>Sends the header with every later request, as a proxy in front of the server would.</summary>
    Public Sub Header(ByVal sName As String, ByVal sValue As String)
        mClient.DefaultRequestHeaders.Add(sName, sValue)
    End Sub

    Public Function [Get](ByVal sPath As String) As HttpResponseMessage
        Return mClient.GetAsync(BaseUrl & sPath).Result
    End Function

    Public Function Post(ByVal sPath As String, ByVal oFields As IEnumerable(Of KeyValuePair(Of String, String))) As HttpResponseMessage
        Return mClient.PostAsync(BaseUrl & sPath, New FormUrlEncodedContent(oFields)).Result
    End Function

    Public Shared Function Text(ByVal oResponse As HttpResponseMessage) As String
        Return oResponse.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the form of the page at sPath (or of sPage, its text already read) with its hidden fields and the given values.</summary>
    Public Function Submit(ByVal sPath As String, ByVal oValues As Dictionary(Of String, String), Optional ByVal sPage As String = Nothing) As HttpResponseMessage
        Dim oFields As New Dictionary(Of String, String)
        For Each oMatch As Match In Regex.Matches(If(sPage, Text([Get](sPath))), "<input type=""hidden"" name=""(__[A-Z]+)"" id=""\1"" value=""([^""]*)""")
            oFields(oMatch.Groups(1).Value) = oMatch.Groups(2).Value
        Next
        For Each oValue In oValues
            oFields(oValue.Key) = oValue.Value
        Next
        Return Post(sPath, oFields)
    End Function

    Public Function SignIn(ByVal sUser As String, ByVal sPassword As String, Optional ByVal bRemember As Boolean = False) As HttpResponseMessage
        Dim oValues As New Dictionary(Of String, String) From {
            {"txtUsername", sUser}, {"txtPassword", sPassword}, {"ddlLanguages", "en"}, {"ddlSkins", "Default"}, {"loginParam", "SubmitLogin"}}
        If bRemember Then oValues("chkRemember") = "on"
        Return Submit(Sys & "login.aspx", oValues)
    End Function

    Public Const Handler As String = Sys & "Request.aspx"
    Public Shared ReadOnly StoreRoot As String = Environment.GetEnvironmentVariable("WEBMAIL_STORE")
    Public ValidationToken As String = ""
    Public SessionID As String = ""

    ''' <summary>A new browser signed in through the request handler (as alice unless told).</summary>
    Public Shared Function SignedIn(Optional ByVal sUser As String = "alice@example.com", Optional ByVal sPassword As String = "Wonderland1") As Browser
        Dim oBrowser As New Browser
        oBrowser.Login(sUser, sPassword)
        Return oBrowser
    End Function

    ''' <summary>Signs in through the request handler's LOGIN command and keeps the validation token it answers.</summary>
    Public Function Login(ByVal sUser As String, ByVal sPassword As String) As String
        Dim sAnswer = Text(Post(Handler, New Dictionary(Of String, String) From {{"Cmd", "LOGIN"}, {"Username", sUser}, {"Password", sPassword}}))
        ValidationToken = Element(sAnswer, "ME_VALIDATIONTOKEN")
        SessionID = Element(sAnswer, "ME_SID")
        Return sAnswer
    End Function

    ''' <summary>Posts a command to the request handler with the session's validation token and answers its text.</summary>
    Public Function Command(ByVal sCmd As String, ParamArray aArgs() As String) As String
        Dim oFields As New Dictionary(Of String, String) From {{"Cmd", sCmd}, {"ME_VALIDATIONTOKEN", ValidationToken}}
        For i As Integer = 0 To aArgs.Length - 2 Step 2
            oFields(aArgs(i)) = aArgs(i + 1)
        Next
        Return Text(Post(Handler, oFields))
    End Function

    ''' <summary>Sends a request as this browser and answers its text.</summary>
    Public Function Send(ByVal oRequest As HttpRequestMessage) As String
        Return Text(mClient.SendAsync(oRequest).Result)
    End Function

    ''' <summary>Posts a command with one file as a multipart form, as the client's upload does.</summary>
    Public Function Upload(ByVal sCmd As String, ByVal sFileName As String, ByVal aData As Byte(), ByVal sType As String, ParamArray aArgs() As String) As String
        Using oForm As New MultipartFormDataContent
            oForm.Add(New StringContent(sCmd), "Cmd")
            oForm.Add(New StringContent(ValidationToken), "ME_VALIDATIONTOKEN")
            For i As Integer = 0 To aArgs.Length - 2 Step 2
                oForm.Add(New StringContent(aArgs(i + 1)), aArgs(i))
            Next
            Dim oFile As New ByteArrayContent(aData)
            oFile.Headers.ContentType = New Headers.MediaTypeHeaderValue(sType)
            oForm.Add(oFile, "file", sFileName)
            Return Text(mClient.PostAsync(BaseUrl & Handler, oForm).Result)
        End Using
    End Function

    ''' <summary>The text of the first element of that name, CDATA unwrapped; Nothing when there is none.</summary>
    Public Shared Function Element(ByVal sXml As String, ByVal sName As String) As String
        Dim oMatch As Match = Regex.Match(sXml, "<" & sName & "(?: [^>]*)?>(?:<!\[CDATA\[)?(.*?)(?:\]\]>)?</" & sName & ">", RegexOptions.Singleline)
        Return If(oMatch.Success, oMatch.Groups(1).Value, Nothing)
    End Function

    ''' <summary>Puts a message file into a mailbox folder of the running server's store, as mail delivery would.</summary>
    Public Shared Sub PutMessage(ByVal sMailbox As String, ByVal sFolder As String, ByVal sID As String, ByVal sSubject As String, Optional ByVal sBody As String = "Hello", Optional ByVal sDate As String = "Mon, 14 Dec 2026 09:30:00 +0000")
        Dim sPath = IO.Path.Combine(StoreRoot, "Postoffices", "example.com", "MAILROOT", sMailbox, sFolder)
        IO.Directory.CreateDirectory(sPath)
        IO.File.WriteAllText(IO.Path.Combine(sPath, sID), "From: Bob Builder <bob@example.com>" & vbCrLf & "To: alice@example.com" & vbCrLf & "Cc: carol@elsewhere.example" & vbCrLf &
            "Subject: " & sSubject & vbCrLf & "Date: " & sDate & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & sBody & vbCrLf)
    End Sub

    ''' <summary>Sets name=value in a section of a settings file of the running server's store (Registry.ini, Options.ini ...); Nothing removes it.</summary>
    Public Shared Sub SetStoreValue(ByVal sFile As String, ByVal sSection As String, ByVal sName As String, ByVal sValue As String)
        Dim sPath = IO.Path.Combine(StoreRoot, sFile)
        Dim aLines As New List(Of String)(If(IO.File.Exists(sPath), IO.File.ReadAllLines(sPath), New String() {}))
        Dim iLine = aLines.IndexOf("[" & sSection & "]") + 1
        If iLine = 0 Then
            aLines.Add("[" & sSection & "]")
            iLine = aLines.Count
        End If
        While iLine < aLines.Count AndAlso Not aLines(iLine).StartsWith("[")
            If aLines(iLine).StartsWith(sName & "=", StringComparison.OrdinalIgnoreCase) Then aLines.RemoveAt(iLine) Else iLine += 1
        End While
        If sValue IsNot Nothing Then aLines.Insert(iLine, sName & "=" & sValue)
        IO.File.WriteAllLines(sPath, aLines)
    End Sub

    Public Shared Function FolderHas(ByVal sMailbox As String, ByVal sFolder As String, ByVal sID As String) As Boolean
        Return IO.File.Exists(IO.Path.Combine(StoreRoot, "Postoffices", "example.com", "MAILROOT", sMailbox, sFolder, sID))
    End Function

    ''' <summary>Opens a page with the ME_SID and ME_VALIDATIONTOKEN that LOGIN answered.</summary>
    Public Function OpenPage(ByVal sPage As String, ByVal sQuery As String) As String
        Return Text([Get](Sys & sPage & "?" & sQuery & "&ME_SID=" & SessionID & "&ME_VALIDATIONTOKEN=" & ValidationToken))
    End Function

    Public Function Cookie(ByVal sName As String) As Cookie
        Return Cookies.GetCookies(New Uri(BaseUrl))(sName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Dispose()
    End Sub
End Class
