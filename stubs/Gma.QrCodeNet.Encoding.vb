' Stand-in for the QR code library Gma.QrCodeNet.Encoding (not served by the package registry):
' its encoder hands the text on to QRCoder and answers the module matrix.
Imports QRCoder

Namespace Gma.QrCodeNet.Encoding
    Public Enum ErrorCorrectionLevel
        L = 0
        M = 1
        Q = 2
        H = 3
    End Enum

    ''' <summary>The modules of a code, quiet zone included: True is dark.</summary>
    Public Class BitMatrix
        Private ReadOnly mRows As List(Of BitArray)

        Friend Sub New(ByVal oRows As List(Of BitArray))
            mRows = oRows
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return If(mRows.Count = 0, 0, mRows(0).Length)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return mRows.Count
            End Get
        End Property

        Public Function InternalArray(ByVal iX As Integer, ByVal iY As Integer) As Boolean
            Return mRows(iY)(iX)
        End Function
    End Class

    Public Class QrCode
        Public Property Matrix As BitMatrix
    End Class

    Public Class QrEncoder
        Private ReadOnly mLevel As ErrorCorrectionLevel

        Public Sub New(Optional ByVal eLevel As ErrorCorrectionLevel = ErrorCorrectionLevel.M)
            mLevel = eLevel
        End Sub

        Public Function Encode(ByVal sText As String) As QrCode
            Using oGenerator As New QRCodeGenerator
                Dim oData As QRCodeData = oGenerator.CreateQrCode(sText, _
                    CType([Enum].Parse(GetType(QRCodeGenerator.ECCLevel), mLevel.ToString()), QRCodeGenerator.ECCLevel))
                Return New QrCode With {.Matrix = New BitMatrix(oData.ModuleMatrix)}
            End Using
        End Function
    End Class
End Namespace
