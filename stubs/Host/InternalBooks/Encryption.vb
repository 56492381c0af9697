' Stands in for the host's encryption (PROCNASA CLS_Encryption): no decryption is available, so an encrypted text stays unread.
Namespace LORVAVEX.PROCNASA.BusinessLayer

    Public Class CLS_Encryption
        ''' <summary>Always throws: the stand-in decodes nothing.</summary>
        Public Shared Function AES256_Decrypt(Text As String) As String
            Throw New NotSupportedException("AES256_Decrypt: not available in the stand-in; the encrypted text stays unread.")
        End Function
    End Class

End Namespace
