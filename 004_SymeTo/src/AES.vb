Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Encrypts and decrypts UTF-8 strings with Rijndael, keyed from a passphrase.
''' </summary>
Public Class AES

    ''' <summary>
    ''' Fixed IV shared by every instance and by both transforms.
    ''' </summary>
    Private Shared iv() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private rijndaelDecryptor As ICryptoTransform
    Private encryptor As ICryptoTransform

    Public Sub New(ByVal passphrase As String)
        ' An MD5 digest is always 16 bytes, giving a 128-bit key for any passphrase.
        Dim secretKey() As Byte = encodeDigest(passphrase)
        Dim rijndael As New RijndaelManaged
        rijndaelDecryptor = rijndael.CreateDecryptor(secretKey, iv)
        encryptor = rijndael.CreateEncryptor(secretKey, iv)
    End Sub

    Public Function Decrypt(ByVal encryptedData() As Byte) As String
        ' Decrypts the whole buffer in one call and removes the padding Encrypt added.
        Dim decryptedData() As Byte = rijndaelDecryptor.TransformFinalBlock(encryptedData, 0, encryptedData.Length)

        Return Encoding.UTF8.GetString(decryptedData, 0, decryptedData.Length)
    End Function

    Public Function DecryptFromBase64(ByVal encryptedBase64 As String) As String
        ' Expects Base64 text of Encrypt's output.
        Return Decrypt(Convert.FromBase64String(encryptedBase64))
    End Function

    Private Function encodeDigest(ByVal text As String) As Byte()
        Dim encoder As New MD5CryptoServiceProvider
        Dim encodedBytes() As Byte = Encoding.UTF8.GetBytes(text)
        Return encoder.ComputeHash(encodedBytes)
    End Function

    Public Function Encrypt(ByVal data As String) As Byte()
        Dim decryptedBytes() As Byte = Encoding.UTF8.GetBytes(data)
        ' Default PKCS7 padding rounds up to whole 16-byte blocks: 5 bytes give 16, and 16 bytes
        ' give 32.
        Return encryptor.TransformFinalBlock(decryptedBytes, 0, decryptedBytes.Length)
    End Function

End Class
