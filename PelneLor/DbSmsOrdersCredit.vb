' Maps rows of the [OrdersCredit] SQL Server table to objects that remember whether they are new
' or changed, and reads and writes them through ADO.NET SqlClient. Single records go through
' parameterised SELECT, INSERT, UPDATE and DELETE commands. Those parameters and reader columns
' are used by position, so the column order in the SQL text, the parameter lists and the reader
' indexes must stay in step. Lists go through a session temp table named [#Source]: records are
' bulk-copied into it, one MERGE or joined DELETE runs against the real table, and the temp table
' is dropped. Each synchronous path has an Async twin that follows the same steps.
Imports System.ComponentModel

''' <summary>
''' Each instance holds one row. m_blnIsNew decides whether Save inserts or updates, and
''' m_blnIsDirty decides whether an existing row is written at all. Every data setter except
''' OrdersCreditID's sets m_blnIsDirty, and each setter raises PropertyChanged only when the new
''' value differs.
''' </summary>
Public Class DbSmsOrdersCredit
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' SqlCommand.CommandTimeout is measured in seconds, so every command built here may run for up
	''' to 30000 seconds before the client stops waiting.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' Name of the extra bit column that carries each record's dirty flag into #Source. The same
	''' text is written by hand in both CREATE TABLE strings, and the MERGE updates a matched row
	''' only when this flag is 1.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	''' <summary>
	''' Bracketed column names in the order of the SELECT list, the reader indexes 0 to 10 and the
	''' insert parameters. The two arrays below are parallel to it, entry for entry.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields() As String = {"[OrdersCreditID]", "[OrdersCreditDate]", "[OrdersCreditOrderID]", "[OrdersCreditProductID]", "[OrdersCreditQty]", "[OrdersCreditWgt]", "[OrdersCreditEmployee]", "[OrdersCreditProcessed]", "[OrdersCreditType]", "[OrdersCreditPrice]", "[OrdersCreditCost]"}

	''' <summary>
	''' Per-column length for the eleven columns above, with Nothing for the GUID, date and bit
	''' columns, which have no length. For example, index 8 is OrdersCreditType and allows 50.
	''' </summary>
	Public Shared ReadOnly FieldLengths() As Integer? = {Nothing, Nothing, 18, 18, 18, 18, 18, Nothing, 50, 18, 18}
	''' <summary>
	''' Parallel to FieldLengths: 4 for Qty, Wgt, Price and Cost, 0 for OrderID, ProductID and
	''' Employee, and Nothing for columns with no numeric size.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions() As Integer? = {Nothing, Nothing, 0, 0, 4, 4, 0, Nothing, Nothing, 4, 4}

	''' <summary>
	''' Named copies of the FieldLengths and FieldPrecisions entries for each sized column, so one
	''' field can be checked without indexing the arrays. Both places must be changed together when
	''' a column size changes.
	''' </summary>
	Public Shared ReadOnly FieldLength_OrdersCreditOrderID As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditOrderID As Integer = 0
	Public Shared ReadOnly FieldLength_OrdersCreditProductID As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditProductID As Integer = 0
	Public Shared ReadOnly FieldLength_OrdersCreditQty As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditQty As Integer = 4
	Public Shared ReadOnly FieldLength_OrdersCreditWgt As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditWgt As Integer = 4
	Public Shared ReadOnly FieldLength_OrdersCreditEmployee As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditEmployee As Integer = 0
	Public Shared ReadOnly FieldLength_OrdersCreditType As Integer = 50
	Public Shared ReadOnly FieldLength_OrdersCreditPrice As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditPrice As Integer = 4
	Public Shared ReadOnly FieldLength_OrdersCreditCost As Integer = 18
	Public Shared ReadOnly FieldPrecision_OrdersCreditCost As Integer = 4

	''' <summary>
	''' Backing fields for the eleven columns. Nothing in any of them stands for SQL NULL and is
	''' written back as DBNull.Value.
	''' </summary>
	Private m_gOrdersCreditID As Guid
	Private m_dOrdersCreditDate As Date?
	Private m_decOrdersCreditOrderID As Decimal?
	Private m_decOrdersCreditProductID As Decimal?
	Private m_decOrdersCreditQty As Decimal?
	Private m_decOrdersCreditWgt As Decimal?
	Private m_decOrdersCreditEmployee As Decimal?
	Private m_blnOrdersCreditProcessed As Boolean?
	Private m_strOrdersCreditType As String
	Private m_decOrdersCreditPrice As Decimal?
	Private m_decOrdersCreditCost As Decimal?

	''' <summary>
	''' True for objects made by the parameterless constructor, until Save, SaveAsync or a bulk
	''' merge succeeds. Objects read from a reader start False, so Save updates them rather than
	''' inserting them.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by the data setters on a real change and cleared after a successful write. In bulk
	''' merges it becomes the __MODIFIED__ bit of the record's #Source row.
	''' </summary>
	Private m_blnIsDirty As Boolean

	''' <summary>
	''' Changing the key raises PropertyChanged but does not set m_blnIsDirty, so on its own it does
	''' not make Save issue an UPDATE. Any later UPDATE or DELETE targets the new key value.
	''' </summary>
	Public Property OrdersCreditID() As Guid
		Get
			Return m_gOrdersCreditID
		End Get
		Set(value As Guid)
			' Object.Equals compares the boxed values, so assigning the value already held does
			' nothing and raises no event.
			If Not Object.Equals(m_gOrdersCreditID, value) Then
				m_gOrdersCreditID = value

				RaisePropertyChanged("OrdersCreditID")
			End If
		End Set
	End Property

	Public Property OrdersCreditDate() As Date?
		Get
			Return m_dOrdersCreditDate
		End Get
		Set(value As Date?)
			' Two empty nullables compare equal here. Setting Nothing on a field that is already
			' Nothing therefore neither marks the record dirty nor raises the event.
			If Not Object.Equals(m_dOrdersCreditDate, value) Then
				m_dOrdersCreditDate = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditDate")
			End If
		End Set
	End Property

	Public Property OrdersCreditOrderID() As Decimal?
		Get
			Return m_decOrdersCreditOrderID
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditOrderID, value) Then
				m_decOrdersCreditOrderID = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditOrderID")
			End If
		End Set
	End Property

	Public Property OrdersCreditProductID() As Decimal?
		Get
			Return m_decOrdersCreditProductID
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditProductID, value) Then
				m_decOrdersCreditProductID = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditProductID")
			End If
		End Set
	End Property

	Public Property OrdersCreditQty() As Decimal?
		Get
			Return m_decOrdersCreditQty
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditQty, value) Then
				m_decOrdersCreditQty = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditQty")
			End If
		End Set
	End Property

	Public Property OrdersCreditWgt() As Decimal?
		Get
			Return m_decOrdersCreditWgt
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditWgt, value) Then
				m_decOrdersCreditWgt = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditWgt")
			End If
		End Set
	End Property

	Public Property OrdersCreditEmployee() As Decimal?
		Get
			Return m_decOrdersCreditEmployee
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditEmployee, value) Then
				m_decOrdersCreditEmployee = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditEmployee")
			End If
		End Set
	End Property

	Public Property OrdersCreditProcessed() As Boolean?
		Get
			Return m_blnOrdersCreditProcessed
		End Get
		Set(value As Boolean?)
			If Not Object.Equals(m_blnOrdersCreditProcessed, value) Then
				m_blnOrdersCreditProcessed = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditProcessed")
			End If
		End Set
	End Property

	Public Property OrdersCreditType() As String
		Get
			Return m_strOrdersCreditType
		End Get
		Set(value As String)
			' Object.Equals on strings is ordinal and case-sensitive, so changing only the letter
			' case counts as a change and marks the record dirty.
			If Not Object.Equals(m_strOrdersCreditType, value) Then
				m_strOrdersCreditType = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditType")
			End If
		End Set
	End Property

	Public Property OrdersCreditPrice() As Decimal?
		Get
			Return m_decOrdersCreditPrice
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditPrice, value) Then
				m_decOrdersCreditPrice = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditPrice")
			End If
		End Set
	End Property

	Public Property OrdersCreditCost() As Decimal?
		Get
			Return m_decOrdersCreditCost
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decOrdersCreditCost, value) Then
				m_decOrdersCreditCost = value
				m_blnIsDirty = True

				RaisePropertyChanged("OrdersCreditCost")
			End If
		End Set
	End Property


	''' <summary>
	''' A fresh object gets a new random key and is flagged new, so its first Save inserts it. All
	''' data fields start as Nothing and are stored as NULL unless they are set first.
	''' </summary>
	Public Sub New()
		m_gOrdersCreditID = Guid.NewGuid
		m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads the columns by position, so the reader's first eleven columns must be in the order
	''' CreateSelect writes them. Each NULL becomes Nothing. The resulting object is neither new nor
	''' dirty.
	''' </summary>
	Protected Sub New(drReader As SqlClient.SqlDataReader)
		m_gOrdersCreditID = drReader.Item(0)
		m_dOrdersCreditDate = If(drReader.IsDBNull(1), New Date?, drReader.Item(1))
		m_decOrdersCreditOrderID = If(drReader.IsDBNull(2), New Decimal?, drReader.Item(2))
		m_decOrdersCreditProductID = If(drReader.IsDBNull(3), New Decimal?, drReader.Item(3))
		m_decOrdersCreditQty = If(drReader.IsDBNull(4), New Decimal?, drReader.Item(4))
		m_decOrdersCreditWgt = If(drReader.IsDBNull(5), New Decimal?, drReader.Item(5))
		m_decOrdersCreditEmployee = If(drReader.IsDBNull(6), New Decimal?, drReader.Item(6))
		m_blnOrdersCreditProcessed = If(drReader.IsDBNull(7), New Boolean?, drReader.Item(7))
		m_strOrdersCreditType = If(drReader.IsDBNull(8), Nothing, drReader.Item(8))
		m_decOrdersCreditPrice = If(drReader.IsDBNull(9), New Decimal?, drReader.Item(9))
		m_decOrdersCreditCost = If(drReader.IsDBNull(10), New Decimal?, drReader.Item(10))
	End Sub

	''' <summary>
	''' Reads only the columns the ordinals found. An ordinal of -1 leaves that field at its
	''' default, so a query that omits a column gives Nothing there, or the default Guid for the
	''' key. The result is neither new nor dirty, so Save would update the row with whatever key was
	''' read.
	''' </summary>
	Public Sub New(drReader As SqlClient.SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldOrdersCreditID > -1 Then
			m_gOrdersCreditID = drReader.Item(oOrdinals.FieldOrdersCreditID)
		End If
		If oOrdinals.FieldOrdersCreditDate > -1 Then
			m_dOrdersCreditDate = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditDate), New Date?, drReader.Item(oOrdinals.FieldOrdersCreditDate))
		End If
		If oOrdinals.FieldOrdersCreditOrderID > -1 Then
			m_decOrdersCreditOrderID = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditOrderID), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditOrderID))
		End If
		If oOrdinals.FieldOrdersCreditProductID > -1 Then
			m_decOrdersCreditProductID = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditProductID), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditProductID))
		End If
		If oOrdinals.FieldOrdersCreditQty > -1 Then
			m_decOrdersCreditQty = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditQty), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditQty))
		End If
		If oOrdinals.FieldOrdersCreditWgt > -1 Then
			m_decOrdersCreditWgt = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditWgt), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditWgt))
		End If
		If oOrdinals.FieldOrdersCreditEmployee > -1 Then
			m_decOrdersCreditEmployee = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditEmployee), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditEmployee))
		End If
		If oOrdinals.FieldOrdersCreditProcessed > -1 Then
			m_blnOrdersCreditProcessed = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditProcessed), New Boolean?, drReader.Item(oOrdinals.FieldOrdersCreditProcessed))
		End If
		If oOrdinals.FieldOrdersCreditType > -1 Then
			m_strOrdersCreditType = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditType), Nothing, drReader.Item(oOrdinals.FieldOrdersCreditType))
		End If
		If oOrdinals.FieldOrdersCreditPrice > -1 Then
			m_decOrdersCreditPrice = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditPrice), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditPrice))
		End If
		If oOrdinals.FieldOrdersCreditCost > -1 Then
			m_decOrdersCreditCost = If(drReader.IsDBNull(oOrdinals.FieldOrdersCreditCost), New Decimal?, drReader.Item(oOrdinals.FieldOrdersCreditCost))
		End If
	End Sub


	''' <summary>
	''' Every setter calls this. Listeners receive the property name as a string literal, so
	''' renaming a property also means changing the literal in its setter.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' Fills the parameters by index in the order CreateInsert adds them: the key at 0, then the
	''' ten data columns. Nothing is turned into DBNull.Value, because ADO.NET needs DBNull.Value to
	''' send a SQL NULL.
	''' </summary>
	Protected Sub SetParamsInsert(scCommand As SqlClient.SqlCommand)
		scCommand.Parameters(0).Value = m_gOrdersCreditID
		scCommand.Parameters(1).Value = If(m_dOrdersCreditDate.HasValue, m_dOrdersCreditDate.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(2).Value = If(m_decOrdersCreditOrderID.HasValue, m_decOrdersCreditOrderID.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(3).Value = If(m_decOrdersCreditProductID.HasValue, m_decOrdersCreditProductID.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(4).Value = If(m_decOrdersCreditQty.HasValue, m_decOrdersCreditQty.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(5).Value = If(m_decOrdersCreditWgt.HasValue, m_decOrdersCreditWgt.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(6).Value = If(m_decOrdersCreditEmployee.HasValue, m_decOrdersCreditEmployee.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(7).Value = If(m_blnOrdersCreditProcessed.HasValue, m_blnOrdersCreditProcessed.GetValueOrDefault, DBNull.Value)
		' The string is cast to Object so that both branches of If share a type with DBNull.Value.
		scCommand.Parameters(8).Value = If(m_strOrdersCreditType Is Nothing, DBNull.Value, CType(m_strOrdersCreditType, Object))
		scCommand.Parameters(9).Value = If(m_decOrdersCreditPrice.HasValue, m_decOrdersCreditPrice.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(10).Value = If(m_decOrdersCreditCost.HasValue, m_decOrdersCreditCost.GetValueOrDefault, DBNull.Value)
	End Sub

	''' <summary>
	''' Uses the same index order as CreateUpdate's parameter list, with the key first, even though
	''' the key appears last in the UPDATE text. The SQL matches parameters by name, but this method
	''' sets them by position.
	''' </summary>
	Protected Sub SetParamsUpdate(scCommand As SqlClient.SqlCommand)
		scCommand.Parameters(0).Value = m_gOrdersCreditID
		scCommand.Parameters(1).Value = If(m_dOrdersCreditDate.HasValue, m_dOrdersCreditDate.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(2).Value = If(m_decOrdersCreditOrderID.HasValue, m_decOrdersCreditOrderID.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(3).Value = If(m_decOrdersCreditProductID.HasValue, m_decOrdersCreditProductID.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(4).Value = If(m_decOrdersCreditQty.HasValue, m_decOrdersCreditQty.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(5).Value = If(m_decOrdersCreditWgt.HasValue, m_decOrdersCreditWgt.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(6).Value = If(m_decOrdersCreditEmployee.HasValue, m_decOrdersCreditEmployee.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(7).Value = If(m_blnOrdersCreditProcessed.HasValue, m_blnOrdersCreditProcessed.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(8).Value = If(m_strOrdersCreditType Is Nothing, DBNull.Value, CType(m_strOrdersCreditType, Object))
		scCommand.Parameters(9).Value = If(m_decOrdersCreditPrice.HasValue, m_decOrdersCreditPrice.GetValueOrDefault, DBNull.Value)
		scCommand.Parameters(10).Value = If(m_decOrdersCreditCost.HasValue, m_decOrdersCreditCost.GetValueOrDefault, DBNull.Value)
	End Sub

	''' <summary>
	''' Only the key is needed, at index 0 as CreateDelete adds it.
	''' </summary>
	Protected Sub SetParamsDelete(scCommand As SqlClient.SqlCommand)
		scCommand.Parameters(0).Value = m_gOrdersCreditID
	End Sub

	''' <summary>
	''' Writes one #Source row. Items 0 to 10 follow the column order of CreateBulkMergeTable, and
	''' item 11 is the __MODIFIED__ flag copied from m_blnIsDirty. For example, a record read from
	''' the database and changed through one setter goes up with the flag True, and an untouched one
	''' goes up with False.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
		drRow.Item(0) = m_gOrdersCreditID
		drRow.Item(1) = If(m_dOrdersCreditDate.HasValue, m_dOrdersCreditDate.GetValueOrDefault, DBNull.Value)
		drRow.Item(2) = If(m_decOrdersCreditOrderID.HasValue, m_decOrdersCreditOrderID.GetValueOrDefault, DBNull.Value)
		drRow.Item(3) = If(m_decOrdersCreditProductID.HasValue, m_decOrdersCreditProductID.GetValueOrDefault, DBNull.Value)
		drRow.Item(4) = If(m_decOrdersCreditQty.HasValue, m_decOrdersCreditQty.GetValueOrDefault, DBNull.Value)
		drRow.Item(5) = If(m_decOrdersCreditWgt.HasValue, m_decOrdersCreditWgt.GetValueOrDefault, DBNull.Value)
		drRow.Item(6) = If(m_decOrdersCreditEmployee.HasValue, m_decOrdersCreditEmployee.GetValueOrDefault, DBNull.Value)
		drRow.Item(7) = If(m_blnOrdersCreditProcessed.HasValue, m_blnOrdersCreditProcessed.GetValueOrDefault, DBNull.Value)
		drRow.Item(8) = If(m_strOrdersCreditType Is Nothing, DBNull.Value, CType(m_strOrdersCreditType, Object))
		drRow.Item(9) = If(m_decOrdersCreditPrice.HasValue, m_decOrdersCreditPrice.GetValueOrDefault, DBNull.Value)
		drRow.Item(10) = If(m_decOrdersCreditCost.HasValue, m_decOrdersCreditCost.GetValueOrDefault, DBNull.Value)
		drRow.Item(11) = m_blnIsDirty
	End Sub

	''' <summary>
	''' Delete uploads carry only the key, which matches the single column of CreateBulkDeleteTable.
	''' </summary>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow.Item(0) = m_gOrdersCreditID
	End Sub


	''' <summary>
	''' Runs COUNT(*) with no filter. The scalar comes back as Object and is converted to Integer on
	''' return.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
		Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromScalar(scCommand)
		End Using
	End Function

	''' <summary>
	''' Runs an unfiltered, unsorted SELECT of the whole table, so the rows come back in whatever
	''' order the server returns them.
	''' </summary>
	Public Shared Function LoadAll(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbSmsOrdersCredit)
		Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	''' <summary>
	''' The key is passed as a typed parameter rather than as text. Returns Nothing when no row
	''' matches.
	''' </summary>
	Public Shared Function LoadByID(gOrdersCreditID As Guid, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As DbSmsOrdersCredit
		Using scCommand As SqlClient.SqlCommand = CreateSelect({"[OrdersCreditID] = @OrdersCreditID"}, {CreateParam("@OrdersCreditID", SqlDbType.UniqueIdentifier, gOrdersCreditID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using
	End Function

	''' <summary>
	''' New records are inserted, and existing ones are updated only when dirty. A clean existing
	''' record causes no database call. The flags are cleared only after ExecuteNonQuery returns, so
	''' a failed command leaves them set. An UPDATE that matches no row still clears them.
	''' </summary>
	Public Sub Save(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)
		If m_blnIsNew Then
			Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			If m_blnIsDirty Then
				Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					scCommand.ExecuteNonQuery()
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If
	End Sub

	''' <summary>
	''' A record that was never saved is skipped without touching the database. The flags are not
	''' changed after the DELETE.
	''' </summary>
	Public Sub Delete(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)
		If Not m_blnIsNew Then
			Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub

	''' <summary>
	''' Sends only new or dirty records, then merges them with insert and update enabled and delete
	''' disabled, so database rows missing from the list are kept. An empty or all-clean list still
	''' creates, fills and drops the temp table and returns zero counts.
	''' </summary>
	Public Shared Function Save(lstRecords As List(Of DbSmsOrdersCredit), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
		Dim llstRecords As LinkedList(Of DbSmsOrdersCredit) = New LinkedList(Of DbSmsOrdersCredit)

		For Each oRecord As DbSmsOrdersCredit In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				llstRecords.AddLast(oRecord)
			End If
		Next

		Return BulkMerge(llstRecords.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Unlike Save, sends every record and enables the delete branch, so database rows whose key is
	''' not among the records are removed. For example, take a list of one new, one changed and one
	''' unchanged record against a table that holds the last two plus a fourth row: the result is
	''' Inserted 1, Updated 1, Deleted 1 and Total 3. An empty list deletes every row in
	''' [OrdersCredit].
	''' </summary>
	Public Shared Function Sync(lstRecords As List(Of DbSmsOrdersCredit), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
		Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Deletes by key through a temp table and a single joined DELETE. Returns the server's
	''' affected-row count and leaves the objects' flags as they are.
	''' </summary>
	Public Shared Function Delete(lstRecords As List(Of DbSmsOrdersCredit), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	''' <summary>
	''' The order matters. #Source must exist before the bulk copy, and the MERGE reads it, so the
	''' three steps run in this sequence on the same connection and transaction. The temp table is
	''' created outside the Try, so a failure there propagates with no attempt to drop the table.
	''' </summary>
	Protected Shared Function BulkMerge(atRecords() As DbSmsOrdersCredit, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes
		Dim udtChanges As Changes
		Dim captured As Exception = Nothing

		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scMerge As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				udtChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			captured = ex
		Finally
			' The drop runs after success, and after failure only when no transaction was passed.
			' Inside a caller's transaction, a failed step leaves #Source in place, and rolling
			' back that transaction undoes its creation.
			If captured Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' The exception was held so the Finally block could tell whether one happened. It is
		' rethrown only after cleanup, so the flags below stay untouched on failure.
		If captured IsNot Nothing Then
			Throw captured
		End If

		' Reached only on success. Every record in the array is marked saved, including ones the
		' merge matched but did not change.
		For Each oRecord As DbSmsOrdersCredit In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return udtChanges
	End Function

	''' <summary>
	''' Follows the same create, upload, run and drop sequence as BulkMerge, using a one-column
	''' #Source that holds only keys.
	''' </summary>
	Protected Shared Function BulkDelete(atRecords() As DbSmsOrdersCredit, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Integer
		Dim intDeleted As Integer
		Dim captured As Exception = Nothing

		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			Using dtBulk As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow

				For Each oRecord As DbSmsOrdersCredit In atRecords
					drRow = dtBulk.NewRow
					oRecord.SetRowDelete(drRow)
					dtBulk.Rows.Add(drRow)
				Next

				' Columns are mapped by name, so the copy does not depend on the column positions
				' in #Source.
				Using sbcBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
					sbcBulkCopy.DestinationTableName = "#Source"
					For Each oColumn As DataColumn In dtBulk.Columns
						sbcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next

					sbcBulkCopy.WriteToServer(dtBulk)
				End Using
			End Using

			Using scDelete As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' ExecuteNonQuery returns the number of [OrdersCredit] rows removed. Keys that
				' match no row add nothing to the count.
				intDeleted = scDelete.ExecuteNonQuery
			End Using
		Catch ex As Exception
			captured = ex
		Finally
			If captured Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If captured IsNot Nothing Then
			Throw captured
		End If

		Return intDeleted
	End Function

	''' <summary>
	''' Counts the rows produced by the MERGE's OUTPUT clause: one per inserted, updated or deleted
	''' target row, with the action text in column 0. Lowercasing makes the comparison independent
	''' of letter case. For example, output rows UPDATE, INSERT, INSERT give Changes(2, 1, 0) with
	''' Total 3.
	''' </summary>
	Protected Shared Function ProcessMerge(atRecords() As DbSmsOrdersCredit, scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drReader As SqlClient.SqlDataReader = scMerge.ExecuteReader
			Try
				While drReader.Read
					Select Case CStr(drReader.Item(0)).ToLower
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				End While
			Finally
				' The reader is closed in Finally, and disposed by Using, even if reading fails. A
				' SqlConnection cannot run the following drop command while a reader on it is
				' still open.
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Builds an in-memory DataTable with one row per record through SetRowMerge, then bulk-copies
	''' it into #Source. Mapping by name lets the server fill the __RecordIndex__ identity column,
	''' which the DataTable lacks, and keeps __MODIFIED__ aligned even though it sits after that
	''' column.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsOrdersCredit, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Using dtBulk As DataTable = CreateBulkMergeTable
			Dim drRow As DataRow

			For Each oRecord As DbSmsOrdersCredit In atRecords
				drRow = dtBulk.NewRow
				oRecord.SetRowMerge(drRow)
				dtBulk.Rows.Add(drRow)
			Next

			Using sbcBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				sbcBulkCopy.DestinationTableName = "#Source"
				For Each oColumn As DataColumn In dtBulk.Columns
					sbcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next

				sbcBulkCopy.WriteToServer(dtBulk)
			End Using
		End Using
	End Sub

	''' <summary>
	''' A staging table with the eleven data columns, an identity __RecordIndex__ that numbers
	''' uploaded rows from 0, and the non-nullable __MODIFIED__ flag. Its numeric columns are
	''' DECIMAL(29,9) regardless of the target's sizes. CREATE fails if #Source already exists on
	''' this connection.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Dim strSql As String = "CREATE TABLE [#Source] ([OrdersCreditID] UNIQUEIDENTIFIER, [OrdersCreditDate] DATETIME, [OrdersCreditOrderID] DECIMAL(29,9), [OrdersCreditProductID] DECIMAL(29,9), [OrdersCreditQty] DECIMAL(29,9), [OrdersCreditWgt] DECIMAL(29,9), [OrdersCreditEmployee] DECIMAL(29,9), [OrdersCreditProcessed] BIT, [OrdersCreditType] NVARCHAR(MAX), [OrdersCreditPrice] DECIMAL(29,9), [OrdersCreditCost] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' A key-only staging table for BulkDelete. It shares the #Source name, so a merge and a delete
	''' cannot overlap on one connection.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Dim strSql As String = "CREATE TABLE [#Source] ([OrdersCreditID] UNIQUEIDENTIFIER)"
		Using scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Used by both merge and delete. Because both use one table name, each bulk call must reach
	''' this drop before the next one on the same connection can create #Source again.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Dim strSql As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' The column names must equal the #Source column names, because the bulk copy maps by name.
	''' The DataTable's own name plays no part in that mapping.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("OrdersCredit")
		dtTable.Columns.Add("OrdersCreditID", GetType(Guid))
		dtTable.Columns.Add("OrdersCreditDate", GetType(Date))
		dtTable.Columns.Add("OrdersCreditOrderID", GetType(Decimal))
		dtTable.Columns.Add("OrdersCreditProductID", GetType(Decimal))
		dtTable.Columns.Add("OrdersCreditQty", GetType(Decimal))
		dtTable.Columns.Add("OrdersCreditWgt", GetType(Decimal))
		dtTable.Columns.Add("OrdersCreditEmployee", GetType(Decimal))
		dtTable.Columns.Add("OrdersCreditProcessed", GetType(Boolean))
		dtTable.Columns.Add("OrdersCreditType", GetType(String))
		dtTable.Columns.Add("OrdersCreditPrice", GetType(Decimal))
		dtTable.Columns.Add("OrdersCreditCost", GetType(Decimal))
		dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		Return dtTable
	End Function

	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("OrdersCredit")
		dtTable.Columns.Add("OrdersCreditID", GetType(Guid))
		Return dtTable
	End Function

	''' <summary>
	''' Returns the first column of the first row, or Nothing when the query yields no rows.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlClient.SqlCommand) As Object
		Return scCommand.ExecuteScalar
	End Function

	''' <summary>
	''' Reads at most one row, through the positional constructor. Returns Nothing when the query
	''' returns no rows.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlClient.SqlCommand) As DbSmsOrdersCredit
		Dim oRecord As DbSmsOrdersCredit = Nothing

		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
			Try
				If drReader.Read Then
					oRecord = New DbSmsOrdersCredit(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oRecord
	End Function

	''' <summary>
	''' Adds one record per row, in reader order. An empty result gives an empty list, not Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlClient.SqlCommand) As List(Of DbSmsOrdersCredit)
		Dim lstRecords As New List(Of DbSmsOrdersCredit)

		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
			Try
				While drReader.Read
					lstRecords.Add(New DbSmsOrdersCredit(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords
	End Function

	''' <summary>
	''' Swaps non-Unicode character types for their Unicode counterparts, so a VarChar request
	''' becomes NVarChar. Every other type, such as the UniqueIdentifier from LoadByID, passes
	''' through unchanged.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlClient.SqlParameter
		Select Case sdtType
			Case SqlDbType.Char
				sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select

		Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlClient.SqlParameter, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String

		strSql = "SELECT COUNT(*)" & vbNewLine &
			"FROM [OrdersCredit]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' This overload passes -1 as the limit, which means no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlClient.SqlParameter, astrSort() As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlClient.SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String

		' A negative limit returns all rows. Zero or more adds TOP; for example, 25 gives SELECT
		' TOP (25), and TOP (0) returns no rows.
		If intLimit < 0 Then
			strSql = "SELECT "
		Else
			strSql = "SELECT TOP (" & intLimit & ") "
		End If
		' This column order is the order in which the positional constructor reads indexes 0 to
		' 10.
		strSql &= "[OrdersCreditID], [OrdersCreditDate], [OrdersCreditOrderID], [OrdersCreditProductID], [OrdersCreditQty], [OrdersCreditWgt], [OrdersCreditEmployee], [OrdersCreditProcessed], [OrdersCreditType], [OrdersCreditPrice], [OrdersCreditCost]" & vbNewLine &
			"FROM [OrdersCredit]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort entries are joined with commas verbatim, for example {"[OrdersCreditDate]
			' DESC", "[OrdersCreditID]"}. Without them, the row order is unspecified.
			strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' Parameters are created empty and in a fixed order, and SetParamsInsert then fills them by
	''' index. Adding or reordering a column means changing both methods together.
	''' </summary>
	Protected Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String = "INSERT INTO [OrdersCredit] ([OrdersCreditID], [OrdersCreditDate], [OrdersCreditOrderID], [OrdersCreditProductID], [OrdersCreditQty], [OrdersCreditWgt], [OrdersCreditEmployee], [OrdersCreditProcessed], [OrdersCreditType], [OrdersCreditPrice], [OrdersCreditCost])" & vbNewLine &
			"VALUES (@OrdersCreditID, @OrdersCreditDate, @OrdersCreditOrderID, @OrdersCreditProductID, @OrdersCreditQty, @OrdersCreditWgt, @OrdersCreditEmployee, @OrdersCreditProcessed, @OrdersCreditType, @OrdersCreditPrice, @OrdersCreditCost)"

		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		scCommand.Parameters.Add("@OrdersCreditID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@OrdersCreditDate", SqlDbType.DateTime)
		scCommand.Parameters.Add("@OrdersCreditOrderID", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditProductID", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditQty", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditWgt", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditEmployee", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditProcessed", SqlDbType.Bit)
		scCommand.Parameters.Add("@OrdersCreditType", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@OrdersCreditPrice", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditCost", SqlDbType.Decimal)

		Return scCommand
	End Function

	''' <summary>
	''' The key parameter is added first, even though it sits in the WHERE clause, to match the
	''' index order that SetParamsUpdate uses.
	''' </summary>
	Protected Shared Function CreateUpdate(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String = "UPDATE [OrdersCredit]" & vbNewLine &
			"SET [OrdersCreditDate] = @OrdersCreditDate, [OrdersCreditOrderID] = @OrdersCreditOrderID, [OrdersCreditProductID] = @OrdersCreditProductID, [OrdersCreditQty] = @OrdersCreditQty, [OrdersCreditWgt] = @OrdersCreditWgt, [OrdersCreditEmployee] = @OrdersCreditEmployee, [OrdersCreditProcessed] = @OrdersCreditProcessed, [OrdersCreditType] = @OrdersCreditType, [OrdersCreditPrice] = @OrdersCreditPrice, [OrdersCreditCost] = @OrdersCreditCost" & vbNewLine &
			"WHERE ([OrdersCreditID] = @OrdersCreditID)"

		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		scCommand.Parameters.Add("@OrdersCreditID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@OrdersCreditDate", SqlDbType.DateTime)
		scCommand.Parameters.Add("@OrdersCreditOrderID", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditProductID", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditQty", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditWgt", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditEmployee", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditProcessed", SqlDbType.Bit)
		scCommand.Parameters.Add("@OrdersCreditType", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@OrdersCreditPrice", SqlDbType.Decimal)
		scCommand.Parameters.Add("@OrdersCreditCost", SqlDbType.Decimal)

		Return scCommand
	End Function

	Protected Shared Function CreateDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String = "DELETE FROM [OrdersCredit]" & vbNewLine &
			"WHERE [OrdersCreditID] = @OrdersCreditID"

		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		scCommand.Parameters.Add("@OrdersCreditID", SqlDbType.UniqueIdentifier)

		Return scCommand
	End Function

	''' <summary>
	''' Builds a single batch that declares a table variable, then MERGEs #Source into
	''' [OrdersCredit] with the chosen clauses. It records each action together with the source
	''' row's __RecordIndex__, then selects those rows so ProcessMerge can count them.
	''' </summary>
	Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String

		' Rows match when their keys are equal, and a NULL key on both sides also counts as a
		' match, so NULL keys are paired rather than treated as unequal.
		strSql = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
			"MERGE INTO [OrdersCredit] AS d" & vbNewLine &
			"USING [#Source] AS s" & vbNewLine &
			"ON (((d.[OrdersCreditID] IS NOT NULL AND s.[OrdersCreditID] IS NOT NULL AND d.[OrdersCreditID] = s.[OrdersCreditID]) OR (d.[OrdersCreditID] IS NULL AND s.[OrdersCreditID] IS NULL)))" & vbNewLine
		' Partition fields narrow the match to rows that also agree on each named column, escaped
		' through EscapeSqlName.
		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		End If
		' The insert clause has no flag condition, so every unmatched source row is inserted
		' whether or not it was dirty.
		If blnInsert Then
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine &
				"    THEN INSERT ([OrdersCreditID], [OrdersCreditDate], [OrdersCreditOrderID], [OrdersCreditProductID], [OrdersCreditQty], [OrdersCreditWgt], [OrdersCreditEmployee], [OrdersCreditProcessed], [OrdersCreditType], [OrdersCreditPrice], [OrdersCreditCost])" & vbNewLine &
				"    VALUES (s.[OrdersCreditID], s.[OrdersCreditDate], s.[OrdersCreditOrderID], s.[OrdersCreditProductID], s.[OrdersCreditQty], s.[OrdersCreditWgt], s.[OrdersCreditEmployee], s.[OrdersCreditProcessed], s.[OrdersCreditType], s.[OrdersCreditPrice], s.[OrdersCreditCost])" & vbNewLine
		End If
		' With partition fields, the delete reaches only target rows whose values equal parameters
		' named "@" plus the field name. Those parameters are not added here, so a caller passing
		' partition fields must add them to the returned command.
		If blnDelete Then
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strSql &= "    THEN DELETE" & vbNewLine
		End If
		' Matched rows are updated only when their __MODIFIED__ bit is 1. Clean records in a Sync
		' list therefore leave their rows unchanged and produce no output row.
		If blnUpdate Then
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine &
				"    THEN UPDATE SET d.[OrdersCreditDate] = s.[OrdersCreditDate], d.[OrdersCreditOrderID] = s.[OrdersCreditOrderID], d.[OrdersCreditProductID] = s.[OrdersCreditProductID], d.[OrdersCreditQty] = s.[OrdersCreditQty], d.[OrdersCreditWgt] = s.[OrdersCreditWgt], d.[OrdersCreditEmployee] = s.[OrdersCreditEmployee], d.[OrdersCreditProcessed] = s.[OrdersCreditProcessed], d.[OrdersCreditType] = s.[OrdersCreditType], d.[OrdersCreditPrice] = s.[OrdersCreditPrice], d.[OrdersCreditCost] = s.[OrdersCreditCost]" & vbNewLine
		End If
		' Deleted rows have no source row, so their __RecordIndex__ comes out NULL; only the
		' action text is used afterwards. The semicolon ends the MERGE, which SQL Server requires.
		strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine &
			"SELECT * FROM @Output"

		Return New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
	End Function

	''' <summary>
	''' Joins on the same key rule as the MERGE, including the NULL-to-NULL match, and deletes the
	''' joined target rows.
	''' </summary>
	Protected Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSql As String = "DELETE d" & vbNewLine &
			"FROM [OrdersCredit] d" & vbNewLine &
			"INNER JOIN [#Source] s ON (((d.[OrdersCreditID] IS NOT NULL AND s.[OrdersCreditID] IS NOT NULL AND d.[OrdersCreditID] = s.[OrdersCreditID]) OR (d.[OrdersCreditID] IS NULL AND s.[OrdersCreditID] IS NULL)))"

		Return New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket inside it, so a]b becomes [a]]b]
	''' and cannot end the identifier early.
	''' </summary>
	Protected Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function


	''' <summary>
	''' Counts reported by a bulk merge. Total is computed once in the constructor, so changing a
	''' field afterwards does not update it; for example, Changes(2, 1, 0) has Total 3.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub
	End Structure

	''' <summary>
	''' Column positions looked up by name once per reader, for result sets whose columns are not in
	''' CreateSelect's order. A value of -1 means the column is absent.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldOrdersCreditID As Integer
		Public FieldOrdersCreditDate As Integer
		Public FieldOrdersCreditOrderID As Integer
		Public FieldOrdersCreditProductID As Integer
		Public FieldOrdersCreditQty As Integer
		Public FieldOrdersCreditWgt As Integer
		Public FieldOrdersCreditEmployee As Integer
		Public FieldOrdersCreditProcessed As Integer
		Public FieldOrdersCreditType As Integer
		Public FieldOrdersCreditPrice As Integer
		Public FieldOrdersCreditCost As Integer

		''' <summary>
		''' Column names are lowercased before the lookup but the prefix is not, so the prefix must
		''' be lower case. For example, prefix oc_ finds a column named OC_OrdersCreditQty, while
		''' OC_ finds nothing. When names repeat, the first position wins.
		''' </summary>
		Public Sub New(drReader As SqlClient.SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim clsColumnNames As List(Of String) = New List(Of String)

			For I As Integer = 0 To drReader.FieldCount - 1
				clsColumnNames.Add(drReader.GetName(I).ToLower)
			Next

			FieldOrdersCreditID = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditid")
			FieldOrdersCreditDate = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditdate")
			FieldOrdersCreditOrderID = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditorderid")
			FieldOrdersCreditProductID = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditproductid")
			FieldOrdersCreditQty = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditqty")
			FieldOrdersCreditWgt = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditwgt")
			FieldOrdersCreditEmployee = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditemployee")
			FieldOrdersCreditProcessed = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditprocessed")
			FieldOrdersCreditType = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscredittype")
			FieldOrdersCreditPrice = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditprice")
			FieldOrdersCreditCost = clsColumnNames.IndexOf(If(strFieldPrefix, String.Empty) & "orderscreditcost")
		End Sub
	End Class

	''' <summary>
	''' The asynchronous twin of ProcessMerge, counting output rows the same way.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsOrdersCredit, scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drReader As SqlClient.SqlDataReader = Await scMerge.ExecuteReaderAsync
			Try
				While Await drReader.ReadAsync
					Select Case CStr(drReader.Item(0)).ToLower
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' The asynchronous twin of UploadMergeRecordsToTemp. The DataTable is built synchronously, and
	''' only the copy to the server is awaited.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsOrdersCredit, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Using dtBulk As DataTable = CreateBulkMergeTable
			Dim drRow As DataRow

			For Each oRecord As DbSmsOrdersCredit In atRecords
				drRow = dtBulk.NewRow
				oRecord.SetRowMerge(drRow)
				dtBulk.Rows.Add(drRow)
			Next

			Using sbcBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				sbcBulkCopy.DestinationTableName = "#Source"
				For Each oColumn As DataColumn In dtBulk.Columns
					sbcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next

				Await sbcBulkCopy.WriteToServerAsync(dtBulk)
			End Using
		End Using
	End Function

	''' <summary>
	''' Uses the same table definition as CreateMergeSourceTempTable, so both strings must change
	''' together.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Dim strSql As String = "CREATE TABLE [#Source] ([OrdersCreditID] UNIQUEIDENTIFIER, [OrdersCreditDate] DATETIME, [OrdersCreditOrderID] DECIMAL(29,9), [OrdersCreditProductID] DECIMAL(29,9), [OrdersCreditQty] DECIMAL(29,9), [OrdersCreditWgt] DECIMAL(29,9), [OrdersCreditEmployee] DECIMAL(29,9), [OrdersCreditProcessed] BIT, [OrdersCreditType] NVARCHAR(MAX), [OrdersCreditPrice] DECIMAL(29,9), [OrdersCreditCost] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync
		End Using
	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Dim strSql As String = "CREATE TABLE [#Source] ([OrdersCreditID] UNIQUEIDENTIFIER)"
		Using scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync
		End Using
	End Function

	''' <summary>
	''' BulkMergeAsync and BulkDeleteAsync do not await this; their Finally blocks call the
	''' synchronous DropSourceTempTable instead.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Dim strSql As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync
		End Using
	End Function

	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlClient.SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync
	End Function

	''' <summary>
	''' Like LoadFromCommand, returns Nothing when no row is read.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlClient.SqlCommand) As Task(Of DbSmsOrdersCredit)
		Dim oRecord As DbSmsOrdersCredit = Nothing

		Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				If Await drReader.ReadAsync Then
					oRecord = New DbSmsOrdersCredit(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oRecord
	End Function

	''' <summary>
	''' Like LoadFromCommandList, returns an empty list when there are no rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlClient.SqlCommand) As Task(Of List(Of DbSmsOrdersCredit))
		Dim lstRecords As New List(Of DbSmsOrdersCredit)

		Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				While Await drReader.ReadAsync
					lstRecords.Add(New DbSmsOrdersCredit(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords
	End Function

	''' <summary>
	'''	Counts the records in the database.
	''' </summary>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	''' <returns>The number of records.</returns>
	Public Shared Async Function GetCountAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
		' CInt converts the boxed COUNT(*) result explicitly.
		Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function

	''' <summary>
	'''	Loads a list of all the records from the database.
	''' </summary>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	''' <returns>A list of all records.</returns>
	Public Shared Async Function LoadAllAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrdersCredit))
		Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	''' <summary>
	'''	Loads a record from the database based on its primary key.
	''' </summary>
	''' <param name="gOrdersCreditID">[OrdersCreditID] UNIQUEIDENTIFIER</param>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	''' <returns>A single record, or Nothing if no record with the primary key was found.</returns>
	Public Shared Async Function LoadByIDAsync(
			gOrdersCreditID As Guid,
			scConnection As SqlClient.SqlConnection,
			Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsOrdersCredit)

		Using scCommand As SqlClient.SqlCommand = CreateSelect(
				{"[OrdersCreditID] = @OrdersCreditID"},
				{CreateParam("@OrdersCreditID", SqlDbType.UniqueIdentifier, gOrdersCreditID)},
				Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	''' <summary>
	'''	Inserts a new record in the database or updates the record if it already exists.
	''' </summary>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	Public Async Function SaveAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
		' Makes the same insert-or-update decision and clears the flags only after the awaited
		' command completes, as the synchronous Save does.
		If m_blnIsNew Then
			Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				Await scCommand.ExecuteNonQueryAsync
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			If m_blnIsDirty Then
				Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					Await scCommand.ExecuteNonQueryAsync
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If
	End Function

	''' <summary>
	'''	Deletes a record from the database.
	''' </summary>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	Public Async Function DeleteAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
		If Not m_blnIsNew Then
			Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync
			End Using
		End If
	End Function

	''' <summary>
	'''	Merges an array of records. If the record syncs with a record in the database based on its primary key then the record data in the database is updated. If no matching record is found in the database then the data is inserted as a new record instead.
	''' </summary>
	''' <param name="lstRecords">The records to save.</param>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	''' <returns>A structure that summarizes the number of changes attempted to the database.</returns>
	Public Shared Async Function SaveAsync(
			lstRecords As List(Of DbSmsOrdersCredit),
			scConnection As SqlClient.SqlConnection,
			Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

		' Uses the same filter as the synchronous Save: only new or dirty records are merged, and
		' the delete branch stays off.
		Dim llstRecords As LinkedList(Of DbSmsOrdersCredit) = New LinkedList(Of DbSmsOrdersCredit)

		For Each oRecord As DbSmsOrdersCredit In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				llstRecords.AddLast(oRecord)
			End If
		Next

		Return Await BulkMergeAsync(llstRecords.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	'''	Merges an array of records. If the record syncs with a record in the database based on its primary key then the record data in the database is updated. If no matching record is found in the database then the data is inserted as a new record instead.
	''' </summary>
	''' <param name="lstRecords">The records to sync.</param>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	''' <returns>A structure that summarizes the number of changes attempted to the database.</returns>
	Public Shared Async Function SyncAsync(
			lstRecords As List(Of DbSmsOrdersCredit),
			scConnection As SqlClient.SqlConnection,
			Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

		' Sends every record with delete enabled, so rows missing from the list are removed. An
		' empty list deletes every row in [OrdersCredit].
		Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	'''	Deletes an array of records.
	''' </summary>
	''' <param name="lstRecords">The records to delete.</param>
	''' <param name="scConnection">An open SqlClient.SqlConnection.</param>
	''' <param name="stTransaction">A valid SqlClient.SqlTransaction or Nothing.</param>
	''' <returns>The number of records deleted from the database.</returns>
	Public Shared Async Function DeleteAsync(
			lstRecords As List(Of DbSmsOrdersCredit),
			scConnection As SqlClient.SqlConnection,
			Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)

		' The objects' flags are not changed after the delete.
		Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Mirrors BulkMerge step for step. Visual Basic does not allow Await inside a Finally block,
	''' so the drop there runs synchronously through DropSourceTempTable and blocks the thread for
	''' that one command.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(
			atRecords() As DbSmsOrdersCredit,
			blnInsert As Boolean,
			blnUpdate As Boolean,
			blnDelete As Boolean,
			scConnection As SqlClient.SqlConnection,
			stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)

		Dim captured As Exception = Nothing
		Dim udtChanges As Changes

		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			Using scMerge As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				udtChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			captured = ex
		Finally
			' As in BulkMerge, a failure inside a caller's transaction leaves #Source in place,
			' and rolling back that transaction undoes its creation.
			If captured Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If captured IsNot Nothing Then
			Throw captured
		End If

		' The flags are cleared only after a merge that raised no exception.
		For Each oRecord As DbSmsOrdersCredit In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return udtChanges
	End Function

	''' <summary>
	''' Mirrors BulkDelete, awaiting the table creation, the bulk copy and the DELETE in that order.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync(
			atRecords() As DbSmsOrdersCredit,
			scConnection As SqlClient.SqlConnection,
			stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)

		Dim captured As Exception = Nothing
		Dim intDeleted As Integer

		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			Using dtBulk As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow

				For Each oRecord As DbSmsOrdersCredit In atRecords
					drRow = dtBulk.NewRow
					oRecord.SetRowDelete(drRow)
					dtBulk.Rows.Add(drRow)
				Next

				Using sbcBulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
					sbcBulkCopy.DestinationTableName = "#Source"
					For Each oColumn As DataColumn In dtBulk.Columns
						sbcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next

					Await sbcBulkCopy.WriteToServerAsync(dtBulk)
				End Using
			End Using

			Using scDelete As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' The awaited result is the number of target rows removed.
				intDeleted = Await scDelete.ExecuteNonQueryAsync
			End Using
		Catch ex As Exception
			captured = ex
		Finally
			If captured Is Nothing OrElse stTransaction Is Nothing Then
				' Runs synchronously for the same Finally-block reason as in BulkMergeAsync.
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If captured IsNot Nothing Then
			Throw captured
		End If

		Return intDeleted
	End Function
End Class
