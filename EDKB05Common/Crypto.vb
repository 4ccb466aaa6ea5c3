''' <summary>
''' Shifts each character code by a character of a built-in password: EncryptText adds it,
''' DecryptText subtracts it, and And 255 wraps the result into 0–255. The password is upper-cased
''' first, and position i uses password character (i Mod length) + 1. With a length of 4, text
''' characters 1, 2, 3 and 4 use password characters 2, 3, 4 and 1. An empty password returns the
''' text unchanged. Decryption restores only text whose characters have single-byte codes. The
''' shared constructor registers code pages before either method runs.
''' </summary>
Public Class Crypto

#Region "Declarations"
  Private Const CRYPTO_PASSWORD As String = "CRYPTO_PASSWORD_PLACEHOLDER"
#End Region

#Region "Constructor"
  ' Chr and Asc of codes above 127 use the ANSI code page, which this runtime has only
  ' once the code-page provider is registered.
  Shared Sub New()
    System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
  End Sub
#End Region

#Region "Encrypt text string"
  Public Shared Function EncryptText(ByVal strText As String) As String
    Dim lngTemp As Integer
    Dim lngCounter As Integer
    Dim strTemp As String = ""
    Dim strPassword As String
    strPassword = CRYPTO_PASSWORD
    strPassword = UCase(strPassword)
    If Len(strPassword) Then
      For lngCounter = 1 To Len(strText)
        lngTemp = Asc(Mid(strText, lngCounter, 1))
        lngTemp = lngTemp + Asc(Mid(strPassword, _
        (lngCounter Mod Len(strPassword)) + 1, 1))
        strTemp = strTemp & Chr(lngTemp And 255)
      Next
    Else
      strTemp = strText
    End If
    EncryptText = strTemp
  End Function
#End Region

#Region "Decrypt text string"
  Public Shared Function DecryptText(ByVal strText As String) As String
    Dim lngTemp As Integer
    Dim lngCounter As Integer
    Dim strTemp As String = ""
    Dim strPassword As String
    strPassword = CRYPTO_PASSWORD
    strPassword = UCase(strPassword)
    If Len(strPassword) Then
      For lngCounter = 1 To Len(strText)
        lngTemp = Asc(Mid(strText, lngCounter, 1))
        lngTemp = lngTemp - Asc(Mid(strPassword, _
        (lngCounter Mod Len(strPassword)) + 1, 1))
        strTemp = strTemp & Chr(lngTemp And 255)
      Next
    Else
      strTemp = strText
    End If
    DecryptText = strTemp
  End Function
#End Region

End Class
