Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient

''' <summary>
''' Every member is Shared and the class cannot be instantiated, so callers use it only through the
''' type name.
''' </summary>
Public MustInherit Class Schema

#Region "Schema Load and Save Methods"
	''' <summary>
	''' Loads a database schema from the specified XmlDocument
	''' </summary>
	Public Shared Function LoadSchema(ByVal xdSchema As XmlDocument) As Database
		Return Database.Load(xdSchema)
	End Function

	''' <summary>
	''' Loads a database schema from the specified XML string
	''' </summary>
	Public Shared Function LoadSchemaFromString(ByVal strSchemaXml As String) As Database
		Dim doc As XmlDocument = New XmlDocument
		doc.LoadXml(strSchemaXml)
		Return Database.Load(doc)
	End Function

	''' <summary>
	''' Loads a database schema from the specified Stream
	''' </summary>
	Public Shared Function LoadSchema(ByVal sStream As Stream) As Database
		Dim doc As XmlDocument = New XmlDocument
		doc.Load(sStream)
		Return Database.Load(doc)
	End Function

	''' <summary>
	''' Loads a database schema from the specified TextReader
	''' </summary>
	Public Shared Function LoadSchema(ByVal trReader As TextReader) As Database
		Dim doc As XmlDocument = New XmlDocument
		doc.Load(trReader)
		Return Database.Load(doc)
	End Function

	''' <summary>
	''' Loads a database schema from the specified XMLReader
	''' </summary>
	Public Shared Function LoadSchema(ByVal xrReader As XmlReader) As Database
		Dim doc As XmlDocument = New XmlDocument
		doc.Load(xrReader)
		Return Database.Load(doc)
	End Function

	''' <summary>
	''' Loads a database schema from the specified file
	''' </summary>
	Public Shared Function LoadSchemaFromFile(ByVal strFile As String) As Database
		Dim doc As XmlDocument = New XmlDocument
		doc.Load(strFile)
		Return Database.Load(doc)
	End Function

	''' <summary>
	''' Saves the specified database schema and returns an XMLDocument
	''' </summary>
	Public Shared Function SaveSchemaXmlDocument(ByVal dDatabase As Database) As XmlDocument
		Return dDatabase.Save
	End Function

	''' <summary>
	''' Saves the specified database schema and returns an XML string
	''' </summary>
	Public Shared Function SaveSchemaXmlString(ByVal dDatabase As Database) As String
		Dim doc As XmlDocument = dDatabase.Save

		' Note: An ISO encoded schema XML will be converted to UTF-8 and
		'		the encoding attribute will thus be wrong (saves as ISO).
		Dim bytes() As Byte
		Using ms As MemoryStream = New MemoryStream
			doc.Save(ms)
			bytes = ms.ToArray
		End Using
		' The byte order mark that the save writes is left out of the string.
		Return System.Text.Encoding.UTF8.GetString(bytes).TrimStart(ChrW(&HFEFF))
	End Function

	''' <summary>
	''' Saves the specified database to the specified stream
	''' </summary>
	Public Shared Sub SaveSchema(ByVal dDatabase As Database, ByVal sStream As Stream)
		dDatabase.Save.Save(sStream)
	End Sub

	''' <summary>
	''' Saves the specified database to the specified TextWriter
	''' </summary>
	Public Shared Sub SaveSchema(ByVal dDatabase As Database, ByVal twWriter As TextWriter)
		dDatabase.Save.Save(twWriter)
	End Sub

	''' <summary>
	''' Saves the specified database to the specified XmlWriter
	''' </summary>
	Public Shared Sub SaveSchema(ByVal dDatabase As Database, ByVal xwWriter As XmlWriter)
		dDatabase.Save.Save(xwWriter)
	End Sub

	''' <summary>
	''' Saves the specified database to the specified file
	''' </summary>
	Public Shared Sub SaveSchemaToFile(ByVal dDatabase As Database, ByVal strFile As String)
		dDatabase.Save.Save(strFile)
	End Sub

#End Region

