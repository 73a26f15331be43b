' Stand-in for the maker's helper library HelpersObnorelPublic (not available): HTTP, only the members the project calls.
Namespace HelpersObnorelPublic
    Public Class HTTP
        Public Enum ResponseType
            Attachment
            HttpHeader
        End Enum

        Public Shared Sub ResponseBYTE(ByVal data As Byte(), ByVal fileName As String, ByVal type As ResponseType, ByVal encoding As System.Text.Encoding, ByVal endResponse As Boolean)
            Dim r As System.Web.HttpResponse = System.Web.HttpContext.Current.Response
            r.Clear()
            r.ContentType = "application/octet-stream"
            If type = ResponseType.Attachment Then
                r.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            Else
                r.AddHeader("Content-Disposition", "inline; filename=" & fileName)
            End If
            If encoding IsNot Nothing Then r.ContentEncoding = encoding
            If data IsNot Nothing Then r.BinaryWrite(data)
            If endResponse Then r.End()
        End Sub

        Public Shared Function ReadFromURL(ByRef statusCode As System.Net.HttpStatusCode, ByVal url As String, ByVal timeoutSeconds As Integer) As String
            Try
                Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
                req.Method = "GET"
                req.Timeout = timeoutSeconds * 1000
                Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
                    statusCode = resp.StatusCode
                    Return System.Text.Encoding.UTF8.GetString(ReadAll(resp))
                End Using
            Catch ex As Exception
                statusCode = StatusOf(ex)
                Return ""
            End Try
        End Function

        Public Shared Function RequestPostFromURL(ByVal url As String, ByVal data As Byte(), ByVal timeoutSeconds As Integer, ByRef response As Byte(), ByRef statusCode As System.Net.HttpStatusCode, ByRef ex As Exception) As Boolean
            Try
                Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
                req.Method = "POST"
                req.Timeout = timeoutSeconds * 1000
                req.ContentType = "application/octet-stream"
                If data Is Nothing Then data = New Byte() {}
                req.ContentLength = data.Length
                Using s As System.IO.Stream = req.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
                Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
                    statusCode = resp.StatusCode
                    response = ReadAll(resp)
                End Using
                Return True
            Catch e As Exception
                ex = e
                statusCode = StatusOf(e)
                response = Nothing
                Return False
            End Try
        End Function

        Public Shared Function RequestBytes(ByVal url As String, ByVal username As String, ByVal password As String, ByVal postData As String, ByVal timeoutSeconds As Integer, ByRef errStr As String) As Byte()
            Try
                Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
                req.Timeout = timeoutSeconds * 1000
                If username <> "" Then
                    req.Headers("Authorization") = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(username & ":" & password))
                End If
                If postData <> "" Then
                    Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                    req.Method = "POST"
                    req.ContentType = "application/x-www-form-urlencoded"
                    req.ContentLength = body.Length
                    Using s As System.IO.Stream = req.GetRequestStream()
                        s.Write(body, 0, body.Length)
                    End Using
                Else
                    req.Method = "GET"
                End If
                Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
                    Return ReadAll(resp)
                End Using
            Catch e As Exception
                errStr = e.Message
                Return Nothing
            End Try
        End Function

        Private Shared Function ReadAll(ByVal resp As System.Net.HttpWebResponse) As Byte()
            Using s As System.IO.Stream = resp.GetResponseStream()
                Using ms As New System.IO.MemoryStream()
                    s.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        ' Status from a WebException's response; NotFound when there was no response at all.
        Private Shared Function StatusOf(ByVal ex As Exception) As System.Net.HttpStatusCode
            Dim we As System.Net.WebException = TryCast(ex, System.Net.WebException)
            If we IsNot Nothing AndAlso we.Response IsNot Nothing Then
                Dim hr As System.Net.HttpWebResponse = TryCast(we.Response, System.Net.HttpWebResponse)
                If hr IsNot Nothing Then Return hr.StatusCode
            End If
            Return System.Net.HttpStatusCode.NotFound
        End Function
    End Class
End Namespace
