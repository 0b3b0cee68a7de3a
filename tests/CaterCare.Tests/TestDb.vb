''' <summary>
''' Fresh tables on the SQL Server stand-in (stubs/SqlServer, 127.0.0.1:SQLSERVER_STANDIN_PORT, default
''' 1433), made from the "-- @Name" CREATE blocks of the .sql files beside the test assembly.
''' </summary>
Friend Module TestDb

    Friend Function Fresh(strDatabase As String, ParamArray astrTables() As String) As String
        Dim strConnection = "Server=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "1433") & ";User ID=sa;Password=standin;Encrypt=false;Database=" & strDatabase
        For Each strFile In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.sql")
            For Each strBlock In File.ReadAllText(strFile).Split({"-- @"}, StringSplitOptions.None).Skip(1)
                If astrTables.Contains(strBlock.Substring(0, strBlock.IndexOf(vbLf)).Trim) Then
                    Dim strCreate = strBlock.Substring(strBlock.IndexOf("CREATE"))
                    Exec(strConnection, "DROP TABLE IF EXISTS " & strCreate.Split(" "c)(2))
                    Exec(strConnection, strCreate)
                End If
            Next
        Next
        Return strConnection
    End Function

    Friend Sub Exec(strConnection As String, strSql As String)
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            scConnection.Open()
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Rows(strConnection As String, strSql As String) As List(Of Object())
        Dim lstRows As New List(Of Object())
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            scConnection.Open()
            Using drReader = scCommand.ExecuteReader()
                While drReader.Read()
                    Dim aoRow(drReader.FieldCount - 1) As Object
                    drReader.GetValues(aoRow)
                    lstRows.Add(aoRow)
                End While
            End Using
        End Using
        Return lstRows
    End Function

End Module
