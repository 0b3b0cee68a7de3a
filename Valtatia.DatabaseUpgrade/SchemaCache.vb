Imports System.Data.SqlClient

''' <summary>
''' The live schema of the dbo tables and views, read once through the SQL Server catalog views.
''' Every lookup is keyed by the lower-cased table or view name.
''' </summary>
Friend Class SchemaCache

    ''' <summary>
    ''' A primary key constraint: its name and key columns in order.
    ''' </summary>
    Friend Class PKConstraint
        ''' <summary>
        ''' Shares its list instance with LoadIndexes' dictionary, so the list keeps growing while
        ''' the query is read.
        ''' </summary>
        Public Name As String
        Public Columns As List(Of String)
    End Class

    ''' <summary>
    ''' Filled by modDatabase before the catalog queries run.
    ''' </summary>
    Public TableNames As List(Of String)
    Public ViewNames As List(Of String)
    ''' <summary>
    ''' An ILookup returns an empty sequence for an unknown key, so a table with no rows in a query
    ''' needs no special case.
    ''' </summary>
    Public ColumnsByTableLower As ILookup(Of String, Column)
    ''' <summary>
    ''' SQL Server allows one primary key per table, so each group holds at most one constraint.
    ''' </summary>
    Public PrimaryKeyByTableLower As ILookup(Of String, PKConstraint)
    ''' <summary>
    ''' Every index that is not the primary key and has at least one key column, including unique
    ''' constraints.
    ''' </summary>
    Public IndexesByTableLower As ILookup(Of String, modDatabase.IndexDesc)
    Public ForeignKeysByTableLower As ILookup(Of String, ForeignKey)
    Public ViewSqlByViewLower As ILookup(Of String, View)

    ''' <summary>
    ''' All reads run on the caller's connection and transaction, so they see schema changes made
    ''' earlier in that transaction. Each reader is disposed before the next command runs, because a
    ''' connection without MARS allows only one open reader.
    ''' </summary>
    Public Sub New(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        TableNames = modDatabase.GetListOfTables(scConnection, stTransaction)
        ViewNames = modDatabase.GetListOfViews(scConnection, stTransaction)
        LoadColumns(scConnection, stTransaction)
        LoadIndexes(scConnection, stTransaction)
        LoadForeignKeys(scConnection, stTransaction)
        ViewSqlByViewLower = View.LoadAllForDatabase(scConnection, stTransaction)
    End Sub

    ''' <summary>
    ''' Lengths of nchar/nvarchar come in bytes and are halved; -1 stays -1 (MAX). Defaults lose
    ''' the outer parentheses SQL Server puts around them: ((0)) gives (0).
    ''' </summary>
    Private Sub LoadColumns(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' Pairs of lower-cased table name and column, kept in query order so ToLookup groups
        ' columns in their column_id order.
        Dim lstColumns As New List(Of KeyValuePair(Of String, Column))
        ' The LEFT JOIN keeps columns without a default; for them fields 8 and 9 are NULL.
        ' @SchemaName is never set here, so the command from CreateCatalogCommand must already
        ' carry it.
        Dim strSql As String = "SELECT t.[name], c.[name], ty.[name], c.[max_length], c.[precision], c.[scale], c.[is_nullable], c.[is_identity], d.[name], d.[definition]" & vbCrLf &
                               "FROM [sys].[tables] t" & vbCrLf &
                               "INNER JOIN [sys].[schemas] s ON s.[schema_id] = t.[schema_id]" & vbCrLf &
                               "INNER JOIN [sys].[columns] c ON c.[object_id] = t.[object_id]" & vbCrLf &
                               "INNER JOIN [sys].[types] ty ON ty.[user_type_id] = c.[user_type_id]" & vbCrLf &
                               "LEFT JOIN [sys].[default_constraints] d ON d.[parent_object_id] = c.[object_id] AND d.[parent_column_id] = c.[column_id]" & vbCrLf &
                               "WHERE t.[is_ms_shipped] = 0" & vbCrLf &
                               "AND s.[name] = @SchemaName" & vbCrLf &
                               "ORDER BY t.[name], c.[column_id]"
        Using cCommand As SqlCommand = modDatabase.CreateCatalogCommand(strSql, scConnection, stTransaction)
            Using cReader As SqlDataReader = cCommand.ExecuteReader()
                While cReader.Read()
                    Dim cColumn As New Column With {.FieldName = cReader.GetString(1), .FieldType = cReader.GetString(2),
                        .IsNullable = CBool(cReader(6)), .IsIdentity = CBool(cReader(7))}
                    ' For example, nvarchar(50) has max_length 100 and gives 50, and decimal(18,2)
                    ' gives precision 18 and scale 2.
                    Dim intLength As Integer = CInt(cReader(3))
                    ' Types not listed, such as int or datetime, leave both parameters without a
                    ' value.
                    Select Case cColumn.FieldType.ToLower
                        Case "nvarchar", "nchar"
                            cColumn.FieldTypeParam1 = If(intLength = -1, -1, intLength \ 2)
                        Case "varchar", "char", "varbinary", "binary"
                            cColumn.FieldTypeParam1 = intLength
                        Case "decimal", "numeric"
                            cColumn.FieldTypeParam1 = CInt(cReader(4))
                            cColumn.FieldTypeParam2 = CInt(cReader(5))
                        ' For these types the fractional-second digits are in scale, not
                        ' precision: datetime2(7) gives 7.
                        Case "datetime2", "time", "datetimeoffset"
                            cColumn.FieldTypeParam1 = CInt(cReader(5))
                    End Select
                    ' The constraint name is read only when a definition exists, since both come
                    ' from the same joined default row.
                    If Not cReader.IsDBNull(9) Then
                        Dim strDefault As String = cReader.GetString(9)
                        ' Only one pair is removed, so ((0)) gives (0) and (getdate()) gives
                        ' getdate().
                        If strDefault.StartsWith("(") AndAlso strDefault.EndsWith(")") Then strDefault = strDefault.Substring(1, strDefault.Length - 2)
                        cColumn.DefaultValue = strDefault
                        cColumn.DefaultValueConstraintName = cReader.GetString(8)
                    End If
                    lstColumns.Add(New KeyValuePair(Of String, Column)(cReader.GetString(0).ToLower, cColumn))
                End While
            End Using
        End Using
        ColumnsByTableLower = lstColumns.ToLookup(Function(x) x.Key, Function(x) x.Value)
    End Sub

    ''' <summary>
    ''' One row per key column; the primary key index gives the constraint, the others the
    ''' indexes. Included columns are left out.
    ''' </summary>
    Private Sub LoadIndexes(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' lstPrimaryKeys and lstIndexes keep first-seen order; dicColumns maps each index to the
        ' list that its descriptor also holds.
        Dim lstPrimaryKeys As New List(Of KeyValuePair(Of String, PKConstraint))
        Dim lstIndexes As New List(Of KeyValuePair(Of String, modDatabase.IndexDesc))
        Dim dicColumns As New Dictionary(Of String, List(Of String))
        Dim strSql As String = "SELECT t.[name], i.[name], i.[is_unique], i.[is_primary_key], c.[name]" & vbCrLf &
                               "FROM [sys].[indexes] i" & vbCrLf &
                               "INNER JOIN [sys].[tables] t ON t.[object_id] = i.[object_id]" & vbCrLf &
                               "INNER JOIN [sys].[schemas] s ON s.[schema_id] = t.[schema_id]" & vbCrLf &
                               "INNER JOIN [sys].[index_columns] ic ON ic.[object_id] = i.[object_id] AND ic.[index_id] = i.[index_id]" & vbCrLf &
                               "INNER JOIN [sys].[columns] c ON c.[object_id] = ic.[object_id] AND c.[column_id] = ic.[column_id]" & vbCrLf &
                               "WHERE t.[is_ms_shipped] = 0" & vbCrLf &
                               "AND s.[name] = @SchemaName" & vbCrLf &
                               "AND ic.[is_included_column] = 0" & vbCrLf &
                               "ORDER BY t.[name], i.[index_id], ic.[key_ordinal]"
        Using cCommand As SqlCommand = modDatabase.CreateCatalogCommand(strSql, scConnection, stTransaction)
            Using cReader As SqlDataReader = cCommand.ExecuteReader()
                While cReader.Read()
                    Dim strTable As String = cReader.GetString(0).ToLower
                    ' Index names are unique within a table, so table plus index name picks one
                    ' index. The index name keeps its case.
                    Dim strKey As String = strTable & "." & cReader.GetString(1)
                    ' The first row of an index creates both the list and the descriptor. Later
                    ' rows only append to that same list, so the descriptor ends up with every key
                    ' column.
                    If Not dicColumns.ContainsKey(strKey) Then
                        dicColumns.Add(strKey, New List(Of String))
                        ' is_primary_key decides which collection the index joins; is_unique is
                        ' read only for other indexes.
                        If CBool(cReader(3)) Then
                            lstPrimaryKeys.Add(New KeyValuePair(Of String, PKConstraint)(strTable, New PKConstraint With {.Name = cReader.GetString(1), .Columns = dicColumns(strKey)}))
                        Else
                            lstIndexes.Add(New KeyValuePair(Of String, modDatabase.IndexDesc)(strTable, New modDatabase.IndexDesc With {.Name = cReader.GetString(1), .IsUnique = CBool(cReader(2)), .Columns = dicColumns(strKey)}))
                        End If
                    End If
                    ' The column is appended on every row, the first included. For example, a key
                    ' on (OrderId, LineNo) gives two rows in key_ordinal order and Columns
                    ' [OrderId, LineNo].
                    dicColumns(strKey).Add(cReader.GetString(4))
                End While
            End Using
        End Using
        PrimaryKeyByTableLower = lstPrimaryKeys.ToLookup(Function(x) x.Key, Function(x) x.Value)
        IndexesByTableLower = lstIndexes.ToLookup(Function(x) x.Key, Function(x) x.Value)
    End Sub

    ''' <summary>
    ''' One row per column pair, in constraint column order.
    ''' </summary>
    Private Sub LoadForeignKeys(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim lstKeys As New List(Of KeyValuePair(Of String, ForeignKey))
        ' Finds the ForeignKey of later rows of the same constraint. lstKeys keeps first-seen
        ' order for the lookup.
        Dim dicKeys As New Dictionary(Of String, ForeignKey)
        ' The referenced table name carries no schema. The ORDER BY on constraint_column_id keeps
        ' the column pairs aligned, because GenerateAddForeignKey pairs child and referenced
        ' columns by position.
        Dim strSql As String = "SELECT t.[name], fk.[name], rt.[name], fk.[update_referential_action], fk.[delete_referential_action], pc.[name], rc.[name]" & vbCrLf &
                               "FROM [sys].[foreign_keys] fk" & vbCrLf &
                               "INNER JOIN [sys].[tables] t ON t.[object_id] = fk.[parent_object_id]" & vbCrLf &
                               "INNER JOIN [sys].[schemas] s ON s.[schema_id] = t.[schema_id]" & vbCrLf &
                               "INNER JOIN [sys].[tables] rt ON rt.[object_id] = fk.[referenced_object_id]" & vbCrLf &
                               "INNER JOIN [sys].[foreign_key_columns] fkc ON fkc.[constraint_object_id] = fk.[object_id]" & vbCrLf &
                               "INNER JOIN [sys].[columns] pc ON pc.[object_id] = fkc.[parent_object_id] AND pc.[column_id] = fkc.[parent_column_id]" & vbCrLf &
                               "INNER JOIN [sys].[columns] rc ON rc.[object_id] = fkc.[referenced_object_id] AND rc.[column_id] = fkc.[referenced_column_id]" & vbCrLf &
                               "WHERE t.[is_ms_shipped] = 0" & vbCrLf &
                               "AND s.[name] = @SchemaName" & vbCrLf &
                               "ORDER BY t.[name], fk.[name], fkc.[constraint_column_id]"
        Using cCommand As SqlCommand = modDatabase.CreateCatalogCommand(strSql, scConnection, stTransaction)
            Using cReader As SqlDataReader = cCommand.ExecuteReader()
                While cReader.Read()
                    Dim strTable As String = cReader.GetString(0).ToLower
                    Dim strKey As String = strTable & "." & cReader.GetString(1)
                    If Not dicKeys.ContainsKey(strKey) Then
                        ' The action codes are converted to Integer and then cast straight to
                        ' CascadeAction, whose values equal the catalog codes. For example, 1
                        ' gives Cascade.
                        dicKeys.Add(strKey, New ForeignKey With {.Name = cReader.GetString(1), .ReferencedTableName = cReader.GetString(2),
                            .UpdateAction = CType(CInt(cReader(3)), CascadeAction), .DeleteAction = CType(CInt(cReader(4)), CascadeAction)})
                        lstKeys.Add(New KeyValuePair(Of String, ForeignKey)(strTable, dicKeys(strKey)))
                    End If
                    ' Each row adds one pair, so a two-column key ends with two references.
                    dicKeys(strKey).References.Add(New ForeignKeyReference With {.ChildColumn = cReader.GetString(5), .ReferencedColumn = cReader.GetString(6)})
                End While
            End Using
        End Using
        ForeignKeysByTableLower = lstKeys.ToLookup(Function(x) x.Key, Function(x) x.Value)
    End Sub

End Class
