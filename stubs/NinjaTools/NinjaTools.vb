' Stand-in for the NinjaTools COM crypto and buffer component (no COM on Mono).
Namespace NinjaTools
    Public Enum BufferCryptType
        AES_CTR
    End Enum

    Public Interface INinjaComTools
        Function CreateBufferBase64(ByVal templateFile As String, ByVal params As String, ByRef paramsWritten As Integer, ByVal salt As String) As String
    End Interface

    Public Class NinjaComTools
        Implements INinjaComTools

        Public Function EncryptString(ByVal plainStr As String, ByVal saltKey As String) As String
            If plainStr Is Nothing Then Return ""
            Dim enc As Byte() = HelpersObnorelPublic.Data.AesCbc(System.Text.Encoding.UTF8.GetBytes(plainStr), If(saltKey, ""), True)
            Return Convert.ToBase64String(enc)
        End Function

        Public Function DecryptString(ByVal encryptedStr As String, ByVal saltKey As String) As String
            Try
                If String.IsNullOrEmpty(encryptedStr) Then Return ""
                Dim dec As Byte() = HelpersObnorelPublic.Data.AesCbc(Convert.FromBase64String(encryptedStr), If(saltKey, ""), False)
                Return System.Text.Encoding.UTF8.GetString(dec)
            Catch
                Return ""
            End Try
        End Function

        Public Sub EncryptBuffer(ByVal inBuff As Byte(), ByVal outBuff As Byte(), ByVal salt As String, ByVal cryptType As BufferCryptType)
            Dim key As Byte()
            Using sh As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                key = sh.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(salt, "")))
            End Using
            Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                a.Mode = System.Security.Cryptography.CipherMode.ECB
                a.Padding = System.Security.Cryptography.PaddingMode.None
                a.KeySize = 256
                a.Key = key
                Using t As System.Security.Cryptography.ICryptoTransform = a.CreateEncryptor()
                    Dim counter(15) As Byte
                    Dim stream(15) As Byte
                    For pos As Integer = 0 To inBuff.Length - 1 Step 16
                        t.TransformBlock(counter, 0, 16, stream, 0)
                        For i As Integer = 0 To Math.Min(16, inBuff.Length - pos) - 1
                            outBuff(pos + i) = inBuff(pos + i) Xor stream(i)
                        Next
                        ' big-endian increment of the counter block
                        For j As Integer = 15 To 0 Step -1
                            counter(j) = CByte((counter(j) + 1) And &HFF)
                            If counter(j) <> 0 Then Exit For
                        Next
                    Next
                End Using
            End Using
        End Sub

        Public Sub DecryptBuffer(ByVal inBuff As Byte(), ByVal outBuff As Byte(), ByVal salt As String, ByVal cryptType As BufferCryptType)
            EncryptBuffer(inBuff, outBuff, salt, cryptType)
        End Sub

        Public Function CreateBufferBase64(ByVal templateFile As String, ByVal params As String, ByRef paramsWritten As Integer, ByVal salt As String) As String Implements INinjaComTools.CreateBufferBase64
            Dim text As String = System.IO.File.ReadAllText(templateFile)
            Dim lines As New List(Of String)(text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf))
            paramsWritten = 0
            For Each p As String In If(params, "").Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                If p = "" Then Continue For
                Dim eq As Integer = p.IndexOf("="c)
                Dim path As String = If(eq >= 0, p.Substring(0, eq), p)
                Dim value As String = If(eq >= 0, p.Substring(eq + 1), "")
                Dim line As String = path & "=" & value
                Dim idx As Integer = lines.FindIndex(Function(l) l.StartsWith(path & "=", StringComparison.Ordinal))
                If idx >= 0 Then
                    lines(idx) = line
                ElseIf lines.Count > 0 AndAlso lines(lines.Count - 1) = "" Then
                    lines.Insert(lines.Count - 1, line)
                Else
                    lines.Add(line)
                End If
                paramsWritten += 1
            Next
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines.ToArray()))
            If salt <> "" Then
                Dim outBuff(data.Length - 1) As Byte
                EncryptBuffer(data, outBuff, salt, BufferCryptType.AES_CTR)
                data = outBuff
            End If
            Return Convert.ToBase64String(data)
        End Function
    End Class
End Namespace
