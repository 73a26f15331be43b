' Test helper: the MariaDB that test.sh starts, and a request context for the code that reads one.
Public Module Db
    Public Const ConnectionString As String = "Server=127.0.0.1;Port=3306;Database=security;User ID=security;Password=security"

    ''' <summary>
    ''' Points SQL2 at the test database and gives the thread a request context, as a running page has.
    ''' </summary>
    Public Sub Use()
        HelpersObnorelPublic.SQL2.ConnectionString = ConnectionString
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.HttpRequest("", "http://127.0.0.1/test.aspx", ""), New System.Web.HttpResponse(New IO.StringWriter))
    End Sub
End Module
