Imports Shape = CylaTia.Clients.WebMail.SessionValidation.ArgumentShape

''' <summary>The argument shapes and token lookups the pages rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub ArgumentsThatDoNotFitTheirShapeGiveTheDefault()
        Assert.Equal("12", SessionValidation.ParseArgument("12", Shape.Number, "0"))
        Assert.Equal("0", SessionValidation.ParseArgument("12a", Shape.Number, "0"))
        Assert.Equal("\Inbox\Sub", SessionValidation.ParseArgument("\Inbox\Sub", Shape.Path, "\Inbox"))
        Assert.Equal("\Inbox", SessionValidation.ParseArgument("\Inbox\..\..\x", Shape.Path, "\Inbox"))
        Assert.Equal("", SessionValidation.ParseArgument("a b@example.com", Shape.EmailAddress, ""))
        Assert.Equal("en", SessionValidation.ParseArgument("", Shape.LanguageStub, "en"))
        Assert.Equal("", SessionValidation.ParseArgument("<script>", Shape.Text, "", False))
        Assert.Equal("<b>", SessionValidation.ParseArgument("<b>", Shape.None, ""))
    End Sub

    <Fact>
    Public Sub TokensFallBackToEnglishThenToTheTokenOrNothing()
        Dim oManager As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))) From {
            {"en", New Dictionary(Of String, Dictionary(Of String, String)) From {{"Webmail", New Dictionary(Of String, String) From {{"[ME_TXT-Login]", "Login"}, {"[ME_TXT-Reset]", "Reset"}}}}},
            {"fr", New Dictionary(Of String, Dictionary(Of String, String)) From {{"Webmail", New Dictionary(Of String, String) From {{"[ME_TXT-Login]", "Connexion"}}}}}}
        Dim oTokens As New LanguageTokens("Webmail", "fr", True) With {.LanguageManager = oManager}
        Assert.Equal("Connexion", oTokens.GetTokenValue("[ME_TXT-Login]"))
        Assert.Equal("Reset", oTokens.GetTokenValue("[ME_TXT-Reset]"))
        Assert.Equal("", oTokens.GetTokenValue("[ME_TXT-Missing]"))
        Assert.Equal("[ME_TXT-Missing]", oTokens.GetTokenValue("[ME_TXT-Missing]", True))
        Assert.Equal("", New LanguageTokens("Webmail", "fr", False) With {.LanguageManager = oManager}.GetTokenValue("[ME_TXT-Reset]"))
        Assert.Equal("{""[ME_TXT-Login]"":""Connexion""}", LanguageTokens.SerialiseLanguage("fr", oManager, "[ME_TXT-Login]", True))
    End Sub

End Class
