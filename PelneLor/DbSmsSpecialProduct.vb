' Maps rows of the SpecialsProducts table onto objects that track whether they are new or have a
' changed price. Each row is keyed by SpecialID and ProductID and carries a SpecialPrice. A single
' record goes through a parameterized INSERT, UPDATE or DELETE chosen by those flags. A list is
' bulk-copied into a session temp table named #Source, then merged or joined for deletion against
' the real table in one statement, and the temp table is dropped. Because that temp table name is
' fixed, two bulk operations cannot overlap on one connection, and most public operations have an
' Async counterpart that repeats the same steps with awaited calls.
Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class DbSmsSpecialProduct
	Implements INotifyPropertyChanged

#Region "Constants"

	''' <summary>
	''' Applied as CommandTimeout to each SqlCommand built here, a property counted in seconds.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

	''' <summary>
	''' Name of the extra bit column in the merge upload and temp table; the MERGE updates a matched
	''' row only when this column is 1.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region "Ordinals class"

	''' <summary>
	''' Holds the positions of the three columns in an arbitrary reader, found by name, so a query
	''' with other or reordered columns can still be read through the public two-argument
	''' constructor.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldSpecialID As Int32
		Public FieldProductID As Int32
		Public FieldSpecialPrice As Int32
		''' <summary>
		''' Column names are lowercased before lookup and the prefix is put in front of each wanted
		''' name, so with prefix "sp" the ID is looked up as "spspecialid"; an absent name gives -1.
		''' </summary>
		Public Sub New(ByVal drReader As SqlClient.SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For I As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(I).ToLower)
			Next
			Me.FieldSpecialID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialid"))
			Me.FieldProductID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productid"))
			Me.FieldSpecialPrice = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialprice"))
		End Sub
	End Class

#End Region

#Region "Change Statistics structure"

	''' <summary>
	''' Counts from one bulk merge; Total is the sum, so 2 inserts, 3 updates and 1 delete give
	''' Total 6.
	''' </summary>
	Public Structure Changes
		Public Total As Int32
		Public Inserted As Int32
		Public Updated As Int32
		Public Deleted As Int32
		Public Sub New(ByVal intInserted As Int32, ByVal intUpdated As Int32, ByVal intDeleted As Int32)
			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted
		End Sub
	End Structure

#End Region

#Region "Members"

	''' <summary>
	''' Bracketed column names in the order of reader positions 0, 1 and 2; the two arrays below
	''' follow that order and hold no length or precision for any column.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[SpecialID]", "[ProductID]", "[SpecialPrice]"}
	Public Shared ReadOnly FieldLengths As Integer?() = New Integer?() {Nothing, Nothing, Nothing}
	Public Shared ReadOnly FieldPrecisions As Integer?() = New Integer?() {Nothing, Nothing, Nothing}
	Private m_intSpecialID As Int32
	Private m_intProductID As Int32
	Private m_decSpecialPrice As Decimal
	''' <summary>
	''' True only for objects made by the parameterless constructor, until a save succeeds; it makes
	''' Save insert instead of update.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set only by the SpecialPrice setter and cleared by a successful save; it decides whether
	''' Save issues an UPDATE and is uploaded as the merge flag.
	''' </summary>
	Private m_blnIsDirty As Boolean

#End Region

#Region "Constructors"

	''' <summary>
	''' A new object has both keys and the price at 0 until they are set, and Save will insert it.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Me.m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads fixed positions 0, 1 and 2, so it relies on queries selecting SpecialID, ProductID and
	''' SpecialPrice in that order, as CreateSelect and LoadAllActive do. Both flags stay False, so
	''' the result counts as a saved, unchanged row. A DBNull in any column makes the CType cast
	''' throw.
	''' </summary>
	Protected Sub New(ByVal drReader As SqlClient.SqlDataReader)
		Me.m_intSpecialID = CType(drReader(0), Int32)
		Me.m_intProductID = CType(drReader(1), Int32)
		Me.m_decSpecialPrice = CType(drReader(2), Decimal)
	End Sub

	''' <summary>
	''' Each field is read only when its ordinal was found, so a missing column leaves that field at
	''' 0.
	''' </summary>
	Public Sub New(ByVal drReader As SqlClient.SqlDataReader, ByVal oOrdinals As Ordinals)
		If oOrdinals.FieldSpecialID > -1 Then Me.m_intSpecialID = CType(drReader(oOrdinals.FieldSpecialID), Int32)
		If oOrdinals.FieldProductID > -1 Then Me.m_intProductID = CType(drReader(oOrdinals.FieldProductID), Int32)
		If oOrdinals.FieldSpecialPrice > -1 Then Me.m_decSpecialPrice = CType(drReader(oOrdinals.FieldSpecialPrice), Decimal)
	End Sub

#End Region

#Region "Event Handlers"

	Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Event Raisers"

	''' <summary>
	''' Called by each setter only after the stored value has actually changed.
	''' </summary>
	Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

