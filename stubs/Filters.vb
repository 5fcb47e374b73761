' Stand-in for the host's mailbox filters (CylaTia.Administration Filter, Criteria, Task): kept in
' the store's Filters.ini, a section per filter ("F|postoffice/mailbox|filter id"), per rule of
' its criteria ("C|postoffice/mailbox|criteria id|rule id") and per action ("T|postoffice/mailbox|
' action id|task id"). Running the filters on arriving mail is the host's and is not done here.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    ''' <summary>The records of one kind of a mailbox, found in turn by the fields set (empty, or -1, matches any).</summary>
    Public MustInherit Class FilterRecord
        Implements IDisposable
        Public Property Postoffice As String = ""
        Public Property Mailbox As String = ""
        Public Property Description As String = ""
        Private mFound As List(Of KeyValuePair(Of String, Dictionary(Of String, String)))
        Private mIndex As Integer

        Protected MustOverride ReadOnly Property Kind As String
        Protected MustOverride Function Keys() As String()
        Protected MustOverride Function Fields() As Dictionary(Of String, String)
        Protected MustOverride Sub Load(ByVal sKey As String, ByVal oFields As Dictionary(Of String, String))

        Protected Function Section(ByVal aKeys As String()) As String
            Return Kind & "|" & Postoffice & "/" & Mailbox & "|" & String.Join("|", aKeys)
        End Function

        Protected Shared Function Matches(ByVal sWanted As String, ByVal sValue As String) As Boolean
            Return String.IsNullOrEmpty(sWanted) OrElse sWanted = "-1" OrElse String.Equals(sWanted, sValue, StringComparison.OrdinalIgnoreCase)
        End Function

        Protected Sub Save()
            SyncLock GetType(FilterRecord)
                Dim oData = HostStore.ReadIni("Filters.ini")
                Dim oValues As New Dictionary(Of String, String)
                For Each oField As KeyValuePair(Of String, String) In Fields()
                    oValues.Add(oField.Key, If(oField.Value, ""))
                Next
                oData(Section(Keys())) = oValues
                HostStore.WriteIni("Filters.ini", oData)
            End SyncLock
        End Sub

        ''' <summary>Removes the records whose section starts with the prefix: how many.</summary>
        Protected Function Remove(ByVal sPrefix As String) As Integer
            SyncLock GetType(FilterRecord)
                Dim oData = HostStore.ReadIni("Filters.ini")
                Dim aKeys As New List(Of String)
                For Each sKey As String In oData.Keys
                    If sKey.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) Then aKeys.Add(sKey)
                Next
                For Each sKey As String In aKeys
                    oData.Remove(sKey)
                Next
                HostStore.WriteIni("Filters.ini", oData)
                Return aKeys.Count
            End SyncLock
        End Function

        Protected Function FindFirst() As Integer
            Dim oWanted As Dictionary(Of String, String) = Fields()
            Dim aKeys As String() = Keys()
            mFound = New List(Of KeyValuePair(Of String, Dictionary(Of String, String)))
            For Each oSection As KeyValuePair(Of String, Dictionary(Of String, String)) In HostStore.ReadIni("Filters.ini")
                If IsWanted(oSection, aKeys, oWanted) Then mFound.Add(oSection)
            Next
            mIndex = -1
            Return FindNext()
        End Function

        ''' <summary>True when the record is of this kind and mailbox, its keys match aKeys and its fields (DefaultOperator aside) match oWanted.</summary>
        Private Function IsWanted(ByVal oSection As KeyValuePair(Of String, Dictionary(Of String, String)), ByVal aKeys As String(), _
            ByVal oWanted As Dictionary(Of String, String)) As Boolean
            Dim aParts As String() = oSection.Key.Split("|"c)
            If aParts.Length <> aKeys.Length + 2 OrElse aParts(0) <> Kind Then Return False
            If Not String.Equals(aParts(1), Postoffice & "/" & Mailbox, StringComparison.OrdinalIgnoreCase) Then Return False
            For i As Integer = 0 To aKeys.Length - 1
                If Not Matches(aKeys(i), aParts(i + 2)) Then Return False
            Next
            For Each oField As KeyValuePair(Of String, String) In oWanted
                If oField.Key = "DefaultOperator" Then Continue For
                If Not Matches(oField.Value, If(oSection.Value.ContainsKey(oField.Key), oSection.Value(oField.Key), "")) Then Return False
            Next
            Return True
        End Function

        Protected Function FindNext() As Integer
            mIndex += 1
            If mFound Is Nothing OrElse mIndex >= mFound.Count Then Return 0
            Load(mFound(mIndex).Key, mFound(mIndex).Value)
            Return 1
        End Function

        Public Sub FindClose()
            mFound = Nothing
        End Sub

        Protected Shared Function Part(ByVal sKey As String, ByVal iIndex As Integer) As String
            Return sKey.Split("|"c)(iIndex)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            FindClose()
        End Sub
    End Class

    Public Class Filter
        Inherits FilterRecord
        Public Property FilterEntryID As String = ""
        Public Property CriteriaID As String = ""
        Public Property ActionID As String = ""
        Public Property Note As String = ""
        Public Property Status As Integer = -1
        Public Property DefaultOperator As Integer

        Protected Overrides ReadOnly Property Kind As String = "F"

        Protected Overrides Function Keys() As String()
            Return {FilterEntryID}
        End Function

        Protected Overrides Function Fields() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"CriteriaID", CriteriaID}, {"ActionID", ActionID}, {"Description", Description}, _
                {"Note", Note}, {"Status", CStr(Status)}, {"DefaultOperator", CStr(DefaultOperator)}}
        End Function

        Protected Overrides Sub Load(ByVal sKey As String, ByVal oFields As Dictionary(Of String, String))
            FilterEntryID = Part(sKey, 2)
            CriteriaID = oFields("CriteriaID") : ActionID = oFields("ActionID") : Description = oFields("Description") : Note = oFields("Note")
            Status = CInt(Val(oFields("Status"))) : DefaultOperator = CInt(Val(oFields("DefaultOperator")))
        End Sub

        Public ReadOnly Property AddFilter As Integer
            Get
                If String.IsNullOrEmpty(FilterEntryID) Then Return 0
                Save()
                Return 1
            End Get
        End Property

        Public ReadOnly Property FindFirstFilter As Integer
            Get
                Return FindFirst()
            End Get
        End Property

        Public ReadOnly Property FindNextFilter As Integer
            Get
                Return FindNext()
            End Get
        End Property

        ''' <summary>Removes the filter FilterEntryID with its criteria and actions: 1 when it was there.</summary>
        Public ReadOnly Property RemoveFilter As Integer
            Get
                If String.IsNullOrEmpty(FilterEntryID) Then Return 0
                Dim iRemoved As Integer = Remove(Section({FilterEntryID}))
                If Not String.IsNullOrEmpty(CriteriaID) Then
                    Remove("C|" & Postoffice & "/" & Mailbox & "|" & CriteriaID & "|")
                    Remove("T|" & Postoffice & "/" & Mailbox & "|" & CriteriaID & "|")
                End If
                Return If(iRemoved > 0, 1, 0)
            End Get
        End Property
    End Class

    ''' <summary>One rule (RuleID) of a filter's criteria (CriteriaID): whether it is on and its words.</summary>
    Public Class Criteria
        Inherits FilterRecord
        Public Property CriteriaID As String = ""
        Public Property RuleID As String = ""
        Public Property CriteriaType As String = ""
        Public Property Frequency As Integer = -1
        Public Property Status As Long = -1
        Public Property Values As String = ""

        Protected Overrides ReadOnly Property Kind As String = "C"

        Protected Overrides Function Keys() As String()
            Return {CriteriaID, RuleID}
        End Function

        Protected Overrides Function Fields() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"CriteriaType", CriteriaType}, {"Description", Description}, _
                {"Frequency", CStr(Frequency)}, {"Status", CStr(Status)}, {"Values", Values}}
        End Function

        Protected Overrides Sub Load(ByVal sKey As String, ByVal oFields As Dictionary(Of String, String))
            CriteriaID = Part(sKey, 2) : RuleID = Part(sKey, 3)
            CriteriaType = oFields("CriteriaType") : Description = oFields("Description") : Frequency = CInt(Val(oFields("Frequency")))
            Status = CLng(Val(oFields("Status"))) : Values = oFields("Values")
        End Sub

        Public Sub AddCriteria()
            Save()
        End Sub

        ''' <summary>Reads the rule RuleID of criteria CriteriaID; Status stays as set when there is none.</summary>
        Public Sub GetCriteria()
            Dim oFields = HostStore.GetSection("Filters.ini", Section({CriteriaID, RuleID}))
            If oFields IsNot Nothing Then Load(Section({CriteriaID, RuleID}), oFields)
        End Sub
    End Class

    ''' <summary>An action (TaskType, with its Values) of the filter whose criteria is ActionID.</summary>
    Public Class Task
        Inherits FilterRecord
        Public Property ActionID As String = ""
        Public Property TaskID As String = ""
        Public Property TaskType As String = ""
        Public Property Status As Integer = -1
        Public Property Values As String = ""

        Protected Overrides ReadOnly Property Kind As String = "T"

        Protected Overrides Function Keys() As String()
            Return {ActionID, TaskID}
        End Function

        Protected Overrides Function Fields() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"TaskType", TaskType}, {"Description", Description}, {"Status", CStr(Status)}, {"Values", Values}}
        End Function

        Protected Overrides Sub Load(ByVal sKey As String, ByVal oFields As Dictionary(Of String, String))
            ActionID = Part(sKey, 2) : TaskID = Part(sKey, 3)
            TaskType = oFields("TaskType") : Description = oFields("Description") : Status = CInt(Val(oFields("Status"))) : Values = oFields("Values")
        End Sub

        Public Sub AddTask()
            Save()
        End Sub

        Public Function FindFirstTask() As Integer
            Return FindFirst()
        End Function

        Public ReadOnly Property FindNextTask As Integer
            Get
                Return FindNext()
            End Get
        End Property
    End Class

End Namespace
