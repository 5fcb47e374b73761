' Stand-in for the host's item store (CylaTia.Store.StoreItem): the items of a mailbox folder
' (contacts, appointments, tasks, notes) are the sections of the folder's Items.ini, one per item
' ID, each holding the item's named properties. Changes are kept until Save writes them.
Imports CylaTia.HostStandIn

Namespace CylaTia.Store

    Public Class StoreItem
        Public Property Postoffice As String
        Public Property Mailbox As String
        Public Property Folder As String
        ''' <summary>1 contacts, 2 appointments, 3 tasks, 4 mail: names the folder used when Folder is empty.</summary>
        Public Property MessageClass As Integer
        Private mItems As Dictionary(Of String, Dictionary(Of String, String))
        Private mCurrent As String = ""

        Public Enum StoreFlags
            FromStorageMailbox = 0
        End Enum

        Private Function FolderPath() As String
            Dim sFolder As String = If(Folder, "")
            If sFolder.Trim("\"c, "/"c) = "" Then sFolder = If(MessageClass = 1, "Contacts", _
                If(MessageClass = 2, "Calendar", If(MessageClass = 3, "Tasks", "Inbox")))
            Return HostStore.StorePath("Postoffices", Postoffice, "MAILROOT", Mailbox, sFolder)
        End Function

        ''' <summary>The message file of the ID in the folder, kept inside it: separators and ".." are left out.</summary>
        Private Function ItemFile(ByVal sID As String) As String
            Return Path.Combine(FolderPath(), CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(sID, True, True))
        End Function

        ''' <summary>The folder's item file, relative to the store root.</summary>
        Private Function ItemsFile() As String
            Return Path.Combine(FolderPath(), "Items.ini").Substring(HostStore.Root().Length)
        End Function

        Private Function ItemOf(ByVal sID As String) As Dictionary(Of String, String)
            If String.IsNullOrEmpty(sID) Then sID = mCurrent
            Dim oItem As Dictionary(Of String, String) = Nothing
            If mItems Is Nothing OrElse Not mItems.TryGetValue(If(sID, ""), oItem) Then Return Nothing
            Return oItem
        End Function

        ''' <summary>Reads the folder's items: 1 when the folder exists, else 0.</summary>
        Public Function OpenFolder(ByVal iMode As Integer) As Integer
            If Not IO.Directory.Exists(FolderPath()) Then Return 0
            mItems = HostStore.ReadIni(ItemsFile())
            Return 1
        End Function

        Public Function CloseFolder() As Integer
            mItems = Nothing
            mCurrent = ""
            Return 1
        End Function

        Public Function GenerateUID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        Public Function CreateItem(ByVal sID As String) As Integer
            If mItems Is Nothing OrElse String.IsNullOrEmpty(sID) Then Return 0
            mItems(sID) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            mCurrent = sID
            Return 1
        End Function

        ''' <summary>1 when the folder holds an item, or a message file, of that ID; it becomes the current item.</summary>
        Public Function SelectItem(ByVal sID As String) As Long
            If ItemOf(If(sID, "-")) Is Nothing AndAlso Not File.Exists(ItemFile(If(sID, "-"))) Then Return 0
            mCurrent = sID
            Return 1
        End Function

        ''' <summary>The index fields items are found by, and the properties that hold them.</summary>
        Private Shared ReadOnly FieldProperties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"APPOINTMENTUID", _
            "PR_BNP_AppointmentUID"}}

        ''' <summary>1 when an item has that value in that field (or property); the first such becomes the current item.</summary>
        Public Function SelectItemByField(ByVal sField As String, ByVal sValue As String) As Integer
            If mItems Is Nothing Then Return 0
            If FieldProperties.ContainsKey(sField) Then sField = FieldProperties(sField)
            For Each oItem In mItems
                Dim sFound As String = Nothing
                If oItem.Value.TryGetValue(sField, sFound) AndAlso String.Equals(sFound, sValue, StringComparison.OrdinalIgnoreCase) Then
                    mCurrent = oItem.Key
                    Return 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>A property of the item (the current one for an empty ID), or Nothing when it has none.</summary>
        Public Function GetProperty(ByVal sID As String, ByVal sName As String) As Object
            Dim oItem = ItemOf(sID)
            Dim sValue As String = Nothing
            If oItem Is Nothing OrElse Not oItem.TryGetValue(sName, sValue) Then Return Nothing
            Return sValue
        End Function

        Public Sub SetProperty(ByVal sID As String, ByVal sName As String, ByVal oValue As Object, Optional ByVal iFlags As Integer = -1)
            Dim oItem = ItemOf(sID)
            If oItem Is Nothing Then
                If CreateItem(sID) = 0 Then Return
                oItem = ItemOf(sID)
            End If
            If Not String.IsNullOrEmpty(sID) Then mCurrent = sID
            oItem(sName) = If(oValue Is Nothing OrElse IsDBNull(oValue), "", _
                If(TypeOf oValue Is Date, CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), CStr(oValue)))
        End Sub

        ''' <summary>Removes the item, or the message file (a note), of that ID: 1, or 0 when the folder holds neither.</summary>
        Public Function DeleteItem(ByVal sID As String) As Integer
            If mItems Is Nothing Then Return 0
            If mItems.Remove(If(sID, "")) Then Return 1
            Dim sFile As String = ItemFile(If(sID, ""))
            If String.IsNullOrEmpty(sID) OrElse Not File.Exists(sFile) Then Return 0
            File.Delete(sFile)
            MessageStore.RemoveFlags(FolderPath(), sID)
            Return 1
        End Function

        ''' <summary>Writes the folder's items, stamping the current item's modified date: 1 when written.</summary>
        Public Function Save(ByVal iMode As Integer) As Long
            If mItems Is Nothing Then Return 0
            Dim oItem = ItemOf(mCurrent)
            If oItem IsNot Nothing Then
                oItem("ME_MODIFIED_DATE") = Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
                oItem("ME_ITEM_MODIFIEDDATE") = oItem("ME_MODIFIED_DATE")
            End If
            HostStore.WriteIni(ItemsFile(), mItems)
            Return 1
        End Function

        ''' <summary>The items of the folder, by ID.</summary>
        Friend Function Items() As Dictionary(Of String, Dictionary(Of String, String))
            If mItems Is Nothing AndAlso OpenFolder(1) = 0 Then Return New Dictionary(Of String, Dictionary(Of String, String))
            Return mItems
        End Function
    End Class

End Namespace
