Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DbSmsCompanyProductNote
	Implements INotifyPropertyChanged

#Region "Constants"
	''' <summary>
	''' SqlCommand.CommandTimeout is in seconds, so 30000 allows about 8 hours 20 minutes per
	''' command.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

	''' <summary>
	''' Must match the flag column in the #Source definition and in CreateBulkMergeTable. The
	''' merge updates only rows where this flag is 1.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region "Events"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Ordinals"
	''' <summary>
	''' Column positions are looked up by lower-cased name, so matching ignores case. A column
	''' that is absent gives -1. When a name appears twice, IndexOf returns the first one.
	''' </summary>
	Public NotInheritable Class Ordinals

		Public FieldCompanyProductNoteID As Integer

		Public FieldCompanyID As Integer

		Public FieldProductID As Integer

		Public FieldNote As Integer

		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)

			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower)
			Next intIndex

			' A Nothing prefix counts as empty. For example, with prefix "cpn_" this looks for
			' "cpn_companyproductnoteid".
			FieldCompanyProductNoteID = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower & "companyproductnoteid")
			FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower & "companyid")
			FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower & "productid")
			FieldNote = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower & "note")
		End Sub

	End Class

#End Region

#Region "Changes"
	Public Structure Changes

		Public Total As Integer

		Public Inserted As Integer

		Public Updated As Integer

		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is the sum of the three counts; for example, 2 inserted, 3 updated and 1
			' deleted give a Total of 6.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub

	End Structure
#End Region

#Region "Column names"
	''' <summary>
	''' Names of columns mapped to fields in the CompanyProductNote table.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly EscapedSelectFields() As String = {
					"[CompanyProductNoteID]",
					"[CompanyID]",
					"[ProductID]",
					"[Note]"}

	''' <summary>
	''' Declared length of fields in the CompanyProductNote table.
	''' </summary>
	''' <remarks>Null, if length in undefined.</remarks>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldLengths As Integer?() = {
					Nothing,
					18,
					18,
					200}

	''' <summary>
	''' Declared precision of fields in the CompanyProductNote table.
	''' </summary>
	''' <remarks>Null, if precision in undefined.</remarks>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldPrecisions As Integer?() = {
					Nothing,
					0,
					0,
					Nothing}

	''' <summary>
	''' Declared length of CompanyProductNote.CompanyID.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldLength_CompanyID As Integer = 18

	''' <summary>
	''' Declared precision of CompanyProductNote.CompanyID.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldPrecision_CompanyID As Integer = 0

	''' <summary>
	''' Declared length of CompanyProductNote.ProductID.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldLength_ProductID As Integer = 18

	''' <summary>
	''' Declared precision of CompanyProductNote.ProductID.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldPrecision_ProductID As Integer = 0

	''' <summary>
	''' Declared length of CompanyProductNote.Note.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Shared ReadOnly FieldLength_Note As Integer = 200

#End Region

