' Stand-ins for the servers that the background tasks call, all on 127.0.0.1:
'   8090  the autoprovisioning editor (nginx hands it /NinjaAutoprovEditor/): takes ?reload_license;
'   8091  the master licence server: answers ?timestamp, and refuses every customer (found, not enabled);
'   8092  a primary server: serves ?get_dump from its own database (security_primary) with ExportData;
'   8093  the phone licence sync peer: takes the sent phone row deletions and answers each as taken.
Module Servers
    Sub Main(ByVal args As String())
        HelpersObnorelPublic.SQL2.ConnectionString = If(args.Length > 0, args(0), "Server=127.0.0.1;Port=3306;Database=security_primary;User ID=security;Password=security")
        Dim listener As New Net.HttpListener
        For Each port As Integer In {8090, 8091, 8092, 8093}
            listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        Next
        listener.Start()
        Do
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Dim answer As Byte() = {}
            Try
                Dim body As Byte() = ReadBody(context.Request)
                Select Case context.Request.Url.Port
                    Case 8091
                        If context.Request.HttpMethod = "POST" Then
                            Dim req = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterRequest)(AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.Bytes2Bytes(body), False, "")
                            Dim res As New AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterResponse With {.CustomerGUID = req.CustomerGUID, .CustomerEntryFound = True, .Enabled = False}
                            answer = AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.Bytes2Bytes(HelpersObnorelPublic.Data.SerializeObject(res, False, ""))
                        Else
                            answer = Text.Encoding.UTF8.GetBytes(Now.Ticks.ToString)
                        End If
                    Case 8092
                        If context.Request.Url.Query.Contains("get_dump") Then answer = Queries2.ImportExport.ExportData(True, True, True, True)
                    Case 8093
                        Dim results = HelpersObnorelPublic.Data.DeserializeObject(Of List(Of AutoprovLibs.v2.Structures.Sync.SyncResult))(body, True, "")
                        results.ForEach(Sub(x) x.Success = True)
                        answer = HelpersObnorelPublic.Data.SerializeList(results, True, "")
                End Select
                Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3} bytes", Now, context.Request.HttpMethod, context.Request.Url, answer.Length)
            Catch ex As Exception
                context.Response.StatusCode = 500
                Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3}", Now, context.Request.HttpMethod, context.Request.Url, ex.Message)
            End Try
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function ReadBody(ByVal request As Net.HttpListenerRequest) As Byte()
        Using ms As New IO.MemoryStream
            request.InputStream.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module
