' Stand-in for the host's POP collection accounts (CylaTia.Administration.POPRetriever): the
' accounts are kept in the store's POPRetrievers.ini, a section per account named
' "postoffice/mailbox|server|port|username". Collecting mail from them is the host's and is not
' done here.
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public Class POPRetriever
        Implements IDisposable
        Public Property LocalPostoffice As String = ""
        Public Property LocalMailbox As String = ""
        Public Property MailServer As String = ""
        Public Property Port As Integer = -1
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property APOP As Integer = -1
        Public Property LeaveOnServer As Integer = -1
        Public Property DownloadNewOnly As Integer = -1
        Public Property CheckEvery As Integer = -1
        Public Property LastUsed As Integer = -1
        Public Property Status As Integer = -1
        Private mFound As List(Of String)
        Private mIndex As Integer
        Private mSelected As String

        Private Const StoreFile As String = "POPRetrievers.ini"

        Private Function Section() As String
            Return LocalPostoffice & "/" & LocalMailbox & "|" & MailServer & "|" & Port & "|" & UserName
        End Function

        Private Sub Load(ByVal sSection As String)
            Dim aParts = sSection.Split("|"c)
            Dim oValues = HostStore.GetSection(StoreFile, sSection)
            MailServer = aParts(1) : Port = CInt(aParts(2)) : UserName = aParts(3)
            Password = oValues("Password") : APOP = CInt(oValues("APOP")) : LeaveOnServer = CInt(oValues("LeaveOnServer"))
            DownloadNewOnly = CInt(oValues("DownloadNewOnly")) : CheckEvery = CInt(oValues("CheckEvery"))
            LastUsed = CInt(oValues("LastUsed")) : Status = CInt(oValues("Status"))
            mSelected = sSection
        End Sub

        Private Sub Save(ByVal sSection As String)
            For Each oValue In New Dictionary(Of String, String) From {{"Password", If(Password, "")}, {"APOP", CStr(APOP)}, _
                {"LeaveOnServer", CStr(LeaveOnServer)},
                    {"DownloadNewOnly", CStr(DownloadNewOnly)}, {"CheckEvery", CStr(CheckEvery)}, {"LastUsed", CStr(LastUsed)}, {"Status", CStr(Status)}}
                HostStore.SetValue(StoreFile, sSection, oValue.Key, oValue.Value)
            Next
        End Sub

        ''' <summary>Adds the account: 1, or 0 when the mailbox has one for that server, port and user already.</summary>
        Public Function AddPOPRetreiver() As Integer
            If String.IsNullOrEmpty(MailServer) OrElse HostStore.GetSection(StoreFile, Section()) IsNot Nothing Then Return 0
            Save(Section())
            Return 1
        End Function

        ''' <summary>The mailbox's accounts with the server, port and user set (empty or -1: any), the first loaded: 1, else 0.</summary>
        Public Function FindFirstPOPRetreiver() As Integer
            Dim sPrefix As String = LocalPostoffice & "/" & LocalMailbox & "|"
            mFound = New List(Of String)
            For Each sKey As String In HostStore.ReadIni(StoreFile).Keys
                Dim aParts As String() = sKey.Split("|"c)
                If sKey.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) AndAlso aParts.Length = 4 AndAlso
                    (MailServer = "" OrElse String.Equals(aParts(1), MailServer, StringComparison.OrdinalIgnoreCase)) AndAlso
                    (Port = -1 OrElse aParts(2) = CStr(Port)) AndAlso (UserName = "" OrElse aParts(3) = UserName) Then mFound.Add(sKey)
            Next
            mIndex = -1
            Return FindNextPOPRetreiver()
        End Function

        Public Function FindNextPOPRetreiver() As Integer
            mIndex += 1
            If mFound Is Nothing OrElse mIndex >= mFound.Count Then Return 0
            Load(mFound(mIndex))
            Return 1
        End Function

        Public Sub FindClose()
            mFound = Nothing
        End Sub

        ''' <summary>Loads the account the server, port and user name: 1 when there is one.</summary>
        Public ReadOnly Property GetPOPRetreiver As Integer
            Get
                If HostStore.GetSection(StoreFile, Section()) Is Nothing Then Return 0
                Load(Section())
                Return 1
            End Get
        End Property

        ''' <summary>Replaces the loaded account by one with the values given: 1, or 0 when none is loaded.</summary>
        Public Function EditPOPRetreiver(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sServer As String, ByVal iPort As Integer, _
            ByVal iStatus As Object, ByVal iLeave As Object, ByVal iAPOP As Object,
                                         ByVal sUserName As String, ByVal sPassword As String, ByVal iDownloadNewOnly As Object, _
                                         ByVal iCheckEvery As Integer, ByVal iLastUsed As Integer) As Integer
            If mSelected Is Nothing Then Return 0
            HostStore.RemoveSection(StoreFile, mSelected)
            LocalPostoffice = sPostoffice : LocalMailbox = sMailbox : MailServer = sServer : Port = iPort : UserName = sUserName : Password = sPassword
            Status = CInt(iStatus) : LeaveOnServer = CInt(iLeave) : APOP = CInt(iAPOP)
            DownloadNewOnly = CInt(iDownloadNewOnly) : CheckEvery = iCheckEvery : LastUsed = iLastUsed
            mSelected = Section()
            Save(mSelected)
            Return 1
        End Function

        ''' <summary>Removes the account of the server, port and user name: 1 when there was one.</summary>
        Public ReadOnly Property RemovePOPRetreiver As Integer
            Get
                If HostStore.GetSection(StoreFile, Section()) Is Nothing Then Return 0
                HostStore.RemoveSection(StoreFile, Section())
                Return 1
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            FindClose()
        End Sub
    End Class

End Namespace
