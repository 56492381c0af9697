' Stands in for the host's image helper (PROCNASA.BusinessLayer CLS_Image).
Imports System.Drawing

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Image
        ''' <summary>The image's bytes in the given file format.</summary>
        Public Shared Function ConvertImageToByteArray(Image As Image, Format As Imaging.ImageFormat) As Byte()
            Using ms As New IO.MemoryStream
                Image.Save(ms, Format)
                Return ms.ToArray
            End Using
        End Function
    End Class
End Namespace
