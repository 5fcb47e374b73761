' Stand-in for the host library types of the global namespace: the members the web client calls.
Imports CylaTia.HostStandIn


Public Module modLogging
    Public Sub LogAction(ByVal lLevel As Long, ByVal sAction As String, ByVal sPostoffice As String, ByVal sMailbox As String, _
        ByVal sDetails As String, ByVal iCode As Integer, ByVal iStatus As Integer)
        CylaTia.HostStandIn.HostLog.Write(sAction, String.Join(" ", sPostoffice, sMailbox, sDetails, iCode, iStatus))
    End Sub
End Module

Public Module modCalendar
    ''' <summary>True when the text has characters an iCalendar value must escape or encode.</summary>
    Public Function DataStringNeedsEncoding(ByVal sText As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(If(sText, ""), "[\\;,\r\n]|[^\x20-\x7E]")
    End Function

    ''' <summary>The text as an iCalendar value: backslash, ";", "," and line breaks escaped.</summary>
    Public Function EncodeDataString(ByVal sText As Object, ByVal sCharset As String, ByVal bEscape As Boolean) As String
        Dim sValue As String = CStr(If(sText, ""))
        If Not bEscape Then Return sValue
        Return sValue.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
    End Function

    ''' <summary>A time as an iCalendar date-time, e.g. 20261220T100000 followed by the suffix ("Z" for UTC).</summary>
    Public Function GetVCalTimeString(ByVal dTime As Date, ByVal bTime As Boolean, ByVal sSuffix As String) As String
        Return dTime.ToString(If(bTime, "yyyyMMdd'T'HHmmss", "yyyyMMdd"), Globalization.CultureInfo.InvariantCulture) & If(bTime, sSuffix, "")
    End Function
End Module
