Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Connections and statements on the test databases.
''' </summary>
Friend Module TestDb

    Public Function Open(strConnectionString As String) As SqlConnection
        Dim scConnection As New SqlConnection(strConnectionString)
        scConnection.Open()
        Return scConnection
    End Function

    Public Sub Exec(scConnection As SqlConnection, strSql As String)
        Using scCommand As New SqlCommand(strSql, scConnection)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

End Module
