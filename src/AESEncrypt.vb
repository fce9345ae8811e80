Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the downloaded VFPData XML for the calling program: GZip, then AES-256 (CBC, PKCS7)
''' under the key the calling program shares, returned as Base64 of the IV followed by the ciphertext.
''' </summary>
Public Class AESEncrypt

    Private Const AESKey As String = "NewSyncMechanism-AESZEncrypt-Key"

    Public Function AESZEncrypt(ByVal inString As String) As String
        Dim compressed As New MemoryStream
        Using zipStream As New GZipStream(compressed, CompressionMode.Compress)
            Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(inString)
            zipStream.Write(plainBytes, 0, plainBytes.Length)
        End Using

        Using aesAlgorithm As Aes = Aes.Create()
            aesAlgorithm.KeySize = 256
            aesAlgorithm.Mode = CipherMode.CBC
            aesAlgorithm.Padding = PaddingMode.PKCS7
            aesAlgorithm.Key = Encoding.ASCII.GetBytes(AESKey)
            aesAlgorithm.GenerateIV()
            Dim output As New MemoryStream
            output.Write(aesAlgorithm.IV, 0, aesAlgorithm.IV.Length)
            Using cryptoStream As New CryptoStream(output, aesAlgorithm.CreateEncryptor(), CryptoStreamMode.Write)
                Dim zipped As Byte() = compressed.ToArray()
                cryptoStream.Write(zipped, 0, zipped.Length)
            End Using
            Return Convert.ToBase64String(output.ToArray())
        End Using
    End Function

End Class
