Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Decrypts the encrypted settings values and the .ENC test-parameter files: AES-256-CBC with
''' PKCS7 padding under the program's own key and IV (hex below), as openssl enc -aes-256-cbc makes
''' them. A settings value is Base64 text; an .ENC file holds the raw cipher bytes of UTF-8 XML.
''' </summary>
Public Class ClsAesCryptography
    Private Const StrPriKeyHex As String = "a93ba196348d20c2e87bf6256935ea6f1694767a0f919a36cc7a3ddb444043db"
    Private Const StrPriIVHex As String = "149ba8be234d001cf544f2c80a1136c2"

    ''' <summary>The plain text of a Base64 settings value.</summary>
    Public Shared Function FunAES_Decrypt_Str(ByVal StrCipherText As String) As String
        Return FunAES_Decrypt(StrCipherText, False)
    End Function

    ''' <summary>The plain text of the file at StrInput when BlnIsFile is True, else of the Base64 text StrInput.</summary>
    Public Shared Function FunAES_Decrypt(ByVal StrInput As String, ByVal BlnIsFile As Boolean) As String
        Dim BytCipher() As Byte = If(BlnIsFile, File.ReadAllBytes(StrInput), Convert.FromBase64String(StrInput))
        Using ObjAes As Aes = Aes.Create()
            ObjAes.Key = FunPriHexToBytes(StrPriKeyHex)
            ObjAes.IV = FunPriHexToBytes(StrPriIVHex)
            Using ObjDecryptor As ICryptoTransform = ObjAes.CreateDecryptor()
                Return Encoding.UTF8.GetString(ObjDecryptor.TransformFinalBlock(BytCipher, 0, BytCipher.Length))
            End Using
        End Using
    End Function

    Private Shared Function FunPriHexToBytes(ByVal StrHex As String) As Byte()
        Dim BytResult(StrHex.Length \ 2 - 1) As Byte
        For IntLocCnt As Integer = 0 To BytResult.Length - 1
            BytResult(IntLocCnt) = Convert.ToByte(StrHex.Substring(IntLocCnt * 2, 2), 16)
        Next
        Return BytResult
    End Function
End Class
