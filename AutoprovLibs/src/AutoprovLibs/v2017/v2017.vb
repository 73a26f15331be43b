Namespace AutoprovLibs.v2017

    Namespace Cloud
        ''' <summary>
        ''' The encryption of the master licence check's messages: AES-256 CBC, with the key and IV
        ''' taken from the SHA-256 of the secret, as svc.aspx takes its own.
        ''' </summary>
        Public Class AESCrypto
            ''' <summary>
            ''' Builds a new AES object on each call from the same secret, so Encryption and
            ''' Decryption always use matching key and IV.
            ''' </summary>
            Private Shared Function GetAES() As HelpersObnorelPublic.Crypt.AES
                Dim sha As String = HelpersObnorelPublic.Crypt.SHA.GenerateSHAString("YOUR_TOKEN_SECRET", HelpersObnorelPublic.Crypt.SHA.SHALength.SHA256)
                ' The key is the digest string's first 32 characters. The IV is 16 characters from
                ' index 31, i.e. indexes 31 to 46, so key and IV share the character at index 31.
                Return New HelpersObnorelPublic.Crypt.AES(sha.Substring(0, 32), sha.Substring(31, 16), HelpersObnorelPublic.Crypt.AES.Length.n256, Security.Cryptography.CipherMode.CBC, Text.Encoding.UTF8)
            End Function

            Public Class Encryption
                Public Shared Function Bytes2Bytes(ByVal data As Byte()) As Byte()
                    ' Anything encrypted here is read back only by Decryption.Bytes2Bytes, which
                    ' derives the same key and IV.
                    Return GetAES().EncryptData(data)
                End Function
            End Class

            Public Class Decryption
                Public Shared Function Bytes2Bytes(ByVal data As Byte()) As Byte()
                    Return GetAES().DecryptData(data)
                End Function
            End Class
        End Class
    End Namespace

    Namespace Structures
        Public Class MasterXLicenseCheck
            Public Class MasterRequest
                ''' <summary>
                ''' The customer GUID asked about. MasterResponse echoes it with whether an entry
                ''' exists and whether it is enabled.
                ''' </summary>
                Public CustomerGUID As String
            End Class

            Public Class MasterResponse
                Public CustomerGUID As String
                Public CustomerEntryFound As Boolean
                Public Enabled As Boolean
            End Class
        End Class
    End Namespace

End Namespace
