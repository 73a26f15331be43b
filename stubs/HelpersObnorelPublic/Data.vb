' Stand-in for the maker's helper library HelpersObnorelPublic (not available): Data, only the members the project calls.
' Format: XmlSerializer (UTF-8) bytes, then GZip when compress, then AES-256-CBC when a password is given.
Namespace HelpersObnorelPublic
    Public Class Data
        Public Shared Function SerializeObject(Of T)(ByVal obj As T, ByVal compress As Boolean, ByVal password As String) As Byte()
            Dim bytes As Byte()
            Using ms As New System.IO.MemoryStream()
                Using w As New System.IO.StreamWriter(ms, New System.Text.UTF8Encoding(False))
                    Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(T))
                    ser.Serialize(w, obj)
                End Using
                bytes = ms.ToArray()
            End Using
            Return Pack(bytes, compress, password)
        End Function

        Public Shared Function SerializeList(Of T)(ByVal list As List(Of T), ByVal compress As Boolean, ByVal password As String) As Byte()
            Return SerializeObject(Of List(Of T))(list, compress, password)
        End Function

        Public Shared Function DeserializeObject(Of T)(ByVal data As Byte(), ByVal compress As Boolean, ByVal password As String) As T
            Dim bytes As Byte() = Unpack(data, compress, password)
            Using ms As New System.IO.MemoryStream(bytes)
                Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(T))
                Return CType(ser.Deserialize(ms), T)
            End Using
        End Function

        Public Shared Function DeserializeDataset(ByVal data As Byte(), ByVal compress As Boolean, ByVal password As String) As DataSet
            Dim bytes As Byte() = Unpack(data, compress, password)
            Dim ds As New DataSet()
            Using ms As New System.IO.MemoryStream(bytes)
                ds.ReadXml(ms, XmlReadMode.ReadSchema)
            End Using
            Return ds
        End Function

        Public Shared Function GenericToXML(Of T)(ByVal obj As T, ByVal rootName As String) As String
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(T), New System.Xml.Serialization.XmlRootAttribute(rootName))
            Using sw As New System.IO.StringWriter()
                ser.Serialize(sw, obj)
                Return sw.ToString()
            End Using
        End Function

        Private Shared Function Pack(ByVal bytes As Byte(), ByVal compress As Boolean, ByVal password As String) As Byte()
            If compress Then
                Using ms As New System.IO.MemoryStream()
                    Using gz As New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Compress)
                        gz.Write(bytes, 0, bytes.Length)
                    End Using
                    bytes = ms.ToArray()
                End Using
            End If
            If Not String.IsNullOrEmpty(password) Then bytes = AesCbc(bytes, password, True)
            Return bytes
        End Function

        Private Shared Function Unpack(ByVal bytes As Byte(), ByVal compress As Boolean, ByVal password As String) As Byte()
            If Not String.IsNullOrEmpty(password) Then bytes = AesCbc(bytes, password, False)
            If compress Then
                Using src As New System.IO.MemoryStream(bytes)
                    Using gz As New System.IO.Compression.GZipStream(src, System.IO.Compression.CompressionMode.Decompress)
                        Using dst As New System.IO.MemoryStream()
                            gz.CopyTo(dst)
                            bytes = dst.ToArray()
                        End Using
                    End Using
                End Using
            End If
            Return bytes
        End Function

        ' AES-256-CBC, PKCS7; key = SHA-256 of the UTF-8 password, IV = MD5 of it (16 bytes).
        Friend Shared Function AesCbc(ByVal bytes As Byte(), ByVal password As String, ByVal encrypt As Boolean) As Byte()
            Dim pw As Byte() = System.Text.Encoding.UTF8.GetBytes(password)
            Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                a.Mode = System.Security.Cryptography.CipherMode.CBC
                a.Padding = System.Security.Cryptography.PaddingMode.PKCS7
                a.KeySize = 256
                Using sh As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                    a.Key = sh.ComputeHash(pw)
                End Using
                Using md As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                    a.IV = md.ComputeHash(pw)
                End Using
                Using t As System.Security.Cryptography.ICryptoTransform = If(encrypt, a.CreateEncryptor(), a.CreateDecryptor())
                    Return t.TransformFinalBlock(bytes, 0, bytes.Length)
                End Using
            End Using
        End Function
    End Class
End Namespace
