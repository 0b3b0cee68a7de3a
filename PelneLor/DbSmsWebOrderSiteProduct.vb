Imports System.Data.SqlClient
Imports System.ComponentModel

''' <summary>
''' A single row of WebOrderSiteProducts, with change tracking for Save. The shared methods load,
''' count, save, sync and delete records, running each command on the connection and optional
''' transaction they are given. The bulk methods stage records in the session temp table #Source.
''' </summary>
Public Class DbSmsWebOrderSiteProduct
	Implements INotifyPropertyChanged

#Region "Settings"

	' Number of seconds to wait before killing a command (0 = indefinitely)
	Public Const SQLTIMEOUT As Int32 = 30000

	' Name of the bulk merge modified flag field
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD = "__MODIFIED__"

	' Array of escaped field names to use in select statements
	Public Shared ReadOnly EscapedSelectFields() As String = { _
		"[WebOrderSiteProductID]", _
		"[WebOrderSiteID]", _
		"[ProductID]", _
		"[WebOrderSiteProductOrderQtyMinOverride]", _
		"[WebOrderSiteProductOrderQtyMaxOverride]", _
		"[WebOrderSiteProductOrderQtyStepOverride]" _
	}

	' Array of field lengths and precisions to assist in validating user input
	Public Shared ReadOnly FieldLengths() As Nullable(Of Integer) = { _
		Nothing, _
		Nothing, _
		Nothing, _
		9, _
		9, _
		9 _
	}
	''' <summary>
	''' Index i in FieldLengths and FieldPrecisions describes EscapedSelectFields(i). Nothing marks
	''' a non-numeric field.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions() As Nullable(Of Integer) = { _
		Nothing, _
		Nothing, _
		Nothing, _
		3, _
		3, _
		3 _
	}

	' Length of WebOrderSiteProductOrderQtyMinOverride in characters (Numeric fields only)
	Public Shared ReadOnly FieldLength_WebOrderSiteProductOrderQtyMinOverride As Integer = 9

	' Precision of WebOrderSiteProductOrderQtyMinOverride in digits (Numeric fields only)
	Public Shared ReadOnly FieldPrecision_WebOrderSiteProductOrderQtyMinOverride As Integer = 3

	' Length of WebOrderSiteProductOrderQtyMaxOverride in characters (Numeric fields only)
	Public Shared ReadOnly FieldLength_WebOrderSiteProductOrderQtyMaxOverride As Integer = 9

	' Precision of WebOrderSiteProductOrderQtyMaxOverride in digits (Numeric fields only)
	Public Shared ReadOnly FieldPrecision_WebOrderSiteProductOrderQtyMaxOverride As Integer = 3

	' Length of WebOrderSiteProductOrderQtyStepOverride in characters (Numeric fields only)
	Public Shared ReadOnly FieldLength_WebOrderSiteProductOrderQtyStepOverride As Integer = 9

	' Precision of WebOrderSiteProductOrderQtyStepOverride in digits (Numeric fields only)
	Public Shared ReadOnly FieldPrecision_WebOrderSiteProductOrderQtyStepOverride As Integer = 3

#End Region

