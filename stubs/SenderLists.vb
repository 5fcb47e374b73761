' Stand-in for the host's allow and block lists (CylaTia.Administration MailboxWhitelist,
' MailboxBlacklist): a mailbox's addresses and domains are the names of its section
' ("W|postoffice/mailbox" or "B|...") in the store's SenderLists.ini. Checking arriving mail
' against them is the host's and is not done here.
Imports System.Data
Imports CylaTia.HostStandIn

Namespace CylaTia.Administration

    Public MustInherit Class MailboxSenderList
        Public Property Account As String = ""
        Public Property User As String = ""
        Public Property Mode As Integer
        Public Property Value As String = ""

        Protected MustOverride ReadOnly Property Kind As String

        Private Function Section() As String
            Return Kind & "|" & Account & "/" & User
        End Function

        Protected Function Contains(ByVal sValue As String) As Boolean
            Dim oSection = HostStore.GetSection("SenderLists.ini", Section())
            Return oSection IsNot Nothing AndAlso oSection.ContainsKey(sValue)
        End Function

        ''' <summary>Adds Value: 1, or 0 when it is empty or listed already.</summary>
        Public Function Add() As Long
            If String.IsNullOrWhiteSpace(Value) OrElse Value.Contains("=") OrElse Contains(Value.Trim()) Then Return 0
            HostStore.SetValue("SenderLists.ini", Section(), Value.Trim(), "1")
            Return 1
        End Function

        ''' <summary>Replaces Value by the new one: 1, or 0 when Value is not listed or the new one is empty or listed.</summary>
        Public Function Edit(ByVal sNewValue As String) As Long
            If Not Contains(If(Value, "").Trim()) OrElse String.IsNullOrWhiteSpace(sNewValue) OrElse sNewValue.Contains("=") OrElse _
                Contains(sNewValue.Trim()) Then Return 0
            HostStore.SetValue("SenderLists.ini", Section(), Value.Trim(), Nothing)
            HostStore.SetValue("SenderLists.ini", Section(), sNewValue.Trim(), "1")
            Return 1
        End Function

        ''' <summary>Removes Value: 1, or 0 when it is not listed.</summary>
        Public Function Delete() As Long
            If Not Contains(If(Value, "").Trim()) Then Return 0
            HostStore.SetValue("SenderLists.ini", Section(), Value.Trim(), Nothing)
            Return 1
        End Function

        ''' <summary>The listed values, a row each in the column Value.</summary>
        Public Function ListItems() As DataTable
            Dim oTable As New DataTable("Items")
            oTable.Columns.Add("Value", GetType(String))
            Dim oSection = HostStore.GetSection("SenderLists.ini", Section())
            If oSection IsNot Nothing Then
                Dim aValues As New List(Of String)(oSection.Keys)
                aValues.Sort(StringComparer.OrdinalIgnoreCase)
                For Each sValue As String In aValues
                    oTable.Rows.Add(sValue)
                Next
            End If
            Return oTable
        End Function
    End Class

    Public Class MailboxWhitelist
        Inherits MailboxSenderList
        Protected Overrides ReadOnly Property Kind As String = "W"
    End Class

    Public Class MailboxBlacklist
        Inherits MailboxSenderList
        Protected Overrides ReadOnly Property Kind As String = "B"
    End Class

End Namespace
