Imports Newtonsoft.Json

Namespace Mondo
    ''' <summary>One calendar event of the JSON event feed.</summary>
    Public Class MondoAppointmentItem
        ''' <summary>
        ''' The JsonProperty names fix the lower-camel keys of the feed. Renaming a VB property
        ''' leaves the wire format unchanged, while editing an attribute changes the key that
        ''' clients read.
        ''' </summary>
        <JsonProperty("id")> Public Property Id As String
        <JsonProperty("title")> Public Property Title As String
        <JsonProperty("start")> Public Property Start As Date
        ''' <summary>
        ''' End is a VB keyword, so the property name is bracketed. Its JSON key is still "end".
        ''' </summary>
        <JsonProperty("end")> Public Property [End] As Date
        <JsonProperty("allDay")> Public Property AllDay As Boolean
        <JsonProperty("isRecurring")> Public Property IsRecurring As Boolean
        <JsonProperty("instanceDate")> Public Property InstanceDate As Date
        <JsonProperty("resourceId")> Public Property ResourceId As String
        <JsonProperty("color")> Public Property Color As String
        <JsonProperty("location")> Public Property Location As String
        <JsonProperty("reminderSet")> Public Property ReminderSet As Boolean
        <JsonProperty("reminderMinutesBeforeStart")> Public Property ReminderMinutesBeforeStart As Integer
        <JsonProperty("editable")> Public Property editable As Boolean
    End Class

    ''' <summary>
    ''' Because it derives from List, Json.NET serialises it as a JSON array of item objects.
    ''' </summary>
    Public Class MondoAppointmentItemList
        Inherits List(Of MondoAppointmentItem)
    End Class
End Namespace
