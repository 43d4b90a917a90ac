' Stand-in for the outside crypto library AutoprovLibs.v2017.Cloud.AESCrypto, which can't be had:
' AES from System.Security.Cryptography under this stand-in's own key, a fresh IV per block,
' Base64 text of IV and cipher text.
Imports System.Security.Cryptography

Namespace AutoprovLibs.v2017.Cloud

    Public Class AESCrypto

        Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes("stand-in key of the AESCrypto stub"))

        Public Class Encryption
            Public Shared Function Bytes2String(ByVal bytes As Byte()) As String
                Using aes As Aes = Aes.Create()
                    aes.Key = Key
                    aes.GenerateIV()
                    Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)
                    Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
                End Using
            End Function
        End Class

        Public Class Decryption
            Public Shared Function String2String(ByVal text As String) As String
                Dim data As Byte() = Convert.FromBase64String(text)
                Using aes As Aes = Aes.Create()
                    aes.Key = Key
                    aes.IV = data.Take(16).ToArray()
                    Dim plain As Byte() = aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16)
                    Return System.Text.Encoding.UTF8.GetString(plain)
                End Using
            End Function
        End Class

    End Class

End Namespace
