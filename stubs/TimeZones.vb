' Stand-in for the host's time zone helpers (CylaTia.Administration.InteropTimeZoneInfo,
' modTimeZone): the system's time zones, by ID.

Namespace CylaTia.Administration

    ''' <summary>A time zone as the web client reads it.</summary>
    Public Class InteropTimeZoneInfo
        Friend ReadOnly Zone As TimeZoneInfo

        Public Sub New(ByVal oZone As TimeZoneInfo)
            Zone = oZone
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return Zone.DisplayName
            End Get
        End Property

        Public ReadOnly Property StandardUtcOffset As TimeSpan
            Get
                Return Zone.BaseUtcOffset
            End Get
        End Property

        Public ReadOnly Property CurrentUtcOffset As TimeSpan
            Get
                Return Zone.GetUtcOffset(Date.UtcNow)
            End Get
        End Property

        ''' <summary>The zone's offset from UTC at the time (a UTC time unless the kind says local to the zone).</summary>
        Public Function GetUtcOffset(ByVal dDate As Date, ByVal eKind As DateTimeKind) As TimeSpan
            Return Zone.GetUtcOffset(If(eKind = DateTimeKind.Utc, New DateTimeOffset(Date.SpecifyKind(dDate, DateTimeKind.Utc)), _
                New DateTimeOffset(Date.SpecifyKind(dDate, DateTimeKind.Unspecified), Zone.BaseUtcOffset)))
        End Function
    End Class

    Public Module modTimeZone
        ''' <summary>The zone of that ID; Nothing for an empty or unknown one.</summary>
        Public Function GetTimeZonebyID(ByVal sID As String) As InteropTimeZoneInfo
            If String.IsNullOrEmpty(sID) Then Return Nothing
            Try
                Return New InteropTimeZoneInfo(TimeZoneInfo.FindSystemTimeZoneById(sID))
            Catch ex As TimeZoneNotFoundException
                Return Nothing
            End Try
        End Function

        Public Function GetCurrentTimeZone() As InteropTimeZoneInfo
            Return New InteropTimeZoneInfo(TimeZoneInfo.Local)
        End Function
    End Module

End Namespace
