Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Gma.QrCodeNet.Encoding

''' <summary>
''' Page that answers with a JPEG QR code for an otpauth TOTP URI built from the Key and Description
''' request values and scaled to Size pixels square.
''' </summary>
Public Class QRCode
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each QR module becomes exactly one pixel at error-correction level M, so the image is tiny
    ''' until ResizeGraphic scales it up.
    ''' </summary>
    Public Function GenerateQRCode(ByVal sValue As String, ByVal DarkColor As Color, ByVal LightColor As Color) As Bitmap
        Dim encoder As QrEncoder = New QrEncoder(ErrorCorrectionLevel.M)
        Dim qrResult As Gma.QrCodeNet.Encoding.QrCode = encoder.Encode(sValue)

        Dim newBmp As Bitmap = New Bitmap(qrResult.Matrix.Width, qrResult.Matrix.Height)
        ' A new bitmap has the screen's 96 dpi on Windows; Mono's libgdiplus leaves 0, which ResizeGraphic cannot copy.
        newBmp.SetResolution(96, 96)

        For X As Integer = 0 To qrResult.Matrix.Width - 1
            For Y As Integer = 0 To qrResult.Matrix.Height - 1
                If qrResult.Matrix.InternalArray(X, Y) Then
                    newBmp.SetPixel(X, Y, DarkColor)
                Else
                    newBmp.SetPixel(X, Y, LightColor)
                End If
            Next
        Next

        Return newBmp
    End Function

    ''' <summary>
    ''' Height comes before width in the parameters. A zero in either one resets both, so (0, 200)
    ''' gives 115×115.
    ''' </summary>
    Public Shared Function ResizeGraphic(ByVal image As System.Drawing.Image, _
                                        ByVal height As Integer, _
                                        ByVal width As Integer) As System.Drawing.Bitmap

        If width = 0 Or height = 0 Then
            width = 115
            height = 115
        End If

        Dim rectangle As New System.Drawing.Rectangle(0, 0, width, height)
        Dim bmp As New System.Drawing.Bitmap(width, height)
        ' The target copies the source's resolution so DrawImage maps pixels one to one without
        ' DPI rescaling.
        bmp.SetResolution(image.HorizontalResolution, image.VerticalResolution)

        Using graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
            ' SourceCopy writes the scaled pixels over the target without blending them with its
            ' existing contents.
            graphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.AssumeLinear
            graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Default
            graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None
            graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.None

            Using attributes As New Imaging.ImageAttributes()
                ' TileFlipXY mirrors edge pixels when interpolation samples beyond the source
                ' bounds, which avoids a faded border on the scaled image.
                attributes.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY)
                graphics.DrawImage(image, rectangle, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using

        Return bmp
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sKey As String = SessionValidation.ParseArgument(Request("Key"), , , True)
        Dim sDescription As String = SessionValidation.ParseArgument(Request("Description"), , , True)
        Dim iSize As Integer = 0

        ' A missing or non-numeric Size falls back to 115. A parsed 0 also ends as 115 inside
        ' ResizeGraphic.
        If Not Integer.TryParse(Request("Size"), iSize) Then
            iSize = 115
        End If

        Dim sQRUrl As String = "otpauth://totp/" & sDescription & "?secret=" & sKey
        Using serverKey As Bitmap = GenerateQRCode(sQRUrl, Color.Black, Color.White)
            Using templateGraphic As System.Drawing.Image = ResizeGraphic(serverKey, iSize, iSize)

                ' The JPEG is written straight to the response output stream, and both bitmaps are
                ' disposed when the Using blocks end.
                templateGraphic.Save(Context.Response.OutputStream, Imaging.ImageFormat.Jpeg)
            End Using
        End Using
    End Sub

End Class
