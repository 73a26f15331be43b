' Stand-in for the maker's helper library HelpersObnorelPublic (not available): Common, only the members the project calls.
Namespace HelpersObnorelPublic
    Public Class Common
        Public Shared Function NewGUID(ByVal length As Integer) As String
            Dim s As String = Guid.NewGuid().ToString("N")
            If length >= 0 AndAlso length < 32 Then s = s.Substring(0, length)
            Return s
        End Function

        Public Shared Function CheckInput(ByVal value As String, ByVal type As Enums.CheckInputType) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            Select Case type
                Case Enums.CheckInputType.GUID
                    Return System.Text.RegularExpressions.Regex.IsMatch(value, "^([0-9a-fA-F]{32}|[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12})$")
            End Select
            Return False
        End Function

        Public Shared Function NotNullValue(ByVal value As Object, ByVal type As Type) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                If type Is GetType(String) Then Return ""
                If type Is GetType(Boolean) Then Return False
                If type Is GetType(Date) Then Return New Date(1899, 12, 31)
                If type Is GetType(Integer) OrElse type Is GetType(Long) OrElse type Is GetType(Double) OrElse
                   type Is GetType(Decimal) OrElse type Is GetType(Short) OrElse type Is GetType(Byte) OrElse
                   type Is GetType(Single) Then
                    Return Convert.ChangeType(0, type)
                End If
                Return Nothing
            End If
            If type Is GetType(Boolean) AndAlso Not TypeOf value Is Boolean AndAlso Not TypeOf value Is String Then
                Return Convert.ToDecimal(value) <> 0
            End If
            If type Is GetType(Boolean) AndAlso TypeOf value Is String Then
                Dim d As Decimal
                If Decimal.TryParse(CStr(value), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d <> 0
            End If
            Return Convert.ChangeType(value, type)
        End Function

        Public Shared Function GetRandomString(ByVal length As Integer, ByVal type As Enums.RamdomType) As String
            Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim sb As New System.Text.StringBuilder()
            Dim buf(0) As Byte
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                While sb.Length < length
                    rng.GetBytes(buf)
                    ' 252 = 7 * 36: reject higher values so every character is equally likely
                    If buf(0) < 252 Then sb.Append(chars(buf(0) Mod 36))
                End While
            End Using
            Return sb.ToString()
        End Function

        Public Shared Function ArrayToString(ByVal arr As ArrayList, ByVal separator As String, ByVal prefix As String, ByVal suffix As String) As String
            If arr Is Nothing Then Return ""
            Dim parts As New List(Of String)
            For Each item As Object In arr
                parts.Add(prefix & item & suffix)
            Next
            Return String.Join(separator, parts.ToArray())
        End Function
    End Class
End Namespace
