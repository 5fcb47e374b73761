' Stand-in for the host's utility library ARPDev (also published under the name PriraTo): string,
' MIME-encoding and date helpers. MIME header words are encoded and decoded with MimeKit.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace ARPDev
    Public Module modQuotedPrintable
        ''' <summary>The bytes as quoted-printable text, lines folded at 76 characters with soft breaks.</summary>
        Public Function QuotedPrintableEncode(ByVal aBytes As Byte(), ByVal bBinary As Boolean) As String
            Dim oText As New StringBuilder
            Dim iLine As Integer = 0
            For i As Integer = 0 To aBytes.Length - 1
                Dim b As Byte = aBytes(i)
                Dim sPiece As String
                If Not bBinary AndAlso b = 13 AndAlso i + 1 < aBytes.Length AndAlso aBytes(i + 1) = 10 Then
                    oText.Append(vbCrLf)
                    iLine = 0
                    i += 1
                    Continue For
                ElseIf (b >= 33 AndAlso b <= 126 AndAlso b <> 61) OrElse (b = 32 AndAlso i + 1 < aBytes.Length AndAlso aBytes(i + 1) <> 13) Then
                    sPiece = Chr(b)
                Else
                    sPiece = "=" & b.ToString("X2")
                End If
                If iLine + sPiece.Length > 75 Then
                    oText.Append("=" & vbCrLf)
                    iLine = 0
                End If
                oText.Append(sPiece)
                iLine += sPiece.Length
            Next
            Return oText.ToString()
        End Function
    End Module

    Public Module modStrings
        ''' <summary>Puts each address of a comma- or semicolon-separated list on its own folded header line.</summary>
        Public Function FormatAddressHeader(ByVal sAddresses As Object) As String
            Dim aParts As New List(Of String)
            For Each sPart As String In CStr(If(sAddresses, "")).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If sPart.Trim().Length > 0 Then aParts.Add(sPart.Trim())
            Next
            Return String.Join("," & vbCrLf & vbTab, aParts)
        End Function

        ''' <summary>How many non-empty fields the separator splits the text into.</summary>
        Public Function GetFieldCount(ByVal sText As Object, ByVal sSeparator As String) As Integer
            Dim iCount As Integer = 0
            For Each sField As String In CStr(If(sText, "")).Split(New String() {sSeparator}, StringSplitOptions.RemoveEmptyEntries)
                If sField.Trim().Length > 0 Then iCount += 1
            Next
            Return iCount
        End Function

        ''' <summary>HTML-encoded text; with bLineBreaks, line ends become &lt;br&gt;.</summary>
        Public Function HTMLEncode(ByVal sText As String, ByVal bLineBreaks As Boolean) As String
            Dim sResult As String = HttpUtility.HtmlEncode(If(sText, ""))
            If bLineBreaks Then sResult = sResult.Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
            Return sResult
        End Function

        ''' <summary>Plain text as HTML: encoded, with line breaks.</summary>
        Public Function HTMLFormatText(ByVal sText As String) As String
            Return HTMLEncode(sText, True)
        End Function

        ''' <summary>The leading whole number of the text, 0 when there is none.</summary>
        Public Function SafeStringToLong(ByVal sText As String) As Long
            Dim oMatch As Match = Regex.Match(If(sText, "").Trim(), "^[+-]?\d+")
            Dim lValue As Long
            If oMatch.Success AndAlso Long.TryParse(oMatch.Value, lValue) Then Return lValue
            Return 0
        End Function

        ''' <summary>The text without its markup; bDecode also turns entities back into characters.</summary>
        Public Function StripTags(ByVal sText As String, ByVal bDecode As Boolean) As String
            Dim sResult As String = Regex.Replace(If(sText, ""), "<(script|style)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sResult = Regex.Replace(sResult, "<br\s*/?>|</p>", vbCrLf, RegexOptions.IgnoreCase)
            sResult = Regex.Replace(sResult, "<[^>]*>", "")
            If bDecode Then sResult = HttpUtility.HtmlDecode(sResult)
            Return sResult
        End Function
    End Module

    Public Module modTime
        ''' <summary>A UTC time in a time zone (by ID), else moved by the offset in minutes.</summary>
        Public Function ApplyTimeZoneOffsetToDate(ByVal dDate As Date, ByVal sTimeZone As String, ByVal lOffset As Long) As Date
            If Not String.IsNullOrEmpty(sTimeZone) Then Return ApplyTimeZoneToDate(dDate, sTimeZone)
            Return dDate.AddMinutes(lOffset)
        End Function

        ''' <summary>A UTC time as the time zone (by ID) shows it; unchanged for an unknown zone.</summary>
        Public Function ApplyTimeZoneToDate(ByVal dDate As Date, ByVal sTimeZone As String) As Date
            Try
                Return TimeZoneInfo.ConvertTimeFromUtc(Date.SpecifyKind(dDate, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(sTimeZone))
            Catch ex As Exception
                Return dDate
            End Try
        End Function

        ''' <summary>The culture name for a language code, e.g. "en" gives "en-US"; an unknown code gives "en-US".</summary>
        Public Function ConvertLanguageToCulture(ByVal sLanguage As String) As String
            Try
                Return CultureInfo.CreateSpecificCulture(If(sLanguage, "en")).Name
            Catch ex As CultureNotFoundException
                Return "en-US"
            End Try
        End Function

        ''' <summary>A date the client sends, "yyyy-MM-dd-HH-mm" or "yyyy-MM-dd" (any separators); Nothing when it is none.</summary>
        Public Function GetDateFromString(ByVal sDate As String) As Date
            Dim aParts As New List(Of Integer)
            For Each oMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(If(sDate, ""), "\d+")
                aParts.Add(CInt(oMatch.Value))
            Next
            If aParts.Count < 3 Then Return Nothing
            Try
                Return New Date(aParts(0), aParts(1), aParts(2), If(aParts.Count > 3, aParts(3), 0), If(aParts.Count > 4, aParts(4), 0), _
                    If(aParts.Count > 5, aParts(5), 0))
            Catch ex As ArgumentOutOfRangeException
                Return Nothing
            End Try
        End Function

        ''' <summary>A date the client sends, moved by the offset in minutes.</summary>
        Public Function GetGMTDateFromString(ByVal sDate As String, ByVal lOffset As Long, ByVal bGMT As Boolean) As Date
            Dim dDate As Date = GetDateFromString(sDate)
            Return If(dDate = Nothing, dDate, dDate.AddMinutes(lOffset))
        End Function

        Public Function TryParseDate(ByRef dResult As Date, ByVal sDate As String, ByVal oCulture As CultureInfo) As Boolean
            Return Date.TryParse(sDate, oCulture, DateTimeStyles.None, dResult)
        End Function

        ''' <summary>A vCalendar date or date-time ("20261220", "20261220T100000Z").</summary>
        Public Function VCalDateToVBDate(ByVal sDate As String) As Date
            Dim sValue As String = If(sDate, "").Trim().TrimEnd("Z"c)
            Dim dDate As Date
            If Date.TryParseExact(sValue, {"yyyyMMdd'T'HHmmss", "yyyyMMdd'T'HHmm", "yyyyMMdd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, _
                dDate) Then Return dDate
            Return Nothing
        End Function
    End Module

    Public Class TransferEncoding
        ''' <summary>Decodes the RFC 2047 encoded words of a header value.</summary>
        Public Shared Function DecodeMIMEHeader(ByVal sValue As Object, ByVal sCharset As String, Optional ByVal bStrict As Boolean = False, _
            Optional ByVal bUnfold As Boolean = False) As String
            Dim sText As String = CStr(If(sValue, ""))
            If Not sText.Contains("=?") Then Return sText
            Return MimeKit.Utils.Rfc2047.DecodeText(Encoding.UTF8.GetBytes(sText))
        End Function

        ''' <summary>The text as RFC 2047 encoded words in the charset when it needs encoding, else unchanged.</summary>
        Public Shared Function EncodeMIMEHeader(ByVal sText As Object, Optional ByVal sCharset As String = "utf-8", _
            Optional ByVal bPhrase As Boolean = False, Optional ByVal bFold As Boolean = False) As String
            Dim sValue As String = CStr(If(sText, ""))
            If Not StringNeedsEncoding(sValue) Then Return sValue
            Dim oEncoding As Encoding = Encoding.UTF8
            Try
                oEncoding = Encoding.GetEncoding(If(String.IsNullOrEmpty(sCharset), "utf-8", sCharset))
            Catch ex As ArgumentException
            End Try
            If bPhrase Then Return Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodePhrase(oEncoding, sValue))
            Return Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodeText(oEncoding, sValue))
        End Function

        ''' <summary>True when the text holds characters outside printable ASCII.</summary>
        Public Shared Function HasExtendedChars(ByVal sText As String) As Boolean
            For Each cCharacter As Char In If(sText, "")
                If AscW(cCharacter) > 126 OrElse (AscW(cCharacter) < 32 AndAlso cCharacter <> vbTab) Then Return True
            Next
            Return False
        End Function

        ''' <summary>True when the text has extended characters or already looks like an encoded word.</summary>
        Public Shared Function StringNeedsEncoding(ByVal sText As Object) As Boolean
            Dim sValue As String = CStr(If(sText, ""))
            Return HasExtendedChars(sValue) OrElse sValue.Contains("=?")
        End Function
    End Class

End Namespace
