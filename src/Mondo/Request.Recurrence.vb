' Translates appointment recurrence between stored items, vCalendar RRULE text and the page
' response, writing each field as a flat tag pair to Response. Two methods produce output. One
' reads the recurrence fields from a late-bound item object and shifts its pattern dates by an
' offset. The other parses an RRULE string into the same tag set. The third method reads
' recurrence fields from the request through MyValue and stores each one present on a StoreItem as
' a PR_BNP_ property, converting dates and adjusting day, month and weekday values against the
' item's date and a time-zone offset.
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylaTia.Administration
Imports CylaTia.Appointments
Imports CylaTia.Clients.WebMail.Mondo.WebMailUI
Imports Newtonsoft.Json
Imports System.Web.Extensions
Imports CylaTia.Clients.Web
Imports CylaTia.Clients.MIME.Base
Imports CylaTia.Clients.Recurrence
Imports CylaTia.Clients.WebMail.Mondo.WebMailUI.AppointmentHandling
Imports CylaTia.Clients.WebMail.SessionValidation
Imports ARPDev
Imports ARPDev.modStrings
Imports CylaTia.Clients.Web.SetText
Imports CylaTia.Clients.Web.SharedFunctions
Imports CylaTia.Common.Settings
Imports System.Web.Script
Imports CylaTia.Administration.Branding