#Region "Upgrade Script Generators"
	'--------------------------------------------------------------------
	' This method takes the specified database and builds the required
	' scripts to turn the old schema into the new schema.
	'
	' A connection to the database is required in order to query
	' the existing schema.
	'--------------------------------------------------------------------
	Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dNewSchema As Database) As System.Collections.Generic.List(Of String)

		' Generate the current database schema
		Dim upgrader As Upgrader = New Upgrader
		' The live schema is read on the caller's connection, inside the given transaction, before
		' any scripts are produced.
		Dim dCurrentSchema As Database = BuildDatabase(scConnection, stTransaction)
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema)
	End Function

	''' <summary>
	''' Generates the SQL upgrade script for updating the existing database with the new schema
	''' </summary>
	Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dNewSchema As Database, ByVal uoOptions As UpgradeOptions) As System.Collections.Generic.List(Of String)

		' Generate the current database schema
		Dim upgrader As Upgrader = New Upgrader
		Dim dCurrentSchema As Database = BuildDatabase(scConnection, stTransaction)
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, uoOptions)
	End Function
	

	'--------------------------------------------------------------------
	' This method takes the specified database and builds the required
	' scripts to turn the old schema into the new schema
	'--------------------------------------------------------------------
	Public Shared Function GenerateUpgradeScripts(ByVal dCurrentSchema As Database, ByVal dNewSchema As Database) As System.Collections.Generic.List(Of String)

		' Generate the update scripts and return
		Dim upgrader As Upgrader = New Upgrader
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema)
	End Function

	''' <summary>
	''' Takes the specified database and builds the required scripts to turn the old schema into the new schema
	''' </summary>
	Public Shared Function GenerateUpgradeScripts(ByVal dCurrentSchema As Database, ByVal dNewSchema As Database, ByVal uoOptions As UpgradeOptions) As System.Collections.Generic.List(Of String)

		' Generate the update scripts and return
		Dim upgrader As Upgrader = New Upgrader
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, uoOptions)

	End Function

	'--------------------------------------------------------------------
	' This method takes the specified database and builds the required
	' scripts to turn the old schema into the new schema.
	'
	' A connection to the database is required in order to query the
	' existing schema.
	'
	' Changes to the database structure will be added to the ChangeLog
	' table in the database.
	'--------------------------------------------------------------------
	Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dNewSchema As Database, ByVal lstChangeLog As System.Collections.Generic.List(Of String)) As System.Collections.Generic.List(Of String)

		' Generate the current database schema
		Dim upgrader As Upgrader = New Upgrader
		Dim dCurrentSchema As Database = BuildDatabase(scConnection, stTransaction)
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, lstChangeLog)
	End Function

	''' <summary>
	''' Takes the specified database and builds the required scripts to turn the old schema into the new schema.<br />
	''' Changes to the database structure will be added to the ChangeLog table in the database.
	''' </summary>
	Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dNewSchema As Database, ByVal lstChangeLog As System.Collections.Generic.List(Of String), ByVal uoOptions As UpgradeOptions) As System.Collections.Generic.List(Of String)

		' Generate the current database schema
		Dim upgrader As Upgrader = New Upgrader
		Dim dCurrentSchema As Database = BuildDatabase(scConnection, stTransaction)
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, lstChangeLog, uoOptions)
	End Function

	'--------------------------------------------------------------------
	' This method takes the specified database and builds the required
	' scripts to turn the old schema into the new schema.
	'
	' Changes to the database structure will be added to the ChangeLog
	' table in the database.
	'--------------------------------------------------------------------
	Public Shared Function GenerateUpgradeScripts(ByVal dCurrentSchema As Database, ByVal dNewSchema As Database, ByVal lstChangeLog As System.Collections.Generic.List(Of String)) As System.Collections.Generic.List(Of String)

		' Generate the update scripts and return
		Dim upgrader As Upgrader = New Upgrader
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, lstChangeLog)
	End Function

	'--------------------------------------------------------------------
	' This method takes the specified database and builds the required
	' scripts to turn the old schema into the new schema.
	'
	' Changes to the database structure will be added to the ChangeLog
	' table in the database.
	'--------------------------------------------------------------------
	Public Shared Function GenerateUpgradeScripts(ByVal dCurrentSchema As Database, ByVal dNewSchema As Database, ByVal lstChangeLog As System.Collections.Generic.List(Of String), ByVal uoOptions As UpgradeOptions) As System.Collections.Generic.List(Of String)

		' Generate the update scripts and return
		Dim upgrader As Upgrader = New Upgrader
		Return upgrader.GenerateUpgradeScripts(dCurrentSchema, dNewSchema, lstChangeLog, uoOptions)
	End Function

#End Region

