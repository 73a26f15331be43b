' Stand-in for the maker's helper library HelpersObnorelPublic (not available): Log, only the members the project calls.
Namespace HelpersObnorelPublic
    Public Class Log
        Public Shared Sub WriteLine(ByVal path As String, ByVal source As String, ByVal message As String)
            Try
                Dim dir As String = System.IO.Path.GetDirectoryName(path)
                If Not String.IsNullOrEmpty(dir) AndAlso Not System.IO.Directory.Exists(dir) Then
                    System.IO.Directory.CreateDirectory(dir)
                End If
                Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & source & vbTab & message & Environment.NewLine
                System.IO.File.AppendAllText(path, line, New System.Text.UTF8Encoding(False))
            Catch
            End Try
        End Sub
    End Class
End Namespace
