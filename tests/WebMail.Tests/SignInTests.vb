''' <summary>The sign-in jobs of the login page, through HTTP as a browser does them.</summary>
Public Class SignInTests

    ''' <summary>
    ''' Returns the redirect target exactly as the header holds it, or an empty string when there is
    ''' no Location. Because of that, StartsWith, EndsWith and Contains fail cleanly on a missing
    ''' redirect instead of throwing.
    ''' </summary>
    Private Shared Function Location(ByVal oResponse As HttpResponseMessage) As String
        Return If(oResponse.Headers.Location Is Nothing, "", oResponse.Headers.Location.OriginalString)
    End Function

    ''' <summary>
    ''' Loads the client page and captures the text between "Signed in as " and the next "&lt;". It
    ''' returns an empty string when that text is absent, and the failure test relies on this to
    ''' show that no session exists.
    ''' </summary>
    Private Shared Function SignedInAs(ByVal oBrowser As Browser) As String
        Dim oResponse = oBrowser.Get(Browser.Sys & "client.aspx")
        Dim oMatch = Text.RegularExpressions.Regex.Match(Browser.Text(oResponse), "Signed in as ([^<]*)<")
        Return If(oMatch.Success, oMatch.Groups(1).Value, "")
    End Function

    <Fact>
    Public Sub LoginPageShowsFormWithLanguagesAndSkins()
        Using oBrowser As New Browser
            Dim sPage = Browser.Text(oBrowser.Get(Browser.Sys & "login.aspx"))
            Assert.Contains("name=""txtUsername""", sPage)
            Assert.Contains("name=""txtPassword""", sPage)
            ' The English option must come first, right after the select tag with only whitespace
            ' between them, and must be marked selected. The skins pattern below applies the same
            ' rule to Default.
            Assert.Matches("<select name=""ddlLanguages""[^>]*>\s*<option selected=""selected"" value=""en"">English</option>", sPage)
            Assert.Matches("<select name=""ddlSkins""[^>]*>\s*<option selected=""selected"" value=""Default"">Default</option>", sPage)
        End Using
    End Sub

    <Fact>
    Public Sub SignInWithFullAddressLandsOnClient()
        Using oBrowser As New Browser
            Dim oResponse = oBrowser.SignIn("alice@example.com", "Wonderland1")
            ' Found is status 302, so the sign-in answers with a redirect rather than rendering
            ' the client page itself.
            Assert.Equal(HttpStatusCode.Found, oResponse.StatusCode)
            Assert.StartsWith("/Mondo/lang/sys/client.aspx?LanguageID=en&Skin=Default", Location(oResponse))
            Assert.Equal("alice@example.com", SignedInAs(oBrowser))
        End Using
    End Sub

    <Fact>
    Public Sub SignInWithBareNameAddsSitePostoffice()
        Using oBrowser As New Browser
            ' Only the bare name is sent, so the check below shows that the server added the
            ' domain.
            oBrowser.SignIn("bob", "Builder22")
            Assert.Equal("bob@example.com", SignedInAs(oBrowser))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordGoesToFailureWithoutSession()
        Using oBrowser As New Browser
            Dim oResponse = oBrowser.SignIn("alice@example.com", "wrong")
            Assert.EndsWith("/Mondo/lang/sys/Failure.aspx", Location(oResponse))
            ' Loading the client page after the rejected sign-in shows that no session was left
            ' behind.
            Assert.Equal("", SignedInAs(oBrowser))
        End Using
    End Sub

    <Fact>
    Public Sub AutoLoginFromQuery()
        Using oBrowser As New Browser
            ' The credentials travel in the query string with Method=AUTO, with no form post.
            Dim oResponse = oBrowser.Get(Browser.Sys & "login.aspx?Method=AUTO&UserID=alice@example.com&Password=Wonderland1")
            Assert.Contains("/Mondo/lang/sys/client.aspx", Location(oResponse))
            Assert.Equal("alice@example.com", SignedInAs(oBrowser))
        End Using
    End Sub

    <Fact>
    Public Sub RememberMeSignsInANewBrowserAndUntickedClearsIt()
        ' The token is declared outside the first Using block so that it outlives that browser and
        ' can be planted in a fresh one.
        Dim oToken As Cookie
        Using oBrowser As New Browser
            oBrowser.SignIn("alice@example.com", "Wonderland1", True)
            oToken = oBrowser.Cookie("AuthenticationToken")
            Assert.NotNull(oToken)
        End Using
        Using oNewBrowser As New Browser
            ' Only the cookie's name and value are copied, with path "/", so the new browser
            ' presents the token and nothing else from the first browser.
            oNewBrowser.Cookies.Add(New Uri(Browser.BaseUrl), New Cookie(oToken.Name, oToken.Value, "/"))
            Dim oResponse = oNewBrowser.Get(Browser.Sys & "login.aspx")
            Assert.Contains("/Mondo/lang/sys/client.aspx", Location(oResponse))
            Assert.Equal("alice@example.com", SignedInAs(oNewBrowser))
        End Using
        Using oBrowser As New Browser
            Dim oResponse = oBrowser.SignIn("alice@example.com", "Wonderland1", False)
            Dim sCleared As String = Nothing
            ' GetValues throws if the response has no Set-Cookie header. Each header is scanned,
            ' so a second AuthenticationToken header fails at Assert.Null.
            For Each sCookie As String In oResponse.Headers.GetValues("Set-Cookie")
                If sCookie.StartsWith("AuthenticationToken=") Then
                    Assert.Null(sCleared)
                    sCleared = sCookie
                End If
            Next
            Assert.NotNull(sCleared)
            ' The token must come back with an empty value and an expires attribute whose text
            ' contains a year from 2000 to 2099.
            Assert.Matches("^AuthenticationToken=;.*expires=[^;]*20\d\d", sCleared)
            ' The expires text is parsed and compared with the local time. For example, an expiry
            ' in an earlier year passes, which means the old token is removed.
            Assert.True(DateTime.Parse(Text.RegularExpressions.Regex.Match(sCleared, "expires=([^;]*)").Groups(1).Value) < Now)
        End Using
    End Sub

    <Fact>
    Public Sub VersionChoosesDeviceAndClientAgentIsTaken()
        Using oBrowser As New Browser
            Dim oResponse = oBrowser.Get(Browser.Sys & "login.aspx?Version=desktop&ClientAgent=TestAgent")
            Assert.Equal(HttpStatusCode.OK, oResponse.StatusCode)
            ' The device cookie's value is itself a name=value pair.
            Assert.Equal("DeviceType=Desktop", oBrowser.Cookie("MEWebMail-DeviceType").Value)
            oResponse = oBrowser.Get(Browser.Sys & "login.aspx?Version=mobile")
            ' Asking for the mobile version redirects to the mobile login page and overwrites the
            ' same device cookie.
            Assert.Equal("/Mobile/Login.aspx?Version=Mobile", Location(oResponse))
            Assert.Equal("DeviceType=Mobile", oBrowser.Cookie("MEWebMail-DeviceType").Value)
        End Using
    End Sub

    <Fact>
    Public Sub SecurePageWithoutSessionGoesToTimeout()
        Using oBrowser As New Browser
            Dim oResponse = oBrowser.Get(Browser.Sys & "client.aspx")
            ' Nothing has signed in with this browser, so the secure page redirects to Timeout.
            Assert.Equal("/Mondo/lang/sys/Timeout.aspx", Location(oResponse))
        End Using
    End Sub

End Class