#End Region

#Region "Properties"

	Public Property SpecialID() As Int32
		Get
			Return Me.m_intSpecialID
		End Get
		Set(ByVal value As Int32)
			' Object.Equals compares the boxed values, so assigning the current ID raises no
			' event.
			If Object.Equals(Me.m_intSpecialID, value) Then Exit Property
			Me.m_intSpecialID = value
			Me.RaisePropertyChanged("SpecialID")
		End Set
	End Property

	Public Property ProductID() As Int32
		Get
			Return Me.m_intProductID
		End Get
		Set(ByVal value As Int32)
			If Object.Equals(Me.m_intProductID, value) Then Exit Property
			Me.m_intProductID = value
			Me.RaisePropertyChanged("ProductID")
		End Set
	End Property

	Public Property SpecialPrice() As Decimal
		Get
			Return Me.m_decSpecialPrice
		End Get
		Set(ByVal value As Decimal)
			' Decimal equality ignores scale, so setting 1.50 over a stored 1.5 counts as no
			' change and leaves the dirty flag alone.
			If Object.Equals(Me.m_decSpecialPrice, value) Then Exit Property
			Me.m_decSpecialPrice = value
			' Only this setter marks the record dirty. The UPDATE and the merge change only
			' SpecialPrice, with the two IDs used to find the row.
			Me.m_blnIsDirty = True
			Me.RaisePropertyChanged("SpecialPrice")
		End Set
	End Property

#End Region

#Region "Factory"

	''' <summary>
	''' Counts every row of the table, with no filter.
	''' </summary>
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scCommand))
		End Using
	End Function

	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsSpecialProduct)
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	''' <summary>
	''' Returns Nothing when no row has both IDs; otherwise it returns the first row read, with both
	''' keys passed as Int parameters.
	''' </summary>
	Public Shared Function LoadByID(ByVal intSpecialID As Int32, ByVal intProductID As Int32, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsSpecialProduct
		Using scCommand As SqlCommand = CreateSelect(New String() {"[SpecialID] = @SpecialID", "[ProductID] = @ProductID"}, New SqlParameter() {CreateParam("@SpecialID", SqlDbType.Int, intSpecialID), CreateParam("@ProductID", SqlDbType.Int, intProductID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using
	End Function

#End Region

#Region "Operations - Save"

	''' <summary>
	''' A new record is inserted, and a saved one is updated only if its price changed; a saved,
	''' unchanged record sends nothing. Flags are cleared only after ExecuteNonQuery returns, so a
	''' failing command leaves them as they were and a later Save runs the same statement.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If Me.m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				scCommand.ExecuteNonQuery()
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using
		ElseIf Me.m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				Me.SetParamsUpdate(scCommand)
				scCommand.ExecuteNonQuery()
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using
		End If
	End Sub

	''' <summary>
	''' Skipped for a record that was never saved. The flags are not touched afterwards.
	''' </summary>
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If Me.m_blnIsNew = False Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub

#End Region

#Region "Operations - Bulk Save"

	''' <summary>
	''' Only new or dirty records are uploaded and deletion is off, so table rows absent from the
	''' list stay. A new record whose keys already exist and whose dirty flag is False matches and
	''' is left unchanged, since the update branch needs the flag.
	''' </summary>
	Public Shared Function Save(ByVal lstRecords As List(Of DbSmsSpecialProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
		Dim lstChangedRecords As New LinkedList(Of DbSmsSpecialProduct)
		For Each oRecord As DbSmsSpecialProduct In lstRecords
			If (oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty) Then lstChangedRecords.AddLast(oRecord)
		Next
		Return BulkMerge(lstChangedRecords.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Uploads every record with deletion on, so after a successful call the table holds the listed
	''' keys and no others; an empty list deletes every row of the table. Clean records that already
	''' exist are matched but not updated.
	''' </summary>
	Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsSpecialProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
		Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Returns the number of table rows removed, which is lower than the list size when some keys
	''' are not in the table. The objects' flags are not changed.
	''' </summary>
	Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsSpecialProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
	End Function

