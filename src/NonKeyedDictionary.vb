''' <summary>Name and value pairs kept in order; a name may repeat (a service's Server, Port and SSL under each protocol).</summary>
Public Class NonKeyedDictionary
    Inherits List(Of KeyValuePair(Of String, String))

    Public Sub New()
    End Sub

    Public Sub New(ByVal oValues As Dictionary(Of String, String))
        MyBase.New(oValues)
    End Sub

    Public Overloads Sub Add(ByVal sName As String, ByVal sValue As String)
        MyBase.Add(New KeyValuePair(Of String, String)(sName, sValue))
    End Sub

    Public ReadOnly Property arrData As List(Of KeyValuePair(Of String, String))
        Get
            Return Me
        End Get
    End Property
End Class

''' <summary>The outcome of a probe of a service: Status 1 when it answered, and what it answered.</summary>
Public Class SocketServiceResult
    Public Status As Integer
    Public ResponseData As String
End Class
