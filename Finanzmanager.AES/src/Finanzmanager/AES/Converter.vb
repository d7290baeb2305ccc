Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Finanzmanager.Contracts.AES

Namespace Finanzmanager.AES
    ''' <summary>
    ''' Encrypts text into Base64 AES ciphertext and back, with the key and IV both derived from the
    ''' master password, so only the same password reverses a result.
    ''' </summary>
    Public Class Converter
        Implements IAES

        ''' <summary>
        ''' Returns the Base64 ciphertext of the UTF-8 text, or an empty string if any step throws;
        ''' since even empty input yields one padded block, an empty result means failure.
        ''' </summary>
        Private Function Verschlüsseln(ByVal Text As String, ByVal MasterPassword As String) As String
            Dim AES As New AesManaged
            Dim Salt() As Byte
            Dim ret As String

            Try
                Salt = Encoding.UTF8.GetBytes("SALT_PLACEHOLDER")

                Dim PasswortKey As New Rfc2898DeriveBytes(MasterPassword, Salt)

                ' Key bytes are taken before IV bytes from the same derivation stream;
                ' Entschlüsseln repeats this order and these lengths, so changing either in one
                ' method breaks decryption.
                AES.Key = PasswortKey.GetBytes(AES.Key.Length)
                AES.IV = PasswortKey.GetBytes(AES.IV.Length)

                Dim ms = New MemoryStream
                Dim cs = New CryptoStream(ms, AES.CreateEncryptor(), CryptoStreamMode.Write)
                Dim byteText() As Byte

                byteText = Encoding.UTF8.GetBytes(Text)
                cs.Write(byteText, 0, byteText.Length)
                ' Closing flushes the final padded block into ms, so ms must be read only
                ' afterwards.
                cs.Close()
                ret = Convert.ToBase64String(ms.ToArray())

                Return ret
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Reverses Verschlüsseln: malformed Base64 or, typically, a wrong password throws inside
        ''' Try and yields an empty string, while exceptions from key setup above Try reach the
        ''' caller.
        ''' </summary>
        Private Function Entschlüsseln(ByVal Text As String, ByVal MasterPassword As String) As String
            Dim AES As New AesManaged
            Dim Salt() As Byte
            Dim ret As String

            Salt = Encoding.UTF8.GetBytes("SALT_PLACEHOLDER")

            Dim PasswortKey As New Rfc2898DeriveBytes(MasterPassword, Salt)

            AES.Key = PasswortKey.GetBytes(AES.Key.Length)
            AES.IV = PasswortKey.GetBytes(AES.IV.Length)

            Dim ms As New MemoryStream
            Dim cs = New CryptoStream(ms, AES.CreateDecryptor(), CryptoStreamMode.Write)

            Try
                Dim byteText() As Byte = Convert.FromBase64String(Text)

                cs.Write(byteText, 0, byteText.Length)
                cs.Close()
                ret = Encoding.UTF8.GetString(ms.ToArray())

                Return ret
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Function ConvertAESToString(ByVal AESString As String, ByVal MasterPassword As String) As String Implements Finanzmanager.Contracts.AES.IAES.ConvertAESToString
            Return Entschlüsseln(AESString, MasterPassword)
        End Function

        Public Function ConvertStringToAES(ByVal Text As String, ByVal MasterPassword As String) As String Implements Finanzmanager.Contracts.AES.IAES.ConvertStringToAES
            Return Verschlüsseln(Text, MasterPassword)
        End Function
    End Class
End Namespace