#End Region

#Region "Operations - Bulk Operations"

	''' <summary>
	''' Runs create #Source, bulk-copy the records, execute the MERGE and count its output, then
	''' drop the temp table.
	''' </summary>
	Protected Shared Function BulkMerge(ByVal atRecords As DbSmsSpecialProduct(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
		Dim ex As Exception = Nothing
		Dim cht As Changes
		' Creation happens before the Try, so a failure here skips the drop and propagates
		' directly.
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				cht = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch exErr As Exception
			ex = exErr
		Finally
			' The table is dropped on success or when no transaction is in use. After a failure
			' inside a transaction it is left in place, since its creation belongs to that
			' transaction and a rollback removes it.
			If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try
		' The held merge failure is rethrown only after the Finally has run, and before any flag
		' is cleared.
		If ex IsNot Nothing Then Throw ex
		' Every uploaded record is treated as saved, including clean ones in a Sync, so IsNew and
		' IsDirty end False for all of them.
		For Each tRecord As DbSmsSpecialProduct In atRecords
			tRecord.m_blnIsNew = False
			tRecord.m_blnIsDirty = False
		Next
		Return cht
	End Function

	''' <summary>
	''' Same create, upload, run and drop sequence as BulkMerge, with a two-column key table and a
	''' joined DELETE in place of the MERGE.
	''' </summary>
	Protected Shared Function BulkDelete(ByVal atRecords As DbSmsSpecialProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
		Dim ex As Exception = Nothing
		Dim intCount As Integer
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			Using dtRecords As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each tRecord As DbSmsSpecialProduct In atRecords
					drRow = dtRecords.NewRow
					tRecord.SetRowDelete(drRow)
					dtRecords.Rows.Add(drRow)
				Next
				' Columns are mapped by name, so the DataTable column names must equal those of
				' the temp table.
				Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					sbc.DestinationTableName = "#Source"
					For Each drColumn As DataColumn In dtRecords.Columns
						sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
					Next
					sbc.WriteToServer(dtRecords)
				End Using
			End Using
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' ExecuteNonQuery gives the number of table rows deleted; a key listed twice still
				' removes its row once.
				intCount = scDelete.ExecuteNonQuery()
			End Using
		Catch exErr As Exception
			ex = exErr
		Finally
			If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try
		If ex IsNot Nothing Then Throw ex
		Return intCount
	End Function

	''' <summary>
	''' Counts the MERGE output rows by the action text in column 0, compared in lowercase, so each
	''' inserted, updated or deleted table row adds one to its counter. For example, output rows
	''' INSERT, UPDATE, INSERT give Changes(2, 1, 0).
	''' </summary>
	Protected Shared Function ProcessMerge(ByVal atRecords As DbSmsSpecialProduct(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
		Const intOrdAction As Integer = 0
		Dim intInserted As Integer = 0
		Dim intUpdated As Integer = 0
		Dim intDeleted As Integer = 0
		Using drChanges As SqlDataReader = scMerge.ExecuteReader
			Try
				While drChanges.Read()
					Select Case CStr(drChanges(intOrdAction)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While
			Finally
				drChanges.Close()
			End Try
		End Using
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

#End Region

#Region "Operations - Uploading to Temp Table"

	''' <summary>
	''' Fills a DataTable in array order and copies it into #Source. The identity column is not
	''' mapped, so the server generates its values.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsSpecialProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim drRow As DataRow
		Using dtRecords As DataTable = CreateBulkMergeTable()
			For Each tRecord As DbSmsSpecialProduct In atRecords
				drRow = dtRecords.NewRow
				tRecord.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next
			Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				sbc.DestinationTableName = "#Source"
				For Each drColumn As DataColumn In dtRecords.Columns
					sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
				Next
				sbc.WriteToServer(dtRecords)
			End Using
		End Using
	End Sub

#End Region

#Region "Operations - Temp Table Management"

	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		' [__RecordIndex__] is absent from the upload, so the server numbers rows from 0 upward,
		' and the MERGE returns that number per changed row. [__MODIFIED__] is NOT NULL, which
		' SetRowMerge satisfies by always writing the dirty flag. SMALLMONEY keeps four decimal
		' places, so a price with more digits loses them in the copy.
		Const SQL_TEMP_TABLE As String = "CREATE TABLE [#Source] ([SpecialID] INT, [ProductID] INT, [SpecialPrice] SMALLMONEY, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(SQL_TEMP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		' Holds only the two key columns that the joined DELETE matches on.
		Const SQL_TEMP_TABLE As String = "CREATE TABLE [#Source] ([SpecialID] INT, [ProductID] INT)"
		Using scCommand As New SqlCommand(SQL_TEMP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Fails if #Source does not exist on this connection; both bulk paths reach it only after the
	''' table was created.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Const SQL_TEMP_TABLE As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(SQL_TEMP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

#End Region

#Region "Operations - DataTable Creation"

	''' <summary>
	''' Column names must match the temp table for the by-name bulk copy mappings, and the order
	''' must match the indexes 0 to 3 that SetRowMerge writes.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtRecords As New DataTable("SpecialsProducts")
		dtRecords.Columns.Add("SpecialID", GetType(Int32))
		dtRecords.Columns.Add("ProductID", GetType(Int32))
		dtRecords.Columns.Add("SpecialPrice", GetType(Decimal))
		dtRecords.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		Return dtRecords
	End Function

	''' <summary>
	''' Key-only shape filled by SetRowDelete at indexes 0 and 1.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtRecords As New DataTable("SpecialsProducts")
		dtRecords.Columns.Add("SpecialID", GetType(Int32))
		dtRecords.Columns.Add("ProductID", GetType(Int32))
		Return dtRecords
	End Function

#End Region

#Region "Operations - Loaders"

	''' <summary>
	''' Returns the first column of the first row; a COUNT(*) query always yields one value, which
	''' GetCount converts with CInt.
	''' </summary>
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar
	End Function

	''' <summary>
	''' Only the first row becomes an object; further rows are ignored, and no rows gives Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsSpecialProduct
		Dim oRecord As DbSmsSpecialProduct = Nothing
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					oRecord = New DbSmsSpecialProduct(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oRecord
	End Function

	''' <summary>
	''' Returns an empty list, not Nothing, when the query matches no rows.
	''' </summary>
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsSpecialProduct)
		Dim colRecords As New List(Of DbSmsSpecialProduct)()
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				Do While drReader.Read()
					colRecords.Add(New DbSmsSpecialProduct(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return colRecords
	End Function

#End Region

#Region "Operations - Parameter Setters"

	Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_intSpecialID
		scCommand.Parameters(1).Value = Me.m_intProductID
		scCommand.Parameters(2).Value = Me.m_decSpecialPrice
	End Sub

	''' <summary>
	''' Positions follow the order in which CreateUpdate adds its parameters, not the order they
	''' appear in its SQL text.
	''' </summary>
	Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_intSpecialID
		scCommand.Parameters(1).Value = Me.m_intProductID
		scCommand.Parameters(2).Value = Me.m_decSpecialPrice
	End Sub

	Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_intSpecialID
		scCommand.Parameters(1).Value = Me.m_intProductID
	End Sub

	''' <summary>
	''' Writes the dirty flag as column 3. A new record normally carries False here, which does not
	''' stop it from taking the insert branch.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow) ' Contains the __MODIFIED__ column
		drRow(0) = Me.m_intSpecialID
		drRow(1) = Me.m_intProductID
		drRow(2) = Me.m_decSpecialPrice
		drRow(3) = Me.m_blnIsDirty
	End Sub

	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow(0) = Me.m_intSpecialID
		drRow(1) = Me.m_intProductID
	End Sub

#End Region

#Region "Operations - Query Builders"

	''' <summary>
	''' Non-Unicode text types are swapped for their Unicode forms, and any other type, such as Int,
	''' is kept. The value is attached unchanged.
	''' </summary>
	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
		Select Case sdtType
			Case SqlDbType.Char : sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text : sdtType = SqlDbType.NText
		End Select
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each WHERE fragment is wrapped in parentheses and joined with AND, so {"a = 1", "b = 2"}
	''' becomes WHERE (a = 1) AND (b = 2) over two lines. Fragments are inserted as raw SQL text,
	''' and values travel in aspParams.
	''' </summary>
	Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT COUNT(*)" & ControlChars.NewLine & "FROM [SpecialsProducts]"
		If (Not (astrWhere) Is Nothing) AndAlso (astrWhere.Length > 0) Then strSQL &= ControlChars.NewLine & "WHERE (" & (String.Join(")" & ControlChars.NewLine & "AND (", astrWhere)) & ")"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If (Not (aspParams) Is Nothing) AndAlso (aspParams.Length > 0) Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

	''' <summary>
	''' A limit of -1 means no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, (-1), scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String
		' Any negative limit omits TOP; 0 yields TOP (0), which returns no rows, and 5 yields
		' SELECT TOP (5).
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			strSQL = "SELECT TOP (" & CStr(intLimit) & ") "
		End If
		strSQL &= "[SpecialID], [ProductID], [SpecialPrice]" & ControlChars.NewLine & "FROM [SpecialsProducts]"
		If (Not (astrWhere) Is Nothing) AndAlso (astrWhere.Length > 0) Then strSQL &= ControlChars.NewLine & "WHERE (" & (String.Join(")" & ControlChars.NewLine & "AND (", astrWhere)) & ")"
		' Sort terms are joined with commas as raw SQL; without them the row order is not defined
		' by SQL Server.
		If (Not (astrSort) Is Nothing) AndAlso (astrSort.Length > 0) Then strSQL &= ControlChars.NewLine & "ORDER BY " & String.Join(", ", astrSort)
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If (Not (aspParams) Is Nothing) AndAlso (aspParams.Length > 0) Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

	''' <summary>
	''' Parameters are added in the order SetParamsInsert fills them; SmallMoney limits the price to
	''' that type's range and four decimal places.
	''' </summary>
	Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "INSERT INTO [SpecialsProducts] ([SpecialID], [ProductID], [SpecialPrice])" & ControlChars.NewLine & "VALUES (@SpecialID, @ProductID, @SpecialPrice)"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		scCommand.Parameters.Add("@SpecialID", SqlDbType.Int)
		scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
		scCommand.Parameters.Add("@SpecialPrice", SqlDbType.SmallMoney)
		Return scCommand
	End Function

	Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		' Only SpecialPrice is set and the two IDs locate the row; an UPDATE that matches no row
		' raises no error.
		Dim strSQL As String = "UPDATE [SpecialsProducts]" & ControlChars.NewLine & "SET [SpecialPrice] = @SpecialPrice" & ControlChars.NewLine & "WHERE ([SpecialID] = @SpecialID) And ([ProductID] = @ProductID)"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		scCommand.Parameters.Add("@SpecialID", SqlDbType.Int)
		scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
		scCommand.Parameters.Add("@SpecialPrice", SqlDbType.SmallMoney)
		Return scCommand
	End Function

	Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "DELETE FROM [SpecialsProducts]" & ControlChars.NewLine & "WHERE ([SpecialID] = @SpecialID) And ([ProductID] = @ProductID)"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		scCommand.Parameters.Add("@SpecialID", SqlDbType.Int)
		scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
		Return scCommand
	End Function

	Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		' The ON clause treats two NULLs as equal for each key, giving a null-safe match on
		' SpecialID and ProductID. $action and the source row number are collected in a table
		' variable and selected at the end, one result row per changed table row.
		Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & ControlChars.NewLine & "MERGE INTO [SpecialsProducts] AS d" & ControlChars.NewLine & "USING [#Source] AS s" & ControlChars.NewLine & "ON (((d.[SpecialID] IS NOT NULL AND s.[SpecialID] IS NOT NULL AND d.[SpecialID] = s.[SpecialID]) OR (d.[SpecialID] IS NULL AND s.[SpecialID] IS NULL))) AND (((d.[ProductID] IS NOT NULL AND s.[ProductID] IS NOT NULL AND d.[ProductID] = s.[ProductID]) OR (d.[ProductID] IS NULL AND s.[ProductID] IS NULL)))" & ControlChars.NewLine
		' Adds an equality per partition field; both merge callers pass Nothing, so this clause
		' and the partitioned delete condition below are never emitted.
		If (Not (astrPartitionFields) Is Nothing) AndAlso astrPartitionFields.Length > 0 Then strSQL &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & ControlChars.NewLine
		If blnInsert Then
			' Source rows with no matching key are inserted with all three columns.
			strSQL &= "WHEN NOT MATCHED BY TARGET" & ControlChars.NewLine
			strSQL &= "    THEN INSERT ([SpecialID], [ProductID], [SpecialPrice])" & ControlChars.NewLine
			strSQL &= "    VALUES (s.[SpecialID], s.[ProductID], s.[SpecialPrice])" & ControlChars.NewLine
		End If
		If blnDelete Then
			' With deletion on, each table row whose key is absent from #Source is deleted, which
			' for Sync means every row not in the list.
			If (Not (astrPartitionFields) Is Nothing) AndAlso astrPartitionFields.Length > 0 Then strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & ControlChars.NewLine Else strSQL &= "WHEN NOT MATCHED BY SOURCE" & ControlChars.NewLine
			strSQL &= "    THEN DELETE" & ControlChars.NewLine
		End If
		If blnUpdate Then
			' Matched rows are updated only when the uploaded flag is 1, so clean records leave
			' their row untouched and produce no output.
			strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & ControlChars.NewLine
			strSQL &= "    THEN UPDATE SET d.[SpecialPrice] = s.[SpecialPrice]" & ControlChars.NewLine
		End If
		strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & ControlChars.NewLine
		strSQL &= "SELECT * FROM @Output"
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		' Same null-safe key match as the MERGE; each table row with a key in #Source is removed
		' once.
		Dim strSQL As String = "DELETE d" & ControlChars.NewLine & "FROM [SpecialsProducts] d" & ControlChars.NewLine & "INNER JOIN [#Source] s ON (((d.[SpecialID] IS NOT NULL AND s.[SpecialID] IS NOT NULL AND d.[SpecialID] = s.[SpecialID]) OR (d.[SpecialID] IS NULL AND s.[SpecialID] IS NULL))) And (((d.[ProductID] IS NOT NULL AND s.[ProductID] IS NOT NULL AND d.[ProductID] = s.[ProductID]) OR (d.[ProductID] IS NULL AND s.[ProductID] IS NULL)))"
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
	''' </summary>
	Protected Shared Function EscapeSqlName(ByVal strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

#End Region

#Region "Custom Methods"

	Public Shared Function LoadAllActive(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsSpecialProduct)
		' Keeps only specials whose product has ProductInactive = 0; a special with no matching
		' Product row is dropped by the inner join. Column order matches the positional reader
		' constructor.
		Const SQL As String = "SELECT sp.[SpecialID], sp.[ProductID], sp.[SpecialPrice]" & vbCrLf & "FROM [SpecialsProducts] sp" & vbCrLf & "INNER JOIN [Product] p ON sp.[ProductID] = p.[ProductID]" & vbCrLf & "WHERE p.[ProductInactive] = 0"
		Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

#End Region

#Region "Asynchronous Methods"

	Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function

	Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecialProduct))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	Public Shared Async Function LoadByIDAsync(ByVal intSpecialID As Int32, ByVal intProductID As Int32, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsSpecialProduct)
		Using scCommand As SqlCommand = CreateSelect(New String() {"[SpecialID] = @SpecialID", "[ProductID] = @ProductID"}, New SqlParameter() {CreateParam("@SpecialID", SqlDbType.Int, intSpecialID), CreateParam("@ProductID", SqlDbType.Int, intProductID)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Same branches and flag handling as Save, with the command awaited.
	''' </summary>
	Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
		If Me.m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using
		ElseIf Me.m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				Me.SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using
		End If
	End Function

	''' <summary>
	''' Like Delete, a record never saved sends nothing, and its flags stay as they were.
	''' </summary>
	Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
		If Me.m_blnIsNew = False Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
	End Function

	''' <summary>
	''' Same filter as the synchronous bulk Save: only new or dirty records are uploaded, and
	''' nothing is deleted.
	''' </summary>
	Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsSpecialProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim lstChangedRecords As New LinkedList(Of DbSmsSpecialProduct)
		For Each oRecord As DbSmsSpecialProduct In lstRecords
			If (oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty) Then lstChangedRecords.AddLast(oRecord)
		Next
		Return Await BulkMergeAsync(lstChangedRecords.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' As in Sync, every record is uploaded with deletion on, so an empty list empties the table.
	''' </summary>
	Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsSpecialProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsSpecialProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Follows BulkMerge step for step; the drop in the Finally runs synchronously.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsSpecialProduct(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
		Dim ex As Exception = Nothing
		Dim cht As Changes
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				cht = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch exErr As Exception
			ex = exErr
		Finally
			If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try
		If ex IsNot Nothing Then Throw ex
		For Each tRecord As DbSmsSpecialProduct In atRecords
			tRecord.m_blnIsNew = False
			tRecord.m_blnIsDirty = False
		Next
		Return cht
	End Function

	''' <summary>
	''' Follows BulkDelete step for step, with the bulk copy and the DELETE awaited and the drop run
	''' synchronously.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsSpecialProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
		Dim ex As Exception = Nothing
		Dim intCount As Integer
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			Using dtRecords As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each tRecord As DbSmsSpecialProduct In atRecords
					drRow = dtRecords.NewRow
					tRecord.SetRowDelete(drRow)
					dtRecords.Rows.Add(drRow)
				Next
				Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					sbc.DestinationTableName = "#Source"
					For Each drColumn As DataColumn In dtRecords.Columns
						sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
					Next
					Await sbc.WriteToServerAsync(dtRecords)
				End Using
			End Using
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				intCount = Await scDelete.ExecuteNonQueryAsync()
			End Using
		Catch exErr As Exception
			ex = exErr
		Finally
			If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
		End Try
		If ex IsNot Nothing Then Throw ex
		Return intCount
	End Function

	''' <summary>
	''' Counts output actions exactly as ProcessMerge does, reading rows asynchronously.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsSpecialProduct(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
		Const intOrdAction As Integer = 0
		Dim intInserted As Integer = 0
		Dim intUpdated As Integer = 0
		Dim intDeleted As Integer = 0
		Using drChanges As SqlDataReader = Await scMerge.ExecuteReaderAsync
			Try
				While Await drChanges.ReadAsync
					Select Case CStr(drChanges(intOrdAction)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While
			Finally
				drChanges.Close()
			End Try
		End Using
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Same upload as UploadMergeRecordsToTemp, with the bulk copy awaited.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbSmsSpecialProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
		Dim drRow As DataRow
		Using dtRecords As DataTable = CreateBulkMergeTable()
			For Each tRecord As DbSmsSpecialProduct In atRecords
				drRow = dtRecords.NewRow
				tRecord.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next
			Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				sbc.DestinationTableName = "#Source"
				For Each drColumn As DataColumn In dtRecords.Columns
					sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
				Next
				Await sbc.WriteToServerAsync(dtRecords)
			End Using
		End Using
	End Function

	''' <summary>
	''' Creates the same merge temp table as CreateMergeSourceTempTable.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
		Const SQL_TEMP_TABLE As String = "CREATE TABLE [#Source] ([SpecialID] INT, [ProductID] INT, [SpecialPrice] SMALLMONEY, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(SQL_TEMP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Creates the same two-key temp table as CreateDeleteSourceTempTable.
	''' </summary>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
		Const SQL_TEMP_TABLE As String = "CREATE TABLE [#Source] ([SpecialID] INT, [ProductID] INT)"
		Using scCommand As New SqlCommand(SQL_TEMP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Async form of DropSourceTempTable, with the same need for #Source to exist.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
		Const SQL_TEMP_TABLE As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(SQL_TEMP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync
	End Function

	''' <summary>
	''' First row only, and Nothing when the query returns no rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsSpecialProduct)
		Dim oRecord As DbSmsSpecialProduct = Nothing
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					oRecord = New DbSmsSpecialProduct(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oRecord
	End Function

	''' <summary>
	''' Empty list, not Nothing, when no rows are read.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsSpecialProduct))
		Dim colRecords As New List(Of DbSmsSpecialProduct)()
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				Do While Await drReader.ReadAsync()
					colRecords.Add(New DbSmsSpecialProduct(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return colRecords
	End Function

#End Region

End Class
