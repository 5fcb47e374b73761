' Stand-in for the host library CylaTia.Appointments: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace CylaTia.Appointments
    Public Class AppointmentItem
        Public Sub New()
        End Sub
        Public Function CreateAppointmentFromString(ByVal a0 As String, ByVal a1 As Long, ByVal a2 As Integer, ByVal a3 As String, ByVal a4 As Long) As Long
            Throw New NotImplementedException("AppointmentItem.CreateAppointmentFromString")
        End Function
        Public Shared Function DeleteOccurrence(ByVal a0 As String, ByVal a1 As CylaTia.Appointments.AppointmentItem.AppointmentItemInstanceProps, ByVal a2 As String, ByVal a3 As String, ByVal a4 As Integer) As Object
            Throw New NotImplementedException("AppointmentItem.DeleteOccurrence")
        End Function
        Public Shared Function GetAppointmentPropsFromString(ByVal a0 As String, ByVal a1 As Long) As Object
            Throw New NotImplementedException("AppointmentItem.GetAppointmentPropsFromString")
        End Function
        Public Shared Function GetCancelVCal(ByVal a0 As String, ByVal a1 As String, ByVal a2 As CylaTia.Store.StoreItem) As String
            Throw New NotImplementedException("AppointmentItem.GetCancelVCal")
        End Function
        Public Shared Function GetIndexTimeZoneOffset(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As Integer) As Object
            Throw New NotImplementedException("AppointmentItem.GetIndexTimeZoneOffset")
        End Function
        Public Shared Function GetOrganiserMailbox(ByVal a0 As String, ByVal a1 As Object) As String
            Throw New NotImplementedException("AppointmentItem.GetOrganiserMailbox")
        End Function
        Public Shared Function GetResponseVCal(ByVal a0 As String, ByVal a1 As Integer, ByVal a2 As String, ByVal a3 As String, ByVal a4 As CylaTia.Store.StoreItem) As String
            Throw New NotImplementedException("AppointmentItem.GetResponseVCal")
        End Function
        Public Shared Function GetVCALDurationSummary(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String) As String
            Throw New NotImplementedException("AppointmentItem.GetVCALDurationSummary")
        End Function
        Public Shared Function GetVCalMailtoValue(ByVal a0 As String) As String
            Throw New NotImplementedException("AppointmentItem.GetVCalMailtoValue")
        End Function
        Public Shared Function GetVCalMultipartPropVal(ByVal a0 As String, ByVal a1 As String) As String
            Throw New NotImplementedException("AppointmentItem.GetVCalMultipartPropVal")
        End Function
        Public Shared Function GetVCALPropertyValueAsUTF8(ByVal a0 As String, ByVal a1 As String, Optional ByVal a2 As String = Nothing) As String
            Throw New NotImplementedException("AppointmentItem.GetVCALPropertyValueAsUTF8")
        End Function
        Public Shared Function GetVCALPropVal(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Integer, ByVal a3 As Integer) As Object
            Throw New NotImplementedException("AppointmentItem.GetVCALPropVal")
        End Function
        Public Property Mailbox As String
        Public Shared Function ParseDateString(ByVal a0 As String, ByVal a1 As Date, ByVal a2 As Integer) As Boolean
            Throw New NotImplementedException("AppointmentItem.ParseDateString")
        End Function
        Public Property Postoffice As Object
        Public Property RelativeFolderPath As String
        Public Function UpdateAppointmentByString(ByVal a0 As String, ByVal a1 As Long, ByVal a2 As Integer, ByVal a3 As String, ByVal a4 As Long) As Long
            Throw New NotImplementedException("AppointmentItem.UpdateAppointmentByString")
        End Function
        Public Function UpdateAttendeeStatusByString(ByVal a0 As String, ByVal a1 As Integer, ByVal a2 As String, ByVal a3 As Long) As Long
            Throw New NotImplementedException("AppointmentItem.UpdateAttendeeStatusByString")
        End Function
        Public Shared Sub UpdateOccurrence(ByVal a0 As String, ByVal a1 As CylaTia.Appointments.AppointmentItem.AppointmentItemInstanceProps, ByVal a2 As Integer, ByVal a3 As Boolean, ByVal a4 As CylaTia.Administration.InteropTimeZoneInfo, ByVal a5 As Boolean)
            Throw New NotImplementedException("AppointmentItem.UpdateOccurrence")
        End Sub
        Public Class AppointmentItemInstanceProps
            Public Sub New()
            End Sub
            Public Property AllDayEvent As Object
            Public Property AppointmentEndDate As Date
            Public Property AppointmentStartDate As Date
            Public Property Body As String
            Public ReadOnly Property HasAppointmentEndDate As Boolean
                Get
                    Throw New NotImplementedException("AppointmentItemInstanceProps.HasAppointmentEndDate")
                End Get
            End Property
            Public ReadOnly Property HasAppointmentStartDate As Boolean
                Get
                    Throw New NotImplementedException("AppointmentItemInstanceProps.HasAppointmentStartDate")
                End Get
            End Property
            Public Property Location As String
            Public Property OriginalStartDate As Date
            Public Property ReminderMinutesBeforeStart As Object
            Public Property ReminderSet As Boolean
            Public Property Subject As String
        End Class
        Public Class AppointmentItemProps
            Public Sub New()
            End Sub
            Public Property AllDayEvent As Boolean
            Public Property AppointmentEndDate As Date
            Public Property AppointmentStartDate As Date
            Public Property Body As String
            Public ReadOnly Property BodyIsHTML As Boolean
                Get
                    Throw New NotImplementedException("AppointmentItemProps.BodyIsHTML")
                End Get
            End Property
            Public Property ID As String
            Public Property InstanceDate As Date
            Public ReadOnly Property InstanceType As Object
                Get
                    Throw New NotImplementedException("AppointmentItemProps.InstanceType")
                End Get
            End Property
            Public ReadOnly Property IsRecurring As Boolean
                Get
                    Throw New NotImplementedException("AppointmentItemProps.IsRecurring")
                End Get
            End Property
            Public Property Location As Object
            Public ReadOnly Property ModifiedOccurrences As System.Collections.IEnumerable
                Get
                    Throw New NotImplementedException("AppointmentItemProps.ModifiedOccurrences")
                End Get
            End Property
            Public ReadOnly Property ParentIsAllDayEvent As Object
                Get
                    Throw New NotImplementedException("AppointmentItemProps.ParentIsAllDayEvent")
                End Get
            End Property
            Public Property ReminderMinutesBeforeStart As Object
            Public Property ReminderSet As Boolean
            Public Property Subject As Object
        End Class
    End Class

    Public Class AppointmentItems
        Public Sub New()
        End Sub
        Public Sub AddColumnsMessagesTable(ByVal a0 As System.Data.DataTable)
            Throw New NotImplementedException("AppointmentItems.AddColumnsMessagesTable")
        End Sub
        Public Shared Function AdjustDOWMask(ByVal a0 As Long, ByVal a1 As Date, ByVal a2 As Integer) As Long
            Throw New NotImplementedException("AppointmentItems.AdjustDOWMask")
        End Function
        Public Shared Function AdjustRecurrenceDayOfMonth(ByVal a0 As Long, ByVal a1 As Date, ByVal a2 As Integer) As Long
            Throw New NotImplementedException("AppointmentItems.AdjustRecurrenceDayOfMonth")
        End Function
        Public Shared Function AdjustRecurrenceMonthOfYear(ByVal a0 As Long, ByVal a1 As Long, ByVal a2 As Date, ByVal a3 As Integer) As Long
            Throw New NotImplementedException("AppointmentItems.AdjustRecurrenceMonthOfYear")
        End Function
        Public Shared Function CheckFreeBusy(ByVal a0 As Date, ByVal a1 As Date, ByVal a2 As Long, ByVal a3 As Integer, ByVal a4 As String) As Long
            Throw New NotImplementedException("AppointmentItems.CheckFreeBusy")
        End Function
        Public Shared Sub GetAppointmentItemProps(ByVal a0 As CylaTia.Appointments.AppointmentItem.AppointmentItemProps, ByVal a1 As CylaTia.Store.StoreItem, ByVal a2 As Long, ByVal a3 As CylaTia.Administration.InteropTimeZoneInfo)
            Throw New NotImplementedException("AppointmentItems.GetAppointmentItemProps")
        End Sub
        Public Shared Function GetFreeBusyMask(ByVal a0 As Date, ByVal a1 As Date, ByVal a2 As Long, ByVal a3 As Integer) As String
            Throw New NotImplementedException("AppointmentItems.GetFreeBusyMask")
        End Function
        Public Shared Function GetUserTimeZone(ByVal a0 As Object, ByVal a1 As Object) As CylaTia.Administration.InteropTimeZoneInfo
            Throw New NotImplementedException("AppointmentItems.GetUserTimeZone")
        End Function
        Public Shared Function GetVCalendar(ByVal a0 As Object, ByVal a1 As Object, ByVal a2 As String, ByVal a3 As CylaTia.Store.StoreItem.StoreFlags) As String
            Throw New NotImplementedException("AppointmentItems.GetVCalendar")
        End Function
        Public Function ListAppointmentsEx(ByVal a0 As System.Data.DataView, ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As Integer, ByVal a4 As Integer, ByVal a5 As Date, ByVal a6 As Integer, ByVal a7 As Date, ByVal a8 As Date) As Long
            Throw New NotImplementedException("AppointmentItems.ListAppointmentsEx")
        End Function
        Public Shared Property Mailbox As String
        Public Shared Property Postoffice As Object
    End Class

    Public Class FreeBusy
        Public Sub New()
        End Sub
        Public Function GetAppointmentOccurrencesForRange(ByVal a0 As String, ByVal a1 As String, ByVal a2 As Date, ByVal a3 As Date, ByVal a4 As Integer, ByVal a5 As String) As Object
            Throw New NotImplementedException("FreeBusy.GetAppointmentOccurrencesForRange")
        End Function
    End Class


End Namespace
