' Stands in for ThoughtWorks.QRCode (QRCodeEncoder), which NuGet does not serve: the called members, handing on to the package QRCoder.
Imports System.Drawing
Imports QRCoder

Namespace ThoughtWorks.QRCode.Codec
    Public Class QRCodeEncoder
        Public Enum ENCODE_MODE
            ALPHA_NUMERIC
            NUMERIC
            [BYTE]
        End Enum

        Public Enum ERROR_CORRECTION
            L
            M
            Q
            H
        End Enum

        Public Property QRCodeEncodeMode As ENCODE_MODE = ENCODE_MODE.BYTE
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION = ERROR_CORRECTION.M
        ''' <summary>0 lets the encoder choose the symbol size.</summary>
        Public Property QRCodeVersion As Integer = 7
        ''' <summary>Pixels per module.</summary>
        Public Property QRCodeScale As Integer = 4

        ''' <summary>The QR symbol of Content (its bytes in Encoding when that is UTF-8) as a black-on-white bitmap.</summary>
        Public Function Encode(Content As String, Encoding As System.Text.Encoding) As Bitmap
            Dim ecc As QRCodeGenerator.ECCLevel = CType([Enum].Parse(GetType(QRCodeGenerator.ECCLevel), QRCodeErrorCorrect.ToString), QRCodeGenerator.ECCLevel)
            Using gen As New QRCodeGenerator, data As QRCodeData = gen.CreateQrCode(Content, ecc, Encoding Is System.Text.Encoding.UTF8, False, QRCodeGenerator.EciMode.Default, If(QRCodeVersion > 0, QRCodeVersion, -1)),
                  qr As New Global.QRCoder.QRCode(data)
                Return qr.GetGraphic(QRCodeScale)
            End Using
        End Function
    End Class
End Namespace
