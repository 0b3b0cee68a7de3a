' Maps rows of the [CompanyCategory] SQL Server table to objects that track their own state, and
' reads and writes them one at a time or in bulk. Each instance carries a new flag and a dirty
' flag. The parameterless constructor creates a new record, the reader constructors create stored
' ones, and the setters mark the record dirty and raise PropertyChanged. Single-record Save and
' Delete build parameterized commands with the Create methods and fill them positionally with the
' SetParams methods. Bulk operations create a session temp table #Source, bulk copy the records
' into it, run a MERGE or a joined DELETE against it, count the outcome and drop it. Every command
' runs on the caller's already open connection and optional transaction, and each synchronous
' method has an awaited twin that follows the same steps.
Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class DbSmsCompanyCategory
	Implements INotifyPropertyChanged

	#Region "Constants"

	''' <summary>
	''' Evaluates to 30000 and is assigned as CommandTimeout to each SqlCommand this class builds;
	''' the SqlBulkCopy uploads do not use it.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 300*100 'timeout for sql command (in sec * 100)

	#End Region

	#Region "Instance Variables"

	''' <summary>
	''' Column name shared by the merge DataTable, the #Source temp table and the MERGE's update
	''' condition; the temp table's DDL spells it out literally, so both must change together.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	#End Region

	#Region "Field Information"

	''' <summary>
	''' Bracket-quoted column names, in the same order as the SELECT list in CreateSelect and the
	''' positions read by the protected reader constructor.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[CompanyCategoryID]", "[CompanyID]", "[CategoryID]", "[CompanyCategoryActive]", "[CategoryDescription]"}
	''' <summary>
	''' Indexed like EscapedSelectFields; Nothing marks the columns with no declared length, which
	''' here are the Guid key and the Boolean flag.
	''' </summary>
	Public Shared ReadOnly FieldLengths As System.Nullable(Of Integer)() = New System.Nullable(Of Integer)() {Nothing, 18, 18, Nothing, 100}
	Public Shared ReadOnly FieldPrecisions As System.Nullable(Of Integer)() = New System.Nullable(Of Integer)() {Nothing, 0, 0, Nothing, Nothing}
	Public Shared ReadOnly FieldLength_CompanyID As Integer = 18
	Public Shared ReadOnly FieldPrecision_CompanyID As Integer = 0
	Public Shared ReadOnly FieldLength_CategoryID As Integer = 18
	Public Shared ReadOnly FieldPrecision_CategoryID As Integer = 0
	Public Shared ReadOnly FieldLength_CategoryDescription As Integer = 100

	#End Region

	#Region "Events"

	''' <summary>
	''' Raised through RaisePropertyChanged by a setter only when the assigned value differs from
	''' the stored one.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	#End Region

	#Region "Properties"

	''' <summary>
	''' Primary key; the parameterless constructor fills it with a fresh Guid, and every MERGE,
	''' UPDATE and DELETE matches table rows on it.
	''' </summary>
	Private m_gCompanyCategoryID As Guid
	Public Property CompanyCategoryID As Guid
		Get
			Return m_gCompanyCategoryID
		End Get
		Set(ByVal value As Guid)
			' Unlike the other setters, this one leaves the dirty flag alone, so changing only the
			' key of a loaded record makes Save issue no command.
			If Not Object.Equals(m_gCompanyCategoryID, value) Then
				m_gCompanyCategoryID = value
				RaisePropertyChanged("CompanyCategoryID")
			End If
		End Set
	End Property

	Private m_decCompanyID As System.Nullable(Of Decimal)
	Public Property CompanyID As System.Nullable(Of Decimal)
		Get
			Return m_decCompanyID
		End Get
		Set(ByVal value As System.Nullable(Of Decimal))
			' Object.Equals compares boxed nullables, and two empty values both box to Nothing, so
			' assigning Nothing over Nothing raises no event and marks nothing dirty.
			If Not Object.Equals(m_decCompanyID, value) Then
				m_decCompanyID = value
				' A dirty flag makes Save choose UPDATE and sets __MODIFIED__ to 1 in a bulk
				' merge.
				m_blnIsDirty = True
				RaisePropertyChanged("CompanyID")
			End If
		End Set
	End Property

	Private m_decCategoryID As System.Nullable(Of Decimal)
	Public Property CategoryID As System.Nullable(Of Decimal)
		Get
			Return m_decCategoryID
		End Get
		Set(ByVal value As System.Nullable(Of Decimal))
			If Not Object.Equals(m_decCategoryID, value) Then
				m_decCategoryID = value
				m_blnIsDirty = True
				RaisePropertyChanged("CategoryID")
			End If
		End Set
	End Property

	Private m_blnCompanyCategoryActive As System.Nullable(Of Boolean)
	Public Property CompanyCategoryActive As System.Nullable(Of Boolean)
		Get
			Return m_blnCompanyCategoryActive
		End Get
		Set(ByVal value As System.Nullable(Of Boolean))
			If Not Object.Equals(m_blnCompanyCategoryActive, value) Then
				m_blnCompanyCategoryActive = value
				m_blnIsDirty = True
				RaisePropertyChanged("CompanyCategoryActive")
			End If
		End Set
	End Property

	Private m_strCategoryDescription As String
	Public Property CategoryDescription As String
		Get
			Return m_strCategoryDescription
		End Get
		Set(ByVal value As String)
			' Object.Equals on strings compares contents, so reassigning an equal string leaves
			' the dirty flag unchanged.
			If Not Object.Equals(m_strCategoryDescription, value) Then
				m_strCategoryDescription = value
				m_blnIsDirty = True
				RaisePropertyChanged("CategoryDescription")
			End If
		End Set
	End Property

	#End Region

	#Region "Expanded Properties"

	''' <summary>
	''' Set by every setter except CompanyCategoryID and cleared after a successful Save or bulk
	''' merge; SetRowMerge copies it into the __MODIFIED__ column, which decides whether a matched
	''' row is updated.
	''' </summary>
	Private m_blnIsDirty As Boolean
	''' <summary>
	''' True only for objects made by the parameterless constructor, until a save succeeds; while it
	''' is set, Save chooses INSERT and Delete does nothing.
	''' </summary>
	Private m_blnIsNew As Boolean

	#End Region

	#Region "Constructors"

	''' <summary>
	''' Builds a record that exists only in memory, with a new key, the new flag set and the dirty
	''' flag False; Save inserts it even if no property is ever assigned, writing DBNull for every
	''' empty column.
	''' </summary>
	Public Sub New()
		MyBase.New()
		m_gCompanyCategoryID = System.Guid.NewGuid()
		m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads columns by position 0 to 4, so the reader must return them in the order CreateSelect
	''' lists them. The result counts as stored and clean, and because the fields are written
	''' directly rather than through the setters, no PropertyChanged fires.
	''' </summary>
	Protected Sub New( _
		 ByVal drReader As SqlDataReader _
	)
		MyBase.New()
		' DirectCast needs a non-null uniqueidentifier in column 0; a DBNull there throws
		' InvalidCastException.
		Me.m_gCompanyCategoryID = DirectCast(drReader.Item(0), Guid)
		Me.m_decCompanyID = If(drReader.IsDBNull(1), New System.Nullable(Of Decimal)(), CDec(drReader.Item(1)))
		Me.m_decCategoryID = If(drReader.IsDBNull(2), New System.Nullable(Of Decimal)(), CDec(drReader.Item(2)))
		Me.m_blnCompanyCategoryActive = If(drReader.IsDBNull(3), New System.Nullable(Of Boolean)(), CBool(drReader.Item(3)))
		' CStr(Nothing) yields Nothing, so a DBNull description stays Nothing.
		Me.m_strCategoryDescription = CStr(If(drReader.IsDBNull(4), Nothing, drReader.Item(4)))
	End Sub

	''' <summary>
	''' Reads by the positions an Ordinals object found by name, so the query may use any column
	''' order and include extra columns. A position of -1 leaves that field at its default, which
	''' for the key is Guid.Empty. Like the positional constructor, it yields a stored, clean
	''' record.
	''' </summary>
	Public Sub New( _
	  ByVal drReader As SqlDataReader, _
	  ByVal oOrdinals As Ordinals _
	)
		MyBase.New()
		If (oOrdinals.FieldCompanyCategoryID > -1) Then
			Me.m_gCompanyCategoryID = DirectCast(drReader.Item(oOrdinals.FieldCompanyCategoryID), Guid)
		End If
		If (oOrdinals.FieldCompanyID > -1) Then
			Me.m_decCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), New System.Nullable(Of Decimal)(), CDec(drReader.Item(oOrdinals.FieldCompanyID)))
		End If
		If (oOrdinals.FieldCategoryID > -1) Then
			Me.m_decCategoryID = If(drReader.IsDBNull(oOrdinals.FieldCategoryID), New System.Nullable(Of Decimal)(), CDec(drReader.Item(oOrdinals.FieldCategoryID)))
		End If
		If (oOrdinals.FieldCompanyCategoryActive > -1) Then
			Me.m_blnCompanyCategoryActive = If(drReader.IsDBNull(oOrdinals.FieldCompanyCategoryActive), New System.Nullable(Of Boolean)(), CBool(drReader.Item(oOrdinals.FieldCompanyCategoryActive)))
		End If
		If (oOrdinals.FieldCategoryDescription > -1) Then
			Me.m_strCategoryDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldCategoryDescription), Nothing, drReader.Item(oOrdinals.FieldCategoryDescription)))
		End If
	End Sub

	#End Region

	#Region "Methods"

	''' <summary>
	''' The single raise point for all setters; handlers run synchronously before the setter
	''' returns.
	''' </summary>
	Protected Sub RaisePropertyChanged( _
		ByVal strPropertyName As String _
	)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' Fills parameters by index and relies on CreateInsert adding them in the order key,
	''' CompanyID, CategoryID, active flag, description; empty nullables become DBNull.
	''' </summary>
	Protected Sub SetParamsInsert( _
		ByVal scCommand As SqlCommand _
	)
		scCommand.Parameters(0).Value = Me.m_gCompanyCategoryID
		scCommand.Parameters(1).Value = If(Me.m_decCompanyID.HasValue, DirectCast(Me.m_decCompanyID.Value, Object), DBNull.Value)
		scCommand.Parameters(2).Value = If(Me.m_decCategoryID.HasValue, DirectCast(Me.m_decCategoryID.Value, Object), DBNull.Value)
		scCommand.Parameters(3).Value = If(Me.m_blnCompanyCategoryActive.HasValue, DirectCast(Me.m_blnCompanyCategoryActive.Value, Object), DBNull.Value)
		' The two-argument If returns the string unless it is Nothing, in which case DBNull.Value
		' is sent.
		scCommand.Parameters(4).Value = If(Me.m_strCategoryDescription, DBNull.Value)
	End Sub

	''' <summary>
	''' Uses the same positional layout as the insert; index 0 is the key, which CreateUpdate uses
	''' only in its WHERE clause, so an update never changes the key itself.
	''' </summary>
	Protected Sub SetParamsUpdate( _
		ByVal scCommand As SqlCommand _
	)
		scCommand.Parameters(0).Value = Me.m_gCompanyCategoryID
		scCommand.Parameters(1).Value = If(Me.m_decCompanyID.HasValue, DirectCast(Me.m_decCompanyID.Value, Object), DBNull.Value)
		scCommand.Parameters(2).Value = If(Me.m_decCategoryID.HasValue, DirectCast(Me.m_decCategoryID.Value, Object), DBNull.Value)
		scCommand.Parameters(3).Value = If(Me.m_blnCompanyCategoryActive.HasValue, DirectCast(Me.m_blnCompanyCategoryActive.Value, Object), DBNull.Value)
		scCommand.Parameters(4).Value = If(Me.m_strCategoryDescription, DBNull.Value)
	End Sub

	Protected Sub SetParamsDelete( _
		ByVal scCommand As SqlCommand _
	)
		scCommand.Parameters(0).Value = Me.m_gCompanyCategoryID
	End Sub

	''' <summary>
	''' Fills one row of the CreateBulkMergeTable layout. Column 5 carries the dirty flag into
	''' __MODIFIED__, so a record that is new but not dirty is still inserted, yet is skipped if its
	''' key already exists in the table.
	''' </summary>
	Protected Sub SetRowMerge( _
		ByVal drRow As DataRow _
	)
		drRow(0) = Me.m_gCompanyCategoryID
		drRow(1) = If(Me.m_decCompanyID.HasValue, DirectCast(Me.m_decCompanyID.Value, Object), DBNull.Value)
		drRow(2) = If(Me.m_decCategoryID.HasValue, DirectCast(Me.m_decCategoryID.Value, Object), DBNull.Value)
		drRow(3) = If(Me.m_blnCompanyCategoryActive.HasValue, DirectCast(Me.m_blnCompanyCategoryActive.Value, Object), DBNull.Value)
		drRow(4) = If(Me.m_strCategoryDescription, DBNull.Value)
		drRow(5) = DirectCast(Me.m_blnIsDirty, Object)
	End Sub

	''' <summary>
	''' Only the key is needed, matching the single-column table from CreateBulkDeleteTable.
	''' </summary>
	Protected Sub SetRowDelete( _
		ByVal drRow As DataRow _
	)
		drRow(0) = Me.m_gCompanyCategoryID
	End Sub

	''' <summary>
	''' Passes no filters to CreateCount, so the result is the row count of the whole table;
	''' COUNT(*) returns an int, which CInt converts without loss.
	''' </summary>
	Public Shared Function GetCount( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Integer
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(DbSmsCompanyCategory.LoadFromScalar(scCommand))
		End Using
	End Function

	''' <summary>
	''' Awaited twin of GetCount with the same unfiltered count.
	''' </summary>
	Public Shared Async Function GetCountAsync( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Integer)
		Using scCommand As SqlCommand = DbSmsCompanyCategory.CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await DbSmsCompanyCategory.LoadFromScalarAsync(scCommand))
		End Using
	End Function

	''' <summary>
	''' Builds an unfiltered, unsorted SELECT with no limit; rows come in whatever order the server
	''' returns them, and an empty table yields an empty list.
	''' </summary>
	Public Shared Function LoadAll( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As List(Of DbSmsCompanyCategory)

		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return DbSmsCompanyCategory.LoadFromCommandList(scCommand)
		End Using

	End Function

	Public Shared Async Function LoadAllAsync( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of List(Of DbSmsCompanyCategory))

		Using scCommand As SqlCommand = DbSmsCompanyCategory.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await DbSmsCompanyCategory.LoadFromCommandListAsync(scCommand)
		End Using

	End Function

	''' <summary>
	''' The key travels as a UniqueIdentifier parameter rather than in the SQL text. Returns Nothing
	''' when no row matches, and reads only the first row if several do.
	''' </summary>
	Public Shared Function LoadByID( _
		ByVal gCompanyCategoryID As Guid, _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As DbSmsCompanyCategory

		Using scCommand As SqlCommand = DbSmsCompanyCategory.CreateSelect( _
				New String() {"[CompanyCategoryID] = @CompanyCategoryID"}, _
				New SqlParameter() {CreateParam("@CompanyCategoryID", SqlDbType.UniqueIdentifier, gCompanyCategoryID)}, _
				Nothing, scConnection, stTransaction)
			Return DbSmsCompanyCategory.LoadFromCommand(scCommand)
		End Using

	End Function

	Public Shared Async Function LoadByIDAsync( _
		ByVal gCompanyCategoryID As Guid, _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of DbSmsCompanyCategory)

		Using scCommand As SqlCommand = DbSmsCompanyCategory.CreateSelect( _
				New String() {"[CompanyCategoryID] = @CompanyCategoryID"}, _
				New SqlParameter() {CreateParam("@CompanyCategoryID", SqlDbType.UniqueIdentifier, gCompanyCategoryID)}, _
				Nothing, scConnection, stTransaction)
			Return Await DbSmsCompanyCategory.LoadFromCommandAsync(scCommand)
		End Using

	End Function

	''' <summary>
	''' Chooses the statement from the flags: a new record is inserted, a stored dirty one is
	''' updated, and a stored clean one causes no round trip. The flags are cleared only after
	''' ExecuteNonQuery returns, so a failed command leaves the record ready to be saved again.
	''' </summary>
	Public Sub Save( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	)
		If (Me.m_blnIsNew) Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				If (True) Then
					Me.SetParamsInsert(scCommand)
					scCommand.ExecuteNonQuery()
					Me.m_blnIsNew = False
					Me.m_blnIsDirty = False
				End If
			End Using
		ElseIf (Me.m_blnIsDirty) Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				If (True) Then
					Me.SetParamsUpdate(scCommand)
					scCommand.ExecuteNonQuery()
					Me.m_blnIsNew = False
					Me.m_blnIsDirty = False
				End If
			End Using
		End If
	End Sub

	''' <summary>
	''' Awaited twin of Save with the same flag rules.
	''' </summary>
	Public Async Function SaveAsync( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task
		If (Me.m_blnIsNew) Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				If (True) Then
					Me.SetParamsInsert(scCommand)
					Await scCommand.ExecuteNonQueryAsync()
					Me.m_blnIsNew = False
					Me.m_blnIsDirty = False
				End If
			End Using
		ElseIf (Me.m_blnIsDirty) Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				If (True) Then
					Me.SetParamsUpdate(scCommand)
					Await scCommand.ExecuteNonQueryAsync()
					Me.m_blnIsNew = False
					Me.m_blnIsDirty = False
				End If
			End Using
		End If
	End Function

	Public Sub Delete( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	)
		' A record built by the parameterless constructor and not yet saved issues no DELETE.
		If Not (Me.m_blnIsNew) Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				If (True) Then
					Me.SetParamsDelete(scCommand)
					scCommand.ExecuteNonQuery()
				End If
			End Using
		End If
	End Sub

	Public Async Function DeleteAsync( _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task
		If Not (Me.m_blnIsNew) Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				If (True) Then
					Me.SetParamsDelete(scCommand)
					Await scCommand.ExecuteNonQueryAsync()
				End If
			End Using
		End If
	End Function

	''' <summary>
	''' Sends only new or dirty records through one MERGE with insert and update on and delete off,
	''' so table rows missing from the list are left alone. Example: of four records, one new and
	''' one dirty, two rows are uploaded, and the result reads Inserted 1, Updated 1, Total 2 when
	''' the new key is not already in the table.
	''' </summary>
	Public Shared Function Save( _
		ByVal lstRecords As List(Of DbSmsCompanyCategory), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Changes
		Dim lstRecordsToSave As New LinkedList(Of DbSmsCompanyCategory)
		For Each tRecord As DbSmsCompanyCategory In lstRecords
			If (tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty) Then
				lstRecordsToSave.AddLast(tRecord)
			End If
		Next

		Return BulkMerge(lstRecordsToSave.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Awaited twin of the shared Save with the same filtering.
	''' </summary>
	Public Shared Async Function SaveAsync( _
		ByVal lstRecords As List(Of DbSmsCompanyCategory), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Changes)

		Dim lstRecordsToSave As New LinkedList(Of DbSmsCompanyCategory)
		For Each tRecord As DbSmsCompanyCategory In lstRecords
			If (tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty) Then
				lstRecordsToSave.AddLast(tRecord)
			End If
		Next

		Return Await BulkMergeAsync(lstRecordsToSave.ToArray, True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Unlike Save, uploads every record and turns delete on, so the table is made to match the
	''' list. Missing keys are inserted, matched rows are updated only when their dirty flag is set,
	''' and every table row whose key is absent from the list is deleted. An empty list therefore
	''' deletes all rows of the table.
	''' </summary>
	Public Shared Function Sync( _
		ByVal lstRecords As List(Of DbSmsCompanyCategory), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Changes
		Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Async Function SyncAsync( _
		ByVal lstRecords As List(Of DbSmsCompanyCategory), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Deletes the table rows whose keys appear among the records, new or not; keys that are not in
	''' the table are ignored. Returns the server's affected count, so three records of which two
	''' exist give 2.
	''' </summary>
	Public Shared Function Delete( _
		ByVal lstRecords As List(Of DbSmsCompanyCategory), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Integer
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	Public Shared Async Function DeleteAsync( _
		ByVal lstRecords As List(Of DbSmsCompanyCategory), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	''' <summary>
	''' Runs in a fixed order on one connection: create #Source, bulk copy the records, run the
	''' MERGE, drop #Source. #Source is a session temp table with a fixed name, so the same
	''' connection must carry every step, and no other #Source may exist on it at the start, or the
	''' CREATE fails.
	''' </summary>
	Protected Shared Function BulkMerge( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal blnInsert As Boolean, _
		ByVal blnUpdate As Boolean, _
		ByVal blnDelete As Boolean, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Changes

		Dim tChanges As Changes
		Dim tException As Exception = Nothing

		' Kept outside the Try: if creation fails there is no table to drop, and the exception
		' propagates directly.
		DbSmsCompanyCategory.CreateMergeSourceTempTable(scConnection, stTransaction)

		Try
			DbSmsCompanyCategory.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scMerge As SqlCommand = DbSmsCompanyCategory.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				tChanges = DbSmsCompanyCategory.ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using

		Catch ex As Exception
			' The exception is held so that the Finally block can decide about cleanup before it
			' is rethrown below.
			tException = ex
		Finally
			' On success, or without a transaction, the table is dropped. With a transaction and a
			' failure, the drop is skipped and #Source remains; because it was created inside that
			' transaction, rolling the transaction back removes it.
			If tException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsCompanyCategory.DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If tException IsNot Nothing Then
			Throw tException
		End If

		' Reached only after the merge succeeds. Every record passed in is marked stored and
		' clean, including the clean records a Sync uploads, whether or not the server changed
		' their rows.
		For Each tRecord As DbSmsCompanyCategory In atRecords
			tRecord.m_blnIsNew = False
			tRecord.m_blnIsDirty = False
		Next

		Return tChanges
	End Function

	''' <summary>
	''' Follows the same steps as BulkMerge, awaiting the creation, upload and merge; the cleanup in
	''' Finally calls the synchronous drop.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal blnInsert As Boolean, _
		ByVal blnUpdate As Boolean, _
		ByVal blnDelete As Boolean, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task(Of Changes)

		Dim tChanges As Changes
		Dim tException As Exception = Nothing

		Await DbSmsCompanyCategory.CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		Try
			Await DbSmsCompanyCategory.UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			Using scMerge As SqlCommand = DbSmsCompanyCategory.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				tChanges = Await DbSmsCompanyCategory.ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using

		Catch ex As Exception
			tException = ex
		Finally
			If tException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsCompanyCategory.DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If tException IsNot Nothing Then
			Throw tException
		End If

		For Each tRecord As DbSmsCompanyCategory In atRecords
			tRecord.m_blnIsNew = False
			tRecord.m_blnIsDirty = False
		Next

		Return tChanges
	End Function

	''' <summary>
	''' Uses the same create, upload, execute and drop sequence as BulkMerge, but with a one-column
	''' #Source that holds only keys; record flags are not touched.
	''' </summary>
	Protected Shared Function BulkDelete( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Integer

		Dim intDeleted As Integer
		Dim tException As Exception = Nothing

		DbSmsCompanyCategory.CreateDeleteSourceTempTable(scConnection, stTransaction)

		Try
			Using dtDeletes As DataTable = DbSmsCompanyCategory.CreateBulkDeleteTable
				Dim drRow As DataRow
				For Each tRecord As DbSmsCompanyCategory In atRecords
					drRow = dtDeletes.NewRow
					tRecord.SetRowDelete(drRow)
					dtDeletes.Rows.Add(drRow)
				Next

				' Columns are mapped by name, so the DataTable's column order does not have to
				' match the order in #Source.
				Using scCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scCopy.DestinationTableName = "#Source"
					For Each tColumn As DataColumn In dtDeletes.Columns
						scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
					Next
					scCopy.WriteToServer(dtDeletes)
				End Using
			End Using

			Using scDelete As SqlCommand = DbSmsCompanyCategory.CreateBulkDelete(scConnection, stTransaction)
				' ExecuteNonQuery returns the number of rows the joined DELETE removed, which
				' becomes the method's result.
				intDeleted = scDelete.ExecuteNonQuery
			End Using

		Catch ex As Exception
			tException = ex
		Finally
			' Same cleanup rule as in BulkMerge: the drop is skipped only when a transaction is
			' present and a step failed.
			If tException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsCompanyCategory.DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If tException IsNot Nothing Then
			Throw tException
		End If

		Return intDeleted
	End Function

	''' <summary>
	''' Awaits each step of BulkDelete in the same order; the Finally cleanup is synchronous.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task(Of Integer)

		Dim intDeleted As Integer
		Dim tException As Exception = Nothing

		Await DbSmsCompanyCategory.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		Try
			Using dtDeletes As DataTable = DbSmsCompanyCategory.CreateBulkDeleteTable
				Dim drRow As DataRow
				For Each tRecord As DbSmsCompanyCategory In atRecords
					drRow = dtDeletes.NewRow
					tRecord.SetRowDelete(drRow)
					dtDeletes.Rows.Add(drRow)
				Next

				Using scCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scCopy.DestinationTableName = "#Source"
					For Each tColumn As DataColumn In dtDeletes.Columns
						scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
					Next
					Await scCopy.WriteToServerAsync(dtDeletes)
				End Using
			End Using

			Using scDelete As SqlCommand = DbSmsCompanyCategory.CreateBulkDelete(scConnection, stTransaction)
				intDeleted = Await scDelete.ExecuteNonQueryAsync()
			End Using

		Catch ex As Exception
			tException = ex
		Finally
			If tException Is Nothing OrElse stTransaction Is Nothing Then
				DbSmsCompanyCategory.DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If tException IsNot Nothing Then
			Throw tException
		End If

		Return intDeleted
	End Function

	''' <summary>
	''' Reads the single result set that the CreateBulkMerge batch ends with, one row per affected
	''' table row, and counts by the action in column 0. MERGE reports INSERT, UPDATE or DELETE;
	''' lowercasing them lets the Case labels match, and any other value is ignored. Matched clean
	''' rows produce no output row, so they are counted nowhere.
	''' </summary>
	Protected Shared Function ProcessMerge( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal scMerge As SqlCommand, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Changes

		Dim intInserts As Integer
		Dim intUpdates As Integer
		Dim intDeletes As Integer

		Using drReader As SqlDataReader = scMerge.ExecuteReader
			Try
				Dim strAction As String
				While drReader.Read
					strAction = CStr(drReader(0)).ToLower

					Select Case strAction
						Case "insert"
							intInserts += 1

						Case "update"
							intUpdates += 1

						Case "delete"
							intDeletes += 1

					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		' Example: output rows INSERT, UPDATE, INSERT give Inserted 2, Updated 1, Deleted 0 and
		' Total 3.
		Return New Changes(intInserts, intUpdates, intDeletes)

	End Function

	''' <summary>
	''' Awaited twin of ProcessMerge with the same counting.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal scMerge As SqlCommand, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task(Of Changes)

		Dim intInserts As Integer
		Dim intUpdates As Integer
		Dim intDeletes As Integer

		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync
			Try
				Dim strAction As String
				While Await drReader.ReadAsync
					strAction = CStr(drReader(0)).ToLower

					Select Case strAction
						Case "insert"
							intInserts += 1

						Case "update"
							intUpdates += 1

						Case "delete"
							intDeletes += 1

					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInserts, intUpdates, intDeletes)

	End Function

	''' <summary>
	''' Turns each record into a row through SetRowMerge and streams the table into #Source with
	''' SqlBulkCopy under the caller's transaction. __RecordIndex__ has no DataTable column, so the
	''' server's identity fills it starting at 0; an empty array uploads no rows.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)
		Using dtRecords As DataTable = DbSmsCompanyCategory.CreateBulkMergeTable
			Dim drRow As DataRow
			For Each tRecord As DbSmsCompanyCategory In atRecords
				drRow = dtRecords.NewRow
				tRecord.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next

			Using scCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scCopy.DestinationTableName = "#Source"
				' Maps each DataTable column to the #Source column of the same name.
				For Each tColumn As DataColumn In dtRecords.Columns
					scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
				Next
				scCopy.WriteToServer(dtRecords)
			End Using
		End Using
	End Sub

	Protected Shared Async Function UploadMergeRecordsToTempAsync( _
		ByVal atRecords() As DbSmsCompanyCategory, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task
		Using dtRecords As DataTable = DbSmsCompanyCategory.CreateBulkMergeTable
			Dim drRow As DataRow
			For Each tRecord As DbSmsCompanyCategory In atRecords
				drRow = dtRecords.NewRow
				tRecord.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next

			Using scCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scCopy.DestinationTableName = "#Source"
				For Each tColumn As DataColumn In dtRecords.Columns
					scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
				Next
				Await scCopy.WriteToServerAsync(dtRecords)
			End Using
		End Using
	End Function

	''' <summary>
	''' Creates the staging table the MERGE reads. Every column is nullable except __MODIFIED__,
	''' which SetRowMerge always fills. __RecordIndex__ is an identity starting at 0 and is what the
	''' MERGE outputs beside each action. CompanyID and CategoryID are staged as DECIMAL(29,9), and
	''' the description as NVARCHAR(MAX).
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)
		Dim strSql As String = _
		   "CREATE TABLE [#Source] (" & _
		   "[CompanyCategoryID] UNIQUEIDENTIFIER, " & _
		   "[CompanyID] DECIMAL(29,9), " & _
		   "[CategoryID] DECIMAL(29,9), " & _
		   "[CompanyCategoryActive] BIT, " & _
		   "[CategoryDescription] NVARCHAR(MAX), " & _
		   "[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
		   "[__MODIFIED__] BIT NOT NULL)"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Async Function CreateMergeSourceTempTableAsync( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task
		Dim strSql As String = _
		   "CREATE TABLE [#Source] (" & _
		   "[CompanyCategoryID] UNIQUEIDENTIFIER, " & _
		   "[CompanyID] DECIMAL(29,9), " & _
		   "[CategoryID] DECIMAL(29,9), " & _
		   "[CompanyCategoryActive] BIT, " & _
		   "[CategoryDescription] NVARCHAR(MAX), " & _
		   "[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
		   "[__MODIFIED__] BIT NOT NULL)"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Key-only staging table for BulkDelete; it shares the #Source name with the merge table, so
	''' the two cannot exist at once in one session.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)
		Dim strSql As String = _
		   "CREATE TABLE [#Source] (" & _
		   "[CompanyCategoryID] UNIQUEIDENTIFIER)"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Async Function CreateDeleteSourceTempTableAsync( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task
		Dim strSql As String = _
		   "CREATE TABLE [#Source] (" & _
		   "[CompanyCategoryID] UNIQUEIDENTIFIER)"

		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Called by every bulk path to remove #Source; DROP TABLE raises an error if the table does
	''' not exist.
	''' </summary>
	Protected Shared Sub DropSourceTempTable( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)
		Dim strSql As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Async Function DropSourceTempTableAsync( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task
		Dim strSql As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Column names and order here match #Source and the indexes 0 to 5 used by SetRowMerge; the
	''' DataTable's own name plays no part in the copy, which targets #Source.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("CompanyCategory")
		With dtTable
			.Columns.Add("CompanyCategoryID", GetType(System.Guid))
			.Columns.Add("CompanyID", GetType(Decimal))
			.Columns.Add("CategoryID", GetType(Decimal))
			.Columns.Add("CompanyCategoryActive", GetType(Boolean))
			.Columns.Add("CategoryDescription", GetType(String))
			.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

			Return dtTable
		End With
	End Function

	''' <summary>
	''' One Guid column, filled by SetRowDelete at index 0.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("CompanyCategory")
		With dtTable
			.Columns.Add("CompanyCategoryID", GetType(System.Guid))
			Return dtTable
		End With
	End Function

	''' <summary>
	''' Returns the first column of the first row, or Nothing when there is no row; GetCount relies
	''' on COUNT(*) always returning exactly one row.
	''' </summary>
	Protected Shared Function LoadFromScalar( _
		ByVal scCommand As SqlCommand _
	) As Object
		Return scCommand.ExecuteScalar()
	End Function

	Protected Shared Async Function LoadFromScalarAsync( _
		ByVal scCommand As SqlCommand _
	) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	''' <summary>
	''' Reads at most one row through the positional constructor; the reader is closed in Finally
	''' even if construction throws.
	''' </summary>
	Protected Shared Function LoadFromCommand( _
		ByVal scCommand As SqlCommand _
	) As DbSmsCompanyCategory

		Dim tRecord As DbSmsCompanyCategory = Nothing

		Using drReader As SqlDataReader = scCommand.ExecuteReader
			Try
				If drReader.Read Then
					tRecord = New DbSmsCompanyCategory(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return tRecord

	End Function

	Protected Shared Async Function LoadFromCommandAsync( _
		ByVal scCommand As SqlCommand _
	) As Task(Of DbSmsCompanyCategory)

		Dim tRecord As DbSmsCompanyCategory = Nothing

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				If Await drReader.ReadAsync Then
					tRecord = New DbSmsCompanyCategory(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return tRecord

	End Function

	''' <summary>
	''' Builds one record per row with the positional constructor; no rows give an empty list, never
	''' Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommandList( _
		ByVal scCommand As SqlCommand _
	) As List(Of DbSmsCompanyCategory)

		Dim lstRecords As New List(Of DbSmsCompanyCategory)

		Using drReader As SqlDataReader = scCommand.ExecuteReader
			Try
				While drReader.Read
					lstRecords.Add(New DbSmsCompanyCategory(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

	Protected Shared Async Function LoadFromCommandListAsync( _
		ByVal scCommand As SqlCommand _
	) As Task(Of List(Of DbSmsCompanyCategory))

		Dim lstRecords As New List(Of DbSmsCompanyCategory)

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				While Await drReader.ReadAsync
					lstRecords.Add(New DbSmsCompanyCategory(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

	''' <summary>
	''' Maps the non-Unicode types Char, VarChar and Text to their Unicode forms and leaves every
	''' other type alone; the value is attached unchanged. Example: VarChar becomes NVarChar, while
	''' the UniqueIdentifier from LoadByID passes through as it is.
	''' </summary>
	Protected Shared Function CreateParam( _
		  ByVal strName As String, _
		  ByVal sdtType As SqlDbType, _
		  ByVal objValue As Object _
	) As SqlParameter
		Select Case sdtType
			Case SqlDbType.Char
				sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	Protected Shared Function CreateCount( _
		ByVal astrWhere() As String, _
		ByVal aspParams() As SqlParameter, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand
		Dim strSql As String = "SELECT COUNT(*)" & ControlChars.NewLine & "FROM [CompanyCategory]"

		If Not (astrWhere Is Nothing) AndAlso (astrWhere.Length > 0) Then
			strSql &= ControlChars.NewLine & "WHERE (" & String.Join(")" & ControlChars.NewLine & "AND (", astrWhere) & ")"
		End If

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If Not (aspParams Is Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' Overload without a row limit; -1 selects the branch that omits TOP.
	''' </summary>
	Protected Shared Function CreateSelect( _
		ByVal astrWhere() As String, _
		ByVal aspParams() As SqlParameter, _
		ByVal astrSort() As String, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Assembles SELECT, an optional TOP, the fixed column list in the order the positional
	''' constructor expects, FROM the table, then an optional WHERE and ORDER BY. A negative limit
	''' omits TOP, and 0 gives TOP (0), which returns no rows. For example, limit 5 with sort
	''' {"[CategoryID] DESC"} gives SELECT TOP (5) ... ORDER BY [CategoryID] DESC. Sort entries are
	''' joined with commas and, like conditions, inserted as written.
	''' </summary>
	Protected Shared Function CreateSelect( _
		ByVal astrWhere() As String, _
		ByVal aspParams() As SqlParameter, _
		ByVal astrSort() As String, _
		ByVal intLimit As Integer, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand
		Dim strSql As String
		If (intLimit < 0) Then
			strSql = "SELECT "
		Else
			strSql = ("SELECT TOP (" & intLimit & ") ")
		End If
		strSql &= ("[CompanyCategoryID], [CompanyID], [CategoryID], [CompanyCategoryActive], [CategoryDescription]" & ControlChars.NewLine & "FROM [CompanyCategory]")

		If Not (astrWhere Is Nothing) AndAlso (astrWhere.Length > 0) Then
			strSql &= (ControlChars.NewLine & "WHERE (" & String.Join(")" & ControlChars.NewLine & "AND (", astrWhere) & ")")
		End If

		If Not (astrSort Is Nothing) AndAlso (astrSort.Length > 0) Then
			strSql &= (ControlChars.NewLine & "ORDER BY " & String.Join(", ", astrSort))
		End If

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If Not (aspParams Is Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function

	''' <summary>
	''' Parameters are created with types but no values; SetParamsInsert fills them by index before
	''' execution, so the Add order here is part of that contract.
	''' </summary>
	Protected Shared Function CreateInsert( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand
		Dim strSql As String = "INSERT INTO [CompanyCategory] ([CompanyCategoryID], [CompanyID], [CategoryID], [CompanyCategoryActive], [CategoryDescription])" & ControlChars.NewLine & "VALUES (@CompanyCategoryID, @CompanyID, @CategoryID, @CompanyCategoryActive, @CategoryDescription)"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		With scCommand
			.CommandTimeout = SQLTIMEOUT
			With .Parameters
				.Add("@CompanyCategoryID", SqlDbType.UniqueIdentifier)
				.Add("@CompanyID", SqlDbType.Decimal)
				.Add("@CategoryID", SqlDbType.Decimal)
				.Add("@CompanyCategoryActive", SqlDbType.Bit)
				.Add("@CategoryDescription", SqlDbType.NVarChar)
			End With
			Return scCommand
		End With
	End Function

	''' <summary>
	''' SET covers the four non-key columns and WHERE selects by key; the parameter order matches
	''' SetParamsUpdate's indexes.
	''' </summary>
	Protected Shared Function CreateUpdate( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand
		Dim strSql As String = "UPDATE [CompanyCategory]" & ControlChars.NewLine & "SET [CompanyID] = @CompanyID, [CategoryID] = @CategoryID, [CompanyCategoryActive] = @CompanyCategoryActive, [CategoryDescription] = @CategoryDescription" & ControlChars.NewLine & "WHERE ([CompanyCategoryID] = @CompanyCategoryID)"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		With scCommand
			.CommandTimeout = SQLTIMEOUT
			With .Parameters
				.Add("@CompanyCategoryID", SqlDbType.UniqueIdentifier)
				.Add("@CompanyID", SqlDbType.Decimal)
				.Add("@CategoryID", SqlDbType.Decimal)
				.Add("@CompanyCategoryActive", SqlDbType.Bit)
				.Add("@CategoryDescription", SqlDbType.NVarChar)
			End With
			Return scCommand
		End With
	End Function

	''' <summary>
	''' One key parameter, filled by SetParamsDelete at index 0.
	''' </summary>
	Protected Shared Function CreateDelete( _
		  ByVal scConnection As SqlConnection, _
		  ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		Dim strSql As String = "DELETE FROM [CompanyCategory]" & _
			ControlChars.NewLine & "WHERE [CompanyCategoryID] = @CompanyCategoryID"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		With scCommand
			.CommandTimeout = SQLTIMEOUT
			With .Parameters
				.Add("@CompanyCategoryID", SqlDbType.UniqueIdentifier)
			End With
			Return scCommand
		End With
	End Function

	Protected Shared Function CreateBulkMerge( _
		ByVal blnInsert As Boolean, _
		ByVal blnUpdate As Boolean, _
		ByVal blnDelete As Boolean, _
		ByVal astrPartitionFields() As String, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		Dim strSql As String = _
			"DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & ControlChars.NewLine & _
			"MERGE INTO [CompanyCategory] AS d" & ControlChars.NewLine & _
			"USING [#Source] AS s" & ControlChars.NewLine & _
			"ON (((d.[CompanyCategoryID] IS NOT NULL AND s.[CompanyCategoryID] IS NOT NULL AND d.[CompanyCategoryID] = s.[CompanyCategoryID]) OR (d.[CompanyCategoryID] IS NULL AND s.[CompanyCategoryID] IS NULL)))" & ControlChars.NewLine
		' Partition fields narrow the match with d.field = s.field terms; BulkMerge and
		' BulkMergeAsync pass Nothing, so neither this branch nor the partitioned delete below
		' runs for them.
		If Not (astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0) Then
			strSql &= ("AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & DbSmsCompanyCategory.EscapeSqlName(strField) & " = s." & DbSmsCompanyCategory.EscapeSqlName(strField)).ToArray) & ")" & ControlChars.NewLine)
		End If
		If (blnInsert) Then
			strSql &= ("WHEN NOT MATCHED BY TARGET" & ControlChars.NewLine)
			strSql &= ("    THEN INSERT ([CompanyCategoryID], [CompanyID], [CategoryID], [CompanyCategoryActive], [CategoryDescription])" & ControlChars.NewLine)
			strSql &= ("    VALUES (s.[CompanyCategoryID], s.[CompanyID], s.[CategoryID], s.[CompanyCategoryActive], s.[CategoryDescription])" & ControlChars.NewLine)
		End If
		If (blnDelete) Then
			If Not (astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0) Then
				' With partitions, deletion is limited to target rows whose fields equal
				' parameters named @field; the command returned here adds no parameters, so a
				' caller that uses partitions supplies them.
				strSql &= ("WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & DbSmsCompanyCategory.EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & ControlChars.NewLine)
			Else
				' Without partitions, every table row whose key is absent from #Source is deleted,
				' which is what makes Sync mirror its list.
				strSql &= ("WHEN NOT MATCHED BY SOURCE" & ControlChars.NewLine)
			End If
			strSql &= ("    THEN DELETE" & ControlChars.NewLine)
		End If
		If (blnUpdate) Then
			' Only matched rows whose staged __MODIFIED__ is 1 are updated; the rest produce no
			' output row.
			strSql &= ("WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & ControlChars.NewLine)
			strSql &= ("    THEN UPDATE SET d.[CompanyID] = s.[CompanyID], d.[CategoryID] = s.[CategoryID], d.[CompanyCategoryActive] = s.[CompanyCategoryActive], d.[CategoryDescription] = s.[CategoryDescription]" & ControlChars.NewLine)
		End If
		' $action yields INSERT, UPDATE or DELETE for each affected row; for deleted rows there is
		' no source row, so the captured __RecordIndex__ is NULL.
		strSql &= ("OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & ControlChars.NewLine)
		strSql &= ("SELECT * FROM @Output")

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		Return scCommand
	End Function

	''' <summary>
	''' Joined DELETE that removes the table rows whose key appears in the key-only #Source, using
	''' the same key match as the MERGE.
	''' </summary>
	Protected Shared Function CreateBulkDelete( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		Dim strSql As String = _
			"DELETE d" & ControlChars.NewLine & _
			"FROM [CompanyCategory] d" & ControlChars.NewLine & _
			"INNER JOIN [#Source] s ON (((d.[CompanyCategoryID] IS NOT NULL AND s.[CompanyCategoryID] IS NOT NULL AND d.[CompanyCategoryID] = s.[CompanyCategoryID]) OR (d.[CompanyCategoryID] IS NULL AND s.[CompanyCategoryID] IS NULL)))"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		Return scCommand
	End Function

	''' <summary>
	''' Brackets a name and doubles any ] inside it; for example, a]b becomes [a]]b].
	''' </summary>
	Protected Shared Function EscapeSqlName(ByVal strName As String) As String
		Return "[" + strName.Replace("]", "]]") + "]"
	End Function

	#End Region

	#Region "Nested Classes"

	''' <summary>
	''' Resolves column positions by name once per reader, so the record's Ordinals constructor can
	''' read queries with any column order.
	''' </summary>
	Public NotInheritable Class Ordinals

		#Region "Instance Variables"

		Public FieldCompanyCategoryID As Integer
		Public FieldCompanyID As Integer
		Public FieldCategoryID As Integer
		Public FieldCompanyCategoryActive As Integer
		Public FieldCategoryDescription As Integer

		#End Region

		#Region "Constructors"

		''' <summary>
		''' Lowercases every reader column name and looks up the lowercase field names with an
		''' optional prefix; a missing name gives -1, and a duplicate gives its first position. The
		''' prefix is concatenated as given, so only a lowercase prefix can match; for example, the
		''' prefix cc_ finds a column named CC_CompanyID.
		''' </summary>
		Public Sub New( _
		  ByVal drReader As SqlDataReader, _
		  Optional ByVal strFieldPrefix As String = Nothing _
		)
			MyBase.New()
			Dim lstFieldNames As New List(Of String)
			For intIndex As Integer = 0 To (drReader.FieldCount - 1)
				lstFieldNames.Add(drReader.GetName(intIndex).ToLower)
			Next

			Me.FieldCompanyCategoryID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) + "companycategoryid")
			Me.FieldCompanyID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) + "companyid")
			Me.FieldCategoryID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) + "categoryid")
			Me.FieldCompanyCategoryActive = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) + "companycategoryactive")
			Me.FieldCategoryDescription = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) + "categorydescription")
		End Sub

		#End Region

	End Class

	''' <summary>
	''' Counts returned by the bulk merges; Total is fixed at construction as the sum of the other
	''' three.
	''' </summary>
	Public Structure Changes

		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
			' Example: 2 inserts, 1 update and 0 deletes give Total 3.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub

	End Structure

	#End Region

End Class
