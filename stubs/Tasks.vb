' Stand-in for the host's task and file lists (CylaTia.MailboxTaskList, CylaTia.MailboxFileList,
' CylaTia.Appointments.TaskItems): tasks are the items of the mailbox's Tasks folder (see
' StoreItem), dates kept as "yyyy-MM-dd HH:mm:ss" UTC; My Files are the files under
' Postoffices/<postoffice>/FILEROOT/<mailbox>.
Imports System.Data
Imports System.Globalization
Imports CylaTia.HostStandIn
Imports CylaTia.Store

Namespace CylaTia.MailboxTaskList

    Public Class TaskList
        Public Property Postoffice As Object
        Public Property UserName As Object
        Public Property RelativeFolderPath As String
        ''' <summary>1 when the last list read its folder, else 0.</summary>
        Public Property IndexResult As Integer

        Friend Shared Function ReadDate(ByVal sValue As String) As Date
            Dim dValue As Date
            Return If(Date.TryParseExact(If(sValue, ""), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dValue), dValue, _
                Date.MinValue)
        End Function

        ''' <summary>The tasks of the folder (filter 1: not complete, 2: complete, else all), a row each.</summary>
        Public Function ListTasks(ByVal iFilter As Integer) As DataView
            Dim oStore As New StoreItem With {.Postoffice = CStr(Postoffice), .Mailbox = CStr(UserName), _
                .Folder = If(String.IsNullOrEmpty(RelativeFolderPath), "\Tasks", RelativeFolderPath), .MessageClass = 3}
            Dim oTable As New DataTable("Tasks")
            For Each sColumn As String In {"MessageID", "Name", "Subject", "Importance", "Status", "PercentComplete", "Complete", "Sensitivity", _
                "ReadStatus", "ModifiedDate", "Size", "Attachments", "ActualWork", "TotalWork", "BillingInformation", "Company", "Mileage"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("StartDate", GetType(Date))
            oTable.Columns.Add("DueDate", GetType(Date))
            IndexResult = oStore.OpenFolder(1)
            If IndexResult = 0 Then Return New DataView(oTable)
            For Each oItem As KeyValuePair(Of String, Dictionary(Of String, String)) In oStore.Items()
                Dim oValues As Dictionary(Of String, String) = oItem.Value
                Dim bComplete As Boolean = Field(oValues, "PR_BNP_PercentComplete") = "100"
                If (iFilter = 1 AndAlso bComplete) OrElse (iFilter = 2 AndAlso Not bComplete) Then Continue For
                oTable.Rows.Add(oItem.Key, Field(oValues, "PR_SUBJECT"), Field(oValues, "PR_SUBJECT"), Field(oValues, "PR_IMPORTANCE"), _
                    Field(oValues, "PR_BNP_Status"),
                                Field(oValues, "PR_BNP_PercentComplete"), If(bComplete, "1", "0"),
                                If(Field(oValues, "PR_SENSITIVITY") = "", "0", Field(oValues, "PR_SENSITIVITY")), Field(oValues, "PR_ME_ReadStatus"), _
                                Field(oValues, "ME_MODIFIED_DATE"),
                                "0", "0", Field(oValues, "PR_BNP_ActualWork"), Field(oValues, "PR_BNP_TotalWork"),
                                Field(oValues, "PR_BNP_BillingInformation"), Field(oValues, "PR_BNP_Company"), Field(oValues, "PR_BNP_Mileage"),
                                ReadDate(Field(oValues, "PR_BNP_StartDate")), ReadDate(Field(oValues, "PR_BNP_DueDate")))
            Next
            Return New DataView(oTable)
        End Function

        Private Shared Function Field(ByVal oValues As Dictionary(Of String, String), ByVal sName As String) As String
            Return If(oValues.ContainsKey(sName), oValues(sName), "")
        End Function
    End Class

End Namespace

Namespace CylaTia.Appointments

    Public Class TaskItems
        ''' <summary>A task's dates (moved by the offset, in minutes), notes and reminder.</summary>
        Public Class TaskItemProps
            Public Property ID As String
            Public Property StartDate As Date
            Public Property DueDate As Date
            Public Property Body As String
            Public Property ReminderSet As Boolean
            Public Property ReminderMinutesBeforeStart As Integer
            ''' <summary>The stand-in keeps no task recurrence.</summary>
            Public ReadOnly Property IsRecurring As Boolean = False
        End Class

        ''' <summary>Fills the properties of task oProps.ID from the opened store, its dates moved by lOffset minutes.</summary>
        Public Sub GetTaskItemProps(ByVal oProps As TaskItemProps, ByVal oStore As StoreItem, ByVal lOffset As Long)
            oProps.StartDate = CylaTia.MailboxTaskList.TaskList.ReadDate(oStore.GetProperty(oProps.ID, "PR_BNP_StartDate")).AddMinutes(lOffset)
            oProps.DueDate = CylaTia.MailboxTaskList.TaskList.ReadDate(oStore.GetProperty(oProps.ID, "PR_BNP_DueDate")).AddMinutes(lOffset)
            oProps.Body = oStore.GetProperty(oProps.ID, "PR_BODY")
            oProps.ReminderSet = oStore.GetProperty(oProps.ID, "PR_BNP_ReminderSet") = "1"
            oProps.ReminderMinutesBeforeStart = CInt(Val(oStore.GetProperty(oProps.ID, "PR_BNP_ReminderMinutesBeforeStart")))
        End Sub
    End Class

End Namespace

Namespace CylaTia.MailboxFileList

    Public Class FileList
        Public Property Postoffice As Object
        Public Property UserName As Object
        ''' <summary>"$FILEROOT" for the top of My Files, else a folder path under it.</summary>
        Public Property RelativeFolderPath As String
        Public Property IndexResult As Integer

        ''' <summary>The files of the folder: ID and Name (the file name), Size in bytes, Type (the extension), ModifiedDate.</summary>
        Public Function ListFiles() As DataView
            Dim oTable As New DataTable("Files")
            For Each sColumn As String In {"ID", "Name", "Size", "Type"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("ModifiedDate", GetType(Date))
            Dim sFolder As String = If(RelativeFolderPath, "").Replace("$FILEROOT", "")
            Dim sPath As String = HostStore.StorePath("Postoffices", CStr(Postoffice), "FILEROOT", CStr(UserName), sFolder)
            IndexResult = If(sFolder.Contains("..") OrElse Not IO.Directory.Exists(sPath), 0, 1)
            If IndexResult = 1 Then
                For Each oFile As FileInfo In New DirectoryInfo(sPath).GetFiles()
                    oTable.Rows.Add(oFile.Name, oFile.Name, CStr(oFile.Length), oFile.Extension.TrimStart("."c).ToUpperInvariant(), oFile.LastWriteTimeUtc)
                Next
            End If
            Return New DataView(oTable)
        End Function
    End Class

End Namespace
