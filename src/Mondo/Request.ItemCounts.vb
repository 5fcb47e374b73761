' Writes fields of a mail or task DataRow to the page response as XML-like tags, one tag per
' column. Both GetMailObject overloads emit the same tag names in the same order. The culture
' overload writes bare tags for one row. The count overload wraps them in an ELEMENT keyed by
' MessageID, can skip sensitive rows, and tallies written rows through a by-reference counter.
' GetTaskCount and GetItemCount pass fixed keys to a string overload of GetItemCount.
Imports System.Text
Imports HtmlAgilityPack
Imports CylaTia.Administration
Imports CylaTia.Messages
Imports CylaTia.Settings
Imports Quickwebsoft.WebUtility
Imports Gma.QrCodeNet.Encoding.Net35
Imports CylaTia.MailboxSearching
Imports System.Drawing
Imports System.Drawing.Imaging


Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page




    ''' <summary>
    ''' Appends every tag to one StringBuilder and writes them in a single Response.Write at the
    ''' end, so nothing is sent until every tag has been attempted. No ELEMENT wrapper or MessageID
    ''' is written, and the row is written whatever its Sensitivity.
    ''' </summary>
    Private Function GetMailObject(ByRef row As DataRow, ByVal culture As String) As Int64

        Dim builder As StringBuilder
        builder = New StringBuilder
        ' An empty or Nothing culture falls back to the culture derived from gLanguage, and that
        ' culture is used for the STARTDATE and DUEDATE display values below.
        If String.IsNullOrEmpty(culture) Then
            culture = ConvertLanguageToCulture(gLanguage)
        End If

        'The subject custom tag
        builder.Append("<SUBJECT>")
        ' Each tag follows the same pattern: the opening and closing tags sit outside the Try.
        ' When reading or formatting the column throws, the exception is logged and an empty pair
        ' such as <SUBJECT></SUBJECT> is still written, so the tag sequence stays complete.
        Try
            ' The subject goes through WebPrep_Subject and then CDATA, so its characters are not
            ' read as markup. Mileage, Company and Billing use WebPrep_Subject without CDATA.
            builder.Append(CDATA(MailMessages.WebPrep_Subject(row.Item("Subject"))))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</SUBJECT>")

        'The Importance custom tag
        builder.Append("<IMPORTANCE>")
        Try
            builder.Append(row.Item("Importance"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</IMPORTANCE>")

        'The Status custom tag
        builder.Append("<STATUS>")
        Try
            builder.Append(row.Item("Status"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</STATUS>")

        'The Read custom tag
        builder.Append("<READ>")
        Try
            builder.Append(row.Item("ReadStatus"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</READ>")

        'The Mileage custom tag
        builder.Append("<MILEAGE>")
        Try
            builder.Append(MailMessages.WebPrep_Subject(row.Item("Mileage")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</MILEAGE>")

        'The Company custom tag
        builder.Append("<COMPANY>")
        Try
            builder.Append(MailMessages.WebPrep_Subject(row.Item("Company")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</COMPANY>")

        'The Billing custom tag
        builder.Append("<BILLING>")
        Try
            builder.Append(MailMessages.WebPrep_Subject(row.Item("BillingInformation")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</BILLING>")

        'The Percent Complete custom tag
        builder.Append("<PERCOMP>")
        Try
            builder.Append(row.Item("PercentComplete"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</PERCOMP>")

        'The Complete custom tag
        builder.Append("<COMPLETE>")
        Try
            builder.Append(row.Item("Complete"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</COMPLETE>")

        'The Start Date custom tag
        builder.Append("<STARTDATE>")
        Try
            ' The display date uses the resolved culture. The STARTDATEVAL tag that follows
            ' carries the same column through WebPrep_DateVal, which takes no culture.
            builder.Append(oMessages.WebPrep_Date(row.Item("StartDate"), culture))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</STARTDATE>")

        builder.Append("<STARTDATEVAL>")
        Try
            builder.Append(oMessages.WebPrep_DateVal(row.Item("StartDate")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</STARTDATEVAL>")

        'The Due Date custom tag
        builder.Append("<DUEDATE>")
        Try
            builder.Append(oMessages.WebPrep_Date(row.Item("DueDate"), culture))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</DUEDATE>")

        builder.Append("<DUEDATEVAL>")
        Try
            builder.Append(oMessages.WebPrep_DateVal(row.Item("DueDate")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</DUEDATEVAL>")

        'The Total Work custom tag
        builder.Append("<TOTALWORK>")
        Try
            builder.Append(row.Item("TotalWork"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</TOTALWORK>")

        'The Actual Work custom tag
        builder.Append("<ACTUALWORK>")
        Try
            builder.Append(row.Item("ActualWork"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</ACTUALWORK>")

        'The Modified Date custom tag
        builder.Append("<MODIFIEDDATE>")
        Try
            ' ModifiedDate and Sensitivity are wrapped in CDATA as stored, without any WebPrep
            ' formatting.
            builder.Append(CDATA(row.Item("ModifiedDate")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</MODIFIEDDATE>")

        'The Sensitivity custom tag
        builder.Append("<SENSITIVITY>")
        Try
            builder.Append(CDATA(row.Item("Sensitivity")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</SENSITIVITY>")

        'The Attachments custom tag
        builder.Append("<ATTACHMENTS>")
        Try
            builder.Append(row.Item("Attachments"))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</ATTACHMENTS>")

        'The Size custom tag
        builder.Append("<SIZE>")
        Try
            ' Size is passed through WebPrep_Size rather than written as stored.
            builder.Append(MailMessages.WebPrep_Size(row.Item("Size")))
        Catch ex As Exception
            LogException(ex, "CylaTia", "")
        End Try
        builder.Append("</SIZE>")

        'The Flags custom tag
        builder.Append("<FLAGS>")
        ' FLAGS is written as an empty pair here, while the count overload fills it from the
        ' "Flags Status" column.
        builder.Append("</FLAGS>")

        Response.Write(builder.ToString)
    End Function

    ''' <summary>
    ''' Builds one ELEMENT as a string and writes it only when the row passes the sensitivity
    ''' filter. For example, with mode 0 and rows whose Sensitivity is 0, DBNull and 2, count rises
    ''' by 2 and two ELEMENTs are written.
    ''' </summary>
    Private Function GetMailObject(ByRef row As DataRow, ByRef count As Int64, ByVal mode As Integer) As Int64

        Dim isSensitive As Boolean = False

        Dim xml As String = ""

        Try

            ' Only mode 0 applies the sensitivity filter; any other mode treats every row as not
            ' sensitive and writes it.
            If mode = 0 Then

                'Determine the sensitivity of the message
                If row.Item("Sensitivity") Is DBNull.Value Then
                    isSensitive = False
                Else

                    ' DBNull is checked first and counts as not sensitive. Any other non-zero
                    ' Sensitivity, such as 1 or 3, marks the row as sensitive, and the row is then
                    ' skipped without raising count.
                    If row.Item("Sensitivity") <> 0 Then
                        isSensitive = True
                    Else
                        isSensitive = False
                    End If
                End If
            Else
                isSensitive = False
            End If

            If Not isSensitive Then

                ' count is raised before the element is built, so a row counts as passed even if
                ' building its element later fails.
                count = count + 1

                ' MessageID is quoted with Chr(34) into the ID attribute. This line and the
                ' SUBJECT line have no inner Try, so a failure in either goes to the outer handler
                ' and no ELEMENT is written for the row, although count was already raised.
                xml = "<ELEMENT ID=" & Chr(34) & row.Item("MessageID") & Chr(34) & ">" & vbCrLf

                'The subject custom tag
                xml = xml & "<SUBJECT>" & CDATA(MailMessages.WebPrep_Subject(row.Item("Subject"))) & "</SUBJECT>" & vbCrLf

                'The Importance custom tag

                Try
                    ' Importance and Status share one Try, so if Importance throws, Status is also
                    ' left out. Unlike the culture overload, a failure here drops the tags
                    ' entirely rather than writing them empty.
                    xml = xml & "<IMPORTANCE>" & row.Item("Importance") & "</IMPORTANCE>" & vbCrLf
                    xml = xml & "<STATUS>" & row.Item("Status") & "</STATUS>" & vbCrLf

                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                Try
                    xml = xml & "<READ>" & row.Item("ReadStatus") & "</READ>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try


                'The Mileage custom tag
                Try
                    xml = xml & "<MILEAGE>" & MailMessages.WebPrep_Subject(row.Item("Mileage")) & "</MILEAGE>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Company custom tag
                Try
                    xml = xml & "<COMPANY>" & MailMessages.WebPrep_Subject(row.Item("Company")) & "</COMPANY>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Billing custom tag
                Try
                    xml = xml & "<BILLING>" & MailMessages.WebPrep_Subject(row.Item("BillingInformation")) & "</BILLING>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Percent Complete custom tag
                Try
                    xml = xml & "<PERCOMP>" & row.Item("PercentComplete") & "</PERCOMP>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Complete custom tag
                Try
                    xml = xml & "<COMPLETE>" & row.Item("Complete") & "</COMPLETE>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Start Date custom tag
                Try
                    ' Dates here are formatted with the fixed culture "EN" instead of a
                    ' caller-supplied culture.
                    xml = xml & "<STARTDATE>" & oMessages.WebPrep_Date(row.Item("StartDate"), "EN") & "</STARTDATE>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                Try
                    xml = xml & "<STARTDATEVAL>" + oMessages.WebPrep_DateVal(row.Item("StartDate")) + "</STARTDATEVAL>" + vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Due Date custom tag
                Try
                    xml = xml & "<DUEDATE>" & oMessages.WebPrep_Date(row.Item("DueDate"), "EN") & "</DUEDATE>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                Try
                    xml = xml & "<DUEDATEVAL>" + oMessages.WebPrep_DateVal(row.Item("DueDate")) + "</DUEDATEVAL>" + vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Total Work custom tag
                Try
                    xml = xml & "<TOTALWORK>" & row.Item("TotalWork") & "</TOTALWORK>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Actual Work custom tag
                Try
                    xml = xml & "<ACTUALWORK>" & row.Item("ActualWork") & "</ACTUALWORK>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Modified Date custom tag
                Try
                    xml = xml & "<MODIFIEDDATE>" & CDATA(row.Item("ModifiedDate")) & "</MODIFIEDDATE>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Sensitivity custom tag
                Try
                    xml = xml & "<SENSITIVITY>" & CDATA(row.Item("Sensitivity")) & "</SENSITIVITY>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try

                'The Attachments custom tag
                Try
                    ' Attachments, Size and Flags share one Try, so a failure on an earlier tag
                    ' drops the later ones. FLAGS reads the "Flags Status" column and wraps it in
                    ' CDATA.
                    xml = xml & "<ATTACHMENTS>" & row.Item("Attachments") & "</ATTACHMENTS>" & vbCrLf
                    xml = xml & "<SIZE>" & MailMessages.WebPrep_Size(row.Item("Size")) & "</SIZE>" & vbCrLf
                    xml = xml & "<FLAGS>" & CDATA(row.Item("Flags Status")) & "</FLAGS>" & vbCrLf
                Catch ex As Exception
                    LogException(ex, "CylaTia", "")
                End Try


                ' The closing tag and the write come only after all inner Trys, so each passed row
                ' produces exactly one ELEMENT, sent in one call.
                xml = xml & "</ELEMENT>"
                Response.Write(xml)
            End If

        Catch ex As Exception
            ' Failures not caught by an inner Try land here. They are logged and echoed to the
            ' console rather than to the response, and since xml is written only at the end,
            ' nothing from this row reaches the client.
            LogException(ex, "CylaTia", "")
            Console.WriteLine("Error listing task")
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the string overload of GetItemCount with the key "TASKS"; the counting itself
    ''' happens there.
    ''' </summary>
    Private Function GetTaskCount() As Int32
        'Return the tasks
        Return GetItemCount("TASKS")
    End Function

    ''' <summary>
    ''' Works like GetTaskCount but passes the key "ITEMS" to the string overload.
    ''' </summary>
    Private Function GetItemCount() As Int32
        'Return the items
        Return GetItemCount("ITEMS")
    End Function

End Class
End Namespace
