' Stand-in for the maker's helper library HelpersObnorelPublic (not available): Crypt (MD5, SHA, AES), only the members the project calls.
Namespace HelpersObnorelPublic.Crypt
    Public Class MD5
        Public Enum MD5Format
            Hex
        End Enum

        Public Shared Function MD5Hash(ByVal text As String, ByVal format As MD5Format) As String
            If text Is Nothing Then text = ""
            Using md As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Return ToHex(md.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        Friend Shared Function ToHex(ByVal bytes As Byte()) As String
            Dim sb As New System.Text.StringBuilder(bytes.Length * 2)
            For Each b As Byte In bytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class SHA
        Public Enum SHALength
            SHA256
        End Enum

        Public Shared Function GenerateSHAString(ByVal text As String, ByVal length As SHALength) As String
            If text Is Nothing Then text = ""
            Using sh As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Return MD5.ToHex(sh.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)))
            End Using
        End Function
    End Class

    Public Class AES
        Public Enum Length
            n256 = 256
        End Enum

        Private _key As Byte()
        Private _iv As Byte()
        Private _mode As System.Security.Cryptography.CipherMode

        Sub New(ByVal key As String, ByVal iv As String, ByVal length As Length, ByVal mode As System.Security.Cryptography.CipherMode, ByVal encoding As System.Text.Encoding)
            _key = Resize(encoding.GetBytes(If(key, "")), CInt(length) \ 8)
            _iv = Resize(encoding.GetBytes(If(iv, "")), 16)
            _mode = mode
        End Sub

        Public Function EncryptData(ByVal data As Byte()) As Byte()
            Using a As System.Security.Cryptography.Aes = Create()
                Using t As System.Security.Cryptography.ICryptoTransform = a.CreateEncryptor()
                    Return t.TransformFinalBlock(data, 0, data.Length)
                End Using
            End Using
        End Function

        Public Function DecryptData(ByVal data As Byte()) As Byte()
            Using a As System.Security.Cryptography.Aes = Create()
                Using t As System.Security.Cryptography.ICryptoTransform = a.CreateDecryptor()
                    Return t.TransformFinalBlock(data, 0, data.Length)
                End Using
            End Using
        End Function

        Private Function Create() As System.Security.Cryptography.Aes
            Dim a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            a.Mode = _mode
            a.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            a.KeySize = _key.Length * 8
            a.Key = _key
            a.IV = _iv
            Return a
        End Function

        Private Shared Function Resize(ByVal b As Byte(), ByVal n As Integer) As Byte()
            Dim r(n - 1) As Byte
            Array.Copy(b, r, Math.Min(b.Length, n))
            Return r
        End Function
    End Class
End Namespace
