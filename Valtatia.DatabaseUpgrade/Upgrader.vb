Public Class Upgrader

    Public Event FieldUpgradeCheck As EventHandler(Of FieldUpgradeCheckEventArgs)

    ''' <summary>
    ''' These settings are Shared, so they apply to every Upgrader in the process. With precision 12
    ''' and scale 4 the comparison type is decimal(12,4): 8 digits before the point and 4 after, up
    ''' to 99999999.9999.
    ''' </summary>
    Public Shared Property ConvertMoneyToDecimal As Boolean = False
    Public Shared Property ConvertMoneyToDecimalPrecision As Integer = 12
    Public Shared Property ConvertMoneyToDecimalScale As Integer = 4

    '''<summary>Generates a series of SQL statements to bring the current database in line with the provided schema, using the default upgrade options.</summary>
    '''<param name="dCurrentSchema">The schema of the database that is to be upgraded.</param>
    '''<param name="dNewSchema">The schema the database is to be upgraded to.</param>
    '''<returns>A list of SQL batches that can be executed in order to bring the database in line with the new schema.</returns>
    Public Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database) As List(Of String)
        Dim lstResults As New List(Of String)
        ' The options decide the target first; the builder then scripts only the differences
        ' between the current schema and that target.
        Dim dAdjustedDatabaseSchema As Database = Me.AdjustDatabaseSchema(dCurrentSchema, dNewSchema)
        lstResults = BuildDatabaseUpgradeScript(dCurrentSchema, dAdjustedDatabaseSchema, Nothing)
        Return lstResults
    End Function

    '''<summary>Generates a series of SQL statements to bring the current database in line with the provided schema, using the specified upgrade options.</summary>
    '''<param name="dCurrentSchema">The schema of the database that is to be upgraded.</param>
    '''<param name="dNewSchema">The schema the database is to be upgraded to.</param>
    '''<param name="uoOptions">Specifies how the local database should be upgraded to appropriately match the provided schema.</param>
    '''<returns>A list of SQL batches that can be executed in order to bring the database in line with the new schema.</returns>
    Public Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database, uoOptions As UpgradeOptions) As List(Of String)
        Dim lstResults As New List(Of String)
        Dim dAdjustedDatabaseSchema As Database = Me.AdjustDatabaseSchema(dCurrentSchema, dNewSchema, uoOptions)
        lstResults = BuildDatabaseUpgradeScript(dCurrentSchema, dAdjustedDatabaseSchema, Nothing)
        Return lstResults
    End Function

    '''<summary>Generates a series of SQL statements to bring the current database in line with the provided schema, using the default upgrade options, and populates the provided list with any tables or views that are either being changed or added.</summary>
    '''<param name="dCurrentSchema">The schema of the database that is to be upgraded.</param>
    '''<param name="dNewSchema">The schema the database is to be upgraded to.</param>
    '''<param name="lstChangeLog">The list to be populated with the tables or views that are being changed or added.</param>
    '''<returns>A list of SQL batches that can be executed in order to bring the database in line with the new schema.</returns>
    Public Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database, lstChangeLog As List(Of String)) As List(Of String)
        Dim lstResults As New List(Of String)
        Dim dAdjustedDatabaseSchema As Database = Me.AdjustDatabaseSchema(dCurrentSchema, dNewSchema)
        lstResults = BuildDatabaseUpgradeScript(dCurrentSchema, dAdjustedDatabaseSchema, lstChangeLog)
        Return lstResults
    End Function

    '''<summary>Generates a series of SQL statements to bring the current database in line with the provided schema, using the specified upgrade options, and populates the provided list with any tables or views that are either being changed or added.</summary>
    '''<param name="dCurrentSchema">The schema of the database that is to be upgraded.</param>
    '''<param name="dNewSchema">The schema the database is to be upgraded to.</param>
    '''<param name="lstChangeLog">The list to be populated with the tables or views that are being changed or added.</param>
    '''<param name="uoOptions">Specifies how the local database should be upgraded to appropriately match the provided schema.</param>
    '''<returns>A list of SQL batches that can be executed in order to bring the database in line with the new schema.</returns>
    Public Function GenerateUpgradeScripts(dCurrentSchema As Database, dNewSchema As Database, lstChangeLog As List(Of String), uoOptions As UpgradeOptions) As List(Of String)
        Dim lstResults As New List(Of String)
        Dim dAdjustedDatabaseSchema As Database = Me.AdjustDatabaseSchema(dCurrentSchema, dNewSchema, uoOptions)
        lstResults = BuildDatabaseUpgradeScript(dCurrentSchema, dAdjustedDatabaseSchema, lstChangeLog)
        Return lstResults
    End Function

    ''' <summary>
    ''' Uses a default UpgradeOptions instance.
    ''' </summary>
    Public Function AdjustDatabaseSchema(dLocal As Database, dRequired As Database) As Database
        Return AdjustDatabaseSchema(dLocal, dRequired, New UpgradeOptions())
    End Function

    Public Function AdjustDatabaseSchema(dLocal As Database, dRequired As Database, uoOptions As UpgradeOptions) As Database
        ' The adjusted schema holds only tables and views from the required schema. Local objects
        ' absent from it never reach the script builder, so no DROP is generated for them.
        Dim dAdjusted As New Database

        '   tables
        For Each tRequired As Table In dRequired.Tables
            Dim blnFound As Boolean = False

            For Each tLocal As Table In dLocal.Tables
                If tLocal.TableName.Equals(tRequired.TableName, StringComparison.OrdinalIgnoreCase) Then
                    dAdjusted.Tables.Add(AdjustTableSchema(tLocal, tRequired, uoOptions))
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                ' A required table missing locally is added only when TablesAddNew is set.
                ' Otherwise it is left out and no CREATE TABLE is produced.
                If uoOptions.TablesAddNew Then dAdjusted.Tables.Add(tRequired.Clone())
            End If
        Next

        '   views
        For Each vRequired As View In dRequired.Views
            Dim blnFound As Boolean = False

            For Each vLocal As View In dLocal.Views
                If vLocal.ViewName.Equals(vRequired.ViewName, StringComparison.OrdinalIgnoreCase) Then
                    ' With ViewsAdjustExisting off, the local view definition is kept. The script
                    ' builder then sees no difference and issues no ALTER.
                    If uoOptions.ViewsAdjustExisting Then
                        dAdjusted.Views.Add(vRequired.Clone)
                    Else
                        dAdjusted.Views.Add(vLocal.Clone)
                    End If
                    blnFound = True
                End If
            Next
            If Not blnFound AndAlso uoOptions.ViewsAddNew Then dAdjusted.Views.Add(vRequired.Clone)
        Next

        Return dAdjusted
    End Function

    Private Function AdjustTableSchema(tLocal As Table, tRequired As Table, uoOptions As UpgradeOptions) As Table

        Dim tAdjusted As New Table
        tAdjusted.TableName = tRequired.TableName

        '   columns
        For Each cRequired As Column In tRequired.Columns
            Dim blnFound As Boolean = False

            For Each cLocal As Column In tLocal.Columns
                If cLocal.FieldName.Equals(cRequired.FieldName, StringComparison.OrdinalIgnoreCase) Then
                    tAdjusted.Columns.Add(AdjustColumnSchema(tRequired, cLocal, cRequired, uoOptions))
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound AndAlso uoOptions.ColumnsAddNew Then tAdjusted.Columns.Add(cRequired)
        Next

        '   primary keys
        If uoOptions.PrimaryKeysAddNew Then
            '   add any new primary key
            For Each strPKColumn As String In tRequired.PrimaryKeys
                If Not tAdjusted.PrimaryKeys.Contains(strPKColumn) Then tAdjusted.PrimaryKeys.Add(strPKColumn)
            Next
        Else
            '   add any existing primary keys
            For Each strPKColumn As String In tLocal.PrimaryKeys
                If Not tAdjusted.PrimaryKeys.Contains(strPKColumn) Then tAdjusted.PrimaryKeys.Add(strPKColumn)
            Next
        End If

        '   remove any removed primary keys
        If uoOptions.PrimaryKeysRemoveOld Then
            ' With PrimaryKeysAddNew the list already holds just the required columns. Otherwise
            ' it holds the local ones, and this step trims them to those also required. Example:
            ' local (A,B), required (A,C), AddNew off and RemoveOld on gives (A).
            Dim lstRemove As List(Of String) = New List(Of String)

            For Each strPKColumn As String In tAdjusted.PrimaryKeys
                If Not tRequired.PrimaryKeys.Contains(strPKColumn) Then lstRemove.Add(strPKColumn)
            Next

            For Each strPKColumn As String In lstRemove
                tAdjusted.PrimaryKeys.Remove(strPKColumn)
            Next
        End If

        '   indexes
        For Each iRequired As Index In tRequired.Indexes
            Dim blnFound As Boolean = False

            For Each iLocal As Index In tLocal.Indexes
                If iLocal.IndexName.Equals(iRequired.IndexName, StringComparison.OrdinalIgnoreCase) Then
                    tAdjusted.Indexes.Add(AdjustIndexSchema(iLocal, iRequired, uoOptions))
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound AndAlso uoOptions.IndexesAddNew Then
                tAdjusted.Indexes.Add(iRequired)
            End If
        Next

        '   any removals?
        If uoOptions.IndexesRemoveOld Then
            Dim lstDeletions As New List(Of Index)
            Dim blnFound As Boolean

            '   explicitly mark any not existing
            For Each iLocal As Index In tLocal.Indexes
                blnFound = False
                For Each iRequired As Index In tRequired.Indexes
                    If iLocal.IndexName.Equals(iRequired.IndexName, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If Not blnFound Then lstDeletions.Add(iLocal)
            Next
            For Each iRemove As Index In lstDeletions
                tLocal.Indexes.Remove(iRemove)
            Next
        Else
            Dim blnFound As Boolean
            '   explicitly add any existing
            For Each iLocal As Index In tLocal.Indexes
                blnFound = False
                For Each iExisting As Index In tAdjusted.Indexes
                    If iLocal.IndexName.Equals(iExisting.IndexName, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If Not blnFound Then tAdjusted.Indexes.Add(iLocal)
            Next
        End If

        '   foreign keys
        '   No point in being smart about this, let's just add 'em all
        '   We'll take out conflicts when filtering the adjusted database.
        For Each fkLocal As ForeignKey In tLocal.ForeignKeys
            tAdjusted.ForeignKeys.Add(fkLocal.Clone)
        Next
        ' The starting point is every local key. AddNew appends required keys not matched by name,
        ' AdjustExisting overwrites matched ones with the required definition, and RemoveOld drops
        ' any key whose name the required table lacks.
        If uoOptions.ForeignKeysAddNew Then
            For Each fkRequired As ForeignKey In tRequired.ForeignKeys
                Dim blnFound As Boolean = False
                For Each fkExisting As ForeignKey In tAdjusted.ForeignKeys
                    If fkExisting.Name.Equals(fkRequired.Name, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If Not blnFound Then
                    tAdjusted.ForeignKeys.Add(fkRequired)
                End If
            Next
        End If
        If uoOptions.ForeignKeysAdjustExisting Then
            For Each fkRequired As ForeignKey In tRequired.ForeignKeys
                For Each fkExisting As ForeignKey In tAdjusted.ForeignKeys
                    If fkExisting.Name.Equals(fkRequired.Name, StringComparison.OrdinalIgnoreCase) Then
                        fkExisting.CopyFrom(AdjustForignKey(fkExisting, fkRequired, uoOptions))
                        Exit For
                    End If
                Next
            Next
        End If

        '   do we need to check for and remove foreign keys that need to be removed?
        If uoOptions.ForeignKeysRemoveOld Then
            Dim lstFKsToRemove As New List(Of ForeignKey)
            Dim blnFound As Boolean

            For Each fkExisting As ForeignKey In tAdjusted.ForeignKeys
                blnFound = False
                For Each fkRequired As ForeignKey In tRequired.ForeignKeys
                    If fkExisting.Name.Equals(fkRequired.Name, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If Not blnFound Then
                    lstFKsToRemove.Add(fkExisting)
                End If
            Next

            For Each fkToRemove As ForeignKey In lstFKsToRemove
                tAdjusted.ForeignKeys.Remove(fkToRemove)
            Next
        End If

        Return tAdjusted

    End Function

    Private Function AdjustColumnSchema(tRequired As Table, cLocal As Column, cRequired As Column, uoOptions As UpgradeOptions) As Column

        Dim cAdjusted As New Column() With {
            .FieldName = cRequired.FieldName
        }

        '   datatype
        If uoOptions.ColumnsAlterDataType Then
            ' This replaces the column created above, so its name and type come from
            ' UpgradeFieldDataType.
            cAdjusted = DataType.UpgradeFieldDataType(cLocal, cRequired)
        Else
            cAdjusted.FieldType = cLocal.FieldType
            cAdjusted.FieldTypeParam1 = cLocal.FieldTypeParam1
            cAdjusted.FieldTypeParam2 = cLocal.FieldTypeParam2
        End If

        '   default value
        If uoOptions.ColumnsSetDefaultValue Then
            cAdjusted.DefaultValue = cRequired.DefaultValue
            cAdjusted.DefaultValueConstraintName = cRequired.DefaultValueConstraintName
        Else
            cAdjusted.DefaultValue = cLocal.DefaultValue
            cAdjusted.DefaultValueConstraintName = cLocal.DefaultValueConstraintName
        End If

        '   nullability
        If cLocal.IsNullable AndAlso Not cRequired.IsNullable AndAlso uoOptions.ColumnsSetNullable Then
            ' A column that is nullable locally is never tightened to NOT NULL, even when the
            ' required schema asks for it. Only a change towards nullable is applied.
            cAdjusted.IsNullable = True
        ElseIf uoOptions.ColumnsSetNullable Then
            cAdjusted.IsNullable = cRequired.IsNullable
        Else
            cAdjusted.IsNullable = cLocal.IsNullable
        End If

        '   identity
        If uoOptions.ColumnsSetIdentity Then
            cAdjusted.IsIdentity = cRequired.IsIdentity
        Else
            cAdjusted.IsIdentity = cLocal.IsIdentity
        End If

        '   raise any event to allow for a more specific decision
        RaiseEvent FieldUpgradeCheck(Me, New FieldUpgradeCheckEventArgs(tRequired.TableName, cRequired.FieldName, cAdjusted, cRequired))

        ' FieldUpgradeCheck handlers see the column after every option rule has been applied. It
        ' is returned right after the event, with nothing further changing it here.
        Return cAdjusted

    End Function

    ''' <summary>
    ''' Name, uniqueness and columns all come from one side; the two are never mixed.
    ''' </summary>
    Private Function AdjustIndexSchema(iLocal As Index, iRequired As Index, uoOptions As UpgradeOptions) As Index
        Dim iAdjusted As New Index

        If uoOptions.IndexesAdjustExisting Then
            iAdjusted.IndexName = iRequired.IndexName
            iAdjusted.IsUnique = iRequired.IsUnique
            iAdjusted.Columns.AddRange(iRequired.Columns)
        Else
            iAdjusted.IndexName = iLocal.IndexName
            iAdjusted.IsUnique = iLocal.IsUnique
            iAdjusted.Columns.AddRange(iLocal.Columns)
        End If

        Return iAdjusted
    End Function

    ''' <summary>
    ''' Every property comes from the required key; the local key only supplies the name match.
    ''' </summary>
    Private Function AdjustForignKey(fkLocal As ForeignKey, fkRequired As ForeignKey, uoOptions As UpgradeOptions) As ForeignKey
        Dim fkAdjusted As New ForeignKey

        fkAdjusted.Name = fkRequired.Name
        fkAdjusted.ReferencedTableName = fkRequired.ReferencedTableName
        fkAdjusted.DeleteAction = fkRequired.DeleteAction
        fkAdjusted.UpdateAction = fkRequired.UpdateAction
        fkAdjusted.References.Clear()

        For Each fkrRequired As ForeignKeyReference In fkRequired.References
            fkAdjusted.References.Add(fkrRequired)
        Next

        Return fkAdjusted
    End Function

    Private Function BuildDatabaseUpgradeScript(dLocal As Database, dRequired As Database, lstChangeLog As List(Of String)) As List(Of String)
        Dim lstResults As New List(Of String)
        Dim blnFound As Boolean
        ' Tracks which local foreign keys are still in place as table scripts drop them. Its state
        ' carries across all tables and drives the drop and add passes below.
        Dim fkmForeignKeys As New ForeignKeyManager(dLocal)

        '   tables
        For Each tRequired As Table In dRequired.Tables
            blnFound = False
            For Each tLocal As Table In dLocal.Tables
                If tLocal.TableName.Equals(tRequired.TableName, StringComparison.OrdinalIgnoreCase) Then
                    lstResults.AddRange(BuildTableUpgradeScript(tLocal, tRequired, fkmForeignKeys, lstChangeLog))
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                ' Change log entries are upper case. A new or rebuilt table is logged by its name,
                ' an altered or added column as TABLE.COLUMN (for example ORDERS.CUSTOMERID), and
                ' a created or altered view by its name.
                If lstChangeLog IsNot Nothing Then lstChangeLog.Add(tRequired.TableName.ToUpper())
                lstResults.Add(Sql.GenerateAddTable(tRequired, True, Nothing, Nothing))

                '   add indexes for new table
                For Each iRequired As Index In tRequired.Indexes
                    ' A new table gets its indexes right after creation; its foreign keys come
                    ' from the key pass below.
                    lstResults.Add(Sql.GenerateAddIndex(tRequired, iRequired))
                Next
            End If
        Next

        '   foreign keys
        For Each remove As TableKeyPair In fkmForeignKeys.GetKeysToDrop(dRequired)
            lstResults.Add(Sql.GenerateDropForeignKey(remove.Table, remove.Key))
        Next
        ' Key adds come after every table batch and every key drop. A redefined key is therefore
        ' removed before its replacement is created, and new tables exist before keys point at
        ' them.
        For Each add As TableKeyPair In fkmForeignKeys.GetKeysToAdd(dRequired)
            lstResults.Add(Sql.GenerateAddForeignKey(add.Table, add.Key))
        Next

        '   views
        For Each vRequired As View In dRequired.Views
            ' Views are handled after all table and key batches, so their SQL runs against the
            ' upgraded tables.
            blnFound = False

            For Each vLocal As View In dLocal.Views
                If vLocal.ViewName.Equals(vRequired.ViewName, StringComparison.OrdinalIgnoreCase) Then
                    ' Any textual difference in the view SQL, whitespace included, produces an
                    ' ALTER VIEW.
                    If vLocal.ViewSql <> vRequired.ViewSql Then
                        If lstChangeLog IsNot Nothing Then lstChangeLog.Add(vRequired.ViewName.ToUpper())
                        lstResults.Add(Sql.GenerateAlterView(vRequired.ViewName, vRequired.ViewSql))
                    End If
                    blnFound = True
                End If

            Next

            If blnFound = False Then
                If lstChangeLog IsNot Nothing Then lstChangeLog.Add(vRequired.ViewName.ToUpper())
                lstResults.Add(Sql.GenerateCreateView(vRequired.ViewName, vRequired.ViewSql))
            End If

        Next

        Return lstResults
    End Function

    Private Function BuildTableUpgradeScript(tLocal As Table, tRequired As Table, fkmForeignKeys As ForeignKeyManager, lstChangeLog As List(Of String)) As List(Of String)
        Dim lstResults As List(Of String)
        Dim blnRecreateTable As Boolean

        '   do check to see if we need to recreate the table
        For Each cRequired As Column In tRequired.Columns
            For Each cLocal As Column In tLocal.Columns
                If cLocal.FieldName.Equals(cRequired.FieldName, StringComparison.OrdinalIgnoreCase) Then
                    ' SQL Server cannot add or remove IDENTITY through ALTER COLUMN, so these
                    ' cases force a full rebuild. They are: identity dropped from any column,
                    ' identity added to a primary key column, or any other difference (default
                    ' included) on an identity primary key column.
                    If cLocal.IsIdentity AndAlso Not cRequired.IsIdentity Then
                        blnRecreateTable = True
                    ElseIf Not cLocal.IsIdentity AndAlso cRequired.IsIdentity AndAlso tLocal.PrimaryKeys.Contains(cLocal.FieldName) Then
                        blnRecreateTable = True
                    ElseIf cLocal.IsIdentity AndAlso tLocal.PrimaryKeys.Contains(cLocal.FieldName) Then
                        If Not CompareColumn(cLocal, cRequired, True) Then blnRecreateTable = True
                    End If
                End If
            Next
        Next

        '   upgrade the table
        If blnRecreateTable Then
            lstResults = BuildTableRecreateScript(tLocal, tRequired, fkmForeignKeys)
            If lstChangeLog IsNot Nothing Then
                ' A rebuilt table is logged once by name rather than per column.
                lstChangeLog.Add(tRequired.TableName.ToUpper())
            End If
        Else
            lstResults = BuildTableModifyScript(tLocal, tRequired, fkmForeignKeys, lstChangeLog)
        End If

        Return lstResults
    End Function

    ''' <summary>
    ''' Rebuilds the table. It creates a copy under a temporary name, copies the data, drops the
    ''' original, renames the copy, then adds the primary key and indexes.
    ''' </summary>
    Private Function BuildTableRecreateScript(tLocal As Table, tRequired As Table, fkmForeignKeys As ForeignKeyManager) As List(Of String)
        Dim lstResults As New List(Of String)
        Dim lstBatches As New List(Of String)()
        Dim strTempTableName As String

        '   first, we need to drop any constraints that may exist on the table.  This includes
        '   foreign key constraints on other tables that reference the current table.
        For Each fkExisting As ForeignKey In tLocal.ForeignKeys
            lstResults.Add(Sql.GenerateDropForeignKey(tLocal, fkExisting))
            fkmForeignKeys.RecordKeyDropped(tLocal, fkExisting)
        Next
        ' Keys on other tables that point here must go before this table can be dropped. Recording
        ' them as dropped lets the key pass after all tables recreate them.
        For Each remove As TableKeyPair In fkmForeignKeys.GetKeysReferencingTable(tLocal)
            lstResults.Add(Sql.GenerateDropForeignKey(remove.Table, remove.Key))
            fkmForeignKeys.RecordKeyDropped(remove.Table, remove.Key)
        Next

        '   generate a temp table name
        strTempTableName = tRequired.TableName & "_Upg_" & Guid.NewGuid().ToString().Replace("-", "")

        '   create the new table
        Dim lstLocalColumns As List(Of String) = tLocal.Columns.Select(Function(c) c.FieldName).ToList
        Dim lstInsertColumns As New List(Of String)
        For Each cRequired As Column In tRequired.Columns
            If Not lstLocalColumns.Contains(cRequired.FieldName) Then lstInsertColumns.Add(cRequired.FieldName)
        Next
        ' The temporary name is the table name, then "_Upg_", then the 32 hex digits of a new GUID
        ' with its hyphens removed. For example, "Orders_Upg_" followed by 32 hex digits, so
        ' repeated runs do not collide.
        lstBatches.Add(Sql.GenerateAddTable(tRequired, False, strTempTableName, lstInsertColumns))
        lstBatches.Add($"ALTER TABLE [{modDatabase.EscapeTableName(strTempTableName)}] SET (LOCK_ESCALATION = TABLE);")

        '   copy over any data
        If tRequired.Columns.Any(Function(c) c.IsIdentity) Then lstBatches.Add("SET IDENTITY_INSERT [" & modDatabase.EscapeTableName(strTempTableName) & "] ON;")
        lstBatches.Add(Sql.GenerateTableDataCopy(tLocal, tRequired, True, Nothing, strTempTableName))
        ' Explicit values go into an identity column only while IDENTITY_INSERT is ON. SQL Server
        ' allows that on one table per session at a time, so it is switched OFF straight after the
        ' copy.
        If tRequired.Columns.Any(Function(c) c.IsIdentity) Then lstBatches.Add("SET IDENTITY_INSERT [" & modDatabase.EscapeTableName(strTempTableName) & "] OFF;")

        '   drop the old table
        lstBatches.Add("DROP TABLE [" & modDatabase.EscapeTableName(tLocal.TableName) & "];")

        '   rename the new table
        lstBatches.Add($"EXECUTE sp_rename N'{modDatabase.EscapeTableNameForQuotedString(strTempTableName)}', N'{modDatabase.EscapeTableNameForQuotedString(tRequired.TableName)}', 'OBJECT';")

        '   add the primary key constraint if needed
        If (tRequired.PrimaryKeys.Count > 0) Then lstBatches.Add(Sql.GenerateAddPrimaryKeyConstraint(tRequired))

        '   now add any indexes that might be needed
        For Each iRequired As Index In tRequired.Indexes
            lstBatches.Add(Sql.GenerateAddIndex(tRequired, iRequired))
        Next

        ' All rebuild steps are joined with CRLF into one entry, so they run as a single batch
        ' after the separate key drops above. The primary key and indexes are created after
        ' sp_rename, so they belong to the table under its final name.
        lstResults.Add(String.Join(vbCrLf, lstBatches))
        Return lstResults
    End Function

    ''' <summary>
    ''' Alters the table in place. Drops go to the front of the list and adds to the end. Since each
    ''' drop is inserted at position 0, later drops run before earlier ones.
    ''' </summary>
    Private Function BuildTableModifyScript(tLocal As Table, tRequired As Table, fkmForeignKeys As ForeignKeyManager, lstChangeLog As List(Of String)) As List(Of String)
        Dim lstResults As New List(Of String)
        Dim blnFound As Boolean
        Dim lstColumnsToRecheck As New List(Of Column)

        '   columns
        For Each cRequired As Column In tRequired.Columns
            blnFound = False

            For Each cLocal As Column In tLocal.Columns
                If cLocal.FieldName.Equals(cRequired.FieldName, StringComparison.OrdinalIgnoreCase) Then
                    ' With defaults included, this detects any change at all. The second call,
                    ' without defaults, decides whether ALTER COLUMN is needed, so a change only
                    ' to the default touches just the constraints.
                    If Not CompareColumn(cLocal, cRequired, True) Then
                        If lstChangeLog IsNot Nothing Then lstChangeLog.Add(tRequired.TableName.ToUpper() & "." & cRequired.FieldName.ToUpper())

                        '   if needed, drop an existing default value constraint before altering the column
                        If cLocal.DefaultValueConstraintName IsNot Nothing Then
                            ' SQL Server rejects ALTER COLUMN on a column bound to a default
                            ' constraint, so the drop is moved ahead of every alteration. The
                            ' required default is added back afterwards.
                            lstResults.Insert(0, Sql.GenerateDropDefaultConstraint(tLocal, cLocal))
                        End If

                        '   if needed, alter the column
                        If Not CompareColumn(cLocal, cRequired, False) Then
                            lstResults.Add(Sql.GenerateAlterColumn(tRequired, cRequired))
                        End If

                        '   if needed, create a new default value constraint
                        If cRequired.DefaultValue IsNot Nothing Then
                            lstResults.Add(Sql.GenerateAddDefaultConstraint(tRequired, cRequired))
                        End If

                        lstColumnsToRecheck.Add(cRequired)
                    End If
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound Then
                If lstChangeLog IsNot Nothing Then lstChangeLog.Add(tRequired.TableName.ToUpper() & "." & cRequired.FieldName.ToUpper())

                lstResults.Add(CStr(Sql.GenerateAddColumn(tRequired, cRequired)))
                lstColumnsToRecheck.Add(cRequired)
            End If
        Next

        '   resolve any foreign key conflicts - careful here.  there are two different scenarios
        '   that are of concern:
        '       1)  If we are removing the column, then we need to kill any foreign keys that reference this column,
        '           whether those references are on other tables or on this same table.
        '       2)  If we are modifying a column that is a part of a key _on_this_table_, kill the foreign keys pointing
        '           to this table (on other tables).  But, since we don't deal with foreign keys on this table that
        '           have columns that are part of keys, we do not need to worry about those.
        For Each cRequired As Column In lstColumnsToRecheck
            ' Keys on any table whose referenced column is changed or added are dropped first and
            ' recorded. GetKeysToAdd then recreates them: from the required schema for tables in
            ' it, or from the local definition for tables outside it.
            For Each remove As TableKeyPair In fkmForeignKeys.GetKeysReferencingColumn(tLocal, cRequired)
                lstResults.Insert(0, Sql.GenerateDropForeignKey(remove.Table, remove.Key))
                fkmForeignKeys.RecordKeyDropped(remove.Table, remove.Key)
            Next
        Next

        '   Decision as to whether we should include foreign keys is more deliberate than columns
        '       1)  If we remove a foreign key, we must remove all of its references (which means dropping and recreating
        '           the foreign key)
        '       2)  If we add a foreign key, we must add all of its references (which means dropping and recreating the
        '           foreign key.  Resolution of those kinds of conflicts are dealt with below.
        '
        '   In both cases, generating a whole new foreign key is the best solution.  Because of this, we can treat primary
        '   keys like we do columns.

        Dim blnPrimaryKeyChanged As Boolean = False
        Dim blnSchemaChange As Boolean = False

        '   primary keys
        blnPrimaryKeyChanged = False
        ' Primary key columns are compared as sets in both directions, ignoring case and order.
        ' Any change drops the whole constraint and adds the required one.
        For Each pkRequired As String In tRequired.PrimaryKeys
            blnFound = False

            For Each pkLocal As String In tLocal.PrimaryKeys
                If pkLocal.Equals(pkRequired, StringComparison.OrdinalIgnoreCase) Then
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound Then
                blnPrimaryKeyChanged = True
                Exit For
            End If

        Next

        '   schema change if we either added 1+ keys, or if we dropped 1+ keys
        If Not blnPrimaryKeyChanged Then
            For Each pkLocal As String In tLocal.PrimaryKeys
                blnFound = False

                For Each pkRequired As String In tRequired.PrimaryKeys
                    If pkLocal.Equals(pkRequired, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If Not blnFound Then
                    blnPrimaryKeyChanged = True
                    Exit For
                End If
            Next

        End If

        '   if the schema changed, remove any existing primary key constraint
        '   and add any new primary key constraints as needed
        If blnPrimaryKeyChanged Then
            ' A Nothing key list and an empty one are both treated as no key.
            If tLocal.PrimaryKeys IsNot Nothing AndAlso tLocal.PrimaryKeys.Count > 0 Then
                lstResults.Add(Sql.GenerateDropPrimareKeyConstraint(tLocal))
            End If
            If tRequired.PrimaryKeys IsNot Nothing AndAlso tRequired.PrimaryKeys.Count > 0 Then
                lstResults.Add(Sql.GenerateAddPrimaryKeyConstraint(tRequired))
            End If
        End If

        '   indexes
        For Each iRequired As Index In tRequired.Indexes
            blnFound = False

            For Each iLocal As Index In tLocal.Indexes
                If iLocal.IndexName.Equals(iRequired.IndexName, StringComparison.OrdinalIgnoreCase) Then
                    ' CompareIndex returns True when the index already matches. So True here means
                    ' leave it alone, and False means drop and recreate.
                    blnSchemaChange = CompareIndex(iLocal, iRequired)
                    ' A matching index is still rebuilt when it covers any column being altered or
                    ' added. Clearing the flag sends it to the drop-and-recreate path.
                    If blnSchemaChange Then
                        '   an unchanged index still has to be recreated if it uses a column
                        '   that is being changed
                        For Each cChangedColumn As Column In lstColumnsToRecheck
                            If iLocal.HasColumn(cChangedColumn.FieldName) Then
                                blnSchemaChange = False
                                Exit For
                            End If
                        Next
                    End If
                    If Not blnSchemaChange Then
                        ' The drop goes to the front so it runs before any ALTER COLUMN on the
                        ' indexed columns. The new definition is appended after them.
                        lstResults.Insert(0, Sql.GenerateDropIndex(tRequired, iLocal))
                        lstResults.Add(Sql.GenerateAddIndex(tRequired, iRequired))
                    End If
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound Then lstResults.Add(Sql.GenerateAddIndex(tRequired, iRequired))
        Next

        '   foreign keys
        For Each fkRequired As ForeignKey In tRequired.ForeignKeys
            '   check to see if this key already exists
            For Each fkLocal As ForeignKey In tLocal.ForeignKeys
                If fkLocal.Name.Equals(fkRequired.Name, StringComparison.OrdinalIgnoreCase) Then
                    blnSchemaChange = CompareForeignKey(fkLocal, fkRequired)
                    ' CompareForeignKey returns True when the key matches. A matching key, or one
                    ' already dropped for a column change, needs nothing here. Any other key
                    ' matched by name is dropped and recorded. Because it is then no longer known,
                    ' GetKeysToAdd recreates it from the required definition.
                    If blnSchemaChange OrElse
                        Not fkmForeignKeys.DoesKeyStillExist(tLocal, fkLocal) Then
                        Exit For
                    Else
                        '   Drop the existing foreign key if that key contains reference to a column that we
                        '   have changed. If we are dropping the primary key, then we need to drop the foreign
                        '   keys. If we are removing a column that is a part of a foreign key, well then we
                        '   have to kill it.
                        lstResults.Insert(0, Sql.GenerateDropForeignKey(tLocal, fkLocal))
                        fkmForeignKeys.RecordKeyDropped(tLocal, fkLocal)
                    End If
                    Exit For
                End If
            Next
        Next

        Return lstResults
    End Function

    Private Function CompareColumn(cLocal As Column, cRequired As Column, blnIncludeDefault As Boolean) As Boolean

        Dim strType1 As String = cLocal.FieldType
        Dim itp1 As Integer? = cLocal.FieldTypeParam1
        Dim itp2 As Integer? = cLocal.FieldTypeParam2
        Dim strType2 As String = cRequired.FieldType
        Dim itp3 As Integer? = cRequired.FieldTypeParam1
        Dim itp4 As Integer? = cRequired.FieldTypeParam2

        ' With ConvertMoneyToDecimal on, money and smallmoney compare as decimal with the shared
        ' precision and scale. With the defaults, a local money column equals a required
        ' decimal(12,4), and no alter is generated.
        If Upgrader.ConvertMoneyToDecimal Then
            If strType1.Equals("money", StringComparison.OrdinalIgnoreCase) OrElse
                strType1.Equals("smallmoney", StringComparison.OrdinalIgnoreCase) Then
                strType1 = "decimal"
                itp1 = Upgrader.ConvertMoneyToDecimalPrecision
                itp2 = Upgrader.ConvertMoneyToDecimalScale
            End If
            If strType2.Equals("money", StringComparison.OrdinalIgnoreCase) OrElse
                strType2.Equals("smallmoney", StringComparison.OrdinalIgnoreCase) Then
                strType2 = "decimal"
                itp3 = Upgrader.ConvertMoneyToDecimalPrecision
                itp4 = Upgrader.ConvertMoneyToDecimalScale
            End If
        End If

        If Not strType1.Equals(strType2, StringComparison.OrdinalIgnoreCase) Then
            Return False
        ElseIf cLocal.IsIdentity <> cRequired.IsIdentity Then
            Return False
        ElseIf cLocal.IsNullable <> cRequired.IsNullable Then
            Return False
        ElseIf Not Object.Equals(itp1, itp3) Then
            Return False
        ElseIf Not Object.Equals(itp2, itp4) Then
            Return False
        ElseIf blnIncludeDefault AndAlso Not Object.Equals(cLocal.DefaultValue, cRequired.DefaultValue) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True for the same uniqueness and the same set of columns. Column order is not
    ''' compared, so reordering columns alone never rebuilds an index.
    ''' </summary>
    Private Function CompareIndex(iLocal As Index, iRequired As Index) As Boolean
        If iLocal.IsUnique <> iRequired.IsUnique Then
            Return False
        ElseIf iLocal.Columns.Count <> iRequired.Columns.Count Then
            Return False
        Else
            For Each strColumn As String In iRequired.Columns
                If Not iLocal.Columns.Contains(strColumn) Then
                    Return False
                End If
            Next

            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when the referenced table, both actions and the pairs of child and referenced
    ''' column all match. The pairs are checked in both directions, ignoring case and order.
    ''' </summary>
    Private Function CompareForeignKey(fkLocal As ForeignKey, fkRequired As ForeignKey) As Boolean
        Dim blnFound As Boolean

        If Not fkLocal.ReferencedTableName.Equals(fkRequired.ReferencedTableName, StringComparison.OrdinalIgnoreCase) Then
            Return False
        ElseIf fkLocal.DeleteAction <> fkRequired.DeleteAction Then
            Return False
        ElseIf fkLocal.UpdateAction <> fkRequired.UpdateAction Then
            Return False
        ElseIf fkLocal.References.Count <> fkRequired.References.Count Then
            Return False
        Else
            '   check each reference
            For Each fkrLocal As ForeignKeyReference In fkLocal.References
                blnFound = False
                For Each fkrRequired As ForeignKeyReference In fkRequired.References
                    If fkrLocal.ChildColumn.Equals(fkrRequired.ChildColumn, StringComparison.OrdinalIgnoreCase) AndAlso fkrLocal.ReferencedColumn.Equals(fkrRequired.ReferencedColumn, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If Not blnFound Then Return False
            Next

            For Each fkrRequired As ForeignKeyReference In fkRequired.References
                blnFound = False
                For Each fkrLocal As ForeignKeyReference In fkLocal.References
                    If fkrLocal.ChildColumn.Equals(fkrRequired.ChildColumn, StringComparison.OrdinalIgnoreCase) AndAlso fkrLocal.ReferencedColumn.Equals(fkrRequired.ReferencedColumn, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If Not blnFound Then Return False
            Next

            '   keys appear the same
            Return True
        End If
    End Function

    ''' <summary>
    ''' Holds the current database's foreign keys as pairs of table and key, matched by table name
    ''' and key name, ignoring case. Known keys are still in place; dropped keys have already had a
    ''' DROP generated.
    ''' </summary>
    Private Class ForeignKeyManager
        Private m_lstKnownKeys As New List(Of TableKeyPair)
        Private m_lstDroppedKeys As New List(Of TableKeyPair)

        Public Sub New(dDatabase As Database)
            '   gather all known keys
            For Each tThis As Table In dDatabase.Tables
                For Each fkThis As ForeignKey In tThis.ForeignKeys
                    m_lstKnownKeys.Add(New TableKeyPair(tThis, fkThis))
                Next
            Next
        End Sub

        Public Sub RecordKeyDropped(tTable As Table, fkKey As ForeignKey)
            '   remove from live pool, but move to dropped pool
            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If kvpKey.Table.TableName.Equals(tTable.TableName, StringComparison.OrdinalIgnoreCase) AndAlso kvpKey.Key.Name.Equals(fkKey.Name, StringComparison.OrdinalIgnoreCase) Then
                    ' Removing from the list inside its own For Each works only because Exit For
                    ' follows at once. Continuing the loop after a Remove would throw
                    ' InvalidOperationException.
                    m_lstKnownKeys.Remove(kvpKey)
                    m_lstDroppedKeys.Add(kvpKey)
                    Exit For
                End If
            Next
        End Sub

        Public Function DoesKeyStillExist(tTable As Table, fkKey As ForeignKey) As Boolean
            '   check to see if the local table (and associated key) are still present
            '   in the list of keys that are to be checked against (m_lstKnownKeys).
            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If kvpKey.Table.TableName.Equals(tTable.TableName, StringComparison.OrdinalIgnoreCase) AndAlso kvpKey.Key.Name.Equals(fkKey.Name, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Function GetCurrentKeysOnTable(tTable As Table) As List(Of ForeignKey)
            Dim lstResults As New List(Of ForeignKey)

            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If kvpKey.Table.TableName.Equals(tTable.TableName, StringComparison.OrdinalIgnoreCase) Then
                    lstResults.Add(kvpKey.Key)
                End If
            Next

            Return lstResults
        End Function

        Public Function GetKeysReferencingTable(tTable As Table) As List(Of TableKeyPair)
            Dim lstResults As New List(Of TableKeyPair)

            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If kvpKey.Key.ReferencedTableName.Equals(tTable.TableName, StringComparison.OrdinalIgnoreCase) Then
                    For Each cColumn As ForeignKeyReference In kvpKey.Key.References
                        ' Each key is added once if it has at least one reference; a key with no
                        ' references is never returned.
                        If lstResults.Contains(kvpKey) Then
                            Exit For
                        Else
                            lstResults.Add(kvpKey)
                            Exit For
                        End If
                    Next
                End If
            Next

            Return lstResults
        End Function

        Public Function GetKeysReferencingColumn(tTable As Table, cColumn As Column) As List(Of TableKeyPair)
            Dim lstResults As New List(Of TableKeyPair)

            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If kvpKey.Key.ReferencedTableName.Equals(tTable.TableName, StringComparison.OrdinalIgnoreCase) Then
                    For Each cThis As ForeignKeyReference In kvpKey.Key.References
                        ' Only the referenced side is matched, not the child column. Keys on any
                        ' table qualify, including tTable itself.
                        If cThis.ReferencedColumn.Equals(cColumn.FieldName, StringComparison.OrdinalIgnoreCase) Then
                            If lstResults.Contains(kvpKey) Then Exit For
                            lstResults.Add(kvpKey)
                            Exit For
                        End If
                    Next
                End If
            Next

            Return lstResults
        End Function

        Public Function GetKnownTables() As List(Of String)
            Dim lstResults As New List(Of String)

            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If Not lstResults.Contains(kvpKey.Table.TableName.ToLower()) Then lstResults.Add(kvpKey.Table.TableName.ToLower())
            Next

            Return lstResults
        End Function

        Public Function GetKeysToDrop(dRequired As Database) As List(Of TableKeyPair)
            Dim lstDatabaseTables As New List(Of String)
            Dim lstRequiredKeys As New List(Of TableKeyPair)
            Dim blnFound As Boolean
            Dim lstResults As New List(Of TableKeyPair)

            For Each tTable As Table In dRequired.Tables
                lstDatabaseTables.Add(tTable.TableName.ToLower())
                For Each fkNew As ForeignKey In tTable.ForeignKeys
                    lstRequiredKeys.Add(New TableKeyPair(tTable, fkNew))
                Next
            Next

            ' Only tables present in the required schema are checked, so keys on other local
            ' tables are never dropped here. Keys already dropped by a table script are no longer
            ' known, so they are not dropped twice.
            For Each kvpKey As TableKeyPair In m_lstKnownKeys
                If lstDatabaseTables.Contains(kvpKey.Table.TableName.ToLower()) Then
                    blnFound = False
                    For Each kvpRequired As TableKeyPair In lstRequiredKeys
                        If kvpKey.Table.TableName.Equals(kvpRequired.Table.TableName, StringComparison.OrdinalIgnoreCase) AndAlso kvpKey.Key.Name.Equals(kvpRequired.Key.Name, StringComparison.OrdinalIgnoreCase) Then
                            blnFound = True
                            Exit For
                        End If
                    Next
                    If Not blnFound Then
                        lstResults.Add(kvpKey)
                    End If
                End If
            Next

            Return lstResults
        End Function

        Public Function GetKeysToAdd(dRequired As Database) As List(Of TableKeyPair)
            Dim lstDatabaseTables As New List(Of String)
            Dim lstRequiredKeys As New List(Of TableKeyPair)
            Dim blnFound As Boolean
            Dim lstResults As New List(Of TableKeyPair)

            For Each tTable As Table In dRequired.Tables
                lstDatabaseTables.Add(tTable.TableName.ToLower())
                For Each fkNew As ForeignKey In tTable.ForeignKeys
                    lstRequiredKeys.Add(New TableKeyPair(tTable, fkNew))
                Next
            Next

            ' A required key whose name is no longer known, because it is new or was dropped
            ' earlier, is created from its required definition.
            For Each kvpKey As TableKeyPair In lstRequiredKeys
                blnFound = False
                For Each kvpLocal As TableKeyPair In m_lstKnownKeys
                    If kvpLocal.Table.TableName.Equals(kvpKey.Table.TableName, StringComparison.OrdinalIgnoreCase) AndAlso kvpLocal.Key.Name.Equals(kvpKey.Key.Name, StringComparison.OrdinalIgnoreCase) Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If Not blnFound Then
                    lstResults.Add(kvpKey)
                End If
            Next

            '   add back any foreign keys that we removed from tables outside the required schema
            For Each kvpDropped As TableKeyPair In m_lstDroppedKeys
                ' Keys on tables outside the required schema have no required definition, so the
                ' local one is put back.
                If Not lstDatabaseTables.Contains(kvpDropped.Table.TableName.ToLower()) Then
                    lstResults.Add(kvpDropped)
                End If
            Next

            Return lstResults
        End Function

    End Class

    Private Class TableKeyPair
        Public Table As Table
        Public Key As ForeignKey

        Public Sub New(tTable As Table, fkKey As ForeignKey)
            Me.Table = tTable
            Me.Key = fkKey
        End Sub
    End Class

End Class