#Region "Properties"
	Private m_gCompanyProductNoteID As Guid
	''' <summary>
	''' Primary key.
	''' Maps to CompanyProductNote.CompanyProductNoteID.
	''' </summary>
	''' <value>
	''' <para>Primary key.</para>
	''' </value>
	''' <returns>
	''' <para>Primary key.</para>
	''' </returns>
	''' <seealso cref="CompanyProductNote"/>
	Public Property CompanyProductNoteID() As Guid
		Get
			Return Me.m_gCompanyProductNoteID
		End Get
		Set(ByVal value As Guid)
			' Changing the ID does not set the dirty flag, so on its own it does not make Save
			' issue an update. The update's WHERE clause uses whatever ID is current.
			If Not Guid.Equals(Me.m_gCompanyProductNoteID, value) Then
				Me.m_gCompanyProductNoteID = value

				RaisePropertyChanged("CompanyProductNoteID")
			End If
		End Set
	End Property

	Private m_decCompanyID As Decimal?
	''' <summary>
	''' Maps to CompanyProductNote.CompanyID.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Property CompanyID() As Decimal?
		Get
			Return Me.m_decCompanyID
		End Get
		Set(ByVal value As Decimal?)
			' Object.Equals compares the boxed nullable values, with Nothing equal to Nothing.
			' Assigning the current value again neither marks the record dirty nor raises
			' PropertyChanged.
			If Not Object.Equals(Me.m_decCompanyID, value) Then
				Me.m_decCompanyID = value

				Me.m_blnIsDirty = True

				RaisePropertyChanged("CompanyID")
			End If
		End Set
	End Property

	Private m_decProductID As Decimal?
	''' <summary>
	''' Maps to CompanyProductNote.ProductID.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Property ProductID() As Decimal?
		Get
			Return Me.m_decProductID
		End Get
		Set(ByVal value As Decimal?)
			If Not Object.Equals(Me.m_decProductID, value) Then
				Me.m_decProductID = value

				Me.m_blnIsDirty = True

				RaisePropertyChanged("ProductID")
			End If
		End Set
	End Property

	Private m_strNote As String
	''' <summary>
	''' Maps to CompanyProductNote.Note.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Public Property Note() As String
		Get
			Return Me.m_strNote
		End Get
		Set(ByVal value As String)
			If Not Object.Equals(Me.m_strNote, value) Then
				Me.m_strNote = value

				Me.m_blnIsDirty = True

				RaisePropertyChanged("Note")
			End If
		End Set
	End Property

	Private m_blnIsNew As Boolean

	Private m_blnIsDirty As Boolean
#End Region

#Region "Object construction"
	''' <summary>
	''' A fresh Guid is assigned here, so new records never reach the database with an empty ID,
	''' and IsNew makes Save insert them.
	''' </summary>
	Public Sub New()
		Me.m_gCompanyProductNoteID = Guid.NewGuid
		Me.m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads by position, so it relies on CreateSelect returning the columns in this order: ID,
	''' CompanyID, ProductID, Note. The record starts neither new nor dirty, so Save does
	''' nothing until a property changes.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		Me.m_gCompanyProductNoteID = CType(drReader(0), Guid)
		Me.m_decCompanyID = If(Not drReader.IsDBNull(1), CDec(drReader(1)), CType(Nothing, Decimal?))
		Me.m_decProductID = If(Not drReader.IsDBNull(2), CDec(drReader(2)), CType(Nothing, Decimal?))
		Me.m_strNote = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
	End Sub

	''' <summary>
	''' A column missing from the reader (ordinal -1) leaves the field at its default; for the
	''' ID that is Guid.Empty.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldCompanyProductNoteID > -1 Then
			Me.m_gCompanyProductNoteID = CType(drReader(oOrdinals.FieldCompanyProductNoteID), Guid)
		End If
		If oOrdinals.FieldCompanyID > -1 Then
			Me.m_decCompanyID = If(Not drReader.IsDBNull(oOrdinals.FieldCompanyID), CDec(drReader(oOrdinals.FieldCompanyID)), CType(Nothing, Decimal?))
		End If
		If oOrdinals.FieldProductID > -1 Then
			Me.m_decProductID = If(Not drReader.IsDBNull(oOrdinals.FieldProductID), CDec(drReader(oOrdinals.FieldProductID)), CType(Nothing, Decimal?))
		End If
		If oOrdinals.FieldNote > -1 Then
			Me.m_strNote = CStr(If(drReader.IsDBNull(oOrdinals.FieldNote), Nothing, drReader(oOrdinals.FieldNote)))
		End If
	End Sub
#End Region