Namespace Mondo
    Partial Public Class Request
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' Weekday mask value checked against the BYDAY mask of DAILY rules in
        ''' PrintRecurrenceFromRRule.
        ''' </summary>
        Private Const DOW_MASK_WEEKDAY As Long = 62


        ''' <summary>
        ''' Members of xobj are resolved by late binding, so a member missing at run time throws.
        ''' ISRECURRING is always written; the other tags are written only for a recurring item.
        ''' Both pattern dates are shifted by GMT_Offset through ApplyTimeZoneOffsetToDate and
        ''' written as yyyy-MM-dd-HH-mm.
        ''' </summary>
        Private Function PrintRecurrenceFromObject(ByVal xobj As Object, ByVal ai As StoreItem, Optional ByVal GMT_Offset As Long = 0) As Long
            Response.Write("<ISRECURRING>" & xobj.IsRecurring & "</ISRECURRING>")
            If xobj.IsRecurring Then
                Response.Write("<OCCURRENCES>" & xobj.Occurrences & "</OCCURRENCES>")
                Response.Write("<RECURRENCETYPE>" & xobj.RecurrenceType & "</RECURRENCETYPE>")
                Response.Write("<RECURRENCEINTERVAL>" & xobj.RecurrenceInterval & "</RECURRENCEINTERVAL>")
                Response.Write("<RECURRENCESTATE>" & xobj.RecurrenceState & "</RECURRENCESTATE>")
                Response.Write("<RECURRENCEINSTANCE>" & xobj.RecurrenceInstance & "</RECURRENCEINSTANCE>")
                Response.Write("<NOENDDATE>" & xobj.NoEndDate & "</NOENDDATE>")
                ' CDate throws if a pattern date can't be converted, and by then the earlier tags
                ' have already gone to the response.
                Dim dtStrtDt As Date = CDate(xobj.PatternStartDate)
                Dim dtEndDt As Date = CDate(xobj.PatternEndDate)
                Response.Write("<PATTERNSTARTDATE>" & modTime.ApplyTimeZoneOffsetToDate(dtStrtDt, "", GMT_Offset).ToString("yyyy-MM-dd-HH-mm") & "</PATTERNSTARTDATE>")
                Response.Write("<PATTERNENDDATE>" & modTime.ApplyTimeZoneOffsetToDate(dtEndDt, "", GMT_Offset).ToString("yyyy-MM-dd-HH-mm") & "</PATTERNENDDATE>")
                Response.Write("<DAYOFMONTH>" & xobj.RecurrenceDayOfMonth & "</DAYOFMONTH>")
                Response.Write("<DAYOFWEEKMASK>" & xobj.RecurrenceDayOfWeekMask & "</DAYOFWEEKMASK>")
                Response.Write("<MONTHOFYEAR>" & xobj.RecurrenceMonthOfYear & "</MONTHOFYEAR>")
            End If
        End Function

        ''' <summary>
        ''' Parses an RRULE made of NAME=VALUE parts joined by ';', such as
        ''' FREQ=MONTHLY;BYDAY=TU;BYSETPOS=2. It writes the same tags as PrintRecurrenceFromObject
        ''' except ISRECURRING, RECURRENCESTATE and PATTERNSTARTDATE. Names match in any case; only
        ''' the FREQ value is upper-cased, and the other values are kept as written.
        ''' </summary>
        Private Sub PrintRecurrenceFromRRule(ByVal szRRule As String)
            Dim i As Integer
            Dim vzNV() As String
            Dim vz() As String
            Dim szN As String
            Dim szV As String

            Dim szFrequency As String = ""
            Dim szPart As String = ""
            Dim szCount As String = ""

            Dim szByDay As String = ""
            Dim szBySetPos As String = ""
            Dim szByMonthDay As String = ""
            Dim szByMonth As String = ""
            Dim szWKST As String = ""
            Dim szUntil As String = ""

            Dim lInterval As Long = 0
            ' Despite its name, bNoEndDate carries the recurrence type written as RECURRENCETYPE;
            ' lNoEndDate is the value written as NOENDDATE.
            Dim bNoEndDate As Long = 0

            Dim lOccurrences As Long = 0
            Dim lDayOfMonth As Long = 0
            Dim lDayOfWeekMask As Long = 0
            Dim lMonthOfYear As Long = 0
            Dim lBySetPos As Long = 0
            Dim lNoEndDate As Long = 0

            ' Stays Nothing unless an UNTIL part is used, which is how the PATTERNENDDATE tag gets
            ' skipped later.
            Dim dt As Object = Nothing

            vz = Split(szRRule, ";")
            For i = 0 To UBound(vz)
                szPart = vz(i)
                ' A part without "=" is skipped. This includes the single empty part that an
                ' empty rule or a trailing ";" produces. Text after a second "=" in a part is
                ' dropped.
                vzNV = Split(szPart, "=")
                If UBound(vzNV) < 1 Then Continue For
                szN = vzNV(0)
                szV = vzNV(1)

                Select Case szN.ToUpperInvariant
                    Case "FREQ"
                        szFrequency = UCase$(szV)
                    Case "INTERVAL"
                        lInterval = SafeStringToLong(szV)
                    Case "COUNT"
                        szCount = szV
                    Case "BYDAY"
                        szByDay = szV
                    Case "BYSETPOS"
                        szBySetPos = szV
                    Case "UNTIL"
                        szUntil = szV
                    Case "BYMONTHDAY"
                        szByMonthDay = szV
                    Case "BYMONTH"
                        szByMonth = szV
                    Case "WKST"
                        szWKST = szV
                End Select
            Next

            If Len(szBySetPos) > 0 Then
                lBySetPos = SafeStringToLong(szBySetPos)
            End If

            ' COUNT wins over UNTIL: when both are present only the count is kept and no end date
            ' is written. When neither is present, NOENDDATE is 1; for example, FREQ=WEEKLY alone
            ' gives type 1, occurrences 0 and NOENDDATE 1.
            If Len(szCount) > 0 Then
                lOccurrences = SafeStringToLong(szCount)
                lNoEndDate = 0
            ElseIf Len(szUntil) > 0 Then
                lNoEndDate = 0
                dt = modTime.VCalDateToVBDate(szUntil)
            Else
                lNoEndDate = 1
            End If

            If Len(szByDay) > 0 Then
                lDayOfWeekMask = modRecurrence.GetVCalDOWMaskFromString(szByDay)
            End If

            ' Maps FREQ to the type number: DAILY 0, WEEKLY 1, MONTHLY 2 or 3, YEARLY 5 or 6. The
            ' higher number is used when BYSETPOS is nonzero, negative values included. A missing
            ' or other FREQ leaves 0. For FREQ=MONTHLY;BYDAY=TU;BYSETPOS=2 the type is 3 and
            ' RECURRENCEINSTANCE is 2.
            Select Case szFrequency
                Case "DAILY"
                    bNoEndDate = 0
                    ' A DAILY rule whose BYDAY mask equals DOW_MASK_WEEKDAY becomes type 1 with
                    ' interval 0, so any INTERVAL given is dropped.
                    If lDayOfWeekMask = DOW_MASK_WEEKDAY Then
                        bNoEndDate = 1
                        lInterval = 0
                    End If
                Case "WEEKLY"
                    bNoEndDate = 1
                Case "MONTHLY"
                    bNoEndDate = 2
                    If lBySetPos <> 0 Then bNoEndDate = 3
                Case "YEARLY"
                    bNoEndDate = 5
                    If lBySetPos <> 0 Then bNoEndDate = 6
            End Select

            ' BYMONTHDAY and BYMONTH are each read as a single number through SafeStringToLong and
            ' written as 0 when absent.
            If Len(szByMonthDay) > 0 Then
                lDayOfMonth = SafeStringToLong(szByMonthDay)
            End If

            If Len(szByMonth) > 0 Then
                lMonthOfYear = SafeStringToLong(szByMonth)
            End If

            ' RECURRENCEINSTANCE carries the BYSETPOS value, which is 0 when the rule has none.
            Response.Write("<OCCURRENCES>" & lOccurrences & "</OCCURRENCES>")
            Response.Write("<RECURRENCETYPE>" & bNoEndDate & "</RECURRENCETYPE>")
            Response.Write("<RECURRENCEINTERVAL>" & lInterval & "</RECURRENCEINTERVAL>")
            Response.Write("<RECURRENCEINSTANCE>" & lBySetPos & "</RECURRENCEINSTANCE>")
            Response.Write("<NOENDDATE>" & lNoEndDate & "</NOENDDATE>")
            If IsNothing(dt) = False Then
                ' GMT_Offset is not a parameter of this method, so the class member of that name
                ' is used; it is added as minutes to the UNTIL date before formatting.
                If GMT_Offset <> 0 Then dt = CDate(dt).AddMinutes(GMT_Offset)
                Response.Write("<PATTERNENDDATE>" & CDate(dt).ToString("yyyy-MM-dd-HH-mm") & "</PATTERNENDDATE>")
            End If

            Response.Write("<DAYOFMONTH>" & lDayOfMonth & "</DAYOFMONTH>")
            Response.Write("<DAYOFWEEKMASK>" & lDayOfWeekMask & "</DAYOFWEEKMASK>")
            Response.Write("<MONTHOFYEAR>" & lMonthOfYear & "</MONTHOFYEAR>")

        End Sub


        ''' <summary>
        ''' Copies recurrence fields from the request onto ItemStoreItem as PR_BNP_ properties, each
        ''' only when MyValue returns a value for it. Each property has its own Try that logs and
        ''' continues, so one bad value, such as an IsRecurring that CBool can't convert, does not
        ''' stop the rest. When iItemNTMaster is 1, values are stored without appending the item's
        ''' time and without adjusting them to dtItemDate.
        ''' </summary>
        Private Function SetRecurrencePropertiesIfPresentInFormObject(ByVal szFolder As String, ByVal ItemStoreItem As StoreItem, ByVal dtItemDate As Date, ByVal GMT_Offset As Long, Optional ByVal iItemNTMaster As Integer = 0) As Long
            Dim vz As AppointmentItems = New AppointmentItems()

            Dim strIsRecur As String = MyValue("IsRecurring", Nothing, ArgumentShape.Any)
            Dim iScheduleIndex As Integer = 0

            Dim strRecurrenceType, strRecurrenceState, strRecurrenceInterval, strRecurrenceInstance, strNoEndDate, strPatternEndDate As String
            Dim strPatternStartDate, strOccurrences, strDayOfMonth, strDayOfWeekMask, strMonthOfYear As String

            strRecurrenceType = MyValue("RecurrenceType", Nothing, ArgumentShape.Any)
            strRecurrenceState = MyValue("RecurrenceState", Nothing, ArgumentShape.Any)
            strRecurrenceInterval = MyValue("RecurrenceInterval", Nothing, ArgumentShape.Any)
            strRecurrenceInstance = MyValue("RecurrenceInstance", Nothing, ArgumentShape.Any)
            strNoEndDate = MyValue("NoEndDate", Nothing, ArgumentShape.Any)
            strPatternStartDate = MyValue("PatternStartDate", Nothing, ArgumentShape.Any)
            strPatternEndDate = MyValue("PatternEndDate", Nothing, ArgumentShape.Any)
            strOccurrences = MyValue("Occurrences", Nothing, ArgumentShape.Any)

            strDayOfMonth = MyValue("DayOfMonth", Nothing, ArgumentShape.Any)
            strDayOfWeekMask = MyValue("DayOfWeekMask", Nothing, ArgumentShape.Any)

            strMonthOfYear = MyValue("MonthOfYear", Nothing, ArgumentShape.Any)

            If IsNothing(strIsRecur) = False Then
                Try
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_IsRecurring", CBool(strIsRecur), -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strRecurrenceType) = False Then
                Try
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceType", modStrings.SafeStringToLong(strRecurrenceType), -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strRecurrenceState) = False Then
                Try
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceState", modStrings.SafeStringToLong(strRecurrenceState), -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strRecurrenceInstance) = False Then
                Try
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceInstance", modStrings.SafeStringToLong(strRecurrenceInstance), -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strRecurrenceInterval) = False Then
                Try
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceInterval", modStrings.SafeStringToLong(strRecurrenceInterval), -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strNoEndDate) = False Then
                Try
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_NoEndDate", CBool(strNoEndDate), -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            ' Starts from GMT_Offset and is set back to it when GetIndexTimeZoneOffset returns
            ' False. This value drives the start date conversion and the day, month and weekday
            ' adjustments, while the end date uses GMT_Offset directly. The Long offset is
            ' narrowed into an Integer here, outside any Try.
            iScheduleIndex = GMT_Offset
            If AppointmentItem.GetIndexTimeZoneOffset(SelectedUser.Postoffice, SelectedUser.Mailbox, iScheduleIndex) = False Then
                iScheduleIndex = GMT_Offset
            End If

            If IsNothing(strPatternStartDate) = False Then
                Try

                    Dim dtPatternStartDate As Date

                    ' Appends the item's hour and minute without zero padding, so a Y-M-D value
                    ' for an item at 9:05 becomes Y-M-D-9-5 before conversion.
                    If iItemNTMaster <> 1 Then strPatternStartDate = strPatternStartDate & "-" & dtItemDate.Hour & "-" & dtItemDate.Minute

                    dtPatternStartDate = modTime.GetGMTDateFromString(strPatternStartDate, iScheduleIndex, True)

                    ' A converted start date in year 1901 or earlier is not stored.
                    If dtPatternStartDate.Year > 1901 Then
                        ItemStoreItem.SetProperty(szFolder, "PR_BNP_PatternStartDate", dtPatternStartDate, -1)
                    End If

                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strPatternEndDate) = False Then
                Try
                    Dim dtPatternEndDate As Date

                    ' Unlike the start date, the end date has no year check and is stored as
                    ' converted; in the master case it is parsed without any offset.
                    If iItemNTMaster = 1 Then
                        dtPatternEndDate = modTime.GetDateFromString(strPatternEndDate)
                    Else
                        strPatternEndDate = strPatternEndDate & "-" & dtItemDate.Hour & "-" & dtItemDate.Minute
                        dtPatternEndDate = modTime.GetGMTDateFromString(strPatternEndDate, GMT_Offset, True)
                    End If

                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_PatternEndDate", dtPatternEndDate, -1)
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            If IsNothing(strOccurrences) = False Then
                Try
                    Dim lOccurrences As Long = modStrings.SafeStringToLong(strOccurrences)
                    ' A count of zero or less is not stored, so the item keeps whatever count it
                    ' already had.
                    If lOccurrences > 0 Then
                        ItemStoreItem.SetProperty(szFolder, "PR_BNP_Occurrences", lOccurrences, -1)
                    End If
                Catch ex As Exception
                    modLibrary.LogException(ex, "CylaTia", "")
                End Try
            End If

            ' Day and month share one Try, so if storing the day fails, the month is skipped as
            ' well.
            Try
                If IsNothing(strDayOfMonth) = False Then
                    Dim lDayOfMonth As Long = modStrings.SafeStringToLong(strDayOfMonth)

                    ' Zero is stored as given. A positive day is adjusted against dtItemDate and
                    ' iScheduleIndex unless this is the master case.
                    If iItemNTMaster <> 1 And lDayOfMonth > 0 Then
                        lDayOfMonth = AppointmentItems.AdjustRecurrenceDayOfMonth(lDayOfMonth, dtItemDate, iScheduleIndex)
                    End If

                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceDayOfMonth", lDayOfMonth, -1)

                    ' MonthOfYear is handled only when DayOfMonth is also present. Its adjustment
                    ' takes the already adjusted day, so the day must be worked out first.
                    If IsNothing(strMonthOfYear) = False Then
                        Dim lMonthOfYear As Long = modStrings.SafeStringToLong(strMonthOfYear)
                        If iItemNTMaster <> 1 And lMonthOfYear > 0 Then
                            lMonthOfYear = AppointmentItems.AdjustRecurrenceMonthOfYear(lMonthOfYear, lDayOfMonth, dtItemDate, iScheduleIndex)
                        End If

                        ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceMonthOfYear", lMonthOfYear, -1)
                    End If
                End If
            Catch ex As Exception
                modLibrary.LogException(ex, "CylaTia", "")
            End Try

            Try
                If IsNothing(strDayOfWeekMask) = False Then
                    Dim lDayOfWeekMask As Long = modStrings.SafeStringToLong(strDayOfWeekMask)
                    ' Unlike day and month, the mask is adjusted even when it is zero, unless this
                    ' is the master case.
                    If iItemNTMaster <> 1 Then
                        lDayOfWeekMask = AppointmentItems.AdjustDOWMask(lDayOfWeekMask, dtItemDate, iScheduleIndex)
                    End If
                    ItemStoreItem.SetProperty(szFolder, "PR_BNP_RecurrenceDayOfWeekMask", lDayOfWeekMask, -1)

                End If
            Catch ex As Exception
                modLibrary.LogException(ex, "CylaTia", "")
            End Try
        End Function

    End Class
End Namespace
