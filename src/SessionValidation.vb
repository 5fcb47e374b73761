Imports System.Text.RegularExpressions

''' <summary>
''' Checks request arguments against the shape the page expects. A value that is empty or does
''' not fit its shape gives the default instead.
''' </summary>
Public Class SessionValidation

    ''' <summary>Names that share a number are checked alike.</summary>
    Public Enum ArgumentShape
        ''' <summary>
        ''' Names that share 0 have no pattern in Shapes, so ParseArgument returns any non-empty
        ''' value for them unchanged. Every other number is the key of its pattern in Shapes.
        ''' </summary>
        None = 0
        Any = 0
        Unrestricted = 0
        Generic = 0
        GenericString = 0
        [String] = 0
        lExpectString = 0
        Batch = 0
        HtmlContent = 0
        MessageBody = 0
        Password = 0
        AnyNotNull = 0
        ID = 1
        MessageID = 1
        AppointmentID = 1
        Number = 2
        [Integer] = 2
        WholeNumber = 2
        GenericInteger = 2
        IntegerCollection = 3
        ResourceUri = 4
        Formatted = 4
        Url = 4
        ObjectPath = 4
        ContainerPath = 4
        MailboxQuery = 4
        Token = 5
        Exact = 5
        IsByteString = 5
        LanguageStub = 6
        Language = 6
        Path = 7
        Folder = 7
        Identifier = 7
        FolderPath = 7
        FolderName = 7
        MailboxRelativePath = 7
        FolderOnlySanitized = 7
        ReverseRFC = 7
        ItemNameOnly = 8
        Text = 9
        Command = 9
        Keyword = 9
        PageMode = 9
        LabelName = 9
        SingleLine = 9
        ParseType_Validate = 9
        Alphanumeric = 12
        ItemID = 12
        EmailAddress = 17
        Email = 17
        Username = 17
        mailboxName = 17
    End Enum

    ''' <summary>
    ''' The keys are the ArgumentShape numbers. Each pattern is anchored at both ends, so the whole
    ''' value must fit. Shapes 1 and 7 refuse a ".." path segment such as "a/../b", and shape 1 also
    ''' refuses a value that starts with a slash or backslash.
    ''' </summary>
    Private Shared ReadOnly Shapes As New Dictionary(Of Integer, Regex) From {
        {1, New Regex("^(?![\\/])(?!.*(^|[\\/])\.\.([\\/]|$))[^<>""'\r\n]*$")},
        {2, New Regex("^-?\d+$")},
        {3, New Regex("^[\w.\-]*(\s*[,;]\s*[\w.\-]+)*$")},
        {4, New Regex("^[^<>""\r\n]*$")},
        {5, New Regex("^[A-Za-z0-9_.\-]*$")},
        {6, New Regex("^[A-Za-z0-9_\-]*$")},
        {7, New Regex("^(?!.*(^|[\\/])\.\.([\\/]|$))[^<>""\r\n]*$")},
        {8, New Regex("^[^<>""\\/\r\n:*?|]*$")},
        {9, New Regex("^[^<>\r\n]*$")},
        {12, New Regex("^[^<>""'\r\n]*$")},
        {17, New Regex("^[^\s<>""',;()]*$")}}

    Public Shared Function ParseArgument(ByVal sValue As String, Optional ByVal Shape As ArgumentShape = ArgumentShape.None,
                                         Optional ByVal DefaultValue As String = "", Optional ByVal bUseDefaultOnFailure As Boolean = True) As String
        ' Nothing and "" give DefaultValue whatever bUseDefaultOnFailure says, so a default is
        ' returned even when the flag is False.
        If String.IsNullOrEmpty(sValue) Then Return DefaultValue
        Dim oShape As Regex = Nothing
        ' A shape with no pattern skips the check. For example, "12a" with Number (2) fails
        ' ^-?\d+$, so the call gives DefaultValue, or "" when bUseDefaultOnFailure is False. "-12"
        ' passes and comes back as it is.
        If Shapes.TryGetValue(Shape, oShape) AndAlso Not oShape.IsMatch(sValue) Then
            Return If(bUseDefaultOnFailure, DefaultValue, "")
        End If
        ' A value that fits its shape is returned exactly as sent, neither trimmed nor altered.
        Return sValue
    End Function

    Public Shared Function ParseArgument(ByVal oRequest As HttpRequest, ByVal sKey As String, Optional ByVal Shape As ArgumentShape = ArgumentShape.None,
                                         Optional ByVal DefaultValue As String = "", Optional ByVal bUseDefaultOnFailure As Boolean = True) As String
        ' HttpRequest.Item searches the query string, form, cookies and server variables, so a
        ' value from any of them is checked the same way. A missing key gives Nothing, and so
        ' DefaultValue.
        Return ParseArgument(oRequest.Item(sKey), Shape, DefaultValue, bUseDefaultOnFailure)
    End Function

End Class
