' Stand-in for the host's device records (CylaTia.Administration EAS and SyncML): a mailbox's
' devices are the folders MailConfig/ActiveSync/<postoffice>/<mailbox>/<device id> (and
' MailConfig/SyncML/...) of the store, each with its name and description in device.ini and its
' synchronisation cache in the other files. The sync servers themselves are the host's.
Imports System.Data
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public MustInherit Class DeviceRecords
        Public Property Postoffice As String = ""
        Public Property MailboxName As String = ""
        Public Property DeviceID As String = ""

        Protected MustOverride ReadOnly Property Service As String

        Private Function MailboxFolder() As String
            Return HostStore.StorePath("MailConfig", Service, Postoffice, MailboxName)
        End Function

        ''' <summary>The mailbox's devices (DEVICE, DISPLAY, DESCRIPTION) whose id contains the filter.</summary>
        Public Function ListDevices(ByVal sFilter As String) As DataView
            Dim oTable As New DataTable("Devices")
            For Each sColumn As String In {"DEVICE", "DISPLAY", "DESCRIPTION"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            If IO.Directory.Exists(MailboxFolder()) Then
                Dim aFolders As String() = IO.Directory.GetDirectories(MailboxFolder())
                Array.Sort(aFolders)
                For Each sFolder As String In aFolders
                    Dim sID As String = Path.GetFileName(sFolder)
                    If Not String.IsNullOrEmpty(sFilter) AndAlso sID.IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                    Dim sIni As String = Path.Combine(sFolder, "device.ini").Substring(HostStore.Root().Length)
                    oTable.Rows.Add(sID, HostStore.GetValue(sIni, "Device", "Display", sID), HostStore.GetValue(sIni, "Device", "Description", ""))
                Next
            End If
            Return New DataView(oTable)
        End Function

        ''' <summary>Clears the device's synchronisation cache (its files other than device.ini): 1 when the device is there.</summary>
        Protected Function ClearCache() As Integer
            Dim sFolder As String = Path.Combine(MailboxFolder(), Path.GetFileName(If(DeviceID, "").Replace("\"c, "/"c)))
            If String.IsNullOrEmpty(DeviceID) OrElse Not IO.Directory.Exists(sFolder) Then Return 0
            For Each sFile As String In IO.Directory.GetFiles(sFolder)
                If Not Path.GetFileName(sFile).Equals("device.ini", StringComparison.OrdinalIgnoreCase) Then File.Delete(sFile)
            Next
            Return 1
        End Function
    End Class

    Public Class EAS
        Inherits DeviceRecords
        Protected Overrides ReadOnly Property Service As String = "ActiveSync"

        Public Function DeleteDeviceCache() As Integer
            Return ClearCache()
        End Function
    End Class

    Public Class SyncML
        Inherits DeviceRecords
        Protected Overrides ReadOnly Property Service As String = "SyncML"

        Public Function DeleteCache() As Integer
            Return ClearCache()
        End Function
    End Class

End Namespace