#Region "Properties"

	''' <summary>
	''' This is raised only when a setter stores a different value. Loading from a reader sets the
	''' fields directly, so no events are raised.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	' WebOrderSiteProductID property
	Private m_gWebOrderSiteProductID As Guid
	''' <summary>
	''' This setter never sets the dirty flag. The key is what UPDATE and DELETE match on, so
	''' changing only the ID on a loaded record makes Save send nothing.
	''' </summary>
	Public Property WebOrderSiteProductID() As Guid
		Get
			Return m_gWebOrderSiteProductID
		End Get
		Set (ByVal value As Guid)
			If Not System.Guid.Equals(m_gWebOrderSiteProductID, value) Then 
				m_gWebOrderSiteProductID = value
				RaisePropertyChanged("WebOrderSiteProductID")
			End If
		End Set
	End Property

	' WebOrderSiteID property
	Private m_gWebOrderSiteID As Guid
	Public Property WebOrderSiteID() As Guid
		Get
			Return m_gWebOrderSiteID
		End Get
		Set (ByVal value As Guid)
			If Not System.Guid.Equals(m_gWebOrderSiteID, value) Then 
				m_gWebOrderSiteID = value
				m_blnIsDirty = True
				RaisePropertyChanged("WebOrderSiteID")
			End If
		End Set
	End Property

	' ProductID property
	Private m_intProductID As Int32
	Public Property ProductID() As Int32
		Get
			Return m_intProductID
		End Get
		Set (ByVal value As Int32)
			If Not Integer.Equals(m_intProductID, value) Then 
				m_intProductID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductID")
			End If
		End Set
	End Property

	' WebOrderSiteProductOrderQtyMinOverride property
	Private m_decWebOrderSiteProductOrderQtyMinOverride As Nullable(Of Decimal)
	Public Property WebOrderSiteProductOrderQtyMinOverride() As Nullable(Of Decimal)
		Get
			Return m_decWebOrderSiteProductOrderQtyMinOverride
		End Get
		Set (ByVal value As Nullable(Of Decimal))
			' Object.Equals compares the boxed values, so Nothing against Nothing counts as equal.
			' Decimal equality also ignores scale, so changing 1.0 to 1.00 neither stores the new
			' value nor marks the record dirty.
			If Not Object.Equals(m_decWebOrderSiteProductOrderQtyMinOverride, value) Then 
				m_decWebOrderSiteProductOrderQtyMinOverride = value
				m_blnIsDirty = True
				RaisePropertyChanged("WebOrderSiteProductOrderQtyMinOverride")
			End If
		End Set
	End Property

	' WebOrderSiteProductOrderQtyMaxOverride property
	Private m_decWebOrderSiteProductOrderQtyMaxOverride As Nullable(Of Decimal)
	Public Property WebOrderSiteProductOrderQtyMaxOverride() As Nullable(Of Decimal)
		Get
			Return m_decWebOrderSiteProductOrderQtyMaxOverride
		End Get
		Set (ByVal value As Nullable(Of Decimal))
			If Not Object.Equals(m_decWebOrderSiteProductOrderQtyMaxOverride, value) Then 
				m_decWebOrderSiteProductOrderQtyMaxOverride = value
				m_blnIsDirty = True
				RaisePropertyChanged("WebOrderSiteProductOrderQtyMaxOverride")
			End If
		End Set
	End Property

	' WebOrderSiteProductOrderQtyStepOverride property
	Private m_decWebOrderSiteProductOrderQtyStepOverride As Nullable(Of Decimal)
	Public Property WebOrderSiteProductOrderQtyStepOverride() As Nullable(Of Decimal)
		Get
			Return m_decWebOrderSiteProductOrderQtyStepOverride
		End Get
		Set (ByVal value As Nullable(Of Decimal))
			If Not Object.Equals(m_decWebOrderSiteProductOrderQtyStepOverride, value) Then 
				m_decWebOrderSiteProductOrderQtyStepOverride = value
				m_blnIsDirty = True
				RaisePropertyChanged("WebOrderSiteProductOrderQtyStepOverride")
			End If
		End Set
	End Property

#End Region

#Region "Constructors"

	' Default constructor
	Public Sub New()
		' The key is generated on the client, so the INSERT always supplies it. The new flag makes
		' the first Save insert rather than update.
		m_gWebOrderSiteProductID = Guid.NewGuid()
		m_blnIsNew = True
	End Sub

	' Data reader constructor
	Protected Sub New(ByVal drReader As SqlDataReader)
		' Fixed ordinals 0 to 5 rely on the column order written in CreateSelect. Reordering that
		' SELECT list would assign values to the wrong fields. Records built here keep IsNew and
		' IsDirty False, so Save sends nothing until a setter changes a value.
		m_gWebOrderSiteProductID = CType(drReader(0), Guid)
		m_gWebOrderSiteID = CType(drReader(1), Guid)
		m_intProductID = CType(drReader(2), Int32)
		m_decWebOrderSiteProductOrderQtyMinOverride = If(Not drReader.IsDBNull(3), CType(drReader(3), Decimal), CType(Nothing, Nullable(Of Decimal)))
		m_decWebOrderSiteProductOrderQtyMaxOverride = If(Not drReader.IsDBNull(4), CType(drReader(4), Decimal), CType(Nothing, Nullable(Of Decimal)))
		m_decWebOrderSiteProductOrderQtyStepOverride = If(Not drReader.IsDBNull(5), CType(drReader(5), Decimal), CType(Nothing, Nullable(Of Decimal)))
	End Sub

	' Data reader with ordinals constructor
	Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
		' IndexOf returns -1 for a column that is not present, and such a field keeps its default:
		' Guid.Empty, 0 or Nothing. The record is not marked new, so a later Save on it issues an
		' UPDATE.
		If oOrdinals.FieldWebOrderSiteProductID > -1 Then
			m_gWebOrderSiteProductID = CType(drReader(oOrdinals.FieldWebOrderSiteProductID), Guid)
		End If
		If oOrdinals.FieldWebOrderSiteID > -1 Then
			m_gWebOrderSiteID = CType(drReader(oOrdinals.FieldWebOrderSiteID), Guid)
		End If
		If oOrdinals.FieldProductID > -1 Then
			m_intProductID = CType(drReader(oOrdinals.FieldProductID), Int32)
		End If
		If oOrdinals.FieldWebOrderSiteProductOrderQtyMinOverride > -1 Then
			m_decWebOrderSiteProductOrderQtyMinOverride = If(Not drReader.IsDBNull(oOrdinals.FieldWebOrderSiteProductOrderQtyMinOverride), CType(drReader(oOrdinals.FieldWebOrderSiteProductOrderQtyMinOverride), Decimal), CType(Nothing, Nullable(Of Decimal)))
		End If
		If oOrdinals.FieldWebOrderSiteProductOrderQtyMaxOverride > -1 Then
			m_decWebOrderSiteProductOrderQtyMaxOverride = If(Not drReader.IsDBNull(oOrdinals.FieldWebOrderSiteProductOrderQtyMaxOverride), CType(drReader(oOrdinals.FieldWebOrderSiteProductOrderQtyMaxOverride), Decimal), CType(Nothing, Nullable(Of Decimal)))
		End If
		If oOrdinals.FieldWebOrderSiteProductOrderQtyStepOverride > -1 Then
			m_decWebOrderSiteProductOrderQtyStepOverride = If(Not drReader.IsDBNull(oOrdinals.FieldWebOrderSiteProductOrderQtyStepOverride), CType(drReader(oOrdinals.FieldWebOrderSiteProductOrderQtyStepOverride), Decimal), CType(Nothing, Nullable(Of Decimal)))
		End If
	End Sub

#End Region

#Region "Property Changed"

	' Event handler to ensure properties are raised
	Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

#End Region

#Region "Save and Delete Helper Methods"

	' Function to set WebOrderSiteProducts parameters for insert
	Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
		' Parameter indexes must follow the Add order in CreateInsert.
		scCommand.Parameters(0).Value = m_gWebOrderSiteProductID
		scCommand.Parameters(1).Value = m_gWebOrderSiteID
		scCommand.Parameters(2).Value = m_intProductID
		' Nothing becomes DBNull.Value so that SQL NULL is sent. A parameter whose Value is
		' Nothing is not sent at all.
		scCommand.Parameters(3).Value = If(m_decWebOrderSiteProductOrderQtyMinOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyMinOverride, Object), DBNull.Value)
		scCommand.Parameters(4).Value = If(m_decWebOrderSiteProductOrderQtyMaxOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyMaxOverride, Object), DBNull.Value)
		scCommand.Parameters(5).Value = If(m_decWebOrderSiteProductOrderQtyStepOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyStepOverride, Object), DBNull.Value)
	End Sub

	' Function to set WebOrderSiteProducts parameters for update
	Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
		' In CreateUpdate, @WebOrderSiteProductID is added first even though it appears in the
		' WHERE clause, so index 0 is the key here too.
		scCommand.Parameters(0).Value = m_gWebOrderSiteProductID
		scCommand.Parameters(1).Value = m_gWebOrderSiteID
		scCommand.Parameters(2).Value = m_intProductID
		scCommand.Parameters(3).Value = If(m_decWebOrderSiteProductOrderQtyMinOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyMinOverride, Object), DBNull.Value)
		scCommand.Parameters(4).Value = If(m_decWebOrderSiteProductOrderQtyMaxOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyMaxOverride, Object), DBNull.Value)
		scCommand.Parameters(5).Value = If(m_decWebOrderSiteProductOrderQtyStepOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyStepOverride, Object), DBNull.Value)
	End Sub

	' Function to set WebOrderSiteProducts parameters for delete
	Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_gWebOrderSiteProductID
	End Sub

	' Function to populate a data row with database values to use in a merge
	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		' The column indexes follow CreateBulkMergeTable, and index 6 is the [__MODIFIED__] flag.
		' A new record that has not been edited uploads False here; it is still inserted, because
		' the insert branch ignores the flag.
		drRow(0) = m_gWebOrderSiteProductID
		drRow(1) = m_gWebOrderSiteID
		drRow(2) = m_intProductID
		drRow(3) = If(m_decWebOrderSiteProductOrderQtyMinOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyMinOverride, Object), DBNull.Value)
		drRow(4) = If(m_decWebOrderSiteProductOrderQtyMaxOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyMaxOverride, Object), DBNull.Value)
		drRow(5) = If(m_decWebOrderSiteProductOrderQtyStepOverride IsNot Nothing, CType(m_decWebOrderSiteProductOrderQtyStepOverride, Object), DBNull.Value)
		drRow(6) = m_blnIsDirty
	End Sub

	' Function to populate a data row with database values to use in a delete
	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow(0) = m_gWebOrderSiteProductID
	End Sub

#End Region

#Region "Load Helper Methods"

	' Flag indicating whether the object is new
	Private m_blnIsNew As Boolean

	' Flag indicating whether the object has been modified
	Private m_blnIsDirty As Boolean

#End Region

#Region "Shared Methods"

	' Function to get the number of records in the table
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		' Create the command
		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			' COUNT(*) returns an INT, so the cast to Int32 holds for any count SQL Server can
			' return.
			Return CType(LoadFromScalar(scCommand), Int32)
		End Using
	End Function

	' Load all records from the table
	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsWebOrderSiteProduct)
		' Create the command
		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	' Function to load a single record from the table
	Public Shared Function LoadByID(ByVal gWebOrderSiteProductID As Guid, _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As DbSmsWebOrderSiteProduct
		' Create the command
		Using scCommand = CreateSelect( _
			New String() {"[WebOrderSiteProductID] = @WebOrderSiteProductID"}, _
			New SqlParameter() { _
				CreateParam("@WebOrderSiteProductID", SqlDbType.UniqueIdentifier, gWebOrderSiteProductID) _
			} _
		, Nothing, scConnection, stTransaction)
		    Return LoadFromCommand(scCommand)
		End Using
	End Function

	' Function to save the information into the database
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		' Flags are cleared only after ExecuteNonQuery returns. If it throws, the record keeps its
		' state and a retry repeats the same statement. An UPDATE that matches no row still clears
		' the flags.
		If m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Sub

	' Function to delete the object
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		' A record that was never saved has no row, so nothing is sent. The new and dirty flags
		' are not changed by a delete.
		If Not m_blnIsNew Then
			Using scCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub

	' Function to save a list of records in the database
	Public Shared Function Save( _
		ByVal lstRecords As List(Of DbSmsWebOrderSiteProduct), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Changes
		Dim oListSave As New LinkedList(Of DbSmsWebOrderSiteProduct)
		For Each oRecord In lstRecords
			' Only new or dirty records are uploaded. An empty result still creates and drops
			' #Source and returns all-zero Changes.
			If (oRecord.m_blnIsNew) OrElse (oRecord.m_blnIsDirty) Then
				oListSave.AddLast(oRecord)
			End If
		Next
		Return BulkMerge(oListSave.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	' Function to syncronize the table with a list of records (WARNING: Will Truncate Table)
	Public Shared Function Sync( _
		ByVal lstRecords As List(Of DbSmsWebOrderSiteProduct), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Changes
		' Every record is uploaded whatever its flags. Any table row whose ID is not in the list
		' is deleted.
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	' Function to delete a list of records from the database
	Public Shared Function Delete( _
		ByVal lstRecords As List(Of DbSmsWebOrderSiteProduct), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Integer
		' Record flags are left unchanged. The count covers only the rows actually removed, so IDs
		' that are absent from the table add nothing.
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

#End Region

#Region "Bulk Methods"

	' Function to perform a mass merge to insert, update, or delete certain records
	Protected Shared Function BulkMerge( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal blnInsert As Boolean, _
		ByVal blnUpdate As Boolean, _
		ByVal blnDelete As Boolean, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Changes

		' Declare a variable to collect all exceptions that may have occurred
		Dim oException As Exception = Nothing

		' Create the source table
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try

			' Upload the items to merge
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Merge the records
			Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				Bulkmerge = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			oException = ex
		Finally

			' Remove the temp table if we need to
			If (oException Is Nothing) OrElse (stTransaction Is Nothing) Then
				' When the caller's transaction is in use and a step fails, #Source is left in
				' place. CREATE TABLE ran inside that transaction, so rolling the transaction back
				' removes the table as well. Without a transaction, the table is always dropped,
				' so the connection can run another bulk call.
				DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try

		' Throw an exception if we need to
		If (oException IsNot Nothing) Then
			Throw oException
		End If

		' Flags are cleared only after the whole merge has succeeded. A failed call therefore
		' leaves every record new or dirty, ready for a retry. In Save, only records that were
		' uploaded are reset.
		For Each oRecord In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

	End Function

	' Function to perform a mass delete on certain records
	Protected Shared Function BulkDelete( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Integer

		' Declare a variable to collect all exceptions that may have occurred
		Dim oException As Exception = Nothing

		' Create the source table
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try

			' Upload the items to merge
			Using oBulkDelete = CreateBulkDeleteTable()
				For Each oRecord In atRecords
					Dim drRow = oBulkDelete.NewRow()
					oRecord.SetRowDelete(drRow)
					oBulkDelete.Rows.Add(drRow)
				Next

				Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					oBulkCopy.DestinationTableName = "#Source"
					For Each oColumn As DataColumn In oBulkDelete.Columns
						oBulkCopy.ColumnMappings.Add( _
							New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName) _
						)
					Next
					oBulkCopy.WriteToServer(oBulkDelete)
				End Using
			End Using

			' Delete the records
			Using scMerge = CreateBulkDelete(scConnection, stTransaction)
				' Duplicate IDs in the list join to the same target row, but each target row is
				' deleted and counted only once.
				Bulkdelete = scMerge.ExecuteNonQuery()
			End Using


		Catch ex As Exception
			oException = ex
		Finally

			' Remove the temp table if we need to
			If (oException Is Nothing) OrElse (stTransaction Is Nothing) Then
				DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try

		' Throw an exception if we need to
		If (oException IsNot Nothing) Then
			Throw oException
		End If

	End Function

	' Function to process the bulk merge
	Protected Shared Function ProcessMerge( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal scMerge As SqlCommand, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Changes

		' Read all of the changes that were made
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer
		' The reader must be closed before DropSourceTempTable runs, because a connection without
		' multiple active result sets cannot run a second command while a reader is open.
		Using drResults = scMerge.ExecuteReader()
			Try
				While drResults.Read()
					' The $action values arrive in upper case and are compared in lower case. Any
					' other value is ignored.
					Select Case CType(drResults(0), String).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				End While
			Finally
				drResults.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

#Region "Helper Functions"

	' Function to upload records to merge to the temp table
	Protected Shared Sub UploadMergeRecordsToTemp( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)

		' Load the staging table
		Using oBulkMerge = CreateBulkMergeTable()

			' Add each record to the table
			For Each oRecord In atRecords
				Dim drRow = oBulkMerge.NewRow()
				' Rows are added in array order. #Source then numbers them in the order they
				' arrive.
				oRecord.SetRowMerge(drRow)
				oBulkMerge.Rows.Add(drRow)
			Next

			' Bulk copy the memory table to the temp table
			Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				' Columns are mapped by name, not by position. This is why the identity column can
				' be left out, and why each DataTable column name must match a #Source column
				' exactly.
				oBulkCopy.DestinationTableName = "#Source"
				For Each oColumn As DataColumn In oBulkMerge.Columns
					oBulkCopy.ColumnMappings.Add( _
						New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName) _
					)
				Next
				oBulkCopy.WriteToServer(oBulkMerge)
			End Using
		End Using

	End Sub

	' Function to create the temp table
	Protected Shared Sub CreateMergeSourceTempTable( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)

		' Create the command to create the temp source table
		Dim strSql As String = "CREATE TABLE [#Source] ([WebOrderSiteProductID] UNIQUEIDENTIFIER, " & _
			"[WebOrderSiteID] UNIQUEIDENTIFIER, " & _
			"[ProductID] INT, " & _
			"[WebOrderSiteProductOrderQtyMinOverride] DECIMAL(29,9), " & _
			"[WebOrderSiteProductOrderQtyMaxOverride] DECIMAL(29,9), " & _
			"[WebOrderSiteProductOrderQtyStepOverride] DECIMAL(29,9), " & _
			"[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
			"[__MODIFIED__] BIT NOT NULL)"
		' #Source is a session temp table. The create, the bulk copy, the MERGE and the drop must
		' all run on the same open connection. Only one bulk merge or bulk delete can be in
		' progress per connection, because both use this fixed name.
		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			' CommandTimeout counts seconds, so 30000 means about 8.3 hours.
			scCreate.CommandTimeout = SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using

	End Sub

	' Function to create the delete source temp table
	Protected Shared Sub CreateDeleteSourceTempTable( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)

		' Create the command to create the temp source table
		Dim strSql As String = "CREATE TABLE [#Source] ([WebOrderSiteProductID] UNIQUEIDENTIFIER)"
		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using

	End Sub

	' Function to drop the temp table
	Protected Shared Sub DropSourceTempTable( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	)

		' Create the command to drop the temp source table
		Dim strSql As String = "DROP TABLE [#Source]"
		Using scDrop As New SqlCommand(strSql, scConnection, stTransaction)
			scDrop.CommandTimeout = SQLTIMEOUT
			scDrop.ExecuteNonQuery()
		End Using

	End Sub

	' Function to create a table to bulk insert with
	Protected Shared Function CreateBulkMergeTable() As DataTable
		' The DataTable name has no effect on the copy; the destination is set on SqlBulkCopy.
		Dim oTable As New DataTable("WebOrderSiteProducts")
		oTable.Columns.Add("WebOrderSiteProductID", GetType(Guid))
		oTable.Columns.Add("WebOrderSiteID", GetType(Guid))
		oTable.Columns.Add("ProductID", GetType(Int32))
		oTable.Columns.Add("WebOrderSiteProductOrderQtyMinOverride", GetType(Decimal))
		oTable.Columns.Add("WebOrderSiteProductOrderQtyMaxOverride", GetType(Decimal))
		oTable.Columns.Add("WebOrderSiteProductOrderQtyStepOverride", GetType(Decimal))
		oTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		' The column order here must match the indexes used by SetRowMerge.
		Return oTable
	End Function

	' Function to create a table to bulk delete with
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim oTable As New DataTable("WebOrderSiteProducts")
		oTable.Columns.Add("WebOrderSiteProductID", GetType(Guid))
		' This single column must match the column created by CreateDeleteSourceTempTable.
		Return oTable
	End Function

#End Region

#End Region

#Region "Loading Methods"

	' Load and return the single value from the command
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function

	' Load a single record from the command
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsWebOrderSiteProduct
		Dim oReturn As DbSmsWebOrderSiteProduct = Nothing

		' Create the command
		Using drReader = scCommand.ExecuteReader()
			Try

				' Read the single row
				If drReader.Read() Then
					' Only the first row is read. If the query returns no rows, the result is
					' Nothing.
					oReturn = New DbSmsWebOrderSiteProduct(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oReturn
	End Function

	' Load a list of records from the command
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsWebOrderSiteProduct)
		Dim oReturn As New List(Of DbSmsWebOrderSiteProduct)

		' Create the command
		Using drReader = scCommand.ExecuteReader()
			Try

				' Read each row
				While drReader.Read()
					oReturn.Add(New DbSmsWebOrderSiteProduct(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return oReturn
	End Function

#End Region

#Region "SQL Methods"

	' Function to create a parameter
	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
		' Ensure unicode is used for string fields
		Select Case sdtType
			' Non-Unicode string types are switched to their N types, so string parameters are
			' always sent as Unicode.
			Case SqlDbType.Char
				sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select
		' Create the parameter
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	' Function to create a count statement
	Protected Shared Function CreateCount( _
		ByVal astrWhere() As String, _
		ByVal aspParams() As SqlParameter, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Start with a blank string
		Dim strSql As String = "SELECT COUNT(*)" & vbCrLf & _
			"FROM [WebOrderSiteProducts]"

		' Check for where
		If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
			' Each condition is wrapped in its own parentheses and joined with AND, so an OR
			' inside one condition cannot widen the others. Example: {"a = 1", "b = 2"} gives
			' WHERE (a = 1) AND (b = 2). The text is inserted as is, so values must be passed as
			' parameters.
			strSql &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add params
		If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	' Function to create a select statement
	Protected Shared Function CreateSelect( _
		ByVal astrWhere() As String, _
		ByVal aspParams() As SqlParameter, _
		ByVal astrSort() As String, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand
		Return CreateSelect( _
			astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	' Function to create a select statement
	Protected Shared Function CreateSelect( _
		ByVal astrWhere() As String, _
		ByVal aspParams() As SqlParameter, _
		ByVal astrSort() As String, _
		ByVal intLimit As Integer, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Start with the SELECT clause
		Dim strSql As String
		' A negative limit means no TOP clause. A limit of 0 gives TOP (0), which returns no rows.
		If intLimit < 0 Then
			strSql = "SELECT "
		Else
			strSql = "SELECT TOP (" & intLimit & ") "
		End If

		' Add the rest of the select clause
		strSql &= "[WebOrderSiteProductID], [WebOrderSiteID], [ProductID], " & _
			"[WebOrderSiteProductOrderQtyMinOverride], [WebOrderSiteProductOrderQtyMaxOverride], " & _
			"[WebOrderSiteProductOrderQtyStepOverride]" & vbCrLf & _
			"FROM [WebOrderSiteProducts]"

		' Check for where
		If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
			strSql &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		' Check for sort
		If (astrSort IsNot Nothing) AndAlso (astrSort.Length > 0) Then
			' The sort strings are inserted as is and joined with commas.
			strSql &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add params
		If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand

	End Function

	' Function to create an insert command
	Protected Shared Function CreateInsert( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Create the SQL Statement
		Dim strSql As String = "INSERT INTO [WebOrderSiteProducts] (" & _
			"[WebOrderSiteProductID], " & _
			"[WebOrderSiteID], " & _
			"[ProductID], " & _
			"[WebOrderSiteProductOrderQtyMinOverride], " & _
			"[WebOrderSiteProductOrderQtyMaxOverride], " & _
			"[WebOrderSiteProductOrderQtyStepOverride]" & _
			")" & vbCrLf & _
			"VALUES (@WebOrderSiteProductID, @WebOrderSiteID, @ProductID, @WebOrderSiteProductOrderQtyMinOverride, @WebOrderSiteProductOrderQtyMaxOverride, @WebOrderSiteProductOrderQtyStepOverride)"

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add the parameters
		With scCommand.Parameters
			.Add("@WebOrderSiteProductID", SqlDbType.UniqueIdentifier)
			.Add("@WebOrderSiteID", SqlDbType.UniqueIdentifier)
			.Add("@ProductID", SqlDbType.Int)
			.Add("@WebOrderSiteProductOrderQtyMinOverride", SqlDbType.Decimal)
			.Add("@WebOrderSiteProductOrderQtyMaxOverride", SqlDbType.Decimal)
			.Add("@WebOrderSiteProductOrderQtyStepOverride", SqlDbType.Decimal)
		End With

		Return scCommand
	End Function

	' Function to create an update command
	Protected Shared Function CreateUpdate( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Create the SQL Statement
		Dim strSql As String = "UPDATE [WebOrderSiteProducts]" & vbCrLf & _
			"SET [WebOrderSiteID] = @WebOrderSiteID, " & _
			"[ProductID] = @ProductID, " & _
			"[WebOrderSiteProductOrderQtyMinOverride] = @WebOrderSiteProductOrderQtyMinOverride, " & _
			"[WebOrderSiteProductOrderQtyMaxOverride] = @WebOrderSiteProductOrderQtyMaxOverride, " & _
			"[WebOrderSiteProductOrderQtyStepOverride] = @WebOrderSiteProductOrderQtyStepOverride" & vbCrLf & _
			"WHERE ([WebOrderSiteProductID] = @WebOrderSiteProductID)"

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add the parameters
		With scCommand.Parameters
			.Add("@WebOrderSiteProductID", SqlDbType.UniqueIdentifier)
			.Add("@WebOrderSiteID", SqlDbType.UniqueIdentifier)
			.Add("@ProductID", SqlDbType.Int)
			.Add("@WebOrderSiteProductOrderQtyMinOverride", SqlDbType.Decimal)
			.Add("@WebOrderSiteProductOrderQtyMaxOverride", SqlDbType.Decimal)
			.Add("@WebOrderSiteProductOrderQtyStepOverride", SqlDbType.Decimal)
		End With

		Return scCommand
	End Function

	' Function to create a delete command
	Protected Shared Function CreateDelete( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Create the SQL Statement
		Dim strSql As String = "DELETE FROM [WebOrderSiteProducts]" & vbCrLf & _
			"WHERE [WebOrderSiteProductID] = @WebOrderSiteProductID"

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add the parameters
		With scCommand.Parameters
			.Add("@WebOrderSiteProductID", SqlDbType.UniqueIdentifier)
		End With

		Return scCommand
	End Function

	' Function to create a bulk insert/update/delete statement
	Protected Shared Function CreateBulkMerge( _
		ByVal blnInsert As Boolean, _
		ByVal blnUpdate As Boolean, _
		ByVal blnDelete As Boolean, _
		ByVal astrPartitionFields() As String, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Start with the header and join to the temp table
		Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
			"MERGE INTO [WebOrderSiteProducts] AS d" & vbCrLf & _
			"USING [#Source] AS s" & vbCrLf & _
			"ON ((" & _
			"(d.[WebOrderSiteProductID] IS NOT NULL AND s.[WebOrderSiteProductID] IS NOT NULL AND d.[WebOrderSiteProductID] = s.[WebOrderSiteProductID]) " & _
			"OR (d.[WebOrderSiteProductID] IS NULL AND s.[WebOrderSiteProductID] IS NULL)))" & vbCrLf

		' Add the partitions if necessary
		If (astrPartitionFields IsNot Nothing) AndAlso (astrPartitionFields.Length > 0) Then
			' Partition fields add equality conditions to the ON join, so rows match only within
			' the same partition values.
			strSql &= "AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
		End If

		' Add the modified field
		If blnInsert Then
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
			' This insert branch ignores [__MODIFIED__]. A source row with no matching target row
			' is inserted even when its flag is 0, so Sync inserts unflagged records that are
			' missing from the table.
			strSql &= "    THEN INSERT ([WebOrderSiteProductID], [WebOrderSiteID], [ProductID], [WebOrderSiteProductOrderQtyMinOverride], [WebOrderSiteProductOrderQtyMaxOverride], [WebOrderSiteProductOrderQtyStepOverride])" & vbCrLf
			strSql &= "    VALUES (s.[WebOrderSiteProductID], s.[WebOrderSiteID], s.[ProductID], s.[WebOrderSiteProductOrderQtyMinOverride], s.[WebOrderSiteProductOrderQtyMaxOverride], s.[WebOrderSiteProductOrderQtyStepOverride])" & vbCrLf
		End If
		If blnDelete Then
			If (astrPartitionFields IsNot Nothing) AndAlso (astrPartitionFields.Length > 0) Then
				' With partition fields, a delete only touches target rows whose fields equal a
				' parameter named @ followed by the field name.
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
			Else
				' With no partition fields, every table row whose ID is absent from #Source is
				' deleted. If Sync is given an empty list, the table is emptied.
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
			End If
			strSql &= "    THEN DELETE" & vbCrLf
		End If
		If blnUpdate Then
			' Matched rows are updated only when their flag is 1. In Sync, unchanged records still
			' match, so they are neither deleted nor updated, and they are not counted in the
			' result. SQL Server rejects a MERGE that updates one target row from more than one
			' source row, so every WebOrderSiteProductID may appear only once in each call.
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
			strSql &= "    THEN UPDATE SET d.[WebOrderSiteID] = s.[WebOrderSiteID], d.[ProductID] = s.[ProductID], d.[WebOrderSiteProductOrderQtyMinOverride] = s.[WebOrderSiteProductOrderQtyMinOverride], d.[WebOrderSiteProductOrderQtyMaxOverride] = s.[WebOrderSiteProductOrderQtyMaxOverride], d.[WebOrderSiteProductOrderQtyStepOverride] = s.[WebOrderSiteProductOrderQtyStepOverride]" & vbCrLf
		End If

		' Add the footer
		strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
		' OUTPUT writes one row per affected target row into @Output, with $action set to INSERT,
		' UPDATE or DELETE. The SELECT returns these rows so ProcessMerge can count them. For
		' deletes, s.[__RecordIndex__] is NULL because no source row matched.
		strSql &= "SELECT * FROM @Output"

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		Return scCommand
	End Function

	' Function to create a bulk delete statement
	Protected Shared Function CreateBulkDelete( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As SqlCommand

		' Start with the header and join to the temp table
		Dim strSql As String = "DELETE d" & vbCrLf & _
			"FROM [WebOrderSiteProducts] d" & vbCrLf & _
			"INNER JOIN [#Source] s ON ((" & _
			"(d.[WebOrderSiteProductID] IS NOT NULL AND s.[WebOrderSiteProductID] IS NOT NULL AND d.[WebOrderSiteProductID] = s.[WebOrderSiteProductID]) " & _
			"OR (d.[WebOrderSiteProductID] IS NULL AND s.[WebOrderSiteProductID] IS NULL))" & _
			")"

		' Create the command
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		Return scCommand
	End Function

	' Function to escape a field name
	Protected Shared Function EscapeSqlName(ByVal strName As String) As String
		' Closing brackets are doubled so the name stays one identifier. Example: "a]b" becomes
		' "[a]]b]".
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

#End Region

#Region "Custom Methods"

	' Load all records belonging to a web order site
	Public Shared Function LoadAllByWebOrderSiteID(ByVal gWebOrderSiteID As Guid, _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As List(Of DbSmsWebOrderSiteProduct)
		Dim astrWhere As String() = New String() {"[WebOrderSiteID] = @WebOrderSiteID"}
		Dim aspParams As SqlParameter() = New SqlParameter() { _
			New SqlParameter("@WebOrderSiteID", SqlDbType.UniqueIdentifier) With {.Value = gWebOrderSiteID} _
		}
		' Create the command
		Using scCommand = CreateSelect(astrWhere, aspParams, Nothing, scConnection, stTransaction)
			' Records are returned in no defined order, because no sort is passed.
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

#End Region

#Region "Helper Classes"

	' Class to hold the ordinals of each field in a data reader
	Public NotInheritable Class Ordinals
		Public FieldWebOrderSiteProductID As Integer
		Public FieldWebOrderSiteID As Integer
		Public FieldProductID As Integer
		Public FieldWebOrderSiteProductOrderQtyMinOverride As Integer
		Public FieldWebOrderSiteProductOrderQtyMaxOverride As Integer
		Public FieldWebOrderSiteProductOrderQtyStepOverride As Integer

		' Look up each field by name with an optional prefix
		Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
			' Names are lowercased so the match ignores case.
			Dim lstNames As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstNames.Add(drReader.GetName(intIndex).ToLower())
			Next
			' Reader names are lowercased but the prefix is not, so the prefix must be passed in
			' lower case. Example: prefix "wosp_" finds a column "WOSP_ProductID", while "WOSP_"
			' finds nothing. If a name occurs twice, the first column wins.
			FieldWebOrderSiteProductID = lstNames.IndexOf(If(strFieldPrefix, String.Empty) & "webordersiteproductid")
			FieldWebOrderSiteID = lstNames.IndexOf(If(strFieldPrefix, String.Empty) & "webordersiteid")
			FieldProductID = lstNames.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
			FieldWebOrderSiteProductOrderQtyMinOverride = lstNames.IndexOf(If(strFieldPrefix, String.Empty) & "webordersiteproductorderqtyminoverride")
			FieldWebOrderSiteProductOrderQtyMaxOverride = lstNames.IndexOf(If(strFieldPrefix, String.Empty) & "webordersiteproductorderqtymaxoverride")
			FieldWebOrderSiteProductOrderQtyStepOverride = lstNames.IndexOf(If(strFieldPrefix, String.Empty) & "webordersiteproductorderqtystepoverride")
		End Sub
	End Class

	' Structure to hold the number of changes made by a merge
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
			' Total is the sum of the three counts. Example: 2 inserted, 3 updated and 1 deleted
			' give a Total of 6.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub
	End Structure

#End Region

#Region "Async Shared Methods"

	' Function to get the number of records in the table
	Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		' Create the command
		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CType(Await LoadFromScalarAsync(scCommand), Int32)
		End Using
	End Function

	' Load all records from the table
	Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsWebOrderSiteProduct))
		' Create the command
		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	' Function to load a single record from the table
	Public Shared Async Function LoadByIDAsync(ByVal gWebOrderSiteProductID As Guid, _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of DbSmsWebOrderSiteProduct)
		' Create the command
		Using scCommand = CreateSelect( _
			New String() {"[WebOrderSiteProductID] = @WebOrderSiteProductID"}, _
			New SqlParameter() { _
				CreateParam("@WebOrderSiteProductID", SqlDbType.UniqueIdentifier, gWebOrderSiteProductID) _
			} _
		, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	' Function to save the information into the database
	Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Function

	' Function to delete the object
	Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
		If Not m_blnIsNew Then
			Using scCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
	End Function

	' Function to save a list of records in the database
	Public Shared Async Function SaveAsync( _
		ByVal lstRecords As List(Of DbSmsWebOrderSiteProduct), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Changes)
		Dim oListSave As New LinkedList(Of DbSmsWebOrderSiteProduct)
		For Each oRecord In lstRecords
			If (oRecord.m_blnIsNew) OrElse (oRecord.m_blnIsDirty) Then
				oListSave.AddLast(oRecord)
			End If
		Next
		' Same filtering as Save: only new or dirty records are uploaded.
		Return Await BulkMergeAsync(oListSave.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	' Function to syncronize the table with a list of records (WARNING: Will Truncate Table)
	Public Shared Async Function SyncAsync( _
		ByVal lstRecords As List(Of DbSmsWebOrderSiteProduct), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Changes)
		' Every record is uploaded, and table rows missing from the list are deleted.
		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	' Function to delete a list of records from the database
	Public Shared Async Function DeleteAsync( _
		ByVal lstRecords As List(Of DbSmsWebOrderSiteProduct), _
		ByVal scConnection As SqlConnection, _
		Optional ByVal stTransaction As SqlTransaction = Nothing _
	) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

#End Region

#Region "Async Bulk Methods"

	' Function to perform a mass merge to insert, update, or delete certain records
	Protected Shared Async Function BulkMergeAsync( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal blnInsert As Boolean, _
		ByVal blnUpdate As Boolean, _
		ByVal blnDelete As Boolean, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task(Of Changes)

		' Declare a variable to collect all exceptions that may have occurred
		Dim oException As Exception = Nothing
		' oChanges is assigned only when the merge returns. The exception check above ensures it
		' is returned only in that case.
		Dim oChanges As Changes

		' Create the source table
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try

			' Upload the items to merge
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			' Merge the records
			Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			oException = ex
		Finally

			' Remove the temp table if we need to
			If (oException Is Nothing) OrElse (stTransaction Is Nothing) Then
				' Visual Basic does not allow Await inside a Finally block, so this drop runs
				' synchronously even though every other step here is awaited.
				DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try

		' Throw an exception if we need to
		If (oException IsNot Nothing) Then
			Throw oException
		End If

		' Same rule as the synchronous version: flags are cleared only when no exception was
		' captured. oChanges is read only on that path.
		For Each oRecord In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges

	End Function

	' Function to perform a mass delete on certain records
	Protected Shared Async Function BulkDeleteAsync( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task(Of Integer)

		' Declare a variable to collect all exceptions that may have occurred
		Dim oException As Exception = Nothing
		Dim intDeleted As Integer

		' Create the source table
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try

			' Upload the items to delete
			Using oBulkDelete = CreateBulkDeleteTable()
				For Each oRecord In atRecords
					Dim drRow = oBulkDelete.NewRow()
					oRecord.SetRowDelete(drRow)
					oBulkDelete.Rows.Add(drRow)
				Next

				Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					oBulkCopy.DestinationTableName = "#Source"
					For Each oColumn As DataColumn In oBulkDelete.Columns
						oBulkCopy.ColumnMappings.Add( _
							New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName) _
						)
					Next
					Await oBulkCopy.WriteToServerAsync(oBulkDelete)
				End Using
			End Using

			' Delete the records
			Using scMerge = CreateBulkDelete(scConnection, stTransaction)
				' This returns the number of rows actually deleted, not the number of records
				' uploaded.
				intDeleted = Await scMerge.ExecuteNonQueryAsync()
			End Using

		Catch ex As Exception
			oException = ex
		Finally

			' Remove the temp table if we need to
			If (oException Is Nothing) OrElse (stTransaction Is Nothing) Then
				DropSourceTempTable(scConnection, stTransaction)
			End If

		End Try

		' Throw an exception if we need to
		If (oException IsNot Nothing) Then
			Throw oException
		End If

		Return intDeleted

	End Function

	' Function to process the bulk merge
	Protected Shared Async Function ProcessMergeAsync( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal scMerge As SqlCommand, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task(Of Changes)

		' Read all of the changes that were made
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer
		Using drResults = Await scMerge.ExecuteReaderAsync()
			Try
				While Await drResults.ReadAsync()
					Select Case CType(drResults(0), String).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				End While
			Finally
				drResults.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	' Function to upload records to merge to the temp table
	Protected Shared Async Function UploadMergeRecordsToTempAsync( _
		ByVal atRecords() As DbSmsWebOrderSiteProduct, _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task

		' Load the staging table
		Using oBulkMerge = CreateBulkMergeTable()

			' Add each record to the table
			For Each oRecord In atRecords
				Dim drRow = oBulkMerge.NewRow()
				oRecord.SetRowMerge(drRow)
				oBulkMerge.Rows.Add(drRow)
			Next

			' Bulk copy the memory table to the temp table
			Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				oBulkCopy.DestinationTableName = "#Source"
				For Each oColumn As DataColumn In oBulkMerge.Columns
					oBulkCopy.ColumnMappings.Add( _
						New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName) _
					)
				Next
				Await oBulkCopy.WriteToServerAsync(oBulkMerge)
			End Using
		End Using

	End Function

	' Function to create the temp table
	Protected Shared Async Function CreateMergeSourceTempTableAsync( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task

		' Create the command to create the temp source table
		Dim strSql As String = "CREATE TABLE [#Source] ([WebOrderSiteProductID] UNIQUEIDENTIFIER, " & _
			"[WebOrderSiteID] UNIQUEIDENTIFIER, " & _
			"[ProductID] INT, " & _
			"[WebOrderSiteProductOrderQtyMinOverride] DECIMAL(29,9), " & _
			"[WebOrderSiteProductOrderQtyMaxOverride] DECIMAL(29,9), " & _
			"[WebOrderSiteProductOrderQtyStepOverride] DECIMAL(29,9), " & _
			"[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
			"[__MODIFIED__] BIT NOT NULL)"
		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using

	End Function

	' Function to create the delete source temp table
	Protected Shared Async Function CreateDeleteSourceTempTableAsync( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task

		' Create the command to create the temp source table
		Dim strSql As String = "CREATE TABLE [#Source] ([WebOrderSiteProductID] UNIQUEIDENTIFIER)"
		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using

	End Function

	' Function to drop the temp table
	Protected Shared Async Function DropSourceTempTableAsync( _
		ByVal scConnection As SqlConnection, _
		ByVal stTransaction As SqlTransaction _
	) As Task

		' Create the command to drop the temp source table
		Dim strSql As String = "DROP TABLE [#Source]"
		Using scDrop As New SqlCommand(strSql, scConnection, stTransaction)
			scDrop.CommandTimeout = SQLTIMEOUT
			Await scDrop.ExecuteNonQueryAsync()
		End Using

	End Function

#End Region

#Region "Async Loading Methods"

	' Load and return the single value from the command
	Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	' Load a single record from the command
	Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsWebOrderSiteProduct)
		Dim oReturn As DbSmsWebOrderSiteProduct = Nothing

		' Create the command
		Using drReader = Await scCommand.ExecuteReaderAsync()
			Try

				' Read the single row
				If Await drReader.ReadAsync() Then
					' Same rule as LoadFromCommand: only the first row is read, and no rows gives
					' Nothing.
					oReturn = New DbSmsWebOrderSiteProduct(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oReturn
	End Function

	' Load a list of records from the command
	Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsWebOrderSiteProduct))
		Dim oReturn As New List(Of DbSmsWebOrderSiteProduct)

		' Create the command
		Using drReader = Await scCommand.ExecuteReaderAsync()
			Try

				' Read each row
				While Await drReader.ReadAsync()
					oReturn.Add(New DbSmsWebOrderSiteProduct(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return oReturn
	End Function

#End Region

End Class
