''' <summary>
''' Builds SQL Server T-SQL statement text from schema objects (Table, Column, Index, ForeignKey)
''' without running it, and every public Shared function returns one statement ending in a
''' semicolon. Column type text is the upper-cased FieldType plus optional
''' FieldTypeParam1/FieldTypeParam2, where Param1 = -1 means MAX. Table and view names pass through
''' modDatabase.EscapeTableName, while most column, index and constraint names are bracketed as
''' given. The data-copy generator checks each column pair with DataType.AreColumnsCompatible and
''' throws on a mismatch.
''' </summary>
Public MustInherit Class Sql

    ''' <summary>
    ''' The private constructor with MustInherit keeps callers from creating instances; every member
    ''' is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Produces an INSERT ... SELECT that copies rows into the destination, driven by the
    ''' destination's column list. Example with plain names: source A INT; destination A BIGINT, C
    ''' INT with no default, and D with a default gives INSERT INTO [dest] ([A], [C]) SELECT
    ''' CAST([A] AS [BIGINT]), NULL FROM [src]. D is left out so its default applies. The override
    ''' names replace only the table names in the text, not the column lookups.
    ''' </summary>
    Public Shared Function GenerateTableDataCopy(
      ByVal tSource As Table,
      ByVal tDest As Table,
      ByVal blnUseTableLock As Boolean,
      Optional ByVal strSourceTableOverride As String = Nothing,
      Optional ByVal strDestTableOverride As String = Nothing
    ) As String
        Dim strSql As String

        ' Both dictionaries are keyed by FieldName with the default case-sensitive comparison.
        ' Dictionary.Add throws ArgumentException if a table lists the same FieldName twice.
        Dim dicSourceColumns As New Dictionary(Of String, Column)
        Dim dicDestColumns As New Dictionary(Of String, Column)
        For Each cSource As Column In tSource.Columns
            dicSourceColumns.Add(cSource.FieldName, cSource)
        Next
        For Each cDest As Column In tDest.Columns
            dicDestColumns.Add(cDest.FieldName, cDest)
        Next

        Dim lstSelectColumns As New List(Of String)
        Dim lstInsertColumns As New List(Of String)
        Dim cSourceColumn As Column
        ' Walking the destination's columns fixes the order of both lists, which keeps each SELECT
        ' expression aligned with its INSERT column.
        For Each cDest As Column In tDest.Columns
            If dicSourceColumns.ContainsKey(cDest.FieldName) Then
                cSourceColumn = dicSourceColumns.Item(cDest.FieldName)
                ' Each matched column is cast to the destination's full type string, so length or
                ' precision changes happen during the copy. An incompatible pair stops generation
                ' with an exception naming the table and column.
                If Valtatia.DatabaseUpgrade.DataType.AreColumnsCompatible(cSourceColumn, cDest) Then
                    lstSelectColumns.Add(String.Format("CAST([{0}] AS {1})", modDatabase.EscapeTableName(cSourceColumn.FieldName), GetFieldTypeString(cDest)))
                    lstInsertColumns.Add(String.Format("[{0}]", modDatabase.EscapeTableName(cDest.FieldName)))
                Else
                    Throw New Exception(String.Format("Column {0}.{1} is incompatible between source schema and destination schema: Type {2} cannot be converted to {3}", tDest.TableName, cDest.FieldName, cSourceColumn.FieldType, cDest.FieldType))
                End If
            Else
                ' A destination-only column gets an explicit NULL only when its default is Nothing
                ' or empty; otherwise it is omitted. Source-only columns are never copied.
                If String.IsNullOrEmpty(cDest.DefaultValue) Then
                    lstSelectColumns.Add("NULL")
                    lstInsertColumns.Add(String.Format("[{0}]", modDatabase.EscapeTableName(cDest.FieldName)))
                End If
            End If
        Next

        strSql = String.Format("INSERT INTO [{0}] ({1})", modDatabase.EscapeTableName(If(strDestTableOverride, tDest.TableName)), String.Join(", ", lstInsertColumns)) & vbCrLf
        strSql &= String.Format("SELECT {0} FROM [{1}]", String.Join(", ", lstSelectColumns), modDatabase.EscapeTableName(If(strSourceTableOverride, tSource.TableName)))

        ' The hint follows the FROM clause, so it applies to the read of the source table.
        If blnUseTableLock Then
            strSql &= vbCrLf & "WITH (HOLDLOCK TABLOCKX)"
        End If

        Return strSql & ";"
    End Function

    ''' <summary>
    ''' Builds ALTER TABLE ... ADD for one column, with the type text built inline the same way as
    ''' GetFieldTypeString. Example: "varchar" with Param1 -1 gives [VARCHAR](MAX), and "decimal"
    ''' with 18 and 2 gives [DECIMAL](18,2). A Param2 without a Param1 adds nothing.
    ''' </summary>
    Public Shared Function GenerateAddColumn(tTable As Table, cColumn As Column)
        Dim strSql As String

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD [" & cColumn.FieldName & "] [" & cColumn.FieldType.ToUpper & "]"
        If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
            strSql = strSql & "(" & cColumn.FieldTypeParam1.Value & "," & cColumn.FieldTypeParam2.Value & ")"
        ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
            If cColumn.FieldTypeParam1.Value = -1 Then
                strSql = strSql & "(MAX)"
            Else
                strSql = strSql & "(" & cColumn.FieldTypeParam1.Value & ")"
            End If
        End If

        ' A non-nullable column with no default is still emitted as NULL, because SQL Server
        ' rejects adding a NOT NULL column without a default to a table that has rows. Identity
        ' columns, and non-nullable columns that have a default, get NOT NULL.
        If cColumn.IsNullable AndAlso Not cColumn.IsIdentity Then
            strSql = strSql & " NULL"
        ElseIf cColumn.DefaultValue Is Nothing AndAlso Not cColumn.IsIdentity Then
            strSql = strSql & " NULL"
        Else
            strSql = strSql & " NOT NULL"
        End If

        ' The default value is written verbatim inside parentheses, so it has to be a SQL
        ' expression already, quotes included for strings.
        If cColumn.DefaultValue IsNot Nothing Then
            strSql = strSql & " DEFAULT (" & cColumn.DefaultValue & ")"
        End If

        If cColumn.IsIdentity Then
            strSql &= " IDENTITY(1,1)"
        End If

        Return strSql & ";"
    End Function

    ''' <summary>
    ''' Unlike GenerateAddColumn, this emits no DEFAULT clause, and nullability depends only on
    ''' IsNullable and IsIdentity. Defaults are changed through the separate default-constraint
    ''' generators.
    ''' </summary>
    Public Shared Function GenerateAlterColumn(tTable As Table, cColumn As Column) As String
        Dim strSql As String

        strSql = String.Format("ALTER TABLE [{0}] ALTER COLUMN [{1}] ", modDatabase.EscapeTableName(tTable.TableName), modDatabase.EscapeFieldName(cColumn.FieldName))

        strSql = strSql & GetFieldTypeString(cColumn)

        If cColumn.IsNullable AndAlso Not cColumn.IsIdentity Then
            strSql = strSql & " NULL"
        Else
            strSql = strSql & " NOT NULL"
        End If

        If cColumn.IsIdentity Then
            strSql &= " IDENTITY(1,1)"
        End If

        Return strSql & ";"
    End Function

    Public Shared Function GenerateDropColumn(tTable As Table, cColumn As Column) As String
        Dim strSql As String

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP COLUMN [" & cColumn.FieldName & "];"

        Return strSql
    End Function

    ''' <summary>
    ''' Every key column is ascending and the index goes on the PRIMARY filegroup. The unique branch
    ''' names no clustering option, which SQL Server treats as nonclustered.
    ''' </summary>
    Public Shared Function GenerateAddIndex(tTable As Table, iIndex As Index) As String
        Dim strSql As String

        Dim lstIndexParts As New List(Of String)
        For Each strColumn As String In iIndex.Columns
            lstIndexParts.Add("[" & strColumn & "] ASC")
        Next

        If iIndex.IsUnique Then
            strSql = "CREATE UNIQUE INDEX [" & iIndex.IndexName & "] ON [" & modDatabase.EscapeTableName(tTable.TableName) & "] (" & String.Join(", ", lstIndexParts.ToArray) & ") ON [PRIMARY];"
        Else
            strSql = "CREATE NONCLUSTERED INDEX [" & iIndex.IndexName & "] ON [" & modDatabase.EscapeTableName(tTable.TableName) & "] (" & String.Join(", ", lstIndexParts.ToArray) & ") ON [PRIMARY];"
        End If

        Return strSql
    End Function

    Public Shared Function GenerateDropIndex(tTable As Table, iIndex As Index) As String
        Dim strSql As String
        strSql = "DROP INDEX [" & iIndex.IndexName & "] ON [" & modDatabase.EscapeTableName(tTable.TableName) & "];"

        Return strSql
    End Function

    ''' <summary>
    ''' strSql first holds each column definition in turn and is only overwritten with the whole
    ''' statement after the loop. lstForceNullable names fields, matched exactly, that become NULL
    ''' regardless of IsNullable or IsIdentity.
    ''' </summary>
    Public Shared Function GenerateAddTable(tTable As Table, Optional blnIncludePrimaryKeys As Boolean = True, Optional strTableNameOverride As String = Nothing, Optional lstForceNullable As List(Of String) = Nothing) As String
        Dim strSql As String

        Dim lstColumnParts As New List(Of String)
        For Each cColumn As Column In tTable.Columns
            strSql = "[" & cColumn.FieldName & "] [" & cColumn.FieldType.ToUpper & "]"
            If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
                strSql = strSql & "(" & cColumn.FieldTypeParam1.Value & "," & cColumn.FieldTypeParam2.Value & ")"
            ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
                If cColumn.FieldTypeParam1.Value = -1 Then
                    strSql = strSql & "(MAX)"
                Else
                    strSql = strSql & "(" & cColumn.FieldTypeParam1.Value & ")"
                End If
            End If
            ' Unlike GenerateAddColumn, a missing default does not force NULL here; a column is
            ' NOT NULL unless it is nullable and not identity, or is forced by name.
            If (cColumn.IsNullable AndAlso Not cColumn.IsIdentity) OrElse (lstForceNullable IsNot Nothing AndAlso lstForceNullable.Contains(cColumn.FieldName)) Then strSql = strSql & " NULL" Else strSql = strSql & " NOT NULL"
            If cColumn.DefaultValue IsNot Nothing Then strSql = strSql & " DEFAULT (" & cColumn.DefaultValue & ")"
            If cColumn.IsIdentity Then
                strSql &= " IDENTITY(1,1)"
            End If
            lstColumnParts.Add(strSql)
        Next

        If blnIncludePrimaryKeys Then
            Dim lstPrimaryKeyParts As New List(Of String)
            For Each strPrimaryKeyColumn As String In tTable.PrimaryKeys
                lstPrimaryKeyParts.Add("[" & strPrimaryKeyColumn & "] ASC")
            Next
            ' When the table has no primary key columns, no key clause is written even though one
            ' was requested.
            If lstPrimaryKeyParts.Count > 0 Then
                lstColumnParts.Add("PRIMARY KEY CLUSTERED (" & String.Join(", ", lstPrimaryKeyParts.ToArray) & ")")
            End If
        End If

        strSql = "CREATE TABLE [" & modDatabase.EscapeTableName(If(strTableNameOverride, tTable.TableName)) & "] (" & String.Join(", ", lstColumnParts.ToArray) & ");"

        Return strSql
    End Function

    Public Shared Function GenerateDropTable(tTable As Table) As String
        Dim strSql As String

        strSql = "DROP TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "];"

        Return strSql
    End Function

    ''' <summary>
    ''' The key is added without a name or clustering keyword, leaving both to SQL Server's
    ''' defaults.
    ''' </summary>
    Public Shared Function GenerateAddPrimaryKeyConstraint(tTable As Table) As String
        Dim strSql As String

        Dim lstPrimaryKeyParts As New List(Of String)
        For Each strPrimaryKeyColumn As String In tTable.PrimaryKeys
            lstPrimaryKeyParts.Add("[" & strPrimaryKeyColumn & "] ASC")
        Next

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD PRIMARY KEY (" & String.Join(", ", lstPrimaryKeyParts.ToArray) & ");"

        Return strSql
    End Function

    ''' <summary>
    ''' Primary keys are dropped by constraint name, so PrimaryKeyConstraint must hold the existing
    ''' name.
    ''' </summary>
    Public Shared Function GenerateDropPrimareKeyConstraint(tTable As Table) As String
        Dim strSql As String

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP CONSTRAINT [" & tTable.PrimaryKeyConstraint & "];"

        Return strSql
    End Function

    ''' <summary>
    ''' The default constraint is unnamed; GenerateDropDefaultConstraint later depends on
    ''' DefaultValueConstraintName to remove it.
    ''' </summary>
    Public Shared Function GenerateAddDefaultConstraint(tTable As Table, cColumn As Column) As String
        Dim strSql As String

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD DEFAULT (" & cColumn.DefaultValue & ") FOR [" & cColumn.FieldName & "];"

        Return strSql
    End Function

    Public Shared Function GenerateDropDefaultConstraint(tTable As Table, cColumn As Column) As String
        Dim strSql As String

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP CONSTRAINT [" & cColumn.DefaultValueConstraintName & "];"

        Return strSql
    End Function

    Public Shared Function GenerateDropForeignKey(tTable As Table, fkKey As ForeignKey) As String
        Dim strSql As String

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] DROP CONSTRAINT [" & fkKey.Name & "];"

        Return strSql
    End Function

    Public Shared Function GenerateAddForeignKey(tTable As Table, fkKey As ForeignKey) As String
        Dim strSql As String

        Dim lstChildTables As New List(Of String)
        Dim lstReferencedTables As New List(Of String)
        ' Columns are collected in References order, so the nth child column pairs with the nth
        ' referenced column. Example: (ParentId → Id) gives FOREIGN KEY ([ParentId]) REFERENCES
        ' [Parent] ([Id]).
        For Each fkrReference As ForeignKeyReference In fkKey.References
            lstChildTables.Add(fkrReference.ChildColumn)
            lstReferencedTables.Add(fkrReference.ReferencedColumn)
        Next

        strSql = "ALTER TABLE [" & modDatabase.EscapeTableName(tTable.TableName) & "] ADD CONSTRAINT [" & fkKey.Name & "] FOREIGN KEY ([" & String.Join("], [", lstChildTables) & "]) REFERENCES [" & modDatabase.EscapeTableName(fkKey.ReferencedTableName) & "] ([" & String.Join("], [", lstReferencedTables) & "]) ON UPDATE " & CascadeActionString(fkKey.UpdateAction) & " ON DELETE " & CascadeActionString(fkKey.DeleteAction) & ";"

        Return strSql
    End Function

    ''' <summary>
    ''' The schema is fixed to dbo, and the view body follows AS on its own line.
    ''' </summary>
    Public Shared Function GenerateCreateView(strViewName As String, strViewSql As String) As String
        Return String.Format("CREATE VIEW [dbo].[{0}]{1}AS{2}{3};", modDatabase.EscapeTableName(strViewName), vbCrLf, vbCrLf, strViewSql)
    End Function

    Public Shared Function GenerateAlterView(strViewName As String, strViewSql As String) As String
        Return String.Format("ALTER VIEW [dbo].[{0}]{1}AS{2}{3};", modDatabase.EscapeTableName(strViewName), vbCrLf, vbCrLf, strViewSql)
    End Function

    ''' <summary>
    ''' Assigning to the function name sets the value returned at End Function. Any value outside
    ''' the four known actions maps to NO ACTION.
    ''' </summary>
    Private Shared Function CascadeActionString(caAction As CascadeAction) As String
        Select Case caAction
            Case CascadeAction.NoAction : CascadeActionString = "NO ACTION"
            Case CascadeAction.Cascade : CascadeActionString = "CASCADE"
            Case CascadeAction.SetNull : CascadeActionString = "SET NULL"
            Case CascadeAction.SetDefault : CascadeActionString = "SET DEFAULT"
            Case Else : Return "NO ACTION"
        End Select
    End Function

    ''' <summary>
    ''' Example: "nvarchar" with Param1 100 and no Param2 gives [NVARCHAR](100).
    ''' </summary>
    Private Shared Function GetFieldTypeString(cColumn As Column) As String
        GetFieldTypeString = String.Format("[{0}]", cColumn.FieldType.ToUpper())
        If cColumn.FieldTypeParam1.HasValue AndAlso cColumn.FieldTypeParam2.HasValue Then
            GetFieldTypeString &= String.Format("({0},{1})", cColumn.FieldTypeParam1.Value, cColumn.FieldTypeParam2.Value)
        ElseIf cColumn.FieldTypeParam1.HasValue AndAlso Not cColumn.FieldTypeParam2.HasValue Then
            If cColumn.FieldTypeParam1.Value = -1 Then
                GetFieldTypeString &= "(MAX)"
            Else
                GetFieldTypeString &= String.Format("({0})", cColumn.FieldTypeParam1.Value)
            End If
        End If
    End Function

End Class
