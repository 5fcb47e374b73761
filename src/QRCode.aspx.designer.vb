Option Strict On
Option Explicit On

Partial Public Class QRCode
End Class
