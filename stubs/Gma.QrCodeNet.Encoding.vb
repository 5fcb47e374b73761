' Stand-in for the host library Gma.QrCodeNet.Encoding: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace Gma.QrCodeNet.Encoding
    Public Class BitMatrix
        Public ReadOnly Property Height As Integer
            Get
                Throw New NotImplementedException("BitMatrix.Height")
            End Get
        End Property
        Public Function InternalArray(ByVal a0 As Integer, ByVal a1 As Integer) As Boolean
            Throw New NotImplementedException("BitMatrix.InternalArray")
        End Function
        Public ReadOnly Property Width As Integer
            Get
                Throw New NotImplementedException("BitMatrix.Width")
            End Get
        End Property
    End Class

    Public Enum ErrorCorrectionLevel
        M = 0
    End Enum

    Public Class QrCode
        Public ReadOnly Property Matrix As Gma.QrCodeNet.Encoding.BitMatrix
            Get
                Throw New NotImplementedException("QrCode.Matrix")
            End Get
        End Property
    End Class

    Public Class QrEncoder
        Public Sub New()
        End Sub
        Public Sub New(ByVal a0 As Gma.QrCodeNet.Encoding.ErrorCorrectionLevel)
            Throw New NotImplementedException("QrEncoder.New")
        End Sub
        Public Function Encode(ByVal a0 As String) As Gma.QrCodeNet.Encoding.QrCode
            Throw New NotImplementedException("QrEncoder.Encode")
        End Function
    End Class

End Namespace
