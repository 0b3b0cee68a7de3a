''' <summary>
''' Statements and reads on the test databases that TestDatabase (tests/Shared) creates.
''' </summary>
Friend Module TestDb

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
