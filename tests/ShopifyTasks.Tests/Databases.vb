Imports System.IO

''' <summary>
''' The SMS and IXRORIO databases of the tests on the SQL Server stand-in (port from
''' SQLSERVER_STANDIN_PORT, default 1433), with the named tables of Tables.sql and
''' ../Data.Tests/Tables.sql made afresh.
''' </summary>
Public Module Databases

    Public Function ConnectionString(strDatabase As String) As String
        Return $"Data Source=127.0.0.1,{If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "1433")};Initial Catalog={strDatabase};User ID=sa;Password=ShopifyTasks1"
    End Function

    Public Function Create(strDatabase As String, ParamArray astrTables() As String) As String
        Dim strFolder = AppDomain.CurrentDomain.BaseDirectory
        Dim astrBlocks = (File.ReadAllText(Path.Combine(strFolder, "Tables.sql")) & File.ReadAllText(Path.Combine(strFolder, "DataTables.sql"))).Split({"-- @"}, StringSplitOptions.None)
        For Each strBlock In astrBlocks.Where(Function(b) astrTables.Contains(b.Substring(0, Math.Max(0, b.IndexOf(vbLf))).Trim))
            Dim strCreate = strBlock.Substring(strBlock.IndexOf("CREATE"))
            Try
                Exec(strDatabase, "DROP TABLE " & strCreate.Split(" "c)(2))
            Catch ex As SqlException
            End Try
            Exec(strDatabase, strCreate)
        Next
        Return ConnectionString(strDatabase)
    End Function

    ''' <summary>Runs a statement with parameters @p0, @p1, ... and returns the first value read.</summary>
    Public Function Exec(strDatabase As String, strSql As String, ParamArray aoValues() As Object) As Object
        Using scConnection As New SqlConnection(ConnectionString(strDatabase)), scCommand As New SqlCommand(strSql, scConnection)
            scConnection.Open()
            For i = 0 To aoValues.Length - 1
                scCommand.Parameters.AddWithValue("@p" & i, aoValues(i))
            Next
            Return scCommand.ExecuteScalar()
        End Using
    End Function

End Module
