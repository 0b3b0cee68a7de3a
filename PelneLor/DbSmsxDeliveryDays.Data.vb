Imports System.ComponentModel

''' <summary>
''' One row of xDeliveryDays. Instances made with New are new and unsaved; instances read from a
''' reader count as saved and clean. Single-record Save and Delete send one statement each. The
''' shared list methods stage records in #Source on the caller's connection, so only one of them can
''' run on a connection at a time.
''' </summary>
Public Class DbSmsxDeliveryDays
	Implements INotifyPropertyChanged

	#Region " Properties & Fields "

	''' <summary>
	''' Raised only when a setter receives a value different from the current one.
	''' </summary>
	Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' The amount of time (in milliseconds) that SQL commands should take before timing out.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

	''' <summary>
	''' Flag name used during bulk merges to indicate if a row was actually modified.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	''' <summary>
	''' Fully qualified and escaped field / column names to be selected from the database.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields() As String = { _
		"[DeliveryDaysID]", _
		"[DeliveryDaysName]", _
		"[DeliveryDaysIsActive]"}

	''' <summary>
	''' The default / maximum length of each field.  Fields without a length will have a null entry.
	''' This array is read-only at runtime.
	''' </summary>
	Public Shared ReadOnly FieldLengths() As Integer? = {Nothing, 50, Nothing}
	''' <summary>
	''' Entries line up with EscapedSelectFields by index. No field has a precision, so every entry
	''' is Nothing.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions() As Integer? = {Nothing, Nothing, Nothing}

	''' <summary>
	''' Same value as FieldLengths(1). The DeliveryDaysName setter does not check it.
	''' </summary>
	Public Shared ReadOnly FieldLength_DeliveryDaysName As Integer = 50

	Public Property DeliveryDaysID() As System.Guid
		Get
			Return Me.m_gDeliveryDaysID
		End Get
		Set(ByVal gValue As System.Guid)
			' Changing the ID does not set m_blnIsDirty. UPDATE and DELETE find the row by this
			' ID, so after a change they address the row with the new ID.
			If Not Object.Equals(Me.m_gDeliveryDaysID, gValue) Then
				Me.m_gDeliveryDaysID = gValue
				RaisePropertyChanged("DeliveryDaysID")
			End If
		End Set
	End Property
	Private m_gDeliveryDaysID As System.Guid

	''' <summary>
	''' Maximum length is 50 characters.
	''' </summary>
	Public Property DeliveryDaysName() As String
		Get
			Return Me.m_strDeliveryDaysName
		End Get
		Set(ByVal strValue As String)
			' Object.Equals compares by value, so assigning the same name leaves the record clean
			' and raises no event.
			If Not Object.Equals(Me.m_strDeliveryDaysName, strValue) Then
				Me.m_strDeliveryDaysName = strValue
				Me.m_blnIsDirty = True
				RaisePropertyChanged("DeliveryDaysName")
			End If
		End Set
	End Property
	Private m_strDeliveryDaysName As String

	Public Property DeliveryDaysIsActive() As System.Nullable(Of Boolean)
		Get
			Return Me.m_blnDeliveryDaysIsActive
		End Get
		Set(ByVal blnValue As System.Nullable(Of Boolean))
			' For the nullable value, Nothing and False count as different, so switching between
			' them marks the record dirty.
			If Not Object.Equals(Me.m_blnDeliveryDaysIsActive, blnValue) Then
				Me.m_blnDeliveryDaysIsActive = blnValue
				Me.m_blnIsDirty = True
				RaisePropertyChanged("DeliveryDaysIsActive")
			End If
		End Set
	End Property
	Private m_blnDeliveryDaysIsActive As System.Nullable(Of Boolean)

	''' <summary>
	''' Returns true if this record has been created and has not yet been saved to the database.
	''' </summary>
	Private m_blnIsNew As Boolean

	''' <summary>
	''' True if this record has had one or more properties modified and has not yet been saved to the database.
	''' </summary>
	Private m_blnIsDirty As Boolean

	#End Region

	#Region " Constructors "

	''' <summary>
	''' Creates a new record that can be saved to the database.
	''' </summary>
	Public Sub New()
		' The ID is generated here, so the insert sends it and no key has to be read back.
		Me.m_gDeliveryDaysID = Guid.NewGuid()

		Me.m_blnIsNew = True
	End Sub

	''' <summary>
	''' Deserializes a record from a SQL data reader.
	''' </summary>
	Protected Sub New(ByVal drReader As SqlClient.SqlDataReader)
		' Reads by position, so the select must return ID, Name and IsActive in that order, as
		' CreateSelect does. The ID column must hold a value, because DBNull cannot be cast to
		' Guid. Both flags are left False, so a loaded record counts as saved and clean.
		Me.m_gDeliveryDaysID = CType(drReader(0), System.Guid)
		Me.m_strDeliveryDaysName = CType(If(drReader.IsDBNull(1), Nothing, drReader(1)), String)
		Me.m_blnDeliveryDaysIsActive = If(drReader.IsDBNull(2), CType(Nothing, System.Nullable(Of Boolean)), CType(drReader(2), Boolean))

	End Sub

	''' <summary>
	''' Deserializes a record from a SQL data reader.
	''' </summary>
	Public Sub New(ByVal drReader As SqlClient.SqlDataReader, ByVal oOrdinals As DbSmsxDeliveryDays.Ordinals)
		' A column absent from the reader has index -1 and leaves the field at its default:
		' Guid.Empty for the ID and Nothing for the others. m_blnIsNew stays False here as well.
		If oOrdinals.FieldDeliveryDaysID > -1 Then
			Me.m_gDeliveryDaysID = CType(drReader.Item(oOrdinals.FieldDeliveryDaysID), Guid)
		End If
		If oOrdinals.FieldDeliveryDaysName > -1 Then
			Me.m_strDeliveryDaysName = CType(If(drReader.IsDBNull(oOrdinals.FieldDeliveryDaysName), Nothing, drReader.Item(oOrdinals.FieldDeliveryDaysName)), String)
		End If
		If oOrdinals.FieldDeliveryDaysIsActive > -1 Then
			Me.m_blnDeliveryDaysIsActive = If(drReader.IsDBNull(oOrdinals.FieldDeliveryDaysIsActive), CType(Nothing, System.Nullable(Of Boolean)), CType(drReader.Item(oOrdinals.FieldDeliveryDaysIsActive), Boolean))
		End If

	End Sub

	#End Region

	#Region " Methods "

	''' <summary>
	''' Raises the <see cref="PropertyChanged" /> event.
	''' </summary>
	''' <param name="strPropertyName">The name of the property that has changed.</param>
	Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' Sets the input parameters for the supplied command for inserting this record.
	''' </summary>
	Protected Sub SetParamsInsert(ByVal scCommand As SqlClient.SqlCommand)
		' Indexes follow the order in which CreateInsert and CreateUpdate add parameters: 0 is the
		' ID, 1 the name, 2 IsActive. A Nothing name or IsActive is sent as DBNull.
		scCommand.Parameters(0).Value = Me.m_gDeliveryDaysID
		scCommand.Parameters(1).Value = If(Me.m_strDeliveryDaysName, CType(System.DBNull.Value, Object))
		scCommand.Parameters(2).Value = If(Me.m_blnDeliveryDaysIsActive, CType(System.DBNull.Value, Object))

	End Sub

	''' <summary>
	''' Sets the input parameters for the supplied command for updating this record.
	''' </summary>
	Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)
		scCommand.Parameters(0).Value = Me.m_gDeliveryDaysID
		scCommand.Parameters(1).Value = If(Me.m_strDeliveryDaysName, CType(System.DBNull.Value, Object))
		scCommand.Parameters(2).Value = If(Me.m_blnDeliveryDaysIsActive, CType(System.DBNull.Value, Object))

	End Sub

	''' <summary>
	''' Sets the input parameters for the supplied command for deleting this record.
	''' </summary>
	Protected Sub SetParamsDelete(ByVal scCommand As SqlClient.SqlCommand)
		scCommand.Parameters(0).Value = Me.m_gDeliveryDaysID

	End Sub

	''' <summary>
	''' Sets the values for the supplied data row for merging this record.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		' Column order matches CreateBulkMergeTable: ID, name, IsActive, then the modified flag.
		drRow(0) = Me.m_gDeliveryDaysID
		drRow(1) = If(Me.m_strDeliveryDaysName, CType(System.DBNull.Value, Object))
		drRow(2) = If(Me.m_blnDeliveryDaysIsActive, CType(System.DBNull.Value, Object))
		' Written to __MODIFIED__. The MERGE updates a matched row only when this is True. The
		' insert branch ignores it, so a new record is inserted whatever its value.
		drRow(3) = Me.m_blnIsDirty
	End Sub

	''' <summary>
	''' Sets the values for the supplied data row for deleting this record.
	''' </summary>
	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow(0) = Me.m_gDeliveryDaysID
	End Sub

	Public Shared Function GetCount(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Integer

		Using scCommand As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateCount(Nothing, Nothing, scConnection, stTransaction)
			' COUNT(*) returns an int, so the cast holds for any table size COUNT can report.
			Return CType(DbSmsxDeliveryDays.LoadFromScalar(scCommand), Integer)
		End Using

	End Function

	Public Shared Function LoadAll(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbSmsxDeliveryDays)

		Using scCommand As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return DbSmsxDeliveryDays.LoadFromCommandList(scCommand)
		End Using

	End Function

	''' <summary>
	''' Returns Nothing when no row has this ID.
	''' </summary>
	Public Shared Function LoadByID(ByVal gDeliveryDaysID As System.Guid, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As DbSmsxDeliveryDays

		Using scCommand As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateSelect( _
		  New String() {"[DeliveryDaysID] = @DeliveryDaysID"}, _
		  New SqlClient.SqlParameter() {DbSmsxDeliveryDays.CreateParam("@DeliveryDaysID", SqlDbType.UniqueIdentifier, gDeliveryDaysID)}, _
		  Nothing, scConnection, stTransaction)

			Return DbSmsxDeliveryDays.LoadFromCommand(scCommand)
		End Using

	End Function

	''' <summary>
	''' Saves this record to the database.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
		' A new record is always inserted, even if no property was set. A loaded record is written
		' only after a Name or IsActive change. m_blnIsNew is cleared only after ExecuteNonQuery
		' returns, so a failed insert is tried again as an insert.
		If Me.m_blnIsNew Then

			' Insert a new record.
			Using scCommand As SqlClient.SqlCommand = Me.CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				scCommand.ExecuteNonQuery()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		ElseIf Me.m_blnIsDirty Then

			' Update an existing record.
			Using scCommand As SqlClient.SqlCommand = Me.CreateUpdate(scConnection, stTransaction)
				Me.SetParamsUpdate(scCommand)
				scCommand.ExecuteNonQuery()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		End If
	End Sub

	''' <summary>
	''' Deletes this record from the database.
	''' </summary>
	Public Sub Delete(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
		' A record never saved has no row, so nothing is sent for it. No flags are changed
		' afterwards.
		If Not Me.m_blnIsNew Then

			Using scCommand As SqlClient.SqlCommand = Me.CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()

			End Using
		End If
	End Sub

	Public Shared Function Save(ByVal lstRecords As List(Of DbSmsxDeliveryDays), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As DbSmsxDeliveryDays.Changes
		Dim oChanges As DbSmsxDeliveryDays.Changes

		' Only merge dirty or new records.
		Dim llstDirtyRecords As New LinkedList(Of DbSmsxDeliveryDays)
		' New records are included even when not dirty, because the constructor sets only
		' m_blnIsNew. If no record is new or dirty, an empty #Source is still created, filled and
		' dropped, and all-zero Changes are returned.
		For Each x As DbSmsxDeliveryDays In lstRecords
			If x.m_blnIsNew OrElse x.m_blnIsDirty Then
				llstDirtyRecords.AddLast(x)
			End If
		Next x

		' Delete is off, so rows missing from lstRecords are left in the table.
		oChanges = DbSmsxDeliveryDays.BulkMerge(llstDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)

		Return oChanges
	End Function

	Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsxDeliveryDays), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As DbSmsxDeliveryDays.Changes
		' Passes every record and turns on the delete branch with no partition fields. Any row in
		' xDeliveryDays whose ID is not in lstRecords is therefore deleted, and an empty list
		' deletes every row in the table. Records that are neither new nor dirty are still
		' uploaded. They are not updated, but being matched keeps their rows from being deleted.
		Return DbSmsxDeliveryDays.BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsxDeliveryDays), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
		' Rows are matched by ID only. The result is the number of table rows removed.
		Return DbSmsxDeliveryDays.BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	Protected Shared Function BulkMerge(ByVal atRecords() As DbSmsxDeliveryDays, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As DbSmsxDeliveryDays.Changes

		Dim oChanges As DbSmsxDeliveryDays.Changes

		Dim xException As Exception = Nothing
		' Created before Try. If creation fails there is nothing to drop, so the exception
		' propagates directly.
		DbSmsxDeliveryDays.CreateMergeSourceTempTable(scConnection, stTransaction)
		Try

			' Upload the records to be merged into the temp table.
			DbSmsxDeliveryDays.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Merge from temp table to the actual table.
			Using scMerge As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				oChanges = DbSmsxDeliveryDays.ProcessMerge(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Catch x As Exception
			xException = x
		Finally

			' Drop the temp table.
			If xException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsxDeliveryDays.DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try
		If xException IsNot Nothing Then
			Throw xException
		End If

		' Mark each record as saved.
		For Each x In atRecords
			x.m_blnIsNew = False
			x.m_blnIsDirty = False
		Next x

		Return oChanges
	End Function

	''' <summary>
	''' Unlike BulkMerge, this leaves the records' flags as they were.
	''' </summary>
	Protected Shared Function BulkDelete(ByVal atRecords() As DbSmsxDeliveryDays, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Integer

		Dim xException As Exception = Nothing
		Dim intRecordsAffected As Integer
		DbSmsxDeliveryDays.CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try

			' Upload the records to be deleted into the temp table.
			Using dt As DataTable = DbSmsxDeliveryDays.CreateBulkDeleteTable()

				' Add the records to the datatable.
				Dim drRow As DataRow

				For Each x In atRecords
					drRow = dt.NewRow()
					x.SetRowDelete(drRow)
					dt.Rows.Add(drRow)
				Next x

				' Copy the data to the server.
				Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
					' #Source is a temp table local to the session that created it. The bulk copy
					' must therefore use the same connection and transaction as
					' CreateDeleteSourceTempTable.
					sbc.DestinationTableName = "#Source"

					For Each dc As DataColumn In dt.Columns
						sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
					Next dc

					sbc.WriteToServer(dt)
				End Using

			End Using

			' Delete the records from the table.
			Using scMerge As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateBulkDelete(scConnection, stTransaction)
				intRecordsAffected = scMerge.ExecuteNonQuery()
			End Using

		Catch x As Exception
			xException = x
		Finally

			' Drop the temp table.
			If xException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsxDeliveryDays.DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try
		If xException IsNot Nothing Then
			Throw xException
		End If

		Return intRecordsAffected
	End Function

	Public Shared Async Function GetCountAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)

		Using scCommand As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CType(Await DbSmsxDeliveryDays.LoadFromScalarAsync(scCommand), Integer)
		End Using

	End Function

	Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbSmsxDeliveryDays))

		Using scCommand As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await DbSmsxDeliveryDays.LoadFromCommandListAsync(scCommand)
		End Using

	End Function

	Public Shared Async Function LoadByIDAsync(ByVal gDeliveryDaysID As System.Guid, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsxDeliveryDays)

		Using scCommand As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateSelect( _
		  New String() {"[DeliveryDaysID] = @DeliveryDaysID"}, _
		  New SqlClient.SqlParameter() {DbSmsxDeliveryDays.CreateParam("@DeliveryDaysID", SqlDbType.UniqueIdentifier, gDeliveryDaysID)}, _
		  Nothing, scConnection, stTransaction)

			Return Await DbSmsxDeliveryDays.LoadFromCommandAsync(scCommand)
		End Using

	End Function

	''' <summary>
	''' Saves this record to the database.
	''' </summary>
	Public Async Function SaveAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task
		' Same insert and update rules as Save.
		If Me.m_blnIsNew Then

			' Insert a new record.
			Using scCommand As SqlClient.SqlCommand = Me.CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				Await scCommand.ExecuteNonQueryAsync()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		ElseIf Me.m_blnIsDirty Then

			' Update an existing record.
			Using scCommand As SqlClient.SqlCommand = Me.CreateUpdate(scConnection, stTransaction)
				Me.SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using

		End If
	End Function

	''' <summary>
	''' Deletes this record from the database.
	''' </summary>
	Public Async Function DeleteAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task
		If Not Me.m_blnIsNew Then

			Using scCommand As SqlClient.SqlCommand = Me.CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()

			End Using
		End If
	End Function

	Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsxDeliveryDays), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsxDeliveryDays.Changes)
		Dim oChanges As DbSmsxDeliveryDays.Changes

		' Only merge dirty or new records.
		Dim llstDirtyRecords As New LinkedList(Of DbSmsxDeliveryDays)
		For Each x As DbSmsxDeliveryDays In lstRecords
			If x.m_blnIsNew OrElse x.m_blnIsDirty Then
				llstDirtyRecords.AddLast(x)
			End If
		Next x

		' Same selection and merge as the synchronous Save.
		oChanges = Await DbSmsxDeliveryDays.BulkMergeAsync(llstDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)

		Return oChanges
	End Function

	Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsxDeliveryDays), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsxDeliveryDays.Changes)
		' Same as Sync: rows whose IDs are not in the list are deleted, and an empty list empties
		' the table.
		Return Await DbSmsxDeliveryDays.BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsxDeliveryDays), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
		Return Await DbSmsxDeliveryDays.BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbSmsxDeliveryDays, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of DbSmsxDeliveryDays.Changes)

		Dim oChanges As DbSmsxDeliveryDays.Changes

		Dim xException As Exception = Nothing
		' Created before Try for the same reason as in BulkMerge.
		Await DbSmsxDeliveryDays.CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try

			' Upload the records to be merged into the temp table.
			Await DbSmsxDeliveryDays.UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			' Merge from temp table to the actual table.
			Using scMerge As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				oChanges = Await DbSmsxDeliveryDays.ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Catch x As Exception
			xException = x
		Finally

			' Drop the temp table.
			If xException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsxDeliveryDays.DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try
		If xException IsNot Nothing Then
			Throw xException
		End If

		' Mark each record as saved.
		For Each x In atRecords
			x.m_blnIsNew = False
			x.m_blnIsDirty = False
		Next x

		Return oChanges
	End Function

	Protected Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbSmsxDeliveryDays, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)

		Dim xException As Exception = Nothing
		Dim intRecordsAffected As Integer
		Await DbSmsxDeliveryDays.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try

			' Upload the records to be deleted into the temp table.
			Using dt As DataTable = DbSmsxDeliveryDays.CreateBulkDeleteTable()

				' Add the records to the datatable.
				Dim drRow As DataRow

				For Each x In atRecords
					drRow = dt.NewRow()
					x.SetRowDelete(drRow)
					dt.Rows.Add(drRow)
				Next x

				' Copy the data to the server.
				Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
					sbc.DestinationTableName = "#Source"

					For Each dc As DataColumn In dt.Columns
						sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
					Next dc

					Await sbc.WriteToServerAsync(dt)
				End Using

			End Using

			' Delete the records from the table.
			Using scMerge As SqlClient.SqlCommand = DbSmsxDeliveryDays.CreateBulkDelete(scConnection, stTransaction)
				intRecordsAffected = Await scMerge.ExecuteNonQueryAsync()
			End Using

		Catch x As Exception
			xException = x
		Finally

			' Drop the temp table.
			If xException Is Nothing OrElse stTransaction Is Nothing Then
				' Same drop rule as in BulkDelete. It runs synchronously because Await is not
				' allowed in Finally.
				DbSmsxDeliveryDays.DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try
		If xException IsNot Nothing Then
			Throw xException
		End If

		Return intRecordsAffected
	End Function

	#End Region

	#Region " Helper Methods "

	''' <summary>
	''' Processes records merged / deleted to the database (via an SQL data reader).
	''' </summary>
	Protected Shared Function ProcessMerge(ByVal atRecords() As DbSmsxDeliveryDays, ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As DbSmsxDeliveryDays.Changes

		' Merge all of the changed records into the actual table.
		Dim intRecordsInserted As Integer = 0
		Dim intRecordsUpdated As Integer = 0
		Dim intRecordsDeleted As Integer = 0
		Using drReader As SqlClient.SqlDataReader = scMerge.ExecuteReader()
			Try
				While drReader.Read()
					' $action is returned in upper case as 'INSERT', 'UPDATE' or 'DELETE'.
					' Lower-casing makes the match independent of case, and any other value is
					' ignored.
					Select Case CType(drReader(0), String).ToLower()
						Case "insert"
							intRecordsInserted += 1

						Case "update"
							intRecordsUpdated += 1

						Case "delete"
							intRecordsDeleted += 1

					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New DbSmsxDeliveryDays.Changes(intRecordsInserted, intRecordsUpdated, intRecordsDeleted)
	End Function

	''' <summary>
	''' Uploads the records to be merged into the source temp table using SqlBulkCopy.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbSmsxDeliveryDays, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)

		' Create a data table with the same schema as the table.
		Using dt As DataTable = DbSmsxDeliveryDays.CreateBulkMergeTable()

			' Add the records to the datatable.
			Dim drRow As DataRow

			For Each x In atRecords
				drRow = dt.NewRow()
				x.SetRowMerge(drRow)
				dt.Rows.Add(drRow)
			Next x

			' Copy the data to the server.
			Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				sbc.DestinationTableName = "#Source"

				' Columns are mapped by name, not by position. #Source has __RecordIndex__ between
				' DeliveryDaysIsActive and __MODIFIED__, and the DataTable has no such column, so
				' a positional mapping would misalign the flag.
				For Each dc As DataColumn In dt.Columns
					sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
				Next dc

				sbc.WriteToServer(dt)
			End Using

		End Using

	End Sub

	''' <summary>
	''' Creates the source temp table to be used by all record merges into the associated table.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)

		' __RecordIndex__ is an identity starting at 0. The bulk copy leaves it to the server, and
		' MERGE outputs it for each source row it acts on. __MODIFIED__ is NOT NULL, so every
		' uploaded row must carry a flag. The name column is NVARCHAR(MAX), so the 50-character
		' limit is not checked on upload; it applies only when MERGE writes into xDeliveryDays.
		Dim strTempTable As String _
		  = "CREATE TABLE [#Source] (" _
		  & "[DeliveryDaysID] UNIQUEIDENTIFIER, " _
		  & "[DeliveryDaysName] NVARCHAR(MAX), " _
		  & "[DeliveryDaysIsActive] BIT, " _
		  & "[__RecordIndex__] BIGINT IDENTITY(0, 1), " _
		  & "[__MODIFIED__] BIT NOT NULL" _
		  & ")"

		Using scTempTable As New SqlClient.SqlCommand(strTempTable, scConnection, stTransaction)
			scTempTable.CommandTimeout = SQLTIMEOUT
			scTempTable.ExecuteNonQuery()
		End Using

	End Sub

	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)

		' Holds only the IDs to delete; the bulk delete joins on this column alone.
		Dim strTempTable As String = "CREATE TABLE [#Source] (" & "[DeliveryDaysID] UNIQUEIDENTIFIER)"

		Using scTempTable As New SqlClient.SqlCommand(strTempTable, scConnection, stTransaction)
			scTempTable.CommandTimeout = SQLTIMEOUT
			scTempTable.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Drops the temp table.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)

		Dim strTempTable As String _
		 = "DROP TABLE [#Source]"

		Using scTempTable As New SqlClient.SqlCommand(strTempTable, scConnection, stTransaction)
			scTempTable.CommandTimeout = SQLTIMEOUT
			scTempTable.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Creates a new <see cref="DataTable" /> with the schema to be used in a BULK MERGE.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable

		' Column names must equal the #Source column names, because the bulk copy maps by name.
		Dim dt As New DataTable("xDeliveryDays")
		dt.Columns.Add("DeliveryDaysID", GetType(System.Guid))
		dt.Columns.Add("DeliveryDaysName", GetType(System.String))
		dt.Columns.Add("DeliveryDaysIsActive", GetType(System.Boolean))
		dt.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(System.Boolean))
		Return dt

	End Function

	''' <summary>
	''' Creates a new <see cref="DataTable" /> with the schema to be used in a BULK DELETE.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable

		Dim dt As New DataTable("xDeliveryDays")
		dt.Columns.Add("DeliveryDaysID", GetType(System.Guid))
		Return dt

	End Function

	''' <summary>
	''' Loads a value from an SQL command.
	''' </summary>
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlClient.SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function

	''' <summary>
	''' Loads a record from an SQL command.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlClient.SqlCommand) As DbSmsxDeliveryDays
		Dim oDeliveryDays As DbSmsxDeliveryDays = Nothing

		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
			Try
				' Only the first row is read; any further rows are ignored. Nothing is returned
				' when there are no rows.
				If drReader.Read() Then
					oDeliveryDays = New DbSmsxDeliveryDays(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oDeliveryDays
	End Function

	''' <summary>
	''' Loads a list of records from an SQL command.
	''' </summary>
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlClient.SqlCommand) As List(Of DbSmsxDeliveryDays)
		Dim lstDeliveryDayss As New List(Of DbSmsxDeliveryDays)

		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
			Try
				While drReader.Read()
					lstDeliveryDayss.Add(New DbSmsxDeliveryDays(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstDeliveryDayss
	End Function

	''' <summary>
	''' Processes records merged / deleted to the database (via an SQL data reader).
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbSmsxDeliveryDays, ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of DbSmsxDeliveryDays.Changes)

		' Merge all of the changed records into the actual table.
		Dim intRecordsInserted As Integer = 0
		Dim intRecordsUpdated As Integer = 0
		Dim intRecordsDeleted As Integer = 0
		Using drReader As SqlClient.SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					Select Case CType(drReader(0), String).ToLower()
						Case "insert"
							intRecordsInserted += 1

						Case "update"
							intRecordsUpdated += 1

						Case "delete"
							intRecordsDeleted += 1

					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New DbSmsxDeliveryDays.Changes(intRecordsInserted, intRecordsUpdated, intRecordsDeleted)
	End Function

	''' <summary>
	''' Uploads the records to be merged into the source temp table using SqlBulkCopy.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbSmsxDeliveryDays, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task

		' Create a data table with the same schema as the table.
		Using dt As DataTable = DbSmsxDeliveryDays.CreateBulkMergeTable()

			' Add the records to the datatable.
			Dim drRow As DataRow

			For Each x In atRecords
				drRow = dt.NewRow()
				x.SetRowMerge(drRow)
				dt.Rows.Add(drRow)
			Next x

			' Copy the data to the server.
			Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				sbc.DestinationTableName = "#Source"

				For Each dc As DataColumn In dt.Columns
					sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
				Next dc

				Await sbc.WriteToServerAsync(dt)
			End Using

		End Using

	End Function

	''' <summary>
	''' Creates the source temp table to be used by all record merges into the associated table.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task

		Dim strTempTable As String _
		  = "CREATE TABLE [#Source] (" _
		  & "[DeliveryDaysID] UNIQUEIDENTIFIER, " _
		  & "[DeliveryDaysName] NVARCHAR(MAX), " _
		  & "[DeliveryDaysIsActive] BIT, " _
		  & "[__RecordIndex__] BIGINT IDENTITY(0, 1), " _
		  & "[__MODIFIED__] BIT NOT NULL" _
		  & ")"

		Using scTempTable As New SqlClient.SqlCommand(strTempTable, scConnection, stTransaction)
			scTempTable.CommandTimeout = SQLTIMEOUT
			Await scTempTable.ExecuteNonQueryAsync()
		End Using

	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task

		Dim strTempTable As String = "CREATE TABLE [#Source] (" & "[DeliveryDaysID] UNIQUEIDENTIFIER)"

		Using scTempTable As New SqlClient.SqlCommand(strTempTable, scConnection, stTransaction)
			scTempTable.CommandTimeout = SQLTIMEOUT
			Await scTempTable.ExecuteNonQueryAsync()
		End Using

	End Function

	''' <summary>
	''' Drops the temp table.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task

		Dim strTempTable As String _
		 = "DROP TABLE [#Source]"

		Using scTempTable As New SqlClient.SqlCommand(strTempTable, scConnection, stTransaction)
			scTempTable.CommandTimeout = SQLTIMEOUT
			Await scTempTable.ExecuteNonQueryAsync()
		End Using

	End Function

	''' <summary>
	''' Loads a value from an SQL command.
	''' </summary>
	Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	''' <summary>
	''' Loads a record from an SQL command.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of DbSmsxDeliveryDays)
		Dim oDeliveryDays As DbSmsxDeliveryDays = Nothing

		Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					oDeliveryDays = New DbSmsxDeliveryDays(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oDeliveryDays
	End Function

	''' <summary>
	''' Loads a list of records from an SQL command.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of List(Of DbSmsxDeliveryDays))
		Dim lstDeliveryDayss As New List(Of DbSmsxDeliveryDays)

		Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					lstDeliveryDayss.Add(New DbSmsxDeliveryDays(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstDeliveryDayss
	End Function

	''' <summary>
	''' Returns a new sql parameter.
	''' </summary>
	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlClient.SqlParameter
		' Cannot get SQL_VARIANT of TEXT, NTEXT, CHAR, VARCHAR, and TIMESTAMP, so find an alternative.
		Select Case sdtType
			' Char, VarChar and Text become their Unicode counterparts. All other types pass
			' through unchanged.
			Case SqlDbType.Char
				sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select

		Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Returns a parameterized SQL command to select a count of various records.
	''' </summary>
	Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams() As SqlClient.SqlParameter, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strSelect As String _
		 = "SELECT COUNT(*)" _
		 & vbNewLine & "FROM [xDeliveryDays]"

		' Built the same way as the WHERE clause in CreateSelect. With no conditions the whole
		' table is counted.
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSelect &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		Dim scCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' Returns a parameterized SQL command to select one or more values.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlClient.SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Returns a parameterized SQL command to select one or more values.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlClient.SqlParameter, ByVal astrSort() As String, ByVal intLimit As Integer, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		' Build the select command.
		Dim strSelect As String
		' A negative limit means no TOP clause. A limit of 0 yields TOP (0) and returns no rows.
		If intLimit < 0 Then
			strSelect = "SELECT "
		Else
			strSelect = "SELECT TOP (" & intLimit & ") "
		End If

		strSelect &= "[DeliveryDaysID], [DeliveryDaysName], [DeliveryDaysIsActive]" _
		 & vbNewLine & "FROM [xDeliveryDays]"

		' Each condition is wrapped in parentheses and joined with AND. For example, {"a = 1", "b
		' = 2"} gives "WHERE (a = 1)" and "AND (b = 2)" on the next line. The strings are inserted
		' as SQL text, so values must go through aspParams.
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSelect &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			strSelect &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim scCommand As New SqlClient.SqlCommand(strSelect, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' Returns a parameterized SQL command to insert this record.
	''' </summary>
	Protected Shared Function CreateInsert(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strInsert As String _
		 = "INSERT INTO [xDeliveryDays] (" _
		 & "[DeliveryDaysID], " _
		 & "[DeliveryDaysName], " _
		 & "[DeliveryDaysIsActive]" _
		 & ")" & vbNewLine _
		 & "VALUES (" _
		 & "@DeliveryDaysID, " _
		 & "@DeliveryDaysName, " _
		 & "@DeliveryDaysIsActive" _
		 & ")"

		Dim scCommand As New SqlClient.SqlCommand(strInsert, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		scCommand.Parameters.Add("@DeliveryDaysID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@DeliveryDaysName", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@DeliveryDaysIsActive", SqlDbType.Bit)
		Return scCommand

	End Function

	''' <summary>
	''' Returns a parameterized SQL command to update this record.
	''' </summary>
	Protected Shared Function CreateUpdate(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strUpdate As String _
		 = "UPDATE [xDeliveryDays]" _
		 & vbNewLine & "SET [DeliveryDaysName] = @DeliveryDaysName, [DeliveryDaysIsActive] = @DeliveryDaysIsActive" _
		 & vbNewLine & "WHERE ([DeliveryDaysID] = @DeliveryDaysID)"

		Dim scCommand As New SqlClient.SqlCommand(strUpdate, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		scCommand.Parameters.Add("@DeliveryDaysID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@DeliveryDaysName", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@DeliveryDaysIsActive", SqlDbType.Bit)
		Return scCommand

	End Function

	''' <summary>
	''' Returns a parameterized SQL command to delete this record.
	''' </summary>
	Protected Shared Function CreateDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strDelete As String _
		 = "DELETE FROM [xDeliveryDays]" & vbNewLine _
		 & "WHERE [DeliveryDaysID] = @DeliveryDaysID"

		Dim scCommand As New SqlClient.SqlCommand(strDelete, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		scCommand.Parameters.Add("@DeliveryDaysID", SqlDbType.UniqueIdentifier)
		Return scCommand

	End Function

	''' <summary>
	''' Returns the command to merge all records cached in the source temp table.
	''' </summary>
	Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		' Since a MERGE statement is a single atomic statement, it is already a transaction.  No need to
		' explicitly wrap it in a transaction.
		Dim strMerge As String _
		  = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" _
		  & vbNewLine & "MERGE INTO [xDeliveryDays] AS d" _
		  & vbNewLine & "USING [#Source] AS s" _
		  & vbNewLine & "ON (((d.[DeliveryDaysID] IS NOT NULL AND s.[DeliveryDaysID] IS NOT NULL AND d.[DeliveryDaysID] = s.[DeliveryDaysID]) OR (d.[DeliveryDaysID] IS NULL AND s.[DeliveryDaysID] IS NULL)))" _
		  & vbNewLine

		' If we are paritioning the table, we need to scope the MERGE INTO table to this partition.
		' This is done by adding the partition fields to the ON clause with "d." prepended to select
		' only values from the single partition.
		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			' Every call in this class passes Nothing for astrPartitionFields. This branch is not
			' taken, and the MERGE covers the whole table.
			strMerge _
			   &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & DbSmsxDeliveryDays.EscapeSqlName(strField) & " = s." & DbSmsxDeliveryDays.EscapeSqlName(strField)).ToArray()) & ")" _
			   & vbNewLine
		End If

		' The ON clause treats two NULL IDs as equal. A source row with a NULL ID matches a target
		' row with a NULL ID instead of being inserted.
		If blnInsert Then
			strMerge _
			   &= "WHEN NOT MATCHED BY TARGET" & vbNewLine _
			   & "    THEN INSERT ([DeliveryDaysID], [DeliveryDaysName], [DeliveryDaysIsActive])" & vbNewLine _
			   & "    VALUES (s.[DeliveryDaysID], s.[DeliveryDaysName], s.[DeliveryDaysIsActive])" & vbNewLine

		End If

		' When enabled, target rows with no matching source row are deleted. With no partition
		' fields, that is every row whose ID is not in #Source.
		If blnDelete Then

			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				strMerge _
				   &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & DbSmsxDeliveryDays.EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
			Else
				strMerge _
				   &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine

			End If

			strMerge _
			   &= "    THEN DELETE" & vbNewLine
		End If

		If blnUpdate Then
			' Only source rows uploaded with __MODIFIED__ = 1 are updated. A matched clean row
			' produces no action and no output row, so it is not counted in Changes.Updated.
			strMerge _
			 &= "WHEN MATCHED AND " & DbSmsxDeliveryDays.EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			strMerge _
			 &= "    THEN UPDATE SET d.[DeliveryDaysName] = s.[DeliveryDaysName], d.[DeliveryDaysIsActive] = s.[DeliveryDaysIsActive]" & vbNewLine

		End If

		' OUTPUT goes into a table variable and is then selected, so the reader sees one row per
		' inserted, updated or deleted target row. For a deleted row s.[__RecordIndex__] is NULL,
		' because no source row exists for it.
		strMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine _
		 & "SELECT * FROM @Output"

		Return New SqlClient.SqlCommand(strMerge, scConnection, stTransaction) _
		 With {.CommandTimeout = SQLTIMEOUT}

	End Function

	''' <summary>
	''' Returns the command to delete all records cached in the source temp table.
	''' </summary>
	Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		' Uses the same NULL-aware match as the merge. Each target row is deleted once even if its
		' ID appears several times in #Source. The count is rows removed, not records passed, and
		' IDs not in the table add nothing.
		Dim strMerge As String _
		  = "DELETE d" _
		  & vbNewLine & "FROM [xDeliveryDays] d" _
		  & vbNewLine & "INNER JOIN [#Source] s ON (((d.[DeliveryDaysID] IS NOT NULL AND s.[DeliveryDaysID] IS NOT NULL AND d.[DeliveryDaysID] = s.[DeliveryDaysID]) OR (d.[DeliveryDaysID] IS NULL AND s.[DeliveryDaysID] IS NULL)))"

		Return New SqlClient.SqlCommand(strMerge, scConnection, stTransaction) _
		 With {.CommandTimeout = SQLTIMEOUT}

	End Function

	''' <summary>
	''' Adds escape sequences to the SQL field name so that it may be safely used in a query.
	''' </summary>
	Protected Shared Function EscapeSqlName(ByVal strName As String) As String
		' Closing brackets are doubled so the name stays one identifier: "a]b" becomes "[a]]b]".
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	#End Region

	#Region " Structures "

	''' <summary>
	''' Counts of target rows acted on by one MERGE, taken from its OUTPUT rows.
	''' </summary>
	Public Structure Changes

		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
			' Total is the sum of the three counts: 2 inserted, 3 updated and 1 deleted give 6.
			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted
		End Sub

	End Structure

	#End Region

	#Region " Ordinals Class "

	''' <summary>
	''' Finds column positions by name once per reader, for the constructor that reads by ordinal
	''' when a query's column order differs from CreateSelect.
	''' </summary>
	Public NotInheritable Class Ordinals

		Public FieldDeliveryDaysID As Integer
		Public FieldDeliveryDaysName As Integer
		Public FieldDeliveryDaysIsActive As Integer

		Public Sub New(ByVal drReader As SqlClient.SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
			Dim lstColumns As New List(Of String)
			For i As Integer = 0 To drReader.FieldCount - 1
				lstColumns.Add(drReader.GetName(i).ToLower())
			Next i
			' Reader column names are lower-cased before lookup, but the prefix is not. A prefix
			' containing upper-case letters never matches and yields -1. For example, prefix "dd_"
			' finds a column named "DD_DeliveryDaysID".
			Me.FieldDeliveryDaysID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) & "deliverydaysid"))
			Me.FieldDeliveryDaysName = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) & "deliverydaysname"))
			Me.FieldDeliveryDaysIsActive = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) & "deliverydaysisactive"))

		End Sub

	End Class

	#End Region

End Class
