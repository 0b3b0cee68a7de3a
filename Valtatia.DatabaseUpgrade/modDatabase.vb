Imports System.Data.SqlClient

''' <summary>
''' Catalog reads of the live database (dbo schema only) and the escape helpers of the script
''' generators.
''' </summary>
Friend Module modDatabase

    ''' <summary>
    ''' A nonclustered index as read from the catalog.
    ''' </summary>
    Friend Class IndexDesc
        Public Name As String
        Public IsUnique As Boolean
        Public Columns As List(Of String)
    End Class

    ''' <summary>
    ''' Names of the user tables, ordered by name.
    ''' </summary>
    Public Function GetListOfTables(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As List(Of String)
        Return ReadNames("SELECT t.[name]" & vbCrLf &
                         "FROM [sys].[tables] t" & vbCrLf &
                         "INNER JOIN [sys].[schemas] s ON s.[schema_id] = t.[schema_id]" & vbCrLf &
                         "WHERE t.[is_ms_shipped] = 0" & vbCrLf &
                         "AND s.[name] = @SchemaName" & vbCrLf &
                         "ORDER BY t.[name]", scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Names of the user views, ordered by name.
    ''' </summary>
    Public Function GetListOfViews(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As List(Of String)
        Return ReadNames("SELECT v.[name]" & vbCrLf &
                         "FROM [sys].[views] v" & vbCrLf &
                         "INNER JOIN [sys].[schemas] s ON s.[schema_id] = v.[schema_id]" & vbCrLf &
                         "WHERE v.[is_ms_shipped] = 0" & vbCrLf &
                         "AND s.[name] = @SchemaName" & vbCrLf &
                         "ORDER BY v.[name]", scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' For a name inside [brackets]: a closing bracket is doubled.
    ''' </summary>
    Public Function EscapeTableName(ByVal strName As String) As String
        Return strName.Replace("]", "]]")
    End Function

    Public Function EscapeFieldName(ByVal strName As String) As String
        Return strName.Replace("]", "]]")
    End Function

    ''' <summary>
    ''' For a name inside N'quotes': a quote is doubled.
    ''' </summary>
    Public Function EscapeTableNameForQuotedString(ByVal strName As String) As String
        Return strName.Replace("'", "''")
    End Function

    ''' <summary>
    ''' A catalog query in the caller's transaction, with @SchemaName set to dbo.
    ''' </summary>
    Friend Function CreateCatalogCommand(ByVal strSql As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim cCommand As New SqlCommand(strSql, scConnection, stTransaction)
        cCommand.CommandTimeout = 15
        cCommand.Parameters.Add("@SchemaName", SqlDbType.NVarChar, 128).Value = "dbo"
        Return cCommand
    End Function

    Private Function ReadNames(ByVal strSql As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As List(Of String)
        Dim lstNames As New List(Of String)
        Using cCommand As SqlCommand = CreateCatalogCommand(strSql, scConnection, stTransaction)
            Using cReader As SqlDataReader = cCommand.ExecuteReader()
                While cReader.Read()
                    lstNames.Add(cReader.GetString(0))
                End While
            End Using
        End Using
        Return lstNames
    End Function

End Module
