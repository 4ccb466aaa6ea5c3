' Stand-in for the ZpCryptography library, which can't be had here: DsnCrypto.Decrypt only.
' A line is encrypted with AES-256-CBC (PKCS7 padding, an IV of 16 zero bytes, the SHA-256
' hash of the password's UTF-8 bytes as key) and written as one line of Base64, e.g.:
'   printf '%s' "$DSN" | openssl enc -aes-256-cbc -base64 -A \
'     -iv 00000000000000000000000000000000 -K "$(printf '%s' "$PASSWORD" | sha256sum | cut -c1-64)"
Imports System.Security.Cryptography

Namespace ZpCryptography

    Public Class DsnCrypto
        Public Shared Function Decrypt(ByVal text As String, ByVal password As String) As String
            Using cipher As Aes = Aes.Create()
                cipher.Key = SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(password))
                Return System.Text.Encoding.UTF8.GetString(cipher.DecryptCbc(Convert.FromBase64String(text), New Byte(15) {}))
            End Using
        End Function
    End Class

End Namespace
