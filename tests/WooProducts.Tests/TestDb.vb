''' <summary>
''' Fresh tables on the SQL Server stand-in (127.0.0.1:SQLSERVER_STANDIN_PORT, default 1433) from the
''' named blocks of Tables.sql.
''' </summary>
Friend Module TestDb

    Public Function ConnectionString(strDatabase As String) As String
        Return "Server=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "1433") & ";User ID=sa;Password=standin;Encrypt=false;Database=" & strDatabase
    End Function

    Public Function Open(strDatabase As String, ParamArray astrBlocks() As String) As SqlConnection
        Dim scConnection As New SqlConnection(ConnectionString(strDatabase))
        scConnection.Open()
        For Each strBlock In IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tables.sql")).Split({"-- @"}, StringSplitOptions.None).Skip(1)
            If astrBlocks.Contains(strBlock.Substring(0, strBlock.IndexOf(vbLf)).Trim) Then
                Dim strCreate = strBlock.Substring(strBlock.IndexOf("CREATE"))
                Exec(scConnection, "DROP TABLE IF EXISTS " & strCreate.Split(" "c)(2))
                Exec(scConnection, strCreate)
            End If
        Next
        Return scConnection
    End Function

    Public Sub Exec(scConnection As SqlConnection, strSql As String)
        Using scCommand As New SqlCommand(strSql, scConnection)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

End Module
