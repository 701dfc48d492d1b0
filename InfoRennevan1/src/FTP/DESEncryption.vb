Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace FTP
    ''' <summary>
    ''' Encrypts strings to Base64 text with DES and decrypts such text back, using a key made from
    ''' the first eight UTF-8 bytes of a shared field. Both methods derive the key the same way and
    ''' use ECB mode, so DecryptString reverses EncryptString; null or empty input returns an empty
    ''' string.
    ''' </summary>
    Public Class DESEncryption
        Private Shared ReadOnly _key As String = "YOUR_DES_KEY_PLACEHOLDER"

        ' Encrypt the plain-text string using the DES algorithm.
        Public Shared Function EncryptString(plainText As String) As String
            If plainText Is Nothing OrElse plainText.Length <= 0 Then
                Return ""
            End If

            Using des As DES = DES.Create()
                ' DES takes an 8-byte key, so Take(8) drops any further bytes; a shorter key is
                ' rejected when assigned.
                des.Key = Encoding.UTF8.GetBytes(_key).Take(8).ToArray()
                des.Mode = CipherMode.ECB

                Dim encryptor As ICryptoTransform = des.CreateEncryptor()

                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                        Using sw As New StreamWriter(cs)
                            sw.Write(plainText)
                        End Using

                        ' The StreamWriter's End Using runs first, flushing the CryptoStream so
                        ' its final padded block reaches ms before it is read.
                        Return Convert.ToBase64String(ms.ToArray())
                    End Using
                End Using
            End Using
        End Function

        ' Decrypts a Base64-encoded ciphertext string using the DES algorithm.
        Public Shared Function DecryptString(cipherText As String) As String
            If String.IsNullOrEmpty(cipherText) Then Return ""

            Dim key As Byte() = Encoding.UTF8.GetBytes(_key).Take(8).ToArray()

            ' Text that is not valid Base64 throws here, and nothing in this method catches it.
            Dim cipher As Byte() = Convert.FromBase64String(cipherText)

            Using des As DES = DES.Create()
                des.Key = key
                des.Mode = CipherMode.ECB
                Dim decryptor As ICryptoTransform = des.CreateDecryptor()

                Using ms As New MemoryStream(cipher)
                    Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                        Using sr As New StreamReader(cs)
                            ' StreamReader's default UTF-8 decoding matches the StreamWriter's
                            ' default encoding used when encrypting.
                            Return sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
