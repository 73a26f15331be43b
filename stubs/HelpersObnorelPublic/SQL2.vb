' Stand-in for the maker's helper library HelpersObnorelPublic (not available): SQL2, only the members the project calls.
' Runs on MariaDB through MySqlConnector; one new connection per call.
Namespace HelpersObnorelPublic
    Public Class SQL2
        Public Class FieldValue
            Public Name As String
            Public Value As Object

            Sub New(ByVal name As String, ByVal value As Object)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Class DB_Connection
            Public Index As Integer
            Public ServerID As String
            Public ConnectionString As String
        End Class

        Public Shared ConnectionString As String

        Private Const ErrorLog As String = "sql2_errors.log"

        Public Shared Function ExecuteCommand(ByVal sql As String, Optional ByVal parameters As List(Of FieldValue) = Nothing) As Boolean
            Try
                Using con As MySqlConnector.MySqlConnection = OpenConnection()
                    Using cmd As MySqlConnector.MySqlCommand = NewCommand(con, sql, parameters)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                LogError(ex, sql)
                Return False
            End Try
        End Function

        Public Shared Function SELECT_FROM_TABLE(ByVal table As String, ByVal where As String, ByVal orderBy As String, Optional ByVal parameters As List(Of FieldValue) = Nothing) As DataTable
            Dim sql As String = "SELECT * FROM " & table
            If where <> "" Then sql &= " WHERE " & where
            If orderBy <> "" Then sql &= " ORDER BY " & orderBy
            Dim dt As New DataTable()
            Try
                Using con As MySqlConnector.MySqlConnection = OpenConnection()
                    Using cmd As MySqlConnector.MySqlCommand = NewCommand(con, sql, parameters)
                        Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                            da.Fill(dt)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                LogError(ex, sql)
                Return New DataTable()
            End Try
            Return dt
        End Function

        Public Shared Function SELECT_ROW_FROM_TABLE(ByVal table As String, ByVal where As String, ByVal returnNothingWhenEmpty As Boolean, Optional ByVal parameters As List(Of FieldValue) = Nothing) As DataRow
            Dim dt As DataTable = SELECT_FROM_TABLE(table, where, "", parameters)
            If dt.Rows.Count > 0 Then Return dt.Rows(0)
            If returnNothingWhenEmpty Then Return Nothing
            Return dt.NewRow()
        End Function

        Public Shared Function SELECT_SCALAR_FROM_TABLE(ByVal tablesFrom As String, ByVal field As String, ByVal where As String, ByVal type As Type, Optional ByVal parameters As List(Of FieldValue) = Nothing) As Object
            Return SELECT_SCALAR_FROM_TABLE("SELECT " & field & " FROM " & tablesFrom & " WHERE " & where, type, parameters)
        End Function

        Public Shared Function SELECT_SCALAR_FROM_TABLE(ByVal sql As String, ByVal type As Type, Optional ByVal parameters As List(Of FieldValue) = Nothing) As Object
            Dim result As Object = Nothing
            Try
                Using con As MySqlConnector.MySqlConnection = OpenConnection()
                    Using cmd As MySqlConnector.MySqlCommand = NewCommand(con, sql, parameters)
                        result = cmd.ExecuteScalar()
                    End Using
                End Using
            Catch ex As Exception
                LogError(ex, sql)
                result = Nothing
            End Try
            Return Common.NotNullValue(result, type)
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(ByVal table As String, ByVal where As String, Optional ByVal parameters As List(Of FieldValue) = Nothing) As Integer
            Dim sql As String = "SELECT COUNT(*) FROM " & table
            If where <> "" Then sql &= " WHERE " & where
            Return CInt(SELECT_SCALAR_FROM_TABLE(sql, GetType(Integer), parameters))
        End Function

        Public Shared Function SaveRow(ByVal table As String, ByVal fields As List(Of FieldValue), ByVal keyField As String, ByVal keyValue As String, ByVal isNew As Boolean) As Boolean
            Dim prm As New List(Of FieldValue)
            Dim sql As String
            prm.Add(New FieldValue("key", keyValue))
            If Not isNew AndAlso SELECT_COUNT_FROM_TABLE(table, "`" & keyField & "`=@key", prm) > 0 Then
                Dim sets As New List(Of String)
                For i As Integer = 0 To fields.Count - 1
                    sets.Add("`" & fields(i).Name & "`=@p" & i)
                    prm.Add(New FieldValue("p" & i, fields(i).Value))
                Next
                sql = "UPDATE " & table & " SET " & String.Join(",", sets.ToArray()) & " WHERE `" & keyField & "`=@key"
            Else
                Dim cols As New List(Of String)
                Dim vals As New List(Of String)
                If Not fields.Exists(Function(f) String.Equals(f.Name, keyField, StringComparison.OrdinalIgnoreCase)) Then
                    cols.Add("`" & keyField & "`")
                    vals.Add("@key")
                End If
                For i As Integer = 0 To fields.Count - 1
                    cols.Add("`" & fields(i).Name & "`")
                    vals.Add("@p" & i)
                    prm.Add(New FieldValue("p" & i, fields(i).Value))
                Next
                sql = "INSERT INTO " & table & " (" & String.Join(",", cols.ToArray()) & ") VALUES (" & String.Join(",", vals.ToArray()) & ")"
            End If
            Return ExecuteCommand(sql, prm)
        End Function

        Public Shared Function DbIsAccessible() As Boolean
            Try
                Using con As MySqlConnector.MySqlConnection = OpenConnection()
                    Using cmd As MySqlConnector.MySqlCommand = NewCommand(con, "SELECT 1", Nothing)
                        cmd.ExecuteScalar()
                    End Using
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ' The request's connection from Application("AppDbConnections") and Session("SessDbConnectionIndex"), else SQL2.ConnectionString.
        Private Shared Function ChooseConnectionString() As String
            Dim ctx As System.Web.HttpContext = System.Web.HttpContext.Current
            If ctx IsNot Nothing Then
                Dim list As List(Of DB_Connection) = TryCast(ctx.Application("AppDbConnections"), List(Of DB_Connection))
                If list IsNot Nothing AndAlso list.Count > 0 Then
                    Dim index As Integer = 0
                    Try
                        If ctx.Session IsNot Nothing AndAlso ctx.Session("SessDbConnectionIndex") IsNot Nothing Then
                            index = CInt(ctx.Session("SessDbConnectionIndex"))
                        End If
                    Catch
                        index = 0
                    End Try
                    Dim found As DB_Connection = list.Find(Function(c) c.Index = index)
                    If found Is Nothing Then found = list(0)
                    Return found.ConnectionString
                End If
            End If
            Return ConnectionString
        End Function

        Private Shared Function OpenConnection() As MySqlConnector.MySqlConnection
            Dim con As New MySqlConnector.MySqlConnection(ChooseConnectionString())
            Try
                con.Open()
            Catch
                con.Dispose()
                Throw
            End Try
            Return con
        End Function

        Private Shared Function NewCommand(ByVal con As MySqlConnector.MySqlConnection, ByVal sql As String, ByVal parameters As List(Of FieldValue)) As MySqlConnector.MySqlCommand
            Dim cmd As New MySqlConnector.MySqlCommand(sql, con)
            If parameters IsNot Nothing Then
                For Each p As FieldValue In parameters
                    cmd.Parameters.AddWithValue("@" & p.Name, If(p.Value, DBNull.Value))
                Next
            End If
            Return cmd
        End Function

        Private Shared Sub LogError(ByVal ex As Exception, ByVal sql As String)
            Log.WriteLine(ErrorLog, "SQL2", ex.Message & " | SQL: " & sql)
        End Sub
    End Class
End Namespace