#Region "Instance management"
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' Sets the params of a SqlCommand to the field values in a record.
	''' </summary>
	''' <param name="scCommand">The SqlCommand to set.</param>
	''' <seealso cref="CreateInsert(SqlConnection, SqlTransaction)"/>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		' Parameter indexes follow the order of Parameters.Add in CreateInsert; a missing
		' value is sent as DBNull.
		scCommand.Parameters(0).Value = Me.m_gCompanyProductNoteID
		scCommand.Parameters(1).Value = If(Me.m_decCompanyID.HasValue, CType(Me.m_decCompanyID, Object), CType(DBNull.Value, Object))
		scCommand.Parameters(2).Value = If(Me.m_decProductID.HasValue, CType(Me.m_decProductID, Object), CType(DBNull.Value, Object))
		scCommand.Parameters(3).Value = If(Me.m_strNote Is Nothing, CType(DBNull.Value, Object), CType(Me.m_strNote, Object))
	End Sub

	''' <summary>
	''' Sets the params of a SqlCommand to the field values in a record.
	''' </summary>
	''' <param name="scCommand">The SqlCommand to set.</param>
	''' <seealso cref="CreateUpdate(SqlConnection, SqlTransaction)"/>
	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		' Index 0 is the ID used in the update's WHERE clause, following the order of
		' Parameters.Add in CreateUpdate.
		scCommand.Parameters(0).Value = Me.m_gCompanyProductNoteID
		scCommand.Parameters(1).Value = If(Me.m_decCompanyID.HasValue, CType(Me.m_decCompanyID, Object), CType(DBNull.Value, Object))
		scCommand.Parameters(2).Value = If(Me.m_decProductID.HasValue, CType(Me.m_decProductID, Object), CType(DBNull.Value, Object))
		scCommand.Parameters(3).Value = If(Me.m_strNote Is Nothing, CType(DBNull.Value, Object), CType(Me.m_strNote, Object))
	End Sub

	''' <summary>
	''' Sets the params of a SqlCommand to the field values in a record.
	''' </summary>
	''' <param name="scCommand">The SqlCommand to set.</param>
	''' <seealso cref="CreateDelete(SqlConnection, SqlTransaction)"/>
	Protected Sub SetParamsDelete(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_gCompanyProductNoteID
	End Sub

	''' <summary>
	''' Sets the params of a DataRow to the field values in a record.
	''' </summary>
	''' <param name="drRow">The DataRow to set.</param>
	Protected Sub SetRowMerge(drRow As DataRow)
		' Column indexes 0 to 4 follow the order in CreateBulkMergeTable. Index 4 is the
		' __MODIFIED__ flag that the MERGE update clause tests.
		drRow(0) = Me.m_gCompanyProductNoteID
		drRow(1) = If(Me.m_decCompanyID.HasValue, CType(Me.m_decCompanyID, Object), CType(DBNull.Value, Object))
		drRow(2) = If(Me.m_decProductID.HasValue, CType(Me.m_decProductID, Object), CType(DBNull.Value, Object))
		drRow(3) = If(Me.m_strNote Is Nothing, CType(DBNull.Value, Object), CType(Me.m_strNote, Object))
		drRow(4) = Me.m_blnIsDirty
	End Sub

	''' <summary>
	''' Sets the params of a DataRow to the field values in a record.
	''' </summary>
	''' <param name="drRow">The DataRow to set.</param>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow(0) = Me.m_gCompanyProductNoteID
	End Sub

	''' <summary>
	''' COUNT(*) is run over the whole table, with no conditions.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scCommand))
		End Using
	End Function


	''' <summary>
	''' Loads the entire <see cref="CompanyProductNote"/> table by executing the command returned by <see cref="CreateSelect(String(), SqlParameter(), String(), SqlConnection, SqlTransaction)"/>
	''' with a null conjunction.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	''' <seealso cref="CreateSelect(String(), SqlParameter(), String(), SqlConnection, SqlTransaction)"/>
	''' <seealso cref="CreateSelect(String(), SqlParameter(), String(), Integer, SqlConnection, SqlTransaction)"/>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyProductNote)
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			Return LoadFromCommandList(scCommand)

		End Using
	End Function

	''' <summary>
	''' Loads a record from the <see cref="CompanyProductNote"/> table identified by a primary key by executing the command returned
	''' by <see cref="CreateSelect(String(), SqlParameter(), String(), SqlConnection, SqlTransaction)"/> with a conjunction of 
	''' CompanyProductNote.CompanyProductNoteID = <em>gCompanyProductNoteID</em>.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	''' <seealso cref="CreateSelect(String(), SqlParameter(), String(), SqlConnection, SqlTransaction)"/>
	''' <seealso cref="CreateSelect(String(), SqlParameter(), String(), Integer, SqlConnection, SqlTransaction)"/>
	Public Shared Function LoadByID(gCompanyProductNoteID As Guid, scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCompanyProductNote
		Using scCommand As SqlCommand = CreateSelect({"[CompanyProductNoteID] = @CompanyProductNoteID"},
																			 {CreateParam("@CompanyProductNoteID", SqlDbType.UniqueIdentifier, gCompanyProductNoteID)},
																			 Nothing, scConnection, stTransaction)
			' Returns Nothing when no row has this ID. Only the first row is read.
			Return LoadFromCommand(scCommand)
		End Using
	End Function

	''' <summary>
	''' Inserts or updates the current record in the <see cref="CompanyProductNote"/> table depending on whether the object has been loaded
	''' from the database or is newly created by the executing the command returned by either <see cref="CreateInsert(SqlConnection, SqlTransaction)"/> or
	''' <see cref="CreateUpdate(SqlConnection, SqlTransaction)"/> respectively.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	''' <seealso cref="CreateInsert(SqlConnection, SqlTransaction)"/>
	''' <seealso cref="CreateUpdate(SqlConnection, SqlTransaction)"/>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		' A new record is inserted, a loaded and dirty record is updated, and anything else
		' does nothing. Flags are cleared only after ExecuteNonQuery returns, so if it throws,
		' a retry repeats the same statement.
		If Me.m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

				SetParamsInsert(scCommand)

				scCommand.ExecuteNonQuery()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False

			End Using
		ElseIf Me.m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

				SetParamsUpdate(scCommand)

				scCommand.ExecuteNonQuery()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False

			End Using
		End If
	End Sub

	''' <summary>
	''' Deletes the current record in the <see cref="CompanyProductNote"/> table by executing the command returned by <see cref="CreateDelete(SqlConnection, SqlTransaction)"/>.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	''' <seealso cref="CreateDelete(SqlConnection, SqlTransaction)"/>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		' A record never saved has no row to delete, so nothing is sent. The flags are not
		' changed afterwards.
		If Not Me.m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

				SetParamsDelete(scCommand)

				scCommand.ExecuteNonQuery()

			End Using
		End If
	End Sub

	''' <summary>
	''' Only new or dirty records are uploaded, and delete is off, so rows not in the list are
	''' kept. An empty list still creates and drops the temp table and returns all counts as
	''' zero.
	''' </summary>
	Public Shared Function Save(lstRecords As List(Of DbSmsCompanyProductNote), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Dim lstChanges As New LinkedList(Of DbSmsCompanyProductNote)

		For Each oObject As DbSmsCompanyProductNote In lstRecords
			If oObject.m_blnIsNew OrElse oObject.m_blnIsDirty Then
				lstChanges.AddLast(oObject)
			End If
		Next oObject

		Return BulkMerge(lstChanges.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Merges with delete enabled and no partition, so after a successful call the table holds
	''' exactly the IDs in lstRecords. Pass the whole list: any row left out is deleted.
	''' Unchanged records are still sent, with flag 0, so they are kept but not rewritten.
	''' </summary>
	Public Shared Function Sync(lstRecords As List(Of DbSmsCompanyProductNote), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Deletes by ID only. Records with no row in the table delete nothing. The return value is
	''' the number of table rows removed.
	''' </summary>
	Public Shared Function Delete(lstRecords As List(Of DbSmsCompanyProductNote), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	''' <summary>
	''' The steps must run in this order on one connection, because #Source is a temp table
	''' visible only to that connection's session: create the table, bulk copy into it, merge,
	''' then drop it. Only one bulk operation at a time can use #Source on a given connection.
	''' </summary>
	Protected Shared Function BulkMerge(atRecords() As DbSmsCompanyProductNote, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim cChanges As Changes
		Dim exError As Exception = Nothing

		' Create the temp table
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try
			' Upload the records to be saved to the temp table
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Run the merge
			Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				cChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)

			End Using
		Catch ex As Exception
			exError = ex
		Finally
			' If we encountered an error, rollback... drop the temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If exError IsNot Nothing Then
			Throw exError
		End If

		' Flags are cleared only after the merge succeeded, and for every record passed in.
		' For Save that means only the new or dirty records; for Sync it means all of them.
		For Each oObject As DbSmsCompanyProductNote In atRecords
			oObject.m_blnIsNew = False
			oObject.m_blnIsDirty = False
		Next oObject

		Return cChanges
	End Function

	''' <summary>
	''' The delete temp table holds only the ID column, so only the ID is uploaded. The cleanup
	''' rule matches BulkMerge: the drop is skipped on error inside a transaction.
	''' </summary>
	Protected Shared Function BulkDelete(atRecords() As DbSmsCompanyProductNote, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
		Dim intDeleted As Integer
		Dim exError As Exception = Nothing

		' Create the temp table
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			' Upload the records to be deleted to the temp table
			Using dtRecords As DataTable = CreateBulkDeleteTable()
				For Each oObject As DbSmsCompanyProductNote In atRecords
					Dim drRow As DataRow = dtRecords.NewRow

					oObject.SetRowDelete(drRow)
					dtRecords.Rows.Add(drRow)
				Next oObject

				Using sbcBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					sbcBulkCopy.DestinationTableName = "#Source"

					For Each dcColumn As DataColumn In dtRecords.Columns
						sbcBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next dcColumn

					sbcBulkCopy.WriteToServer(dtRecords)

				End Using
			End Using

			' Run the delete
			Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				intDeleted = scCommand.ExecuteNonQuery

			End Using
		Catch ex As Exception
			exError = ex
		Finally
			' If we encountered an error, rollback... drop the temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If exError IsNot Nothing Then
			Throw exError
		End If

		Return intDeleted
	End Function

	''' <summary>
	''' Each result row starts with the MERGE $action text: INSERT, UPDATE or DELETE. It is
	''' compared without regard to case.
	''' </summary>
	Protected Shared Function ProcessMerge(atRecords() As DbSmsCompanyProductNote, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drReader As SqlDataReader = scMerge.ExecuteReader
			Try
				While drReader.Read
					Select Case CStr(drReader(0)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsCompanyProductNote, scConnection As SqlConnection, stTransaction As SqlTransaction)
		Using dtRecords As DataTable = CreateBulkMergeTable()
			For Each oObject As DbSmsCompanyProductNote In atRecords
				Dim drRow As DataRow = dtRecords.NewRow

				oObject.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next oObject

			Using sbcBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				sbcBulkCopy.DestinationTableName = "#Source"

				For Each dcColumn As DataColumn In dtRecords.Columns
					sbcBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next dcColumn

				sbcBulkCopy.WriteToServer(dtRecords)

			End Using
		End Using
	End Sub

	''' <summary>
	''' __RecordIndex__ is filled by the server in upload order, starting at 0, and is left out
	''' of the DataTable. __MODIFIED__ is NOT NULL, so every uploaded row must carry the flag,
	''' which SetRowMerge always sets.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const SQL_CREATE As String = "CREATE TABLE [#Source] ([CompanyProductNoteID] UNIQUEIDENTIFIER, [CompanyID] DECIMAL(29,9), [ProductID] DECIMAL(29,9), [Note] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		Using scSource As New SqlCommand(SQL_CREATE, scConnection, stTransaction)

			scSource.CommandTimeout = SQLTIMEOUT

			scSource.ExecuteNonQuery()

		End Using
	End Sub

	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const SQL_CREATE As String = "CREATE TABLE [#Source] ([CompanyProductNoteID] UNIQUEIDENTIFIER)"

		Using scSource As New SqlCommand(SQL_CREATE, scConnection, stTransaction)

			scSource.CommandTimeout = SQLTIMEOUT

			scSource.ExecuteNonQuery()

		End Using
	End Sub

	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const SQL_DROP As String = "DROP TABLE [#Source]"

		Using scSource As New SqlCommand(SQL_DROP, scConnection, stTransaction)

			scSource.CommandTimeout = SQLTIMEOUT

			scSource.ExecuteNonQuery()

		End Using
	End Sub

	''' <summary>
	''' Bulk copy maps columns by name, so these names must match the #Source columns created in
	''' CreateMergeSourceTempTable.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Const TABLE As String = "CompanyProductNote"

		Dim dtTable As New DataTable(TABLE)

		dtTable.Columns.Add("CompanyProductNoteID", GetType(Guid))
		dtTable.Columns.Add("CompanyID", GetType(Decimal))
		dtTable.Columns.Add("ProductID", GetType(Decimal))
		dtTable.Columns.Add("Note", GetType(String))
		dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

		Return dtTable
	End Function

	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Const TABLE As String = "CompanyProductNote"

		Dim dtTable As New DataTable(TABLE)

		dtTable.Columns.Add("CompanyProductNoteID", GetType(Guid))

		Return dtTable
	End Function

	''' <summary>
	''' Returns the result of executing SqlCommand.ExecuteScalar on the provided command.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar
	End Function

	''' <summary>
	''' Returns a single instance of <see cref="CompanyProductNote"/>
	'''  by executing SqlCommand.ExecuteReader.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCompanyProductNote
		Dim oRecord As DbSmsCompanyProductNote = Nothing

		Using drData As SqlDataReader = scCommand.ExecuteReader
			Try
				If drData.Read Then
					oRecord = New DbSmsCompanyProductNote(drData)
				End If
			Finally
				drData.Close()
			End Try
		End Using

		Return oRecord
	End Function

	''' <summary>
	''' Returns a List of <see cref="CompanyProductNote"/> instances
	''' by executing SqlCommand.ExecuteReader.
	''' </summary>
	''' <seealso cref="CompanyProductNote"/>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCompanyProductNote)
		Dim lstRecords As New List(Of DbSmsCompanyProductNote)

		Using drData As SqlDataReader = scCommand.ExecuteReader
			Try
				While drData.Read
					lstRecords.Add(New DbSmsCompanyProductNote(drData))
				End While
			Finally
				drData.Close()
			End Try
		End Using

		Return lstRecords
	End Function
#End Region

#Region "Async"
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyProductNote))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			Return Await LoadFromCommandListAsync(scCommand)

		End Using
	End Function

	Public Shared Async Function LoadByIDAsync(gCompanyProductNoteID As Guid, scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyProductNote)
		Using scCommand As SqlCommand = CreateSelect({"[CompanyProductNoteID] = @CompanyProductNoteID"},
																			 {CreateParam("@CompanyProductNoteID", SqlDbType.UniqueIdentifier, gCompanyProductNoteID)},
																			 Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If Me.m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

				SetParamsInsert(scCommand)

				Await scCommand.ExecuteNonQueryAsync()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False

			End Using
		ElseIf Me.m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

				SetParamsUpdate(scCommand)

				Await scCommand.ExecuteNonQueryAsync()

				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False

			End Using
		End If
	End Function

	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If Not Me.m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

				SetParamsDelete(scCommand)

				Await scCommand.ExecuteNonQueryAsync()

			End Using
		End If
	End Function

	Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCompanyProductNote), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim lstChanges As New LinkedList(Of DbSmsCompanyProductNote)

		For Each oObject As DbSmsCompanyProductNote In lstRecords
			If oObject.m_blnIsNew OrElse oObject.m_blnIsDirty Then
				lstChanges.AddLast(oObject)
			End If
		Next oObject

		Return Await BulkMergeAsync(lstChanges.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCompanyProductNote), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCompanyProductNote), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsCompanyProductNote, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim exError As Exception = Nothing
		Dim cChanges As Changes

		' Create the temp table
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			' Upload the records to be saved to the temp table
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			' Run the merge
			Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				cChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)

			End Using
		Catch ex As Exception
			exError = ex
		Finally
			' If we encountered an error, rollback... drop the temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				' Visual Basic does not allow Await inside a Finally block, so the drop runs
				' synchronously here.
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If exError IsNot Nothing Then
			Throw exError
		End If

		For Each oObject As DbSmsCompanyProductNote In atRecords
			oObject.m_blnIsNew = False
			oObject.m_blnIsDirty = False
		Next oObject

		Return cChanges
	End Function

	Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsCompanyProductNote, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
		Dim exError As Exception = Nothing
		Dim intDeleted As Integer

		' Create the temp table
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			' Upload the records to be deleted to the temp table
			Using dtRecords As DataTable = CreateBulkDeleteTable()
				For Each oObject As DbSmsCompanyProductNote In atRecords
					Dim drRow As DataRow = dtRecords.NewRow

					oObject.SetRowDelete(drRow)
					dtRecords.Rows.Add(drRow)
				Next oObject

				Using sbcBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					sbcBulkCopy.DestinationTableName = "#Source"

					For Each dcColumn As DataColumn In dtRecords.Columns
						sbcBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next dcColumn

					Await sbcBulkCopy.WriteToServerAsync(dtRecords)

				End Using
			End Using

			' Run the delete
			Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				intDeleted = Await scCommand.ExecuteNonQueryAsync

			End Using
		Catch ex As Exception
			exError = ex
		Finally
			' If we encountered an error, rollback... drop the temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If exError IsNot Nothing Then
			Throw exError
		End If

		Return intDeleted
	End Function

	Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsCompanyProductNote, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync
			Try
				While Await drReader.ReadAsync
					Select Case CStr(drReader(0)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsCompanyProductNote, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Using dtRecords As DataTable = CreateBulkMergeTable()
			For Each oObject As DbSmsCompanyProductNote In atRecords
				Dim drRow As DataRow = dtRecords.NewRow

				oObject.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next oObject

			Using sbcBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				sbcBulkCopy.DestinationTableName = "#Source"

				For Each dcColumn As DataColumn In dtRecords.Columns
					sbcBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next dcColumn

				Await sbcBulkCopy.WriteToServerAsync(dtRecords)

			End Using
		End Using
	End Function

	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const SQL_CREATE As String = "CREATE TABLE [#Source] ([CompanyProductNoteID] UNIQUEIDENTIFIER, [CompanyID] DECIMAL(29,9), [ProductID] DECIMAL(29,9), [Note] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		Using scSource As New SqlCommand(SQL_CREATE, scConnection, stTransaction)

			scSource.CommandTimeout = SQLTIMEOUT

			Await scSource.ExecuteNonQueryAsync()

		End Using
	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const SQL_CREATE As String = "CREATE TABLE [#Source] ([CompanyProductNoteID] UNIQUEIDENTIFIER)"

		Using scSource As New SqlCommand(SQL_CREATE, scConnection, stTransaction)

			scSource.CommandTimeout = SQLTIMEOUT

			Await scSource.ExecuteNonQueryAsync()

		End Using
	End Function

	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const SQL_DROP As String = "DROP TABLE [#Source]"

		Using scSource As New SqlCommand(SQL_DROP, scConnection, stTransaction)

			scSource.CommandTimeout = SQLTIMEOUT

			Await scSource.ExecuteNonQueryAsync()

		End Using
	End Function

	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync
	End Function

	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCompanyProductNote)
		Dim oRecord As DbSmsCompanyProductNote = Nothing

		Using drData As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				If Await drData.ReadAsync Then
					oRecord = New DbSmsCompanyProductNote(drData)
				End If
			Finally
				drData.Close()
			End Try
		End Using

		Return oRecord
	End Function

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanyProductNote))
		Dim lstRecords As New List(Of DbSmsCompanyProductNote)

		Using drData As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				While Await drData.ReadAsync
					lstRecords.Add(New DbSmsCompanyProductNote(drData))
				End While
			Finally
				drData.Close()
			End Try
		End Using

		Return lstRecords
	End Function
#End Region

#Region "SQL"

	''' <summary>
	''' Char, VarChar and Text are replaced by NChar, NVarChar and NText. Every other type
	''' passes through unchanged.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Select Case sdtType
			Case SqlDbType.Char : sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text : sdtType = SqlDbType.NText
		End Select

		Return New SqlParameter(strName, sdtType) With {
					.Value = objValue
				}
	End Function

	''' <summary>
	''' Creates a SqlCommand to return a count of records in the <see cref="CompanyProductNote"/> table
	''' configured with a specified connection and transaction.
	''' </summary>
	''' <param name="astrWhere">An array of strings, each of which represents a condition in a SQL WHERE clause.</param>
	''' <param name="aspParams">An array of SqlParameters to be added to the command.</param>
	''' <param name="scConnection">SqlConnection to be associated with the command.</param>
	''' <param name="stTransaction">SqlTransaction to be associated with the command.</param>
	''' <seealso cref="CompanyProductNote"/>
	Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim sbSQL As String

		sbSQL = "SELECT COUNT(*)" & vbCrLf &
						"FROM [CompanyProductNote]"

		' Each condition is wrapped in parentheses and joined with AND. For example, {"a = 1",
		' "b = 2"} gives WHERE (a = 1) AND (b = 2). Conditions are inserted as raw SQL, so
		' values belong in aspParams.
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			sbSQL += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		Dim _cmd As New SqlCommand(sbSQL, scConnection, stTransaction)

		_cmd.CommandTimeout = SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			_cmd.Parameters.AddRange(aspParams)
		End If

		Return _cmd
	End Function

	''' <summary>
	''' Creates a SqlCommand to select records from the <see cref="CompanyProductNote"/> table
	''' configured with a specified connection and transaction.
	''' </summary>
	''' <param name="astrWhere">An array of strings, each of which represents a condition in a SQL WHERE clause.</param>
	''' <param name="aspParams">An array of SqlParameters to be added to the command.</param>
	''' <param name="astrSort">An array of fields, to be compiled into an SQL ORDER BY clause.</param>
	''' <param name="scConnection">SqlConnection to be associated with the command.</param>
	''' <param name="stTransaction">SqlTransaction to be associated with the command.</param>
	''' <seealso cref="CompanyProductNote"/>
	''' <seealso cref="LoadByID(Guid, SqlConnection, SqlTransaction)"/>
	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Creates a SqlCommand to select records from the <see cref="CompanyProductNote"/> table
	''' configured with a specified connection and transaction.
	''' </summary>
	''' <param name="astrWhere">An array of strings, each of which represents a condition in a SQL WHERE clause.</param>
	''' <param name="aspParams">An array of SqlParameters to be added to the command.</param>
	''' <param name="astrSort">An array of fields, to be compiled into an SQL ORDER BY clause.</param>
	''' <param name="intLimit">The maximum number of records to be returned.</param>
	''' <param name="scConnection">SqlConnection to be associated with the command.</param>
	''' <param name="stTransaction">SqlTransaction to be associated with the command.</param>
	''' <seealso cref="CompanyProductNote"/>
	''' <seealso cref="LoadByID(Guid, SqlConnection, SqlTransaction)"/>
	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim sbSQL As String

		' A negative limit means no TOP clause. A limit of 0 gives TOP (0), which returns no
		' rows, and 5 gives TOP (5).
		If intLimit < 0 Then
			sbSQL = "SELECT "
		Else
			sbSQL = "SELECT TOP (" & CStr(intLimit) & ") "
		End If

		' This column order is what the positional constructor reads.
		sbSQL += "[CompanyProductNoteID], [CompanyID], [ProductID], [Note]" & vbCrLf &
						"FROM [CompanyProductNote]"

		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			sbSQL += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		' Sort entries are inserted as raw SQL and joined with commas.
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			sbSQL += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim _cmd As New SqlCommand(sbSQL, scConnection, stTransaction)

		_cmd.CommandTimeout = SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			_cmd.Parameters.AddRange(aspParams)
		End If

		Return _cmd
	End Function

	''' <summary>
	''' Creates a SqlCommand to insert the current record to the <see cref="CompanyProductNote"/> table
	''' configured with a specified connection and transaction.
	''' </summary>
	''' <param name="scConnection">SqlConnection to be associated with the command.</param>
	''' <param name="stTransaction">SqlTransaction to be associated with the command.</param>
	''' <seealso cref="CompanyProductNote"/>
	Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const SQL_INSERT As String = "INSERT INTO [CompanyProductNote] ([CompanyProductNoteID], [CompanyID], [ProductID], [Note])" & vbCrLf &
																 "VALUES (@CompanyProductNoteID, @CompanyID, @ProductID, @Note)"

		Dim _cmd As New SqlCommand(SQL_INSERT, scConnection, stTransaction) With {
					.CommandTimeout = SQLTIMEOUT
				}

		' The order of Parameters.Add sets the indexes that SetParamsInsert writes to.
		_cmd.Parameters.Add("@CompanyProductNoteID", SqlDbType.UniqueIdentifier)
		_cmd.Parameters.Add("@CompanyID", SqlDbType.Decimal)
		_cmd.Parameters.Add("@ProductID", SqlDbType.Decimal)
		_cmd.Parameters.Add("@Note", SqlDbType.NVarChar)

		Return _cmd
	End Function

	''' <summary>
	''' Creates a SqlCommand to update the current record in the <see cref="CompanyProductNote"/> table
	''' configured with a specified connection and transaction.
	''' </summary>
	''' <param name="scConnection">SqlConnection to be associated with the command.</param>
	''' <param name="stTransaction">SqlTransaction to be associated with the command.</param>
	''' <seealso cref="CompanyProductNote"/>
	Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const SQL_UPDATE As String = "UPDATE [CompanyProductNote]" & vbCrLf &
																		"SET [CompanyID] = @CompanyID, [ProductID] = @ProductID, [Note] = @Note" & vbCrLf &
																		"WHERE ([CompanyProductNoteID] = @CompanyProductNoteID)"

		Dim _cmd As New SqlCommand(SQL_UPDATE, scConnection, stTransaction) With {
					.CommandTimeout = SQLTIMEOUT
				}

		_cmd.Parameters.Add("@CompanyProductNoteID", SqlDbType.UniqueIdentifier)
		_cmd.Parameters.Add("@CompanyID", SqlDbType.Decimal)
		_cmd.Parameters.Add("@ProductID", SqlDbType.Decimal)
		_cmd.Parameters.Add("@Note", SqlDbType.NVarChar)

		Return _cmd
	End Function

	''' <summary>
	''' Creates a SqlCommand to delete the current record in the <see cref="CompanyProductNote"/> table
	''' configured with a specified connection and transaction.
	''' </summary>
	''' <param name="scConnection">SqlConnection to be associated with the command.</param>
	''' <param name="stTransaction">SqlTransaction to be associated with the command.</param>
	''' <seealso cref="CompanyProductNote"/>
	Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const SQL_DELETE As String = "DELETE FROM [CompanyProductNote]" & vbCrLf &
																		"WHERE [CompanyProductNoteID] = @CompanyProductNoteID"

		Dim _cmd As New SqlCommand(SQL_DELETE, scConnection, stTransaction) With {
					.CommandTimeout = SQLTIMEOUT
				}

		_cmd.Parameters.Add("@CompanyProductNoteID", SqlDbType.UniqueIdentifier)

		Return _cmd
	End Function

	''' <summary>
	''' Builds one MERGE that makes the table match #Source. Rows match when the IDs are equal,
	''' or when both IDs are NULL. Each affected row adds one result row holding the action and
	''' the source __RecordIndex__. Insert, update and delete clauses are each added only when
	''' their flag is set.
	''' </summary>
	Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const TABLE As String = "CompanyProductNote"

		Dim sbSQL As String

		sbSQL = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
						"MERGE INTO [" & TABLE & "] AS d" & vbCrLf &
						"USING [#Source] AS s" & vbCrLf &
						"ON (((d.[CompanyProductNoteID] IS NOT NULL AND s.[CompanyProductNoteID] IS NOT NULL AND d.[CompanyProductNoteID] = s.[CompanyProductNoteID]) OR (d.[CompanyProductNoteID] IS NULL AND s.[CompanyProductNoteID] IS NULL)))" & vbCrLf

		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			sbSQL += "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf
		End If

		If blnInsert Then
			sbSQL += "WHEN NOT MATCHED BY TARGET" & vbCrLf
			sbSQL += "    THEN INSERT ([CompanyProductNoteID], [CompanyID], [ProductID], [Note])" & vbCrLf
			sbSQL += "    VALUES (s.[CompanyProductNoteID], s.[CompanyID], s.[ProductID], s.[Note])" & vbCrLf
		End If

		' With no partition fields, every table row missing from #Source is deleted. For
		' example, if the table holds 10 rows and Sync is given 7 of them, 3 rows are deleted.
		If blnDelete Then
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				' The partition condition refers to parameters named "@" plus the field name,
				' so the caller has to add those parameters to the returned command.
				' CreateBulkMerge adds none itself.
				sbSQL += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
			Else
				sbSQL += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
			End If

			sbSQL += "    THEN DELETE" & vbCrLf
		End If

		' Only matched rows whose __MODIFIED__ flag is 1 are updated. Matched rows with flag 0
		' are left as they are, produce no output row and are not counted.
		If blnUpdate Then
			sbSQL += "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
			sbSQL += "    THEN UPDATE SET d.[CompanyID] = s.[CompanyID], d.[ProductID] = s.[ProductID], d.[Note] = s.[Note]" & vbCrLf
		End If

		sbSQL += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
		sbSQL += "SELECT * FROM @Output"

		Return New SqlCommand(sbSQL, scConnection, stTransaction) With {
					.CommandTimeout = SQLTIMEOUT
				}
	End Function

	Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const TABLE As String = "CompanyProductNote"

		Dim sbSQL As String

		' Uses the same match rule as the merge: equal IDs, or both NULL. Each matching table
		' row is deleted.
		sbSQL = "DELETE d" & vbCrLf &
						"FROM [" & TABLE & "] d" & vbCrLf &
						"INNER JOIN [#Source] s ON (((d.[CompanyProductNoteID] IS NOT NULL AND s.[CompanyProductNoteID] IS NOT NULL AND d.[CompanyProductNoteID] = s.[CompanyProductNoteID]) OR (d.[CompanyProductNoteID] IS NULL AND s.[CompanyProductNoteID] IS NULL)))"

		Return New SqlCommand(sbSQL, scConnection, stTransaction) With {
					.CommandTimeout = SQLTIMEOUT
				}
	End Function

	''' <summary>
	''' Wraps the name in brackets and doubles any closing bracket inside it. For example, a]b
	''' becomes [a]]b].
	''' </summary>
	Protected Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function
#End Region

End Class
