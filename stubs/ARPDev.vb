' Stand-in for the host library ARPDev: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace ARPDev
    Public Module modQuotedPrintable
        Public Function QuotedPrintableEncode(ByVal a0 As Byte(), ByVal a1 As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Module

    Public Module modStrings
        Public Function FormatAddressHeader(ByVal a0 As Object) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetFieldCount(ByVal a0 As Object, ByVal a1 As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function HTMLEncode(ByVal a0 As String, ByVal a1 As Boolean) As String
            Throw New NotImplementedException()
        End Function
        Public Function HTMLFormatText(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function SafeStringToLong(ByVal a0 As String) As Long
            Throw New NotImplementedException()
        End Function
        Public Function StripTags(ByVal a0 As String, ByVal a1 As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Module

    Public Module modTime
        Public Function ApplyTimeZoneOffsetToDate(ByVal a0 As Date, ByVal a1 As String, ByVal a2 As Long) As Date
            Throw New NotImplementedException()
        End Function
        Public Function ApplyTimeZoneToDate(ByVal a0 As Date, ByVal a1 As String) As Date
            Throw New NotImplementedException()
        End Function
        Public Function ConvertLanguageToCulture(ByVal a0 As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetDateFromString(ByVal a0 As String) As Date
            Throw New NotImplementedException()
        End Function
        Public Function GetGMTDateFromString(ByVal a0 As String, ByVal a1 As Long, ByVal a2 As Boolean) As Date
            Throw New NotImplementedException()
        End Function
        Public Function TryParseDate(ByVal a0 As Date, ByVal a1 As String, ByVal a2 As System.Globalization.CultureInfo) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function VCalDateToVBDate(ByVal a0 As String) As Date
            Throw New NotImplementedException()
        End Function
    End Module

    Public Class TransferEncoding
        Public Shared Function DecodeMIMEHeader(ByVal a0 As Object, ByVal a1 As String, Optional ByVal a2 As Boolean = Nothing, Optional ByVal a3 As Boolean = Nothing) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function EncodeMIMEHeader(ByVal a0 As String, Optional ByVal a1 As String = "utf-8", Optional ByVal a2 As Boolean = False, Optional ByVal a3 As Boolean = False) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function HasExtendedChars(ByVal a0 As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function StringNeedsEncoding(ByVal a0 As Object) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
