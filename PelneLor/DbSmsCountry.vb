Imports System.Threading.Tasks

''' <summary>
''' This table contains a list of allowed countries.
''' </summary>
Public Class DbSmsCountry
	Implements System.ComponentModel.INotifyPropertyChanged

	#Region "Constants"

		''' <summary>
		''' CommandTimeout is measured in seconds, so 30000 gives each command up to 30000 seconds,
		''' about 8 hours 20 minutes.
		''' </summary>
		Public Const SQLTIMEOUT As Integer = 30000

		''' <summary>
		''' Must match the __MODIFIED__ column name written literally in both CREATE TABLE [#Source]
		''' statements. The MERGE and the upload DataTable use this constant; the temp table SQL
		''' does not.
		''' </summary>
		Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	#End Region
	#Region "Private Fields"

		Private m_gCountryID As System.Guid
		Private m_strCountryName As String
		Private m_blnCountryIsActive As Boolean
		Private m_strCountryCurrencyCode As String

	#End Region
	#Region "Public Fields"

		''' <summary>
		''' List of field names (escaped on SQL Server using square brackets)
		''' </summary>
		Public Shared ReadOnly EscapedSelectFields As String() = {"[CountryID]", "[CountryName]", "[CountryIsActive]", "[CountryCurrencyCode]"}

		''' <summary>
		''' Maximum length of each field, or Nothing if the field has no set limit.
		''' </summary>
		Public Shared ReadOnly FieldLengths As System.Nullable(Of Integer)() = {Nothing, 100, Nothing, 20}

		''' <summary>
		''' Maximum precision of each field, or Nothing if the field is not a decimal number.
		''' </summary>
		Public Shared ReadOnly FieldPrecisions As System.Nullable(Of Integer)() = {Nothing, Nothing, Nothing, Nothing}


		''' <summary>
		''' These mirror entries 1 and 3 of FieldLengths and must be changed together with them.
		''' </summary>
		Public Shared ReadOnly FieldLength_CountryName As Integer = 100
		Public Shared ReadOnly FieldLength_CountryCurrencyCode As Integer = 20

	#End Region

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	#Region "Public Properties"

		Public Property CountryID As System.Guid
			Get
				Return Me.m_gCountryID
			End Get
			Set (value As System.Guid)
				' PropertyChanged is raised only when the value actually changes. Object.Equals
				' handles Nothing on either side.
				If Not System.Object.Equals(Me.m_gCountryID, value) Then
					Me.m_gCountryID = value

					Me.RaisePropertyChanged("CountryID")
				End If
			End Set
		End Property

		Public Property CountryName As String
			Get
				Return Me.m_strCountryName
			End Get
			Set (value As String)
				' The string comparison is ordinal and case-sensitive, so changing only the case
				' still marks the record dirty.
				If Not System.Object.Equals(Me.m_strCountryName, value) Then
					Me.m_strCountryName = value
					Me.m_blnIsDirty = True

					Me.RaisePropertyChanged("CountryName")
				End If
			End Set
		End Property

		Public Property CountryIsActive As Boolean
			Get
				Return Me.m_blnCountryIsActive
			End Get
			Set (value As Boolean)
				If Not System.Object.Equals(Me.m_blnCountryIsActive, value) Then
					Me.m_blnCountryIsActive = value
					Me.m_blnIsDirty = True

					Me.RaisePropertyChanged("CountryIsActive")
				End If
			End Set
		End Property

		Public Property CountryCurrencyCode As String
			Get
				Return Me.m_strCountryCurrencyCode
			End Get
			Set (value As String)
				If Not System.Object.Equals(Me.m_strCountryCurrencyCode, value) Then
					Me.m_strCountryCurrencyCode = value
					Me.m_blnIsDirty = True

					Me.RaisePropertyChanged("CountryCurrencyCode")
				End If
			End Set
		End Property

	#End Region

	#Region "Public Constructors"

		''' <summary>
		''' Create a new object which can be inserted into the database later.
		''' </summary>
		Public Sub New()
			' The key is generated on the client, so the record has its CountryID before the
			' INSERT. m_blnIsNew makes Save insert it even though m_blnIsDirty stays False.
			Me.m_gCountryID = Guid.NewGuid
			Me.m_blnIsNew = True

		End Sub

		''' <summary>
		''' Construct a new object with the values from an already existing record.
		''' </summary>
		''' <param name="drReader">Data Reader containing the record from the database.</param>
		Protected Sub New(drReader As SqlClient.SqlDataReader)
			' Reads by position, so columns 0 to 3 must come in the order CreateSelect writes
			' them. Only column 3 is checked for DBNull; columns 0 to 2 are expected to hold
			' values. A reader-built object keeps m_blnIsNew False, so Save updates it and Delete
			' removes it.
			Me.m_gCountryID = DirectCast(drReader(0), System.Guid)
			Me.m_strCountryName = CStr(drReader(1))
			Me.m_blnCountryIsActive = CBool(drReader(2))
			Me.m_strCountryCurrencyCode = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))

		End Sub

		''' <summary>
		''' Construct a new object with the values from a data reader. Includes an Ordinals object
		''' to determine each record's index in the data reader.
		''' </summary>
		''' <param name="drReader">Data Reader containing the record from the database.</param>
		''' <param name="oOrdinals">Ordinals object for resolving field indexes.</param>
		Public Sub New(drReader As SqlClient.SqlDataReader, oOrdinals As Ordinals)
			' A field missing from the reader has ordinal -1 and keeps its default: an empty Guid,
			' Nothing or False. As with the positional constructor, the object counts as existing,
			' not new.
			If oOrdinals.FieldCountryID > -1 Then Me.m_gCountryID = DirectCast(drReader(oOrdinals.FieldCountryID), System.Guid)
			If oOrdinals.FieldCountryName > -1 Then Me.m_strCountryName = CStr(drReader(oOrdinals.FieldCountryName))
			If oOrdinals.FieldCountryIsActive > -1 Then Me.m_blnCountryIsActive = CBool(drReader(oOrdinals.FieldCountryIsActive))
			If oOrdinals.FieldCountryCurrencyCode > -1 Then Me.m_strCountryCurrencyCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldCountryCurrencyCode), Nothing, drReader(oOrdinals.FieldCountryCurrencyCode)))

		End Sub

	#End Region

	#Region "Protected Methods"

		''' <summary>
		''' Raise the PropertyChanged event.
		''' </summary>
		''' <param name="strPropertyName">Name of the property to notify as changed.</param>
		Protected Sub RaisePropertyChanged(strPropertyName As String)
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
		End Sub

	#End Region

	#Region "Private Fields"

		Private m_blnIsNew As Boolean
		Private m_blnIsDirty As Boolean

	#End Region

	#Region "SQL Operation Methods"

		#Region "Parameter Operations"

			''' <summary>
			''' Set the parameters of a SQL Command to the values in this object for an INSERT (excluding any identity fields).
			''' </summary>
			''' <param name="scCommand">SQL Command to set the values on.</param>
			Protected Sub SetParamsInsert(scCommand As System.Data.SqlClient.SqlCommand)
				' Parameter indexes follow the Add order in CreateInsert: 0 ID, 1 name, 2 active
				' flag, 3 currency code. Reordering the Add calls requires changing these indexes.
				scCommand.Parameters(0).Value = Me.m_gCountryID

				scCommand.Parameters(1).Value = Me.m_strCountryName

				scCommand.Parameters(2).Value = Me.m_blnCountryIsActive

				' SqlClient treats a parameter whose Value is Nothing as not supplied. A missing
				' currency code is therefore sent as DBNull so that SQL NULL is stored.
				scCommand.Parameters(3).Value = If(Me.m_strCountryCurrencyCode Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(Me.m_strCountryCurrencyCode, Object))

			End Sub

			''' <summary>
			''' Set the parameters of a SQL Command to the values in this object for an UPDATE.
			''' </summary>
			''' <param name="scCommand">SQL Command to set the values on.</param>
			Protected Sub SetParamsUpdate(scCommand As System.Data.SqlClient.SqlCommand)
				' CreateUpdate adds @CountryID first even though it appears only in the WHERE
				' clause, so index 0 is still the key here.
				scCommand.Parameters(0).Value = Me.m_gCountryID

				scCommand.Parameters(1).Value = Me.m_strCountryName

				scCommand.Parameters(2).Value = Me.m_blnCountryIsActive

				scCommand.Parameters(3).Value = If(Me.m_strCountryCurrencyCode Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(Me.m_strCountryCurrencyCode, Object))

			End Sub

			''' <summary>
			''' Set the parameters for the Primary Key of this object on a SQL Command for an expected DELETE statement.
			''' </summary>
			''' <param name="scCommand">SQL Command to set the values on.</param>
			Protected Sub SetParamsDelete(scCommand As System.Data.SqlClient.SqlCommand)
				scCommand.Parameters(0).Value = Me.m_gCountryID

			End Sub

			''' <summary>
			''' Set the values of the parameters on SqlCommand for the specified record for a MERGE statement.
			''' </summary>
			''' <param name="drRow">Row to set the value from.</param>
			Protected Sub SetRowMerge(drRow As System.Data.DataRow)
				' Column order follows CreateBulkMergeTable. Column 4 is the __MODIFIED__ flag the
				' MERGE uses to decide whether a matched row is updated.
				drRow(0) = Me.m_gCountryID

				drRow(1) = Me.m_strCountryName

				drRow(2) = Me.m_blnCountryIsActive

				drRow(3) = If(Me.m_strCountryCurrencyCode Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(Me.m_strCountryCurrencyCode, Object))

				drRow(4) = Me.m_blnIsDirty

			End Sub

			Protected Sub SetRowDelete(drRow As System.Data.DataRow)
				drRow(0) = Me.m_gCountryID

			End Sub

		#End Region

	#End Region

	#Region "SQL Select Operations"

		#Region "Count Records"

			''' <summary>
			''' Get a count of records in the table without loading any records.
			''' </summary>
			''' <param name="scConnection">An open SQL Connection.</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>The number of records in the table.</returns>
			Public Shared Function GetCount(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
				Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
					' COUNT(*) always returns one row, so ExecuteScalar yields a value here even
					' on an empty table.
					Return CInt(LoadFromScalar(scCommand))
				End Using
			End Function

		#End Region


		#Region "Select All Records"

			''' <summary>
			''' Select all records in the table. For large tables this may take a long time and large amounts
			''' of memory.
			''' </summary>
			''' <param name="scConnection">An open SQL Connection.</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>DbSmsCountry list containing the requested data.</returns>
			Public Shared Function LoadAll(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As System.Collections.Generic.List(Of DbSmsCountry)
				Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
					Return LoadFromCommandList(scCommand)
				End Using
			End Function

		#End Region

		#Region "Select Unique Records"

			''' <summary>
			''' Get a single record based on the table's Primary Key
			''' </summary>
			''' <param name="gCountryID">Parameter for CountryID</param>
			''' <param name="scConnection">An open SQL Connection.</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>DbSmsCountry matching the provided parameter values, or Nothing if no records were found.</returns>
			Public Shared Function LoadByID(gCountryID As System.Guid, scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As DbSmsCountry
				' CountryID is the key, so at most one row matches, and Nothing is returned when
				' none does.
				Using scCommand As SqlClient.SqlCommand = CreateSelect(New String() {"[CountryID] = @CountryID"}, New System.Data.SqlClient.SqlParameter() {CreateParam("@CountryID", SqlDbType.UniqueIdentifier, gCountryID)}, Nothing, scConnection, stTransaction)
					Return LoadFromCommand(scCommand)
				End Using
			End Function

		#End Region

	#End Region

	#Region "Save Changes"

		#Region "Single Record Save"

			''' <summary>
			''' Save any changes or insert this record into the database if it doesn't exist yet.
			''' </summary>
			''' <param name="scConnection">Open SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			Public Sub Save(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing)
				' A new record is always inserted, dirty or not. An existing record is updated
				' only when a setter marked it dirty, so a loaded record with no changes costs no
				' round trip. The flags are reset only after ExecuteNonQuery returns, so a failed
				' command leaves them as they were.
				If Me.m_blnIsNew Then
					Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
						SetParamsInsert(scCommand)

						scCommand.ExecuteNonQuery()

						Me.m_blnIsNew = False
						Me.m_blnIsDirty = False
					End Using

				ElseIf Me.m_blnIsDirty Then
					Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
						SetParamsUpdate(scCommand)

						scCommand.ExecuteNonQuery()

						Me.m_blnIsNew = False
						Me.m_blnIsDirty = False
					End Using
				End If
			End Sub

		#End Region

		#Region "Single Record Delete"

			''' <summary>
			''' Delete the current record from the database.
			''' </summary>
			''' <param name="scConnection">Open SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			Public Sub Delete(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing)
				' A record that was never saved has no row, so nothing is sent.
				If Not m_blnIsNew Then
					Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
						SetParamsDelete(scCommand)

						scCommand.ExecuteNonQuery()
					End Using
				End If
			End Sub

		#End Region

		#Region "Save List (Insert/Update)"

			''' <summary>
			''' Save a list of records by inserting or updating records based on whether they are new or
			''' modified.
			''' </summary>
			''' <param name="lstRecords">List of records to be saved.</param>
			''' <param name="scConnection">SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>Number of records changed.</returns>
			Public Shared Function Save(lstRecords As System.Collections.Generic.List(Of DbSmsCountry), scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Changes
				Dim lstChanged As System.Collections.Generic.LinkedList(Of DbSmsCountry) = New System.Collections.Generic.LinkedList(Of DbSmsCountry)

				For Each rec As DbSmsCountry In lstRecords
					If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then lstChanged.AddLast(rec)
				Next rec

				' Only new or dirty records are uploaded and delete is off, so records left out by
				' the filter are never touched. An empty or all-clean list still creates, fills
				' and drops #Source, and returns zero counts.
				Return BulkMerge(lstChanged.ToArray, True, True, False, scConnection, stTransaction)
			End Function

		#End Region

		#Region "Save List (Sync)"

			''' <summary>
			''' Synchronise a table with the specified collection of records using the Primary Key. Any records in
			''' the database which are not in the collection will be deleted. Any matching records will be updated
			''' based on the values in the collection. Any records in the collection which do not exist in the
			''' database will be inserted.
			''' </summary>
			''' <param name="lstRecords">List of records to be saved.</param>
			''' <param name="scConnection">SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>Number of records changed.</returns>
			Public Shared Function Sync(lstRecords As System.Collections.Generic.List(Of DbSmsCountry), scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Changes
				' All records are passed, changed or not, because any record missing from the
				' array is deleted from the table. Unchanged records still match and are left
				' alone, since their __MODIFIED__ flag is 0.
				Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
			End Function

		#End Region

		#Region "Delete List"

			''' <summary>
			''' Delete a list of records from the database. The WHERE clause will use the table's primary key,
			''' so any modified data will be ignored in the WHERE clause.
			''' </summary>
			''' <param name="lstRecords">List of records to be deleted.</param>
			''' <param name="scConnection">SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>Number of records changed.</returns>
			Public Shared Function Delete(lstRecords As System.Collections.Generic.List(Of DbSmsCountry), scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
				Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
			End Function

		#End Region

		#Region "Bulk Operations"

			Protected Shared Function BulkMerge(atRecords As DbSmsCountry(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As DbSmsCountry.Changes
				Dim objChanges As DbSmsCountry.Changes

				Dim objException As Exception = Nothing

				CreateMergeSourceTempTable(scConnection, stTransaction)
				Try
					UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

					Using scMerge As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
						objChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
					End Using
				Catch ex As Exception
					objException = ex
				Finally
					' The temp table is kept only when an error happened inside a caller's
					' transaction. In that case it was created within that transaction, so the
					' caller's rollback removes it. With no transaction it is always dropped.
					' #Source lives for the whole connection session, so a later CREATE TABLE
					' [#Source] on the same connection would fail if it were left behind.
					If objException Is Nothing OrElse stTransaction Is Nothing Then
						DropSourceTempTable(scConnection, stTransaction)
					End If
				End Try

				' The exception is rethrown only after the Finally block. The flag reset below
				' therefore never runs on failure, and every record keeps its new or dirty state
				' for a later retry.
				If objException IsNot Nothing Then Throw objException

				' Update records to say they're not new & not dirty
				For Each rec As DbSmsCountry In atRecords
					' Every record in the array is marked clean, including ones the MERGE left
					' alone because their __MODIFIED__ flag was 0.
					rec.m_blnIsNew = False
					rec.m_blnIsDirty = False
				Next rec

				Return objChanges
			End Function

			Protected Shared Function BulkDelete(atRecords As DbSmsCountry(), scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As Integer
				Dim intChanged As Integer

				Dim dtrRow As System.Data.DataRow

				Dim objException As Exception = Nothing

				CreateDeleteSourceTempTable(scConnection, stTransaction)
				Try
					Using dtData As System.Data.DataTable = CreateBulkDeleteTable()
						For Each rec As DbSmsCountry In atRecords
							dtrRow = dtData.NewRow
							rec.SetRowDelete(dtrRow)
							dtData.Rows.Add(dtrRow)
						Next rec

						' Upload records to temporary table
						Using scBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
							scBulkCopy.DestinationTableName = "#Source"

							For Each drcColumn As System.Data.DataColumn In dtData.Columns
								scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drcColumn.ColumnName, drcColumn.ColumnName))
							Next drcColumn

							scBulkCopy.WriteToServer(dtData)
						End Using ' scBulkCopy
					End Using ' dtData

					Using scMerge As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
						intChanged = scMerge.ExecuteNonQuery
					End Using
				Catch ex As Exception
					objException = ex
				Finally
					' Same rule as in BulkMerge: drop the table unless an error happened inside a
					' caller's transaction, whose rollback removes it.
					If objException Is Nothing OrElse stTransaction Is Nothing Then
						DropSourceTempTable(scConnection, stTransaction)
					End If
				End Try

				If objException IsNot Nothing Then Throw objException

				Return intChanged
			End Function

			Protected Shared Function ProcessMerge(atRecords As DbSmsCountry(), scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes
				Dim intInserted As Integer
				Dim intUpdated As Integer
				Dim intDeleted As Integer

				Using scrData As SqlClient.SqlDataReader = scMerge.ExecuteReader
					Try
						While scrData.Read
							' The action text is lower-cased before matching, and any other value
							' is ignored. __RecordIndex__ in column 1 is not read, so the counts
							' are not tied back to individual records.
							Dim MergeAction As String = CStr(scrData(0)).ToLower

							Select Case MergeAction
								Case "insert" : intInserted += 1
								Case "update" : intUpdated += 1
								Case "delete" : intDeleted += 1
							End Select
						End While
					Finally
						scrData.Close()
					End Try
				End Using

				Return New Changes(intInserted, intUpdated, intDeleted)
			End Function

			Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsCountry(), scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction)
				Dim dtrRow As System.Data.DataRow

				' Populate data table
				Using dtData As System.Data.DataTable = CreateBulkMergeTable()
					For Each rec As DbSmsCountry In atRecords
						dtrRow = dtData.NewRow

						rec.SetRowMerge(dtrRow)

						dtData.Rows.Add(dtrRow)
					Next rec

					' Upload records to temporary table
					Using scBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
						scBulkCopy.DestinationTableName = "#Source"

						For Each drcColumn As System.Data.DataColumn In dtData.Columns
							' Columns are mapped by name, not by position. The DataTable has five
							' columns while #Source has six, with __RecordIndex__ fifth, so
							' ordinal mapping would write the modified flag into the identity
							' column.
							scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drcColumn.ColumnName, drcColumn.ColumnName))
						Next drcColumn

						scBulkCopy.WriteToServer(dtData)
					End Using ' scBulkCopy
				End Using ' dtData
			End Sub

			''' <summary>
			''' Create the source temp table for a bulk merge statement, including the __RecordIndex__ and __MODIFIED__
			''' fields which should not appear in the destination table.
			''' </summary>
			Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
				' Text columns are NVARCHAR(MAX), so the bulk copy never truncates; the 100 and 20
				' limits in FieldLengths are not applied here. __RecordIndex__ is an IDENTITY
				' starting at 0 and is not in the upload DataTable, so the server numbers the rows
				' as they arrive. __MODIFIED__ is NOT NULL, so SetRowMerge must always fill column
				' 4.
				Const TABLE_SQL As String = "CREATE TABLE [#Source] ([CountryID] UNIQUEIDENTIFIER, [CountryName] NVARCHAR(MAX), [CountryIsActive] BIT, [CountryCurrencyCode] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

				Using scCreateCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(TABLE_SQL, scConnection, stTransaction)
					scCreateCommand.CommandTimeout = SQLTIMEOUT

					scCreateCommand.ExecuteNonQuery()
				End Using ' scCreateCommand
			End Sub

			''' <summary>
			''' Create the source temp table for a delete statement. Should not include __RecordIndex__ or
			''' __MODIFIED__ fields.
			''' </summary>
			Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
				' Only the key column is needed, since the delete joins on CountryID alone.
				Const TABLE_SQL As String = "CREATE TABLE [#Source] ([CountryID] UNIQUEIDENTIFIER)"

				Using scCreateCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(TABLE_SQL, scConnection, stTransaction)
					scCreateCommand.CommandTimeout = SQLTIMEOUT

					scCreateCommand.ExecuteNonQuery()
				End Using ' scCreateCommand
			End Sub

			Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
				Const TABLE_SQL As String = "DROP TABLE [#Source]"

				Using scDropCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(TABLE_SQL, scConnection, stTransaction)
					scDropCommand.CommandTimeout = SQLTIMEOUT

					scDropCommand.ExecuteNonQuery()
				End Using ' scDropCommand
			End Sub

			Protected Shared Function CreateBulkMergeTable() As System.Data.DataTable
				Dim dtTable As System.Data.DataTable = New System.Data.DataTable("Country")
				dtTable.Columns.Add("CountryID", GetType(System.Guid))
				dtTable.Columns.Add("CountryName", GetType(System.String))
				dtTable.Columns.Add("CountryIsActive", GetType(System.Boolean))
				dtTable.Columns.Add("CountryCurrencyCode", GetType(System.String))
				dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(System.Boolean))
				Return dtTable
			End Function

			Protected Shared Function CreateBulkDeleteTable() As System.Data.DataTable
				Dim dtTable As System.Data.DataTable = New System.Data.DataTable("Country")
				dtTable.Columns.Add("CountryID", GetType(System.Guid))
				Return dtTable
			End Function

		#End Region

		#Region "Select Helper Methods"

			''' <summary>
			''' Load a single value from a SqlCommand.
			''' </summary>
			''' <param name="scCommand">SqlCommand to load from.</param>
			''' <returns>The loaded value or Nothing if no value was loaded.</returns>
			Protected Shared Function LoadFromScalar(scCommand As System.Data.SqlClient.SqlCommand) As Object
				Return scCommand.ExecuteScalar
			End Function

			''' <summary>
			''' Load a single object given a command.
			''' </summary>
			''' <param name="scCommand"></param>
			''' <returns></returns>
			Protected Shared Function LoadFromCommand(scCommand As System.Data.SqlClient.SqlCommand) As DbSmsCountry
				Dim objRecord As DbSmsCountry = Nothing

				' Only the first row is read and any further rows are ignored. Rows are mapped by
				' position, so the command must select columns in CreateSelect order.
				Using scrData = scCommand.ExecuteReader
					Try
						If scrData.Read Then
							objRecord = New DbSmsCountry(scrData)
						End If
					Finally
						scrData.Close()
					End Try
				End Using

				Return objRecord
			End Function

			''' <summary>
			''' Load a list of objects given a command.
			''' </summary>
			''' <param name="scCommand"></param>
			''' <returns></returns>
			Protected Shared Function LoadFromCommandList(scCommand As System.Data.SqlClient.SqlCommand) As System.Collections.Generic.List(Of DbSmsCountry)
				Dim lstRecords As System.Collections.Generic.List(Of DbSmsCountry) = New System.Collections.Generic.List(Of DbSmsCountry)

				Using scrData = scCommand.ExecuteReader
					Try
						While scrData.Read
							lstRecords.Add(New DbSmsCountry(scrData))
						End While
					Finally
						scrData.Close()
					End Try
				End Using

				Return lstRecords
			End Function

		#End Region

	#End Region

	#Region "Sql Method Helpers"

		''' <summary>
		''' Create a new System.Data.SqlClient.SqlParameter and set the properties to the required values.
		''' </summary>
		''' <param name="strName">Name of the parameter including the @ sign.</param>
		''' <param name="sdtType">SqlDbType of the parameter.</param>
		''' <param name="objValue">Value of the parameter.</param>
		Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As System.Data.SqlClient.SqlParameter
			' These types can't be passed to a SqlParameter constructor and automatically converted to their respective types
			Select Case sdtType
				' Char, VarChar and Text are widened to their Unicode forms, so string values are
				' always sent as Unicode.
				Case SqlDbType.Char : sdtType = SqlDbType.NChar
				Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
				Case SqlDbType.Text : sdtType = SqlDbType.NText
			End Select

			Return New System.Data.SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
		End Function

		''' <summary>
		''' Helper method to create a SqlCommand object initialised with a given SQL statement and parameters.
		''' </summary>
		''' <param name="astrWhere">An array of WHERE clauses to be joined with " AND ".</param>
		''' <param name="aspParams">An array of SqlParameters to be added to the command.</param>
		''' <param name="scConnection">An open SqlConnection to associate the command with.</param>
		''' <returns>A SqlCommand object.</returns>
		Protected Overloads Shared Function CreateCount(astrWhere As String(), aspParams As System.Data.SqlClient.SqlParameter(), scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As System.Data.SqlClient.SqlCommand
			Dim strSQL As String

			strSQL = "SELECT COUNT(*)" & vbCrLf & _
				"FROM [Country]"

			' Add Where clause
			If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
				' Joined the same way as in CreateSelect; clauses are raw SQL and values go in
				' aspParams.
				strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
			End If

			Dim dbCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
			dbCommand.CommandTimeout = SQLTIMEOUT

			' Params
			If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then dbCommand.Parameters.AddRange(aspParams)

			Return dbCommand
		End Function

		''' <summary>
		''' Helper method to create a SqlCommand object initialised with a given SQL statement and parameters.
		''' </summary>
		''' <param name="astrWhere">An array of WHERE clauses to be joined with " AND ".</param>
		''' <param name="aspParams">An array of SqlParameters to be added to the command.</param>
		''' <param name="astrSort">An array of strings to be used as columns to sort on. Optionally include " ASC" or " DESC" after each column.</param>
		''' <param name="scConnection">An open SqlConnection to associate the command with.</param>
		''' <returns>A SqlCommand object.</returns>
		Protected Overloads Shared Function CreateSelect(astrWhere As String(), aspParams As System.Data.SqlClient.SqlParameter(), astrSort As String(), scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As System.Data.SqlClient.SqlCommand
			Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
		End Function


		''' <summary>
		''' Helper method to create a SqlCommand object initialised with a given SQL statement and parameters.
		''' </summary>
		''' <param name="astrWhere">An array of WHERE clauses to be joined with " AND ".</param>
		''' <param name="aspParams">An array of SqlParameters to be added to the command.</param>
		''' <param name="astrSort">An array of strings to be used as columns to sort on. Optionally include " ASC" or " DESC" after each column.</param>
		''' <param name="intLimit">Maximum number of records to be returned. Can be -1 for no limit.</param>
		''' <param name="scConnection">An open SqlConnection to associate the command with.</param>
		''' <returns>A SqlCommand object.</returns>
		Protected Overloads Shared Function CreateSelect(astrWhere As String(), aspParams As System.Data.SqlClient.SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As System.Data.SqlClient.SqlCommand
			Dim strSQL As String

			' A negative limit means no TOP clause; a limit of 5 gives "SELECT TOP (5) ".
			If intLimit < 0 Then
				strSQL = "SELECT "
			Else
				strSQL = "SELECT TOP (" & CStr(intLimit) & ") "
			End If

			strSQL &= "[CountryID], [CountryName], [CountryIsActive], [CountryCurrencyCode]" & vbCrLf & _
				"FROM [Country]"

			' Add Where clause
			If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
				' Each clause is wrapped in brackets and joined with AND. For example, {"A = 1",
				' "B = 2"} becomes WHERE (A = 1) and AND (B = 2) on two lines. Clauses are
				' inserted as raw SQL, so values belong in aspParams.
				strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
			End If

			' Add Order by
			If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
				' Sort entries are inserted as raw SQL text, e.g. {"[CountryName] DESC"}.
				strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
			End If

			Dim dbCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
			dbCommand.CommandTimeout = SQLTIMEOUT

			' Params
			If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then dbCommand.Parameters.AddRange(aspParams)

			Return dbCommand
		End Function

		''' <summary>
		''' Create a SqlCommand to insert data into the Country table into the database.
		''' </summary>
		''' <param name="scConnection">An open SqlConnection to associate the command with.</param>
		''' <returns>A SqlCommand object.</returns>
		Protected Shared Function CreateInsert(scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As System.Data.SqlClient.SqlCommand
			Const SQL As String = "INSERT INTO [Country] ([CountryID], [CountryName], [CountryIsActive], [CountryCurrencyCode])" & vbCrLf & _
				"VALUES (@CountryID, @CountryName, @CountryIsActive, @CountryCurrencyCode)"

			Dim scCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(SQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scCommand.Parameters.Add("@CountryID", System.Data.SqlDbType.UniqueIdentifier)
			scCommand.Parameters.Add("@CountryName", System.Data.SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CountryIsActive", System.Data.SqlDbType.Bit)
			scCommand.Parameters.Add("@CountryCurrencyCode", System.Data.SqlDbType.NVarChar)
			Return scCommand
		End Function

		''' <summary>
		''' Create a SqlCommand to update data in the Country table in the database.
		''' </summary>
		''' <param name="scConnection">An open SqlConnection to associate the command with.</param>
		''' <returns>A SqlCommand object.</returns>
		Protected Shared Function CreateUpdate(scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As System.Data.SqlClient.SqlCommand
			Const SQL As String = "UPDATE [Country]" & vbCrLf & _
				"SET [CountryName] = @CountryName, [CountryIsActive] = @CountryIsActive, [CountryCurrencyCode] = @CountryCurrencyCode" & vbCrLf & _
				"WHERE ([CountryID] = @CountryID)"

			Dim scCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(SQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scCommand.Parameters.Add("@CountryID", System.Data.SqlDbType.UniqueIdentifier)
			scCommand.Parameters.Add("@CountryName", System.Data.SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CountryIsActive", System.Data.SqlDbType.Bit)
			scCommand.Parameters.Add("@CountryCurrencyCode", System.Data.SqlDbType.NVarChar)
			Return scCommand
		End Function

		''' <summary>
		''' Create a SqlCommand to delete data in the Country table in the database.
		''' </summary>
		''' <param name="scConnection">An open SqlConnection to associate the command with.</param>
		''' <returns>A SqlCommand object.</returns>
		Protected Shared Function CreateDelete(scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As System.Data.SqlClient.SqlCommand
			Const SQL As String = "DELETE FROM [Country]" & vbCrLf & _
				"WHERE [CountryID] = @CountryID"

			Dim scCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(SQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scCommand.Parameters.Add("@CountryID", System.Data.SqlDbType.UniqueIdentifier)
			Return scCommand
		End Function

		Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As SqlClient.SqlCommand
			Dim strSQL As String

			' The ON clause also pairs a NULL CountryID with a NULL CountryID, because a plain
			' equality never matches NULL. IDs in the source should be distinct. MERGE raises an
			' error when one target row would be updated or deleted by two source rows, and
			' duplicate new IDs collide on insert.
			strSQL = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
				"MERGE INTO [Country] AS d" & vbCrLf & _
				"USING [#Source] AS s" & vbCrLf & _
				"ON (((d.[CountryID] IS NOT NULL AND s.[CountryID] IS NOT NULL AND d.[CountryID] = s.[CountryID]) OR (d.[CountryID] IS NULL AND s.[CountryID] IS NULL)))" & vbCrLf

			' Add partitions to make the MERGE statement fast if the table is partitioned.
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf

			If blnInsert Then
				strSQL &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
				strSQL &= "    THEN INSERT ([CountryID], [CountryName], [CountryIsActive], [CountryCurrencyCode])" & vbCrLf
				strSQL &= "    VALUES (s.[CountryID], s.[CountryName], s.[CountryIsActive], s.[CountryCurrencyCode])" & vbCrLf
			End If

			If blnDelete Then
				' Add partitions to make the MERGE statement fast if the table is partitioned. DELETE statements
				' need to specify the value to be deleted, it can't use the value in the source table on a row by
				' row basis.
				If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
					' Every caller in this class passes Nothing for astrPartitionFields, so this
					' branch and the partition join above do not run.
					strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
				Else
					' Sync passes no partition fields, so this plain WHEN NOT MATCHED BY SOURCE
					' deletes every row in [Country] whose ID is not in #Source. An empty list
					' passed to Sync therefore deletes the whole table.
					strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
				End If

				strSQL &= "    THEN DELETE" & vbCrLf
			End If

			If blnUpdate Then
				' Matched rows are updated only when the uploaded record was dirty. A matched
				' record whose flag is 0 produces no action and no output row, so it is not
				' counted in Changes.
				strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
				strSQL &= "    THEN UPDATE SET d.[CountryName] = s.[CountryName], d.[CountryIsActive] = s.[CountryIsActive], d.[CountryCurrencyCode] = s.[CountryCurrencyCode]" & vbCrLf
			End If

			' $action is returned as INSERT, UPDATE or DELETE for each affected row. The rows pass
			' through the @Output table variable and a final SELECT, since SQL Server does not
			' allow OUTPUT without INTO on a table with enabled triggers. The trailing semicolon
			' is required to end a MERGE statement.
			strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
			strSQL &= "SELECT * FROM @Output"

			Return New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		End Function

		Protected Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
			Dim strSQL As String

			' Rows are matched on CountryID only, with NULL matching NULL as in the MERGE. IDs not
			' present in the table are ignored.
			strSQL = "DELETE d" & vbCrLf & _
				"FROM [Country] d" & vbCrLf & _
				"INNER JOIN [#Source] s ON (((d.[CountryID] IS NOT NULL AND s.[CountryID] IS NOT NULL AND d.[CountryID] = s.[CountryID]) OR (d.[CountryID] IS NULL AND s.[CountryID] IS NULL)))"

			Return New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		End Function

		Protected Shared Function EscapeSqlName(strName As String) As String
			' Closing brackets are doubled, e.g. a]b becomes [a]]b].
			Return "[" & strName.Replace("]", "]]") & "]"
		End Function

	#End Region

	#Region "Public Structures"

		''' <summary>
		''' Used as a strongly-typed object to store the ordinal value of each 
		''' field in the Country table. This ensures that 
		''' any changes to the table structure will not affect the application, proving
		''' many compatibility options.
		''' </summary>
		Public NotInheritable Class Ordinals
			Public FieldCountryID As Integer
			Public FieldCountryName As Integer
			Public FieldCountryIsActive As Integer
			Public FieldCountryCurrencyCode As Integer

			Public Sub New(drReader As SqlClient.SqlDataReader, Optional strFieldPrefix As String = Nothing)
				Dim lstFields As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)

				' Names are lower-cased, so strFieldPrefix must be given in lower case for IndexOf
				' to find a match. With prefix "c_", a column named C_CountryID is found. If two
				' columns share a name the first one wins, and a missing name gives -1.
				For intIndex As Integer = 0 To drReader.FieldCount - 1
					lstFields.Add(drReader.GetName(intIndex).ToLower)
				Next intIndex

				FieldCountryID = lstFields.IndexOf(strFieldPrefix & "countryid")
				FieldCountryName = lstFields.IndexOf(strFieldPrefix & "countryname")
				FieldCountryIsActive = lstFields.IndexOf(strFieldPrefix & "countryisactive")
				FieldCountryCurrencyCode = lstFields.IndexOf(strFieldPrefix & "countrycurrencycode")

			End Sub
		End Class

		''' <summary>
		''' Structure used to return information about the number of records
		''' modified during a Save() or Sync() function call.
		''' </summary>
		Public Structure Changes
			''' <summary>
			''' Total number of records changed.
			''' </summary>
			Public Total As Integer
			''' <summary>
			''' Number of records inserted.
			''' </summary>
			Public Inserted As Integer
			''' <summary>
			''' Number of records updated.
			''' </summary>
			Public Updated As Integer
			''' <summary>
			''' Number of records deleted.
			''' </summary>
			Public Deleted As Integer

			Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
				' Total is the sum of the three counts, e.g. 2 inserted, 3 updated and 1 deleted
				' gives Total 6.
				Me.Total = intInserted + intUpdated + intDeleted

				Me.Inserted = intInserted
				Me.Updated = intUpdated
				Me.Deleted = intDeleted
			End Sub
		End Structure

	#End Region

	#Region "Asynchronous Methods"

		#Region "Asyncronous Select Operations"

			#Region "Count Records"

				''' <summary>
				''' Get a count of records in the table without loading any records.
				''' </summary>
				''' <param name="scConnection">An open SQL Connection.</param>
				''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
				''' <returns>The number of records in the table.</returns>
				Public Async Shared Function GetCountAsync(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
					Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
						Return CInt(Await LoadFromScalarAsync(scCommand))
					End Using
				End Function

			#End Region


			#Region "Select All Records"

				''' <summary>
				''' Select all records in the table. For large tables this may take a long time and large amounts
				''' of memory.
				''' </summary>
				''' <param name="scConnection">An open SQL Connection.</param>
				''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
				''' <returns>DbSmsCountry list containing the requested data.</returns>
				Public Async Shared Function LoadAllAsync(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of System.Collections.Generic.List(Of DbSmsCountry))
					Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
						Return Await LoadFromCommandListAsync(scCommand)
					End Using
				End Function

			#End Region

			#Region "Select Unique Records"

				''' <summary>
				''' Get a single record based on the table's Primary Key
				''' </summary>
				''' <param name="gCountryID">Parameter for CountryID</param>
				''' <param name="scConnection">An open SQL Connection.</param>
				''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
				''' <returns>DbSmsCountry matching the provided parameter values, or Nothing if no records were found.</returns>
				Public Async Shared Function LoadByIDAsync(gCountryID As System.Guid, scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsCountry)
					Using scCommand As SqlClient.SqlCommand = CreateSelect(New String() {"[CountryID] = @CountryID"}, New System.Data.SqlClient.SqlParameter() {CreateParam("@CountryID", SqlDbType.UniqueIdentifier, gCountryID)}, Nothing, scConnection, stTransaction)
						Return Await LoadFromCommandAsync(scCommand)
					End Using
				End Function

			#End Region

		#End Region

		#Region "Single Record Save"

			''' <summary>
			''' Save any changes or insert this record into the database if it doesn't exist yet.
			''' </summary>
			''' <param name="scConnection">An open SQL Connection.</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			Public Async Function SaveAsync(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task
				' Same rules as Save: insert when new, update only when dirty, flags reset only
				' after the command completes.
				If Me.m_blnIsNew Then
					Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
						SetParamsInsert(scCommand)

						Await scCommand.ExecuteNonQueryAsync

						Me.m_blnIsNew = False

						Me.m_blnIsDirty = False
					End Using

				ElseIf Me.m_blnIsDirty Then
					Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
						SetParamsUpdate(scCommand)

						Await scCommand.ExecuteNonQueryAsync

						Me.m_blnIsNew = False
						Me.m_blnIsDirty = False
					End Using

				End If

			End Function

		#End Region

		#Region "Single Record Delete"

			''' <summary>
			''' Delete the current record from the database.
			''' </summary>
			''' <param name="scConnection">Open SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			Public Async Function DeleteAsync(scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task
				If Not m_blnIsNew Then
					Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
						SetParamsDelete(scCommand)

						Await scCommand.ExecuteNonQueryAsync
					End Using

				End If
			End Function

		#End Region

		#Region "Save List (Insert/Update)"

			''' <summary>
			''' Save a list of records by inserting or updating records based on whether they are new or
			''' modified.
			''' </summary>
			''' <param name="lstRecords">List of records to be saved.</param>
			''' <param name="scConnection">SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>Number of records changed.</returns>
			Public Async Shared Function SaveAsync(lstRecords As System.Collections.Generic.List(Of DbSmsCountry), scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
				Dim lstChanged As System.Collections.Generic.LinkedList(Of DbSmsCountry) = New System.Collections.Generic.LinkedList(Of DbSmsCountry)

				For Each rec As DbSmsCountry In lstRecords
					If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then lstChanged.AddLast(rec)
				Next rec

				Return Await BulkMergeAsync(lstChanged.ToArray, True, True, False, scConnection, stTransaction)
			End Function

		#End Region

		#Region "Save List (Sync)"

			''' <summary>
			''' Synchronise a table with the specified collection of records using the Primary Key. Any records in
			''' the database which are not in the collection will be deleted. Any matching records will be updated
			''' based on the values in the collection. Any records in the collection which do not exist in the
			''' database will be inserted.
			''' </summary>
			''' <param name="lstRecords">List of records to be saved.</param>
			''' <param name="scConnection">SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>Number of records changed.</returns>
			Public Async Shared Function SyncAsync(lstRecords As System.Collections.Generic.List(Of DbSmsCountry), scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
				' As in Sync, every row whose ID is not in the list is deleted, so an empty list
				' clears the table.
				Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
			End Function

		#End Region

		#Region "Delete List"

			''' <summary>
			''' Delete a list of records from the database. The WHERE clause will use the table's primary key,
			''' so any modified data will be ignored in the WHERE clause.
			''' </summary>
			''' <param name="lstRecords">List of records to be deleted.</param>
			''' <param name="scConnection">SQL Connection</param>
			''' <param name="stTransaction">Optional: SQL Transaction, if this needs to run as part of a transaction.</param>
			''' <returns>Number of records changed.</returns>
			Public Async Shared Function DeleteAsync(lstRecords As System.Collections.Generic.List(Of DbSmsCountry), scConnection As System.Data.SqlClient.SqlConnection, Optional stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
				Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
			End Function

		#End Region

		#Region "Bulk Operations"

			Protected Async Shared Function BulkMergeAsync(atRecords As DbSmsCountry(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As Task(Of DbSmsCountry.Changes)
				Dim objChanges As DbSmsCountry.Changes

				Dim objException As Exception = Nothing

				Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
				Try
					Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

					Using scMerge As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
						objChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
					End Using
				Catch ex As Exception
					objException = ex
				Finally
					If objException Is Nothing OrElse stTransaction Is Nothing Then
						' Visual Basic does not allow Await inside a Finally block, so the temp
						' table is dropped with the synchronous call here, even on the async path.
						DropSourceTempTable(scConnection, stTransaction)
					End If
				End Try

				If objException IsNot Nothing Then Throw objException

				' Update records to say they're not new & not dirty
				For Each rec As DbSmsCountry In atRecords
					rec.m_blnIsNew = False
					rec.m_blnIsDirty = False
				Next rec

				Return objChanges
			End Function

			Protected Async Shared Function BulkDeleteAsync(atRecords As DbSmsCountry(), scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As Task(Of Integer)
				Dim intChanged As Integer

				Dim dtrRow As System.Data.DataRow

				Dim objException As Exception = Nothing

				Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
				Try
					Using dtData As System.Data.DataTable = CreateBulkDeleteTable()
						For Each rec As DbSmsCountry In atRecords
							dtrRow = dtData.NewRow
							rec.SetRowDelete(dtrRow)
							dtData.Rows.Add(dtrRow)
						Next rec

						' Upload records to temporary table
						Using scBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
							scBulkCopy.DestinationTableName = "#Source"

							For Each drcColumn As System.Data.DataColumn In dtData.Columns
								scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drcColumn.ColumnName, drcColumn.ColumnName))
							Next drcColumn

							Await scBulkCopy.WriteToServerAsync(dtData)
						End Using ' scBulkCopy
					End Using ' dtData

					Using scMerge As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
						intChanged = Await scMerge.ExecuteNonQueryAsync
					End Using
				Catch ex As Exception
					objException = ex
				Finally
					If objException Is Nothing OrElse stTransaction Is Nothing Then
						' As in BulkMergeAsync, Await cannot appear in a Finally block, so the
						' drop runs synchronously.
						DropSourceTempTable(scConnection, stTransaction)
					End If
				End Try

				If objException IsNot Nothing Then Throw objException

				Return intChanged
			End Function

			Protected Async Shared Function ProcessMergeAsync(atRecords As DbSmsCountry(), scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
				Dim intInserted As Integer
				Dim intUpdated As Integer
				Dim intDeleted As Integer

				Using scrData As SqlClient.SqlDataReader = Await scMerge.ExecuteReaderAsync
					Try
						While Await scrData.ReadAsync
							' Same counting as ProcessMerge: lower-cased action, unknown values
							' ignored, record index unread.
							Dim MergeAction As String = CStr(scrData(0)).ToLower

							Select Case MergeAction
								Case "insert" : intInserted += 1
								Case "update" : intUpdated += 1
								Case "delete" : intDeleted += 1
							End Select
						End While
					Finally
						scrData.Close()
					End Try
				End Using

				Return New Changes(intInserted, intUpdated, intDeleted)
			End Function

			Protected Async Shared Function UploadMergeRecordsToTempAsync(atRecords As DbSmsCountry(), scConnection As System.Data.SqlClient.SqlConnection, stTransaction As System.Data.SqlClient.SqlTransaction) As Task
				Dim dtrRow As System.Data.DataRow

				' Populate data table
				Using dtData As System.Data.DataTable = CreateBulkMergeTable()
					For Each rec As DbSmsCountry In atRecords
						dtrRow = dtData.NewRow

						rec.SetRowMerge(dtrRow)

						dtData.Rows.Add(dtrRow)
					Next rec

					' Upload records to temporary table
					Using scBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
						scBulkCopy.DestinationTableName = "#Source"

						For Each drcColumn As System.Data.DataColumn In dtData.Columns
							' Mapped by name for the same reason as in UploadMergeRecordsToTemp:
							' the DataTable lacks the __RecordIndex__ column.
							scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(drcColumn.ColumnName, drcColumn.ColumnName))
						Next drcColumn

						Await scBulkCopy.WriteToServerAsync(dtData)
					End Using ' scBulkCopy
				End Using ' dtData
			End Function

			''' <summary>
			''' Create the source temp table for a bulk merge statement, including the __RecordIndex__ and __MODIFIED__
			''' fields which should not appear in the destination table.
			''' </summary>
			Protected Async Shared Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
				Const TABLE_SQL As String = "CREATE TABLE [#Source] ([CountryID] UNIQUEIDENTIFIER, [CountryName] NVARCHAR(MAX), [CountryIsActive] BIT, [CountryCurrencyCode] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

				Using scCreateCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(TABLE_SQL, scConnection, stTransaction)
					scCreateCommand.CommandTimeout = SQLTIMEOUT

					Await scCreateCommand.ExecuteNonQueryAsync
				End Using ' scCreateCommand
			End Function

			''' <summary>
			''' Create the source temp table for a delete statement. Should not include __RecordIndex__ or
			''' __MODIFIED__ fields.
			''' </summary>
			Protected Async Shared Function CreateDeleteSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
				Const TABLE_SQL As String = "CREATE TABLE [#Source] ([CountryID] UNIQUEIDENTIFIER)"

				Using scCreateCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(TABLE_SQL, scConnection, stTransaction)
					scCreateCommand.CommandTimeout = SQLTIMEOUT

					Await scCreateCommand.ExecuteNonQueryAsync
				End Using ' scCreateCommand
			End Function

			Protected Async Shared Function DropSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
				Const TABLE_SQL As String = "DROP TABLE [#Source]"

				Using scDropCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(TABLE_SQL, scConnection, stTransaction)
					scDropCommand.CommandTimeout = SQLTIMEOUT

					Await scDropCommand.ExecuteNonQueryAsync
				End Using ' scDropCommand
			End Function

		#End Region

		#Region "Select Helper Methods"

			''' <summary>
			''' Load a single value from a SqlCommand.
			''' </summary>
			''' <param name="scCommand">SqlCommand to load from.</param>
			''' <returns>The loaded value or Nothing if no value was loaded.</returns>
			Protected Async Shared Function LoadFromScalarAsync(scCommand As System.Data.SqlClient.SqlCommand) As Task(Of Object)
				Return Await scCommand.ExecuteScalarAsync
			End Function

			''' <summary>
			''' Load a single object given a command.
			''' </summary>
			''' <param name="scCommand"></param>
			''' <returns></returns>
			Protected Async Shared Function LoadFromCommandAsync(scCommand As System.Data.SqlClient.SqlCommand) As Task(Of DbSmsCountry)
				Dim objRecord As DbSmsCountry = Nothing

				Using scrData = Await scCommand.ExecuteReaderAsync
					Try
						If Await scrData.ReadAsync Then
							objRecord = New DbSmsCountry(scrData)
						End If
					Finally
						scrData.Close()
					End Try
				End Using

				Return objRecord
			End Function

			''' <summary>
			''' Load a list of objects given a command.
			''' </summary>
			''' <param name="scCommand"></param>
			''' <returns></returns>
			Protected Async Shared Function LoadFromCommandListAsync(scCommand As System.Data.SqlClient.SqlCommand) As Task(Of System.Collections.Generic.List(Of DbSmsCountry))
				Dim lstRecords As System.Collections.Generic.List(Of DbSmsCountry) = New System.Collections.Generic.List(Of DbSmsCountry)

				Using scrData = Await scCommand.ExecuteReaderAsync
					Try
						While Await scrData.ReadAsync
							lstRecords.Add(New DbSmsCountry(scrData))
						End While
					Finally
						scrData.Close()
					End Try
				End Using

				Return lstRecords
			End Function

		#End Region

	#End Region
End Class