#Region "Loading Schema"
	''' <summary>
	''' Loads the database schema for all tables in the database
	''' </summary>
	''' <param name="scConnection">Database Connection</param>
	''' <param name="stTransaction">Transaction Reference</param>
	Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Database
		' Loads every table and view in the database, not only those named in a required schema.
		Dim lstTables As List(Of String) = modDatabase.GetListOfTables(scConnection, stTransaction)
		Dim lstViews As List(Of String) = modDatabase.GetListOfViews(scConnection, stTransaction)
		Return GetDatabaseSchema(scConnection, stTransaction, lstTables.ToArray, lstViews.ToArray)
	End Function

	''' <summary>
	''' Loads the database schema for the tables and views from the provided database that exist in the current database
	''' </summary>
	''' <param name="scConnection">Database Connection</param>
	''' <param name="stTransaction">Transaction Reference</param>
	''' <param name="dMatchingDatabase">Database object containing tables and views to match</param>
	Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dMatchingDatabase As Database) As Database
		' Names are lowercased so matching ignores case. The names added below keep the database's
		' own casing, so a required "Customer" matches a database "CUSTOMER" and the table is
		' loaded as "CUSTOMER".
		Dim absTables As New List(Of String)
		Dim absViews As New List(Of String)
		For Each tT As Table In dMatchingDatabase.Tables
			absTables.Add(tT.TableName.ToLower)
		Next
		For Each vV As View In dMatchingDatabase.Views
			absViews.Add(vV.ViewName.ToLower)
		Next
		' Only objects present both in the database and in dMatchingDatabase are loaded. Required
		' tables or views missing from the database are simply absent from the result.
		Dim lstDbTables As List(Of String) = modDatabase.GetListOfTables(scConnection, stTransaction)
		Dim lstDbViews As List(Of String) = modDatabase.GetListOfViews(scConnection, stTransaction)
		Dim lstTables As New List(Of String)
		Dim lstViews As New List(Of String)
		For Each strT As String In lstDbTables
			If absTables.Contains(strT.ToLower) Then
				lstTables.Add(strT)
			End If
		Next
		For Each strV As String In lstDbViews
			If absViews.Contains(strV.ToLower) Then
				lstViews.Add(strV)
			End If
		Next
		Return GetDatabaseSchema(scConnection, stTransaction, lstTables, lstViews)
	End Function

	Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lstTables As List(Of String), ByVal lstViews As List(Of String)) As Database
		Return GetDatabaseSchema(scConnection, stTransaction, lstTables.ToArray, lstViews.ToArray)
	End Function

	Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal astrTables() As String, ByVal astrViews() As String) As Database

		' Every table and view below is built from this one cache rather than by separate queries
		' per object.
		Dim scCache As SchemaCache = New SchemaCache(scConnection, stTransaction)

		' Build the list of tables
		Dim dDatabase As Database = New Database
		Dim tTable As Table
		Dim vView As View
		For Each strT As String In astrTables
			tTable = BuildTable(strT, scCache)
			' BuildTable returns Nothing for a name with no columns in the cache. Such names are
			' skipped without error, and the same holds for views without SQL.
			If Not tTable Is Nothing Then
				dDatabase.Tables.Add(tTable)
			End If
		Next

		' Build the list of views
		For Each strV As String In astrViews
			vView = BuildView(strV, scCache)
			If Not vView Is Nothing Then
				dDatabase.Views.Add(vView)
			End If
		Next

		Return dDatabase
	End Function

#End Region

#Region "Schema Comparison"
	''' <summary>
	''' The result lists the tables from dToApply first, in their order, then tables found only in
	''' dExisting. Tables are matched by name ignoring case. A table in both is merged column by
	''' column; a table on one side only is copied whole. Existing-only tables are kept.
	''' </summary>
	Public Shared Function CombineSchema(ByVal dExisting As Database, ByVal dToApply As Database) As Database
		Dim dBase As New Database
		' This object needs to contain the existing schema as the base, but then apply the new schema to the existing schema.
		' Remove any fields/indexes/keys that are not found in the new schema
		' Add any fields/indexes/keys that are found in the new schema
		' Get the tables for matching definitions
		Dim absTables As New List(Of String)
		For Each tValueNew As Table In dToApply.Tables
			' Names are lowercased so the check for existing-only tables below matches regardless
			' of case.
			absTables.Add(tValueNew.TableName.ToLower)
			Dim add As Boolean = False
			For Each tValue As Table In dExisting.Tables
				If tValue.TableName.Equals(tValueNew.TableName, StringComparison.OrdinalIgnoreCase) Then
					dBase.Tables.Add(CombineTables(tValue, tValueNew))
					add = True
					Exit For
				End If
			Next
			If Not add Then
				' if the table is not found in the existing schema, just add it.
				dBase.Tables.Add(tValueNew.Clone)
			End If
		Next
		For Each tValue As Table In dExisting.Tables
			If Not absTables.Contains(tValue.TableName.ToLower) Then
				dBase.Tables.Add(tValue.Clone)
			End If
		Next
		' Get the views for matching definitions
		Dim absViews As New List(Of String)
		' A view in dToApply always replaces an existing view of the same name; there is no
		' merging of view SQL.
		For Each vValueNew As View In dToApply.Views
			absViews.Add(vValueNew.ViewName.ToLower)
			dBase.Views.Add(vValueNew.Clone)
		Next
		For Each vValue As View In dExisting.Views
			If Not absViews.Contains(vValue.ViewName.ToLower) Then
				dBase.Views.Add(vValue.Clone)
			End If
		Next
		Return dBase
	End Function
	''' <summary>
	''' The column list follows tToApply in its order. Columns found only in tExisting are not
	''' carried over. Keys and indexes come only from tToApply, so those held only by tExisting are dropped.
	''' The primary key constraint name is kept from tExisting when tToApply names none.
	''' </summary>
	Private Shared Function CombineTables(ByVal tExisting As Table, ByVal tToApply As Table) As Table
		Dim tBase As New Table
		tBase.TableName = tExisting.TableName
		tBase.PrimaryKeyConstraint = If(tToApply.PrimaryKeyConstraint, tExisting.PrimaryKeyConstraint)
		' Get the columns for matching definitions
		For Each cValueNew As Column In tToApply.Columns
			Dim add As Boolean = False
			For Each cValue As Column In tExisting.Columns
				' The first existing column with the same name, ignoring case, is used; later
				' duplicates are never looked at.
				If cValue.FieldName.Equals(cValueNew.FieldName, StringComparison.OrdinalIgnoreCase) Then
					tBase.Columns.Add(CombineColumn(cValue, cValueNew))
					add = True
					Exit For
				End If
			Next
			' If the column is not found, add it.
			If Not add Then
				tBase.Columns.Add(cValueNew)
			End If
		Next
		tBase.PrimaryKeys.AddRange(tToApply.PrimaryKeys)
		tBase.Indexes.AddRange(tToApply.Indexes)
		tBase.ForeignKeys.AddRange(tToApply.ForeignKeys)
		Return tBase
	End Function
	''' <summary>
	''' Merges two definitions of the same column. The result never allows fewer values than either
	''' side: nullable or identity on either side carries over, and lengths take the larger value.
	''' </summary>
	Private Shared Function CombineColumn(ByVal cExisting1 As Column, ByVal cToApply As Column) As Column
		Dim cBase As New Column
		' Take the new definition and update the nullable, length, and default values from the existing definition.
		' If either has a zero length indicator or it is null, choose that value.
		' Otherwise take the higher value.
		cBase = DataType.UpgradeFieldDataType(cExisting1, cToApply)
		cBase.FieldName = cToApply.FieldName
		' If the default value is not specified by the new field, take from the original
		cBase.DefaultValue = If(cToApply.DefaultValue, cExisting1.DefaultValue)
		' If the default value constraint name is not specified, keep the old one
		cBase.DefaultValueConstraintName = If(cToApply.DefaultValueConstraintName, cExisting1.DefaultValueConstraintName)
		' Set the nullable value for the column
		If cExisting1.IsNullable OrElse cToApply.IsNullable Then
			cBase.IsNullable = True
		Else
			cBase.IsNullable = False
		End If
		' Set the identity value for the column
		If cExisting1.IsIdentity OrElse cToApply.IsIdentity Then
			cBase.IsIdentity = True
		Else
			cBase.IsIdentity = False
		End If
		' Find the larger length
		If cToApply.FieldTypeParam1.HasValue Then
			If cExisting1.FieldTypeParam1.HasValue AndAlso cExisting1.FieldTypeParam1.Value = -1 Then
				cBase.FieldTypeParam1 = cExisting1.FieldTypeParam1.Value
			ElseIf cToApply.FieldTypeParam1.Value = -1 Then
				cBase.FieldTypeParam1 = cToApply.FieldTypeParam1.Value
			ElseIf cExisting1.FieldTypeParam1.HasValue AndAlso cExisting1.FieldTypeParam1.Value > cToApply.FieldTypeParam1.Value Then
				cBase.FieldTypeParam1 = cExisting1.FieldTypeParam1.Value
			Else
				cBase.FieldTypeParam1 = cToApply.FieldTypeParam1.Value
			End If
		End If
		' The second parameter has no MAX marker and simply takes the larger value. For example,
		' existing 4 and new 2 give 4.
		If cToApply.FieldTypeParam2.HasValue Then
			If cExisting1.FieldTypeParam2.HasValue AndAlso cExisting1.FieldTypeParam2.Value > cToApply.FieldTypeParam2.Value Then
				cBase.FieldTypeParam2 = cExisting1.FieldTypeParam2.Value
			Else
				cBase.FieldTypeParam2 = cToApply.FieldTypeParam2.Value
			End If
		End If
		Return cBase
	End Function
#End Region


#Region "Private Methods"


	'--------------------------------------------------------------------
	' This method loads the entire database schema from the database
	'--------------------------------------------------------------------
	Private Shared Function BuildDatabase(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Database

		Dim scCache As SchemaCache = New SchemaCache(scConnection, stTransaction)

		' Build the list of tables
		Dim dDatabase As Database = New Database
		Dim tTable As Table
		Dim vView As View
		For Each strName As String In scCache.TableNames
			tTable = BuildTable(strName, scCache)
			If Not tTable Is Nothing Then
				dDatabase.Tables.Add(tTable)
			End If
		Next

		' Build the list of views
		For Each strName As String In scCache.ViewNames
			vView = BuildView(strName, scCache)
			If Not vView Is Nothing Then
				dDatabase.Views.Add(vView)
			End If
		Next

		Return dDatabase
	End Function

	'--------------------------------------------------------------------
	' This method builds the specified table schema from the database
	'--------------------------------------------------------------------
	Private Shared Function BuildTable(ByVal strTableName As String, ByVal scCache As SchemaCache) As Table

		' Get the list of columns for the table
		Dim intCount As Integer = scCache.ColumnsByTableLower(strTableName.ToLower).Count
		If intCount = 0 Then Return Nothing

		Dim tTable As Table = New Table
		tTable.TableName = strTableName
		tTable.Columns = scCache.ColumnsByTableLower(strTableName.ToLower).ToList

		' Get any primary key
		Dim pkPrimary As SchemaCache.PKConstraint = scCache.PrimaryKeyByTableLower(strTableName.ToLower).FirstOrDefault
		If Not pkPrimary Is Nothing Then
			' Add the primary key if found
			tTable.PrimaryKeys = New List(Of String)(pkPrimary.Columns)
			tTable.PrimaryKeyConstraint = pkPrimary.Name
		Else
			' No primary key, so initialize to a blank list
			tTable.PrimaryKeys = New List(Of String)
		End If

		' Find each index and add to table
		Dim idIndex As Index
		For Each indDesc As modDatabase.IndexDesc In scCache.IndexesByTableLower(strTableName.ToLower)
			idIndex = New Index
			idIndex.IndexName = indDesc.Name
			idIndex.IsUnique = indDesc.IsUnique
			' A new list is made, so later edits to the index's columns do not change the cached
			' description.
			idIndex.Columns = New List(Of String)(indDesc.Columns)
			tTable.Indexes.Add(idIndex)
		Next

		' Find each foreign key and add to the table
		tTable.ForeignKeys = scCache.ForeignKeysByTableLower(strTableName.ToLower).ToList

		Return tTable
	End Function

	'--------------------------------------------------------------------
	' This method builds the view from the database
	'--------------------------------------------------------------------
	Private Shared Function BuildView(ByVal strViewName As String, ByVal scCache As SchemaCache) As View

		' If the cache has no entry for the view, the null-conditional yields Nothing and the view
		' is skipped.
		Dim strSql As String = scCache.ViewSqlByViewLower(strViewName.ToLower).FirstOrDefault?.ViewSql
		If strSql Is Nothing Then Return Nothing

		Return New View With {.ViewName = strViewName, .ViewSql = strSql}
	End Function

	Public Shared Function AdjustDatabaseSchema(ByVal dLocal As Database, ByVal dRequired As Database) As Database
		Dim upgrader As Upgrader = New Upgrader
		Return upgrader.AdjustDatabaseSchema(dLocal, dRequired)
	End Function

	''' <summary>
	''' Matches are collected first and removed afterwards, because removing from the collection
	''' during its own For Each would break the enumeration. Every case-insensitive match is
	''' removed, duplicates included.
	''' </summary>
	Public Shared Sub RemoveTableIfExists(ByVal dDatabase As Database, ByVal strTableName As String)
		' If the table exists in the database, remove it
		Dim tblTable As Table
		Dim lstTables As New List(Of Table)
		For Each tblTable In dDatabase.Tables
			If tblTable.TableName.Equals(strTableName, StringComparison.OrdinalIgnoreCase) Then lstTables.Add(tblTable)
		Next
		For Each tblTable In lstTables
			dDatabase.Tables.Remove(tblTable)
		Next
	End Sub

#End Region

End Class
