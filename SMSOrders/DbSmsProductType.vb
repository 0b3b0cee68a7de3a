' Maps rows of the SQL Server [ProductType] table to objects and writes them back, one object at a
' time or in bulk. A row becomes an object through the reader constructor, which LoadFromCommand
' and LoadFromCommandList call on commands built by CreateSelect. The flags m_blnIsNew and
' m_blnIsDirty then decide whether Save inserts, updates or does nothing. Bulk save, sync and
' delete copy the objects into the session temp table [#Source] with SqlBulkCopy, run one MERGE or
' DELETE join against it, and drop the table in a Finally block, all on the connection and
' transaction passed in. Most methods that touch the database have an Async twin with the same
' logic.
Imports System.ComponentModel
Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders
Public Class DbSmsProductType
	Implements INotifyPropertyChanged

	Public Event PropertyChanged(obj As Object, strProperty As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Assigned to the CommandTimeout of every command built here, and CommandTimeout counts
	''' seconds.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

	Private m_intProductTypeID As Integer
	Private m_strProductType As String
	''' <summary>
	''' Nothing stands for a NULL ProductExoGroupID column and is written back as DBNull.Value.
	''' </summary>
	Private m_intProductExoGroupID As Nullable(Of Integer)

	''' <summary>
	''' True only for objects made by the public constructor. Objects read from the database leave
	''' it False, so Save updates them instead of inserting.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by the ProductType and ProductExoGroupID setters but not by the ProductTypeID setter.
	''' While it is False, Save on an existing object sends nothing.
	''' </summary>
	Private m_blnIsDirty As Boolean

	''' <summary>
	''' Gets or sets ProductTypeID
	''' </summary>
	Property ProductTypeID As Integer
		Get
			Return m_intProductTypeID
		End Get
		Set
			' Changing the key raises PropertyChanged but does not mark the object dirty, so a
			' loaded object whose only change is its ID sends no UPDATE from Save.
			If Object.Equals(m_intProductTypeID, Value) = False Then
				m_intProductTypeID = Value
				RaisePropertyChanged("ProductTypeID")
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets ProductType
	''' </summary>
	Property ProductType As String
		Get
			Return m_strProductType
		End Get
		Set
			' Object.Equals treats two Nothing values as equal, so assigning the current string or
			' Nothing again raises no event and leaves the dirty flag alone.
			If Object.Equals(m_strProductType, Value) = False Then
				m_strProductType = Value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductType")
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets ProductExoGroupID
	''' </summary>
	Property ProductExoGroupID As Nullable(Of Integer)
		Get
			Return m_intProductExoGroupID
		End Get
		Set
			' Both nullable values are boxed before the comparison, so Nothing equals Nothing and
			' 5 equals 5. Only a real change marks the object dirty.
			If Object.Equals(m_intProductExoGroupID, Value) = False Then
				m_intProductExoGroupID = Value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductExoGroupID")
			End If
		End Set
	End Property

	''' <summary>
	''' Constructor
	''' </summary>
	Public Sub New()
		MyBase.New
		' New objects keep ProductTypeID 0 until Save or a bulk merge writes back the key the
		' database produced.
		m_blnIsNew = True
	End Sub

	''' <summary>
	''' Populate Sub
	''' </summary>
	''' <param name="drReader">SqlDataReader</param>
	Protected Sub New(drReader As SqlDataReader)
		' Reads by position, so the column order must match the SELECT list in CreateSelect: ID,
		' type, group. Columns 0 and 1 are read without a DBNull check. Fields are set directly,
		' so no PropertyChanged fires and both flags stay False.
		m_intProductTypeID = drReader(0)
		m_strProductType = drReader(1)
		' A NULL group column becomes an empty Nullable, not 0.
		m_intProductExoGroupID = If(drReader.IsDBNull(2) = False, CInt(drReader(2)), CType(Nothing, Nullable(Of Integer)))

	End Sub

	''' <summary>
	''' Raise an event when a property of the object is changed
	''' </summary>
	''' <param name="strPropertyName">name of object property</param>
	Private Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' SqlCommand Parameters for Insert
	''' </summary>
	''' <param name="scCommand">SqlCommand</param>
	Private Sub SetParamsInsert(scCommand As SqlCommand)

		' The indexes follow the order in which CreateInsert adds @ProductType and
		' @ProductExoGroupID, so reordering either side swaps the values.
		scCommand.Parameters(0).Value = m_strProductType
		' An empty group is sent as DBNull.Value so that the column is stored as NULL.
		scCommand.Parameters(1).Value = If(m_intProductExoGroupID.HasValue, m_intProductExoGroupID.Value, DBNull.Value)


	End Sub

	''' <summary>
	''' SqlCommand Parameters for Update
	''' </summary>
	''' <param name="scCommand">SqlCommand</param>
	Private Sub SetParamsUpdate(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_strProductType
		scCommand.Parameters(1).Value = If(m_intProductExoGroupID.HasValue, m_intProductExoGroupID.Value, DBNull.Value)
		' The key goes last to match @ProductTypeID, the third parameter CreateUpdate adds.
		scCommand.Parameters(2).Value = m_intProductTypeID

	End Sub

	''' <summary>
	''' SqlCommand Parameters for Delete
	''' </summary>
	''' <param name="scCommand">SqlCommand</param>
	Private Sub SetParamsDelete(scCommand As SqlCommand)

		' Only the key is needed. It fills @ProductTypeID in the WHERE clause built by
		' CreateDelete.
		scCommand.Parameters(0).Value = m_intProductTypeID

	End Sub

	''' <summary>
	''' Set a DataRow with object's properties
	''' </summary>
	''' <param name="drRow">DataRow</param>
	Private Sub SetRowMerge(drRow As DataRow)

		' Positions match the columns of CreateBulkMergeTable. A new object sends ID 0, which the
		' MERGE uses only to look for a matching row.
		drRow(0) = m_intProductTypeID
		drRow(1) = m_strProductType
		drRow(2) = If(m_intProductExoGroupID.HasValue, m_intProductExoGroupID.Value, DBNull.Value)

	End Sub

	''' <summary>
	''' Set a DataRow with object's properties
	''' </summary>
	''' <param name="drRow">DataRow</param>
	Private Sub SetRowDelete(drRow As DataRow)

		drRow(0) = m_intProductTypeID

	End Sub

	''' <summary>
	''' Loads all records of table
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>List of objects of the type DbSmsProductType</returns>
	Public Shared Function LoadAll(
										scConnection As SqlConnection,
										Optional stTransaction As SqlTransaction = Nothing _
								) As List(Of DbSmsProductType)

		' Passing Nothing for the conditions, parameters and sort gives a plain SELECT of every
		' row in no set order.
		Using scCommand As SqlCommand = DbSmsProductType.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return DbSmsProductType.LoadFromCommandList(scCommand)
		End Using

	End Function

	''' <summary>
	''' Loads a record by primary key.
	''' </summary>
	''' <param name="intProductTypeID">intProductTypeID</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Object of the type DbSmsProductType</returns>
	Public Shared Function LoadByID(
											intProductTypeID As Integer,
											scConnection As SqlConnection,
											Optional stTransaction As SqlTransaction = Nothing _
								) As DbSmsProductType

		' The key is sent as a parameter, not pasted into the SQL. The result is Nothing when no
		' row has this ID.
		Using scCommand As SqlCommand = DbSmsProductType.CreateSelect(New String() {
																		"[ProductTypeID] = @ProductTypeID"},
																		New SqlParameter() {
																		DbSmsProductType.CreateParam("@ProductTypeID", SqlDbType.Int, intProductTypeID)},
																		Nothing,
																		scConnection,
																		stTransaction)
			Return DbSmsProductType.LoadFromCommand(scCommand)
		End Using

	End Function

	''' <summary>
	''' Save the object (insert, update)
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	Public Sub Save(
						scConnection As SqlConnection,
						Optional stTransaction As SqlTransaction = Nothing _
				)

		' A new object is inserted whatever its dirty flag. An existing object is written only
		' when it is dirty.
		If m_blnIsNew = True Then

			Using scCommand As SqlCommand = DbSmsProductType.CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)

				' The insert command selects the new key from its OUTPUT table, so ExecuteScalar
				' returns it. Setting it through the property raises PropertyChanged.
				Me.ProductTypeID = CInt(scCommand.ExecuteScalar())

				m_blnIsNew = False
				m_blnIsDirty = False
			End Using

		Else

			If m_blnIsDirty = True Then

				Using scCommand As SqlCommand = DbSmsProductType.CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)

					' The update outputs the key of the row it changed, which is normally the
					' value already held.
					Me.ProductTypeID = CInt(scCommand.ExecuteScalar())

					m_blnIsNew = False
					m_blnIsDirty = False
				End Using

			End If

		End If

	End Sub

	''' <summary>
	''' Delete the record of the object
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	Public Sub Delete(
						scConnection As SqlConnection,
						Optional stTransaction As SqlTransaction = Nothing _
				)

		' An object that was never saved has no row, so nothing is sent. The flags are not changed
		' after the delete.
		If m_blnIsNew = False Then

			Using scCommand As SqlCommand = DbSmsProductType.CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using

		End If

	End Sub

	''' <summary>
	''' Insert/update all records in List into database using SqlBulkCopy and adapter selective logic (upsert)
	''' </summary>
	''' <param name="lstRecords">Records to be inserted/updated into the database</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Changes object structure with counters of inserted/updated/deleted records</returns>
	Public Shared Function Save(
								lstRecords As List(Of DbSmsProductType),
								scConnection As SqlConnection,
								Optional stTransaction As SqlTransaction = Nothing _
							) As Changes

		' Only new or dirty objects are sent, so clean ones are neither compared nor counted.
		Dim lstRecordsToInsert As New LinkedList(Of DbSmsProductType)

		For Each dbObject As DbSmsProductType In lstRecords
			If dbObject.m_blnIsNew OrElse dbObject.m_blnIsDirty = True Then
				lstRecordsToInsert.AddLast(dbObject)
			End If
		Next

		' Insert and update are on and delete is off, so table rows missing from the list are
		' kept. If no object qualifies, the MERGE runs against an empty source and returns
		' all-zero counts.
		Return BulkMerge(lstRecordsToInsert.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' The complete sync of List with the target table by adding missing records to the table and updating and deleting outdated records
	''' </summary>
	''' <param name="lstRecords">Records of the List to sync with the table</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Changes object structure with counters of inserted/updated/deleted records</returns>
	Public Shared Function Sync(
								lstRecords As List(Of DbSmsProductType),
								scConnection As SqlConnection,
								Optional stTransaction As SqlTransaction = Nothing _
							) As Changes

		' Delete is on, so every table row whose ProductTypeID is not in the list is removed, and
		' an empty list empties the table. Clean objects are sent too, but the MERGE updates a
		' matched row only when a value differs.
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Delete records using SqlBulkCopy and "DELETE INNER JOIN" statement
	''' </summary>
	''' <param name="lstRecords">Records to be deleted from the database</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Number of records deleted</returns>
	Public Shared Function Delete(
								lstRecords As List(Of DbSmsProductType),
								scConnection As SqlConnection,
								Optional stTransaction As SqlTransaction = Nothing _
						) As Integer

		' Only ProductTypeID of each object is used, and the objects' flags are left unchanged.
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

	''' <summary>
	''' Merge records using SqlBulkCopy and merge logic (sync)
	''' </summary>
	''' <param name="atRecords">Array of objects to bulk merge</param>
	''' <param name="blnInsert">Insert new records</param>
	''' <param name="blnUpdate">Update existing records</param>
	''' <param name="blnDelete">Delete missing records</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Changes object structure with counters of inserted/updated/deleted records</returns>
	Private Shared Function BulkMerge(
										atRecords As DbSmsProductType(),
										blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
										scConnection As SqlConnection,
										stTransaction As SqlTransaction
								) As Changes

		' The table is created before the Try, so a failed CREATE skips the DROP. Once the table
		' exists it is dropped even when the upload or the MERGE fails. [#Source] lives in the
		' session, so one connection can run only one of these operations at a time.
		CreateMergeSourceTempTable(scConnection, stTransaction)

		Dim sccChanges As Changes

		Try

			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scCommand As SqlCommand = DbSmsProductType.CreateBulkMerge(
																			blnInsert, blnUpdate, blnDelete,
																			Nothing, scConnection, stTransaction)

				' ProcessMerge writes new keys back into atRecords, using the row index that the
				' temp table assigned.
				sccChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		' This loop is reached only when the merge succeeded, because an exception leaves through
		' the Finally. Every object passed in is then treated as saved.
		For Each dbObject In atRecords
			dbObject.m_blnIsNew = False
			dbObject.m_blnIsDirty = False
		Next

		Return sccChanges

	End Function

	''' <summary>
	''' Delete records using SqlBulkCopy and "DELETE INNER JOIN" statement
	''' </summary>
	''' <param name="atRecords">Array of records to be deleted from the database</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Number of records deleted</returns>
	Private Shared Function BulkDelete(
								atRecords As DbSmsProductType(),
								scConnection As SqlConnection,
								stTransaction As SqlTransaction
						) As Integer

		' This temp table layout holds only the key column.
		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Dim intDeleted As Integer

		Try
			Using dtSource As DataTable = DbSmsProductType.CreateBulkDeleteTable()

				Dim drDelete As DataRow

				For Each dbObject As DbSmsProductType In atRecords
					drDelete = dtSource.NewRow()
					dbObject.SetRowDelete(drDelete)
					dtSource.Rows.Add(drDelete)
				Next

				' When the connection has an open local transaction, every command on it, this
				' bulk copy included, must be given that transaction.
				Using scbCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					scbCopy.DestinationTableName = "#Source"

					' Columns are mapped by name, so the DataTable column names must match those
					' of the temp table.
					For Each dcColumn As DataColumn In dtSource.Columns
						scbCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next

					scbCopy.WriteToServer(dtSource)
				End Using

			End Using

			Using scCommand As SqlCommand = DbSmsProductType.CreateBulkDelete(scConnection, stTransaction)
				' ExecuteNonQuery returns the number of rows the join removed. IDs with no table
				' row add nothing.
				intDeleted = scCommand.ExecuteNonQuery()
			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		Return intDeleted

	End Function

	''' <summary>
	''' Process merge command and count the number of inserted, updated and deleted records
	''' </summary>
	''' <param name="atRecords">Array to load the ID into</param>
	''' <param name="scMerge">Merge SqlCommmand</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">Optional SqlTransaction</param>
	''' <returns>Changes object structure with counters of inserted/updated/deleted records</returns>
	Private Shared Function ProcessMerge(
										atRecords As DbSmsProductType(),
										scMerge As SqlCommand,
										scConnection As SqlConnection,
										stTransaction As SqlTransaction
								) As Changes

		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

		' The MERGE command ends by selecting @Output, so each row read describes one action: the
		' resulting key, the action name and the source row index.
		Using drOutput As SqlDataReader = scMerge.ExecuteReader
			Try

				While drOutput.Read
					' A deleted row has no source row, so its index is NULL and no object is
					' touched. Inserted and updated rows carry the index of the object they came
					' from.
					If drOutput.IsDBNull(2) = False Then
						' The index comes from IDENTITY(0, 1), so the first uploaded row is 0 and
						' matches atRecords(0). For example, an inserted third object gets index 2
						' and receives its new key. For updates the key is unchanged, so the
						' setter raises no event.
						atRecords(drOutput(2)).ProductTypeID = drOutput(0)
					End If
					' $action yields INSERT, UPDATE or DELETE. Lowercasing makes the match
					' independent of that case.
					Select Case CStr(drOutput(1)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While

			Finally
				drOutput.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	''' <summary>
	''' Upload a List to a temporary table using SqlBulkCopy 
	''' </summary>
	''' <param name="atRecords">Array of objects to be uploaded to the temporary table</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	Private Shared Sub UploadMergeRecordsToTemp(
								atRecords As DbSmsProductType(),
								scConnection As SqlConnection,
								stTransaction As SqlTransaction
					)

		' ProcessMerge relies on the rows reaching [#Source] in array order, so that
		' __RecordIndex__ equals each object's array position.
		Using dtSource As DataTable = CreateBulkMergeTable()

			Dim drInsert As DataRow

			For Each dbObject As DbSmsProductType In atRecords
				drInsert = dtSource.NewRow()
				dbObject.SetRowMerge(drInsert)
				dtSource.Rows.Add(drInsert)
			Next

			Using scbCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				scbCopy.DestinationTableName = "#Source"

				' Only the three DataTable columns are mapped, so the server fills __RecordIndex__
				' from its identity.
				For Each dcColumn As DataColumn In dtSource.Columns
					scbCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next

				scbCopy.WriteToServer(dtSource)
			End Using

		End Using

	End Sub

	''' <summary>
	''' Create a temporary merge table for BulkInsert
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	Protected Shared Sub CreateMergeSourceTempTable(
										scConnection As SqlConnection,
										stTransaction As SqlTransaction
					)
		' The # prefix makes the table visible only to this connection's session. __RecordIndex__
		' numbers the uploaded rows from 0 so that the merge output can be tied back to the array.
		Dim strSQL As String = "CREATE TABLE [#Source] (" _
								& "[ProductTypeID] INT, " _
								& "[ProductType] VARCHAR(MAX), " _
								& "[ProductExoGroupID] INT, " _
								& "[__RecordIndex__] BIGINT IDENTITY(0, 1))"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Create a temporary table for BulkDelete
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	Protected Shared Sub CreateDeleteSourceTempTable(
										scConnection As SqlConnection,
										stTransaction As SqlTransaction
					)
		Dim strSQL As String = "CREATE TABLE [#Source] (" _
								& "[ProductTypeID] INT" _
								& ")"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Drop the temporary table
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	Protected Shared Sub DropSourceTempTable(
										scConnection As SqlConnection,
										stTransaction As SqlTransaction
					)
		' Both temp table layouts share the name [#Source], so this drops whichever one the
		' current operation created.
		Dim strSQL As String = "DROP TABLE [#Source]"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Create merge table schema
	''' </summary>
	''' <returns>DataTable</returns>
	Private Shared Function CreateBulkMergeTable() As DataTable

		' The bulk copy targets [#Source] through DestinationTableName, so only the column names
		' and types of this DataTable matter, not its table name.
		Dim dtTable As New DataTable("ProductType")

		With dtTable
			.Columns.Add("ProductTypeID", GetType(Integer))
			.Columns.Add("ProductType", GetType(String))
			.Columns.Add("ProductExoGroupID", GetType(Integer))
		End With

		Return dtTable

	End Function

	''' <summary>
	''' Create delete table schema
	''' </summary>
	''' <returns>DataTable</returns>
	Private Shared Function CreateBulkDeleteTable() As DataTable

		Dim dtTable As New DataTable("ProductType")

		With dtTable
			.Columns.Add("ProductTypeID", GetType(Integer))
		End With

		Return dtTable

	End Function

	''' <summary>
	''' Creates one object from the SqlDataReader
	''' </summary>
	''' <param name="scCommand">SqlCommand</param>
	''' <returns>Object of the type DbSmsProductType</returns>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsProductType

		' Stays Nothing when the query returns no rows. If several rows come back, only the first
		' is read.
		Dim dbObject As DbSmsProductType = Nothing

		Using drReader As SqlDataReader = scCommand.ExecuteReader
			Try
				If drReader.Read Then
					dbObject = New DbSmsProductType(drReader)
				End If

			Finally
				drReader.Close()
			End Try
		End Using

		Return dbObject

	End Function

	''' <summary>
	''' Creates a List of objects from the SqlDataReader
	''' </summary>
	''' <param name="scCommand">SqlCommand</param>
	''' <returns>List of objects of the type DbSmsProductType</returns>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsProductType)

		' An empty result gives an empty list, not Nothing.
		Dim lstRecords As New List(Of DbSmsProductType)

		Using drReader As SqlDataReader = scCommand.ExecuteReader
			Try
				While drReader.Read
					lstRecords.Add(New DbSmsProductType(drReader))
				End While

			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

	''' <summary>
	''' Creates an SqlParameter
	''' </summary>
	''' <param name="strName">Parameter name</param>
	''' <param name="sdtType">Parameter SQL Type</param>
	''' <param name="objValue">Parameter value</param>
	''' <returns>Initialized SqlParameter object</returns>
	Protected Shared Function CreateParam(
											strName As String,
											sdtType As SqlDbType,
											objValue As Object
									) As SqlParameter

		Return New SqlParameter(strName, sdtType) With {
			.Value = objValue
		}

	End Function

	''' <summary>
	''' Creates Select sql command
	''' </summary>
	''' <param name="astrWhere">where conditions</param>
	''' <param name="aspParams">parameters</param>
	''' <param name="astrSort">sort order</param>
	''' <param name="scConnection">sql connection</param>
	''' <param name="stTransaction">sql transaction</param>
	''' <returns>Select sql command</returns>
	Protected Shared Function CreateSelect(
											astrWhere As String(),
											aspParams As SqlParameter(),
											astrSort As String(),
											scConnection As SqlConnection,
											stTransaction As SqlTransaction
									) As SqlCommand

		Dim strSQL As String = "SELECT " _
							& "[ProductTypeID], " _
							& "[ProductType], " _
							& "[ProductExoGroupID]" & vbNewLine _
							& "FROM [ProductType]"

		' Each condition is wrapped in parentheses and joined by AND, so an OR inside one
		' condition stays grouped. For example, {"A = 1", "B = 2 OR B = 3"} gives WHERE (A = 1)
		' AND (B = 2 OR B = 3) across two lines.
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL += vbNewLine & "WHERE " & "(" & String.Join(")" & vbNewLine & "AND " & "(", astrWhere) & ")"
		End If

		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort terms are inserted as written, for example "[ProductType] DESC".
			strSQL += vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			' Any parameter named in the WHERE text must be supplied here. The caller owns the
			' command and disposes it, as the Using blocks in the load methods do.
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand

	End Function

	''' <summary>
	''' Create Insert SqlCommand
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	''' <returns>SqlCommand object</returns>
	Private Shared Function CreateInsert(
											scConnection As SqlConnection,
											stTransaction As SqlTransaction
									) As SqlCommand

		' OUTPUT INTO a table variable followed by SELECT returns the new key as the first column
		' of the only result, which is what ExecuteScalar reads. ProductTypeID is left out of the
		' insert list, so its value comes from the table.
		Dim strSQL As String = "DECLARE @Output TABLE([ProductTypeID] INT);" & vbNewLine _
							& "INSERT INTO [ProductType] (" _
							& "[ProductType], " _
							& "[ProductExoGroupID]" _
							& ")" & vbNewLine _
							& "OUTPUT INSERTED.[ProductTypeID] INTO @Output" & vbNewLine _
							& "VALUES (" _
							& "@ProductType, " _
							& "@ProductExoGroupID" _
							& ");" & vbNewLine _
							& "SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		With scCommand.Parameters
			' Order matters here because SetParamsInsert fills these parameters by index.
			.Add("@ProductType", SqlDbType.VarChar)
			.Add("@ProductExoGroupID", SqlDbType.Int)
		End With

		Return scCommand

	End Function

	''' <summary>
	''' Create Update SqlCommand
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	''' <returns>SqlCommand object</returns>
	Private Shared Function CreateUpdate(
											scConnection As SqlConnection,
											stTransaction As SqlTransaction
									) As SqlCommand

		' OUTPUT INSERTED collects the key of each row the WHERE matched, and the final SELECT
		' hands it to ExecuteScalar.
		Dim strSQL As String = "DECLARE @Output TABLE([ProductTypeID] INT);" & vbNewLine _
							& "UPDATE [ProductType]" & vbNewLine _
							& "SET " _
							& "[ProductType] = @ProductType, " _
							& "[ProductExoGroupID] = @ProductExoGroupID" & vbNewLine _
							& "OUTPUT INSERTED.[ProductTypeID] INTO @Output" & vbNewLine _
							& "WHERE [ProductTypeID] = @ProductTypeID;" & vbNewLine _
							& "SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		With scCommand.Parameters
			.Add("@ProductType", SqlDbType.VarChar)
			.Add("@ProductExoGroupID", SqlDbType.Int)
			.Add("@ProductTypeID", SqlDbType.Int)
		End With

		Return scCommand

	End Function

	''' <summary>
	''' Create Delete SqlCommand
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	''' <returns>SqlCommand object</returns>
	Private Shared Function CreateDelete(
											scConnection As SqlConnection,
											stTransaction As SqlTransaction
									) As SqlCommand

		Dim strSQL As String = "DELETE FROM [ProductType]" & vbNewLine _
							& "WHERE [ProductTypeID] = @ProductTypeID"

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		With scCommand.Parameters
			.Add("@ProductTypeID", SqlDbType.Int)
		End With

		Return scCommand

	End Function

	''' <summary>
	''' Create Merge SqlCommand for bulk insert and update
	''' </summary>
	''' <param name="blnInsert">Insert flag</param>
	''' <param name="blnUpdate">Update flag</param>
	''' <param name="blnDelete">Delete flag</param>
	''' <param name="astrPartitionFields">Optional partition fields for delete flag</param>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	''' <returns>SqlCommand object</returns>
	Private Shared Function CreateBulkMerge(
											blnInsert As Boolean,
											blnUpdate As Boolean,
											blnDelete As Boolean,
											astrPartitionFields As String(),
											scConnection As SqlConnection,
											stTransaction As SqlTransaction
								) As SqlCommand

		' @Output gathers one row per action so that ProcessMerge can count the actions and map
		' keys back to objects. Rows are matched on ProductTypeID alone unless partition fields
		' are given.
		Dim strSQL As String = "DECLARE @Output TABLE([ProductTypeID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine _
								& "MERGE INTO [ProductType] AS d" & vbNewLine _
								& "USING [#Source] AS s" & vbNewLine _
								& "ON (d.[ProductTypeID] = s.[ProductTypeID])" & vbNewLine

		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			' Each partition field adds an equality to the match condition. For example,
			' {"ProductExoGroupID"} appends AND (d.[ProductExoGroupID] = s.[ProductExoGroupID]).
			strSQL += "AND " & "(" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbNewLine
		End If

		If blnInsert Then
			' Source rows with no matching key are inserted without their ProductTypeID, so the
			' table supplies one. New objects carry 0 and land here unless a row with key 0
			' exists.
			strSQL += "WHEN NOT MATCHED BY TARGET" & vbNewLine _
						& "    THEN INSERT (" _
							& "[ProductType], " _
							& "[ProductExoGroupID]" _
							& ")" & vbNewLine _
						& "    VALUES (" _
							& "s.[ProductType], " _
							& "s.[ProductExoGroupID]" _
							& ")" & vbNewLine
		End If

		If blnDelete Then

			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				' With partition fields, only target rows whose field equals a parameter named @
				' plus that field are deleted. For example, {"ProductExoGroupID"} gives
				' d.[ProductExoGroupID] = @ProductExoGroupID.
				strSQL += "WHEN NOT MATCHED BY SOURCE AND " & "(" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbNewLine
			Else
				' Without partition fields, every target row whose key is absent from [#Source] is
				' deleted.
				strSQL += "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If

			strSQL += "    THEN DELETE" & vbNewLine

		End If

		If blnUpdate Then
			' A matched row is updated only when some value differs. Two NULLs count as equal, and
			' NULL against a value counts as a change. For example, d 'A' against s 'A' with both
			' groups NULL is skipped, while a NULL group in d against 5 in s is updated. COLLATE
			' DATABASE_DEFAULT puts both sides in one collation, so comparing a temp table column
			' with a table column raises no collation conflict.
			strSQL += "WHEN MATCHED AND (" _
						& "(NOT ((d.[ProductType] IS NOT NULL AND s.[ProductType] IS NOT NULL AND d.[ProductType] COLLATE DATABASE_DEFAULT = s.[ProductType] COLLATE DATABASE_DEFAULT) OR (d.[ProductType] IS NULL AND s.[ProductType] IS NULL))) " _
						& "OR " _
						& "(NOT ((d.[ProductExoGroupID] IS NOT NULL AND s.[ProductExoGroupID] IS NOT NULL AND d.[ProductExoGroupID] = s.[ProductExoGroupID]) OR (d.[ProductExoGroupID] IS NULL AND s.[ProductExoGroupID] IS NULL))))" & vbNewLine _
						& "    THEN UPDATE SET " _
							& "d.[ProductType] = s.[ProductType], " _
							& "d.[ProductExoGroupID] = s.[ProductExoGroupID]" & vbNewLine
		End If

		' INSERTED holds the resulting row for inserts and updates and NULL for deletes. $action
		' names the clause that fired.
		strSQL += "OUTPUT INSERTED.[ProductTypeID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine _
					& "SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		Return scCommand

	End Function

	''' <summary>
	''' Create Delete SqlCommand for bulk deletes
	''' </summary>
	''' <param name="scConnection">SqlConnection</param>
	''' <param name="stTransaction">SqlTransaction</param>
	''' <returns>SqlCommand object</returns>
	Private Shared Function CreateBulkDelete(
											scConnection As SqlConnection,
											stTransaction As SqlTransaction
									) As SqlCommand

		' Removes each table row whose key appears in [#Source].
		Dim strSQL As String = "DELETE d" & vbNewLine _
							& "FROM [ProductType] d" & vbNewLine _
							& "INNER JOIN [#Source] s ON d.[ProductTypeID] = s.[ProductTypeID]"

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		Return scCommand

	End Function


	''' <summary>
	''' Changes structure with counters of total inserted/updated/deleted records
	''' </summary>
	Public Structure Changes

		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is the plain sum. For example, 2 inserts, 1 update and 0 deletes give a Total
			' of 3.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub

	End Structure

	''' <summary>
	''' These are the positions of the columns in the SELECT list built by CreateSelect.
	''' </summary>
	Protected NotInheritable Class Ordinals

		Public Const ProductTypeID = 0
		Public Const ProductType = 1
		Public Const ProductExoGroupID = 2

		Private Sub New()
		End Sub

	End Class

	''' <summary>
	''' Runs the same query as LoadAll but reads the rows asynchronously.
	''' </summary>
	Public Shared Async Function LoadAllAsync(
																scConnection As SqlConnection,
																Optional stTransaction As SqlTransaction = Nothing
														) As Task(Of List(Of DbSmsProductType))

		Using scCommand As SqlCommand = DbSmsProductType.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await DbSmsProductType.LoadFromCommandListAsync(scCommand)
		End Using

	End Function

	Public Shared Async Function LoadByIDAsync(
											intProductTypeID As Integer,
											scConnection As SqlConnection,
											Optional stTransaction As SqlTransaction = Nothing
								) As Task(Of DbSmsProductType)

		Using scCommand As SqlCommand = DbSmsProductType.CreateSelect(New String() {"[ProductTypeID] = @ProductTypeID"}, New SqlParameter() {DbSmsProductType.CreateParam("@ProductTypeID", SqlDbType.Int, intProductTypeID)}, Nothing, scConnection, stTransaction)
			Return Await DbSmsProductType.LoadFromCommandAsync(scCommand)
		End Using

	End Function

	''' <summary>
	''' Makes the same choice as Save: insert when new, update when dirty, otherwise no round trip.
	''' </summary>
	Public Async Function SaveAsync(
								scConnection As SqlConnection,
								Optional stTransaction As SqlTransaction = Nothing
					) As Task

		If m_blnIsNew = True Then

			Using scCommand As SqlCommand = DbSmsProductType.CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)

				Me.ProductTypeID = CInt(Await scCommand.ExecuteScalarAsync())

				m_blnIsNew = False
				m_blnIsDirty = False
			End Using

		Else

			If m_blnIsDirty = True Then

				Using scCommand As SqlCommand = DbSmsProductType.CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)

					Me.ProductTypeID = CInt(Await scCommand.ExecuteScalarAsync())

					m_blnIsNew = False
					m_blnIsDirty = False
				End Using

			End If

		End If

	End Function

	Public Async Function DeleteAsync(
							scConnection As SqlConnection,
							Optional stTransaction As SqlTransaction = Nothing
				) As Task

		If m_blnIsNew = False Then

			Using scCommand As SqlCommand = DbSmsProductType.CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using

		End If

	End Function

	''' <summary>
	''' Filters new and dirty objects exactly as the synchronous Save does before merging.
	''' </summary>
	Public Shared Async Function SaveAsync(
		lstRecords As List(Of DbSmsProductType),
		scConnection As SqlConnection,
		Optional stTransaction As SqlTransaction = Nothing
	) As Task(Of DbSmsProductType.Changes)

		Dim lstRecordsToInsert As New LinkedList(Of DbSmsProductType)

		For Each dbObject As DbSmsProductType In lstRecords
			If dbObject.m_blnIsNew OrElse dbObject.m_blnIsDirty = True Then
				lstRecordsToInsert.AddLast(dbObject)
			End If
		Next

		Return Await BulkMergeAsync(lstRecordsToInsert.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	Public Shared Async Function SyncAsync(
		lstRecords As List(Of DbSmsProductType),
		scConnection As SqlConnection,
		Optional stTransaction As SqlTransaction = Nothing
	) As Task(Of Changes)

		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

	Public Shared Async Function DeleteAsync(
		lstRecords As List(Of DbSmsProductType),
		scConnection As SqlConnection,
		Optional stTransaction As SqlTransaction = Nothing
	) As Task(Of Integer)

		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

	Private Shared Async Function BulkMergeAsync(
		atRecords As DbSmsProductType(),
		blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
		scConnection As SqlConnection,
		stTransaction As SqlTransaction
	) As Task(Of Changes)

		' Only the CREATE and the MERGE are awaited. The bulk upload and the DROP in Finally run
		' synchronously.
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		Dim sccChanges As Changes

		Try

			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scCommand As SqlCommand = DbSmsProductType.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				sccChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		' As in BulkMerge, the flags are cleared only after the merge succeeds.
		For Each dbObject In atRecords
			dbObject.m_blnIsNew = False
			dbObject.m_blnIsDirty = False
		Next

		Return sccChanges

	End Function

	Private Shared Async Function BulkDeleteAsync(
		atRecords As DbSmsProductType(),
		scConnection As SqlConnection,
		stTransaction As SqlTransaction
	) As Task(Of Integer)

		' Created before the Try, so a failed CREATE skips the DROP, as in BulkDelete.
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		Dim intDeleted As Integer

		Try
			Using dtSource As DataTable = DbSmsProductType.CreateBulkDeleteTable()

				Dim drDelete As DataRow

				For Each dbObject As DbSmsProductType In atRecords
					drDelete = dtSource.NewRow()
					dbObject.SetRowDelete(drDelete)
					dtSource.Rows.Add(drDelete)
				Next

				Using scbCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					scbCopy.DestinationTableName = "#Source"

					For Each dcColumn As DataColumn In dtSource.Columns
						scbCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next

					scbCopy.WriteToServer(dtSource)
				End Using

			End Using

			Using scCommand As SqlCommand = DbSmsProductType.CreateBulkDelete(scConnection, stTransaction)
				intDeleted = Await scCommand.ExecuteNonQueryAsync()
			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		Return intDeleted

	End Function

	Private Shared Async Function ProcessMergeAsync(
		atRecords As DbSmsProductType(),
		scMerge As SqlCommand,
		scConnection As SqlConnection,
		stTransaction As SqlTransaction
	) As Task(Of Changes)

		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

		Using drOutput As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try

				While Await drOutput.ReadAsync()
					' As in ProcessMerge, a NULL source index marks a deleted row, and any other
					' index is an array position that starts at 0.
					If drOutput.IsDBNull(2) = False Then
						atRecords(drOutput(2)).ProductTypeID = drOutput(0)
					End If
					Select Case CStr(drOutput(1)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While

			Finally
				drOutput.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	''' <summary>
	''' Must produce the same layout as CreateMergeSourceTempTable, because UploadMergeRecordsToTemp
	''' and the MERGE depend on those columns and on __RecordIndex__.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(
		scConnection As SqlConnection,
		stTransaction As SqlTransaction
	) As Task
		Dim strSQL As String = "CREATE TABLE [#Source] (" & "[ProductTypeID] INT, " & "[ProductType] VARCHAR(MAX), " & "[ProductExoGroupID] INT, " & "[__RecordIndex__] BIGINT IDENTITY(0, 1))"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(
		scConnection As SqlConnection,
		stTransaction As SqlTransaction
	) As Task
		Dim strSQL As String = "CREATE TABLE [#Source] (" & "[ProductTypeID] INT" & ")"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Runs the same DROP as DropSourceTempTable, awaited.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(
		scConnection As SqlConnection,
		stTransaction As SqlTransaction
	) As Task
		Dim strSQL As String = "DROP TABLE [#Source]"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Returns Nothing when no row comes back and reads only the first row.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsProductType)

		Dim dbObject As DbSmsProductType = Nothing

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					dbObject = New DbSmsProductType(drReader)
				End If

			Finally
				drReader.Close()
			End Try
		End Using

		Return dbObject

	End Function

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsProductType))

		Dim lstRecords As New List(Of DbSmsProductType)

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					lstRecords.Add(New DbSmsProductType(drReader))
				End While

			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

End Class
End Namespace
