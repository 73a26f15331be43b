' Stand-in for the maker's helper library HelpersObnorelPublic (not available): InOut, only the members the project calls.
Namespace HelpersObnorelPublic
    Public Class InOut
        Public Shared Function BytesToFile(ByRef errStr As String, ByVal data As Byte(), ByVal fileName As String) As Boolean
            Try
                System.IO.File.WriteAllBytes(fileName, data)
                Return True
            Catch e As Exception
                errStr = e.Message
                Return False
            End Try
        End Function

        Public Shared Function WriteTextData(ByVal fileName As String, ByVal text As String, ByRef ex As Exception) As Boolean
            Try
                System.IO.File.WriteAllText(fileName, text, System.Text.Encoding.UTF8)
                Return True
            Catch e As Exception
                ex = e
                Return False
            End Try
        End Function
    End Class
End Namespace
