' Maps rows of the [ProductUnitOfMeasure] table to objects that track whether they are new or
' edited, and writes them back one record at a time or in bulk over a caller-supplied
' SqlConnection and optional SqlTransaction. Single-record calls build parameterized SELECT,
' INSERT, UPDATE or DELETE commands through the Create* factories, then fill parameters by
' position with the SetParams* methods. Bulk calls create a #Source temp table, bulk-copy the
' records into it, run one MERGE or joined DELETE against it, and drop it, so the same open
' connection must carry all of those steps. The m_blnIsNew and m_blnIsDirty flags decide which
' statement a record needs and are cleared after a successful write. The Async methods at the end
' repeat the same steps with awaited ADO.NET calls.
Imports System.ComponentModel

Imports System.Data.SqlClient

''' <summary>
''' Each instance holds one row; setters raise PropertyChanged only when the stored value really
''' changes, so data-bound views are not refreshed by no-op assignments.
''' </summary>
Public Class DbSmsProductUnitOfMeasure
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through RaisePropertyChanged from the property setters; the constructors assign
    ''' the backing fields directly, so loading a record raises no events.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Assigned to SqlCommand.CommandTimeout, which ADO.NET counts in seconds, so every command
    ''' built here is allowed up to 30,000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30 * 1000

    ''' <summary>
    ''' Column name shared by CreateBulkMergeTable, SetRowMerge (row index 7) and the MERGE's WHEN
    ''' MATCHED test; it must equal the [__MODIFIED__] column created in the #Source temp table or
    ''' the bulk copy mapping and the MERGE both fail.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' New String(6) allocates seven slots, one per column, in the same order as the SELECT list in
    ''' CreateSelect and the reader ordinals 0 to 6 used by the protected constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String(6) {"[ProductUnitOfMeasureID]", "[ProductID]", "[UnitOfMeasureID]", "[ProductUnitOfMeasureMultiplier]", "[ProductUomMin]", "[ProductUomMax]", "[ProductUomStep]"}
    ''' <summary>
    ''' Index-aligned with EscapedSelectFields: Nothing marks the key and the two integer columns,
    ''' and indexes 3 to 6 hold the values of the four decimal columns.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, Nothing, 9, 9, 9, 9}
    Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, 4, 3, 3, 3}
    ''' <summary>
    ''' These per-column values repeat entries 3 to 6 of FieldLengths and FieldPrecisions; changing
    ''' one copy without the other leaves them out of step.
    ''' </summary>
    Public Shared ReadOnly FieldLength_ProductUnitOfMeasureMultiplier As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUnitOfMeasureMultiplier As Integer = 4
    Public Shared ReadOnly FieldLength_ProductUomMin As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUomMin As Integer = 3
    Public Shared ReadOnly FieldLength_ProductUomMax As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUomMax As Integer = 3
    Public Shared ReadOnly FieldLength_ProductUomStep As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUomStep As Integer = 3

    ''' <summary>
    ''' Key of the record: set by NewGuid in the parameterless constructor or read from the reader,
    ''' then used as the UPDATE and DELETE filter and as the MERGE and bulk-delete match column.
    ''' </summary>
    Private m_gProductUnitOfMeasureID As Guid
    Private m_intProductID As Integer
    Private m_intUnitOfMeasureID As Integer
    Private m_decProductUnitOfMeasureMultiplier As Decimal
    ''' <summary>
    ''' Nothing in these three nullable fields is written as DBNull by SetParamsInsert,
    ''' SetParamsUpdate and SetRowMerge, and a DBNull read from the reader becomes Nothing again.
    ''' </summary>
    Private m_decProductUomMin As Decimal?
    Private m_decProductUomMax As Decimal?
    Private m_decProductUomStep As Decimal?

    ''' <summary>
    ''' True only for objects built with New() and never yet written; Save then issues an INSERT,
    ''' Delete skips the database, and the bulk Save includes the record even when it is not dirty.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except the key's; Save issues an UPDATE only when this is True, and
    ''' SetRowMerge copies it into __MODIFIED__ so the MERGE updates only flagged rows.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property ProductUnitOfMeasureID As Guid
        Get
            Return (Me.m_gProductUnitOfMeasureID)
        End Get
        Set(ByVal gProductUnitOfMeasureID As Guid)
            ' Unlike the other setters this one does not set m_blnIsDirty, so changing only the
            ' key raises PropertyChanged but makes neither Save nor the bulk Save write the
            ' record.
            If Not Object.Equals(Me.m_gProductUnitOfMeasureID, gProductUnitOfMeasureID) Then
                Me.m_gProductUnitOfMeasureID = gProductUnitOfMeasureID
                Me.RaisePropertyChanged("ProductUnitOfMeasureID")
            End If
        End Set
    End Property

    Public Property ProductID As Integer
        Get
            Return (Me.m_intProductID)
        End Get
        Set(ByVal intProductID As Integer)
            ' Object.Equals boxes both Integers and compares their values, so assigning the
            ' current value again skips the dirty flag and the event.
            If Not Object.Equals(Me.m_intProductID, intProductID) Then
                Me.m_intProductID = intProductID
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property UnitOfMeasureID As Integer
        Get
            Return (Me.m_intUnitOfMeasureID)
        End Get
        Set(ByVal intUnitOfMeasureID As Integer)
            If Not Object.Equals(Me.m_intUnitOfMeasureID, intUnitOfMeasureID) Then
                Me.m_intUnitOfMeasureID = intUnitOfMeasureID
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("UnitOfMeasureID")
            End If
        End Set
    End Property

    Public Property ProductUnitOfMeasureMultiplier As Decimal
        Get
            Return (Me.m_decProductUnitOfMeasureMultiplier)
        End Get
        Set(ByVal decProductUnitOfMeasureMultiplier As Decimal)
            ' Decimal equality ignores trailing zeros: replacing 1.5 with 1.50 compares equal, so
            ' the record stays clean and no event is raised, and the stored scale is left as it
            ' was.
            If Not Object.Equals(Me.m_decProductUnitOfMeasureMultiplier, decProductUnitOfMeasureMultiplier) Then
                Me.m_decProductUnitOfMeasureMultiplier = decProductUnitOfMeasureMultiplier
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ProductUnitOfMeasureMultiplier")
            End If
        End Set
    End Property

    Public Property ProductUomMin As Decimal?
        Get
            Return (Me.m_decProductUomMin)
        End Get
        Set(ByVal decProductUomMin As Decimal?)
            ' Boxing an empty Decimal? gives Nothing, so Object.Equals treats Nothing and Nothing
            ' as equal; going from Nothing to 2 or from 2 to Nothing counts as a change and marks
            ' the record dirty.
            If Not Object.Equals(Me.m_decProductUomMin, decProductUomMin) Then
                Me.m_decProductUomMin = decProductUomMin
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ProductUomMin")
            End If
        End Set
    End Property

    Public Property ProductUomMax As Decimal?
        Get
            Return (Me.m_decProductUomMax)
        End Get
        Set(ByVal decProductUomMax As Decimal?)
            If Not Object.Equals(Me.m_decProductUomMax, decProductUomMax) Then
                Me.m_decProductUomMax = decProductUomMax
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ProductUomMax")
            End If
        End Set
    End Property

    Public Property ProductUomStep As Decimal?
        Get
            Return (Me.m_decProductUomStep)
        End Get
        Set(ByVal decProductUomStep As Decimal?)
            If Not Object.Equals(Me.m_decProductUomStep, decProductUomStep) Then
                Me.m_decProductUomStep = decProductUomStep
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ProductUomStep")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key is generated on the client, so a new record already has its final ID before Save or
    ''' a bulk merge sends it, and the MERGE finds no matching row and inserts it.
    ''' </summary>
    Public Sub New()
        Me.m_gProductUnitOfMeasureID = System.Guid.NewGuid()
        Me.m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by fixed position, so the command must return the columns in CreateSelect's order; the
    ''' first four columns are cast without a DBNull check, and both flags stay False, so a loaded
    ''' record counts as stored and clean.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        Me.m_gProductUnitOfMeasureID = CType(drReader(0), Guid)
        Me.m_intProductID = CType(drReader(1), Integer)
        Me.m_intUnitOfMeasureID = CType(drReader(2), Integer)
        Me.m_decProductUnitOfMeasureMultiplier = CType(drReader(3), Decimal)
        Me.m_decProductUomMin = If(Not drReader.IsDBNull(4), CType(drReader(4), Decimal?), CType(Nothing, Decimal?))
        Me.m_decProductUomMax = If(Not drReader.IsDBNull(5), CType(drReader(5), Decimal?), CType(Nothing, Decimal?))
        Me.m_decProductUomStep = If(Not drReader.IsDBNull(6), CType(drReader(6), Decimal?), CType(Nothing, Decimal?))
    End Sub

    ''' <summary>
    ''' Reads only the columns that Ordinals found (index above -1); a missing column leaves its
    ''' field at the type default, and the record is treated as stored and clean, so Save writes
    ''' nothing until a setter marks it dirty.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        If (oOrdinals.FieldProductUnitOfMeasureID > (-1)) Then
            Me.m_gProductUnitOfMeasureID = CType(drReader(oOrdinals.FieldProductUnitOfMeasureID), Guid)
        End If
        If (oOrdinals.FieldProductID > (-1)) Then
            Me.m_intProductID = CType(drReader(oOrdinals.FieldProductID), Integer)
        End If
        If (oOrdinals.FieldUnitOfMeasureID > (-1)) Then
            Me.m_intUnitOfMeasureID = CType(drReader(oOrdinals.FieldUnitOfMeasureID), Integer)
        End If
        If (oOrdinals.FieldProductUnitOfMeasureMultiplier > (-1)) Then
            Me.m_decProductUnitOfMeasureMultiplier = CType(drReader(oOrdinals.FieldProductUnitOfMeasureMultiplier), Decimal)
        End If
        If (oOrdinals.FieldProductUomMin > (-1)) Then
            Me.m_decProductUomMin = If(Not drReader.IsDBNull(oOrdinals.FieldProductUomMin), CType(drReader(oOrdinals.FieldProductUomMin), Decimal?), CType(Nothing, Decimal?))
        End If
        If (oOrdinals.FieldProductUomMax > (-1)) Then
            Me.m_decProductUomMax = If(Not drReader.IsDBNull(oOrdinals.FieldProductUomMax), CType(drReader(oOrdinals.FieldProductUomMax), Decimal?), CType(Nothing, Decimal?))
        End If
        If (oOrdinals.FieldProductUomStep > (-1)) Then
            Me.m_decProductUomStep = If(Not drReader.IsDBNull(oOrdinals.FieldProductUomStep), CType(drReader(oOrdinals.FieldProductUomStep), Decimal?), CType(Nothing, Decimal?))
        End If
    End Sub

    ''' <summary>
    ''' Central point for change notification; every setter calls it after storing the new value, so
    ''' handlers already see the updated property.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Parameters are filled by index, so the order here must match the Parameters.Add order in
    ''' CreateInsert: key, ProductID, UnitOfMeasureID, multiplier, Min, Max, Step.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gProductUnitOfMeasureID
        scCommand.Parameters(1).Value = Me.m_intProductID
        scCommand.Parameters(2).Value = Me.m_intUnitOfMeasureID
        scCommand.Parameters(3).Value = Me.m_decProductUnitOfMeasureMultiplier
        ' A nullable without a value is sent as DBNull; both branches are boxed to Object so If
        ' can pick either a Decimal or DBNull.
        scCommand.Parameters(4).Value = CType(If(m_decProductUomMin.HasValue, m_decProductUomMin.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        scCommand.Parameters(5).Value = CType(If(m_decProductUomMax.HasValue, m_decProductUomMax.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        scCommand.Parameters(6).Value = CType(If(m_decProductUomStep.HasValue, m_decProductUomStep.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
    End Sub

    ''' <summary>
    ''' Same positions as the insert because CreateUpdate adds the key parameter first even though
    ''' the SQL uses it only in the WHERE clause; the names in the SQL, not the positions, bind the
    ''' values.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gProductUnitOfMeasureID
        scCommand.Parameters(1).Value = Me.m_intProductID
        scCommand.Parameters(2).Value = Me.m_intUnitOfMeasureID
        scCommand.Parameters(3).Value = Me.m_decProductUnitOfMeasureMultiplier
        scCommand.Parameters(4).Value = CType(If(m_decProductUomMin.HasValue, m_decProductUomMin.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        scCommand.Parameters(5).Value = CType(If(m_decProductUomMax.HasValue, m_decProductUomMax.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        scCommand.Parameters(6).Value = CType(If(m_decProductUomStep.HasValue, m_decProductUomStep.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
    End Sub

    ''' <summary>
    ''' The delete command has a single parameter, the key, at position 0.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gProductUnitOfMeasureID
    End Sub

    ''' <summary>
    ''' Row columns 0 to 7 follow CreateBulkMergeTable's order; column 7 carries m_blnIsDirty into
    ''' the NOT NULL __MODIFIED__ column, which decides whether a matched row is updated.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = Me.m_gProductUnitOfMeasureID
        drRow(1) = Me.m_intProductID
        drRow(2) = Me.m_intUnitOfMeasureID
        drRow(3) = Me.m_decProductUnitOfMeasureMultiplier
        drRow(4) = CType(If(m_decProductUomMin.HasValue, m_decProductUomMin.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        drRow(5) = CType(If(m_decProductUomMax.HasValue, m_decProductUomMax.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        drRow(6) = CType(If(m_decProductUomStep.HasValue, m_decProductUomStep.GetValueOrDefault, CType(DBNull.Value, Object)), Object)
        drRow(7) = Me.m_blnIsDirty
    End Sub

    ''' <summary>
    ''' The bulk delete table has only the key column, so only the ID travels to #Source.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = Me.m_gProductUnitOfMeasureID
    End Sub

    ''' <summary>
    ''' Counts every row in the table, since no WHERE clause is passed; the scalar from COUNT(*) is
    ''' converted to Integer.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return (CType(LoadFromScalar(scCommand), Integer))
        End Using
    End Function

    ''' <summary>
    ''' Reads the whole table with no ORDER BY, so row order is whatever the server returns; an
    ''' empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbSmsProductUnitOfMeasure)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return (LoadFromCommandList(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Filters on the key with a typed UniqueIdentifier parameter; returns Nothing when no row
    ''' matches and only the first row if more came back.
    ''' </summary>
    Public Shared Function LoadByID(ByVal gProductUnitOfMeasureID As Guid, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As DbSmsProductUnitOfMeasure
        Using scCommand As SqlCommand = CreateSelect(New String() {"[ProductUnitOfMeasureID] = @ProductUnitOfMeasureID"}, New SqlClient.SqlParameter() {CreateParam("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier, gProductUnitOfMeasureID)}, Nothing, scConnection, stTransaction)
            Return (LoadFromCommand(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' A new record is inserted even if no property was set; a stored record is updated only when
    ''' dirty, and a stored, clean record causes no database call. Flags are cleared only after
    ''' ExecuteNonQuery returns, so a failed command leaves them unchanged for a retry.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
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
    ''' A record that was never inserted is skipped; after a delete the flags are not touched, so
    ''' calling Save later on the same object issues an UPDATE only if it is dirty.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
        If Not Me.m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Uploads only new or dirty records and merges with insert and update but no delete, so rows
    ''' not in the list stay in the table. Example: of three records, one loaded and unchanged, one
    ''' new, one edited, two are uploaded; the result is one insert and one update. An empty
    ''' selection still runs the merge and returns all zeros.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsProductUnitOfMeasure), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
        Dim oRecord As DbSmsProductUnitOfMeasure
        Dim lstModifiedRecords As New LinkedList(Of DbSmsProductUnitOfMeasure)
        For Each oRecord In lstRecords
            If (oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty) Then
                lstModifiedRecords.AddLast(oRecord)
            End If
        Next
        Return (BulkMerge(lstModifiedRecords.ToArray, True, True, False, scConnection, stTransaction))
    End Function

    ''' <summary>
    ''' Uploads every record and allows deletes with no partition fields, so any table row whose key
    ''' is absent from the list is removed; an empty list therefore deletes every row. Matched
    ''' records that are not dirty are uploaded but not updated.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsProductUnitOfMeasure), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
        Return (BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction))
    End Function

    ''' <summary>
    ''' Deletes by key in one statement and returns the affected row count; records never inserted
    ''' simply match nothing.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsProductUnitOfMeasure), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
        Return (BulkDelete(lstRecords.ToArray, scConnection, stTransaction))
    End Function

    ''' <summary>
    ''' Runs the steps in a fixed order: create #Source, bulk-copy, MERGE, drop. Table creation sits
    ''' outside the Try, so if it fails no drop is attempted. Record flags are cleared only after
    ''' the merge succeeded, for every record passed in, including matched rows the MERGE did not
    ''' update.
    ''' </summary>
    Protected Shared Function BulkMerge(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Changes
        Dim oChanges As Changes
        Dim oException As Exception = Nothing
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            ' On success the temp table is always dropped. On failure it is dropped only when no
            ' transaction was given; inside a transaction it is left in place and the caller's
            ' transaction handling determines what happens to it.
            If (oException Is Nothing OrElse stTransaction Is Nothing) Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        ' The captured exception is rethrown only after the cleanup above has run, so the drop
        ' never hides the original error.
        If (Not oException Is Nothing) Then Throw oException
        For Each oRecord As DbSmsProductUnitOfMeasure In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return (oChanges)
    End Function

    ''' <summary>
    ''' Same create, upload, execute and conditional drop sequence as BulkMerge, but with a
    ''' one-column #Source and a joined DELETE; the return value is the number of rows the DELETE
    ''' affected.
    ''' </summary>
    Protected Shared Function BulkDelete(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Integer
        Dim oException As Exception = Nothing
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each oRecord As DbSmsProductUnitOfMeasure In atRecords
                    Dim drRow As DataRow = dtTable.NewRow
                    oRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                ' Column mappings are added by name, so the DataTable columns must be named
                ' exactly as the temp table columns.
                Using oBCP As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    oBCP.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dtTable.Columns
                        oBCP.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    oBCP.WriteToServer(dtTable)
                End Using
            End Using
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return (scDelete.ExecuteNonQuery)
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            If (oException Is Nothing OrElse stTransaction Is Nothing) Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If (Not oException Is Nothing) Then Throw oException
    End Function

    ''' <summary>
    ''' Counts the OUTPUT rows of the MERGE by their $action text, compared in lower case; rows with
    ''' any other action text are ignored. Example: two inserts and one update give Changes(2, 1, 0)
    ''' with Total 3. Matched rows whose __MODIFIED__ is 0 produce no output and so are not counted.
    ''' </summary>
    Protected Shared Function ProcessMerge(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read
                    ' Only column 0, the action, is read; the __RecordIndex__ that the MERGE also
                    ' returns in column 1 is not used here.
                    Select Case CType(drReader(0), String).ToLower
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
        Return (New Changes(intInserted, intUpdated, intDeleted))
    End Function

    ''' <summary>
    ''' Builds one DataRow per record through SetRowMerge and sends them in a single bulk copy into
    ''' #Source; __RecordIndex__ has no DataTable column, so the server fills it from its
    ''' IDENTITY(0, 1) seed.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        Using dtTable As DataTable = CreateBulkMergeTable()
            For Each oRecord As DbSmsProductUnitOfMeasure In atRecords
                Dim drRow As DataRow = dtTable.NewRow
                oRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            Using oBCP As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                oBCP.DestinationTableName = "#Source"
                For Each oColumn As DataColumn In dtTable.Columns
                    oBCP.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                oBCP.WriteToServer(dtTable)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        ' The temp table mirrors the data columns plus the identity __RecordIndex__, which is
        ' echoed by the MERGE OUTPUT, and the NOT NULL __MODIFIED__ flag; a #Source already
        ' present on the connection makes this CREATE fail.
        Dim strSQL As String = "CREATE TABLE [#Source] ([ProductUnitOfMeasureID] UNIQUEIDENTIFIER, [ProductID] INT, [UnitOfMeasureID] INT, [ProductUnitOfMeasureMultiplier] DECIMAL(29,9), [ProductUomMin] DECIMAL(29,9), [ProductUomMax] DECIMAL(29,9), [ProductUomStep] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        ' The delete variant needs only the key column that CreateBulkDelete joins on.
        Dim strSQL As String = "CREATE TABLE [#Source] ([ProductUnitOfMeasureID] UNIQUEIDENTIFIER)"
        Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Drops #Source on the same connection and transaction that created it, so a later bulk call
    ''' can create it again.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
        Dim strSQL As String = "DROP TABLE [#Source]"
        Using scDrop As New SqlCommand(strSQL, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names and order must match SetRowMerge's indexes 0 to 7 and, by name, the #Source
    ''' columns for the bulk copy mappings.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("ProductUnitOfMeasure")
        dtTable.Columns.Add("ProductUnitOfMeasureID", GetType(Guid))
        dtTable.Columns.Add("ProductID", GetType(Integer))
        dtTable.Columns.Add("UnitOfMeasureID", GetType(Integer))
        dtTable.Columns.Add("ProductUnitOfMeasureMultiplier", GetType(Decimal))
        ' Nullable values reach these columns as DBNull from SetRowMerge, so the Decimal columns
        ' accept missing values.
        dtTable.Columns.Add("ProductUomMin", GetType(Decimal))
        dtTable.Columns.Add("ProductUomMax", GetType(Decimal))
        dtTable.Columns.Add("ProductUomStep", GetType(Decimal))
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return (dtTable)
    End Function

    ''' <summary>
    ''' The single key column lines up with SetRowDelete's index 0 and the one-column #Source.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("ProductUnitOfMeasure")
        dtTable.Columns.Add("ProductUnitOfMeasureID", GetType(Guid))
        Return (dtTable)
    End Function

    ''' <summary>
    ''' Returns the raw first column of the first row; callers convert the value themselves.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlClient.SqlCommand) As Object
        Return (scCommand.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Builds an object only from the first row; with no rows the result is Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlClient.SqlCommand) As DbSmsProductUnitOfMeasure
        Dim oRecord As DbSmsProductUnitOfMeasure = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If (drReader.Read) Then
                    oRecord = New DbSmsProductUnitOfMeasure(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return (oRecord)
    End Function

    ''' <summary>
    ''' Builds one object per row in reader order through the positional constructor; zero rows give
    ''' an empty list.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlClient.SqlCommand) As List(Of DbSmsProductUnitOfMeasure)
        Dim lstRecords As New List(Of DbSmsProductUnitOfMeasure)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsProductUnitOfMeasure(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return (lstRecords)
    End Function

    ''' <summary>
    ''' Char, VarChar and Text are switched to their Unicode types NChar, NVarChar and NText before
    ''' the parameter is built; every other type passes through unchanged, so a VarChar request
    ''' becomes an NVarChar parameter.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlClient.SqlParameter
        Select Case sdtType
            Case SqlDbType.Char
                sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar
                sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text
                sdtType = SqlDbType.NText
        End Select
        Return (New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue})
    End Function

    ''' <summary>
    ''' Each WHERE fragment is wrapped in parentheses and joined with AND, so {"a = 1", "b = 2"}
    ''' becomes WHERE (a = 1) AND (b = 2) on two lines; Nothing or an empty array leaves the count
    ''' unfiltered.
    ''' </summary>
    Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlClient.SqlParameter(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf & "FROM [ProductUnitOfMeasure]"
        ' The fragments are pasted into the SQL as text; values should travel in aspParams and be
        ' referenced by name in the fragments.
        If ((Not astrWhere Is Nothing) AndAlso (astrWhere.Length > 0)) Then
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If ((Not aspParams Is Nothing) AndAlso (aspParams.Length > 0)) Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return (scCommand)
    End Function

    ''' <summary>
    ''' Shorthand with a limit of -1, which means no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlClient.SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Return (CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction))
    End Function

    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlClient.SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strSQL As String
        ' A negative limit returns all rows; zero or more becomes TOP, for example 10 gives SELECT
        ' TOP (10) followed by the column list.
        If (intLimit < 0) Then
            strSQL = "SELECT "
        Else
            strSQL = ("SELECT TOP (" & intLimit & ") ")
        End If
        ' This column order must stay in step with EscapedSelectFields and the positional reads in
        ' the protected constructor.
        strSQL &= "[ProductUnitOfMeasureID], [ProductID], [UnitOfMeasureID], [ProductUnitOfMeasureMultiplier], [ProductUomMin], [ProductUomMax], [ProductUomStep]" & vbCrLf & "FROM [ProductUnitOfMeasure]"
        If ((Not astrWhere Is Nothing) AndAlso (astrWhere.Length > 0)) Then
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If ((Not astrSort Is Nothing) AndAlso (astrSort.Length > 0)) Then
            ' Sort entries are joined with commas as given, so each one may carry its own ASC or
            ' DESC, for example {"[ProductID] DESC", "[UnitOfMeasureID]"}.
            strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", CType(astrSort, String()))
        End If
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If ((Not aspParams Is Nothing) AndAlso (aspParams.Length > 0)) Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return (scCommand)
    End Function

    ''' <summary>
    ''' Parameters are added in the order that SetParamsInsert fills by index; the decimal
    ''' parameters have no precision or scale set here.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strSQL As String = "INSERT INTO [ProductUnitOfMeasure] ([ProductUnitOfMeasureID], [ProductID], [UnitOfMeasureID], [ProductUnitOfMeasureMultiplier], [ProductUomMin], [ProductUomMax], [ProductUomStep])" & vbCrLf & "VALUES (@ProductUnitOfMeasureID, @ProductID, @UnitOfMeasureID, @ProductUnitOfMeasureMultiplier, @ProductUomMin, @ProductUomMax, @ProductUomStep)"
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@UnitOfMeasureID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductUnitOfMeasureMultiplier", SqlDbType.Decimal)
        scCommand.Parameters.Add("@ProductUomMin", SqlDbType.Decimal)
        scCommand.Parameters.Add("@ProductUomMax", SqlDbType.Decimal)
        scCommand.Parameters.Add("@ProductUomStep", SqlDbType.Decimal)
        Return (scCommand)
    End Function

    ''' <summary>
    ''' Every data column is rewritten from the object, not only the changed ones; the key parameter
    ''' is added first to keep SetParamsUpdate's positions.
    ''' </summary>
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strSQL As String = "UPDATE [ProductUnitOfMeasure]" & vbCrLf & "SET [ProductID] = @ProductID, [UnitOfMeasureID] = @UnitOfMeasureID, [ProductUnitOfMeasureMultiplier] = @ProductUnitOfMeasureMultiplier, [ProductUomMin] = @ProductUomMin, [ProductUomMax] = @ProductUomMax, [ProductUomStep] = @ProductUomStep" & vbCrLf & "WHERE ([ProductUnitOfMeasureID] = @ProductUnitOfMeasureID)"
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@UnitOfMeasureID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductUnitOfMeasureMultiplier", SqlDbType.Decimal)
        scCommand.Parameters.Add("@ProductUomMin", SqlDbType.Decimal)
        scCommand.Parameters.Add("@ProductUomMax", SqlDbType.Decimal)
        scCommand.Parameters.Add("@ProductUomStep", SqlDbType.Decimal)
        Return (scCommand)
    End Function

    Protected Shared Function CreateDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        ' Removes at most the row with this key; the count ExecuteNonQuery returns is not passed
        ' back to Delete's caller.
        Dim strSQL As String = "DELETE FROM [ProductUnitOfMeasure]" & vbCrLf & "WHERE [ProductUnitOfMeasureID] = @ProductUnitOfMeasureID"
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier)
        Return (scCommand)
    End Function

    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        ' Rows match when both keys are equal or both are NULL, so a NULL key in #Source pairs
        ' with a NULL key in the table instead of being treated as unmatched.
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & "MERGE INTO [ProductUnitOfMeasure] AS d" & vbCrLf & "USING [#Source] AS s" & vbCrLf & "ON (((d.[ProductUnitOfMeasureID] IS NOT NULL AND s.[ProductUnitOfMeasureID] IS NOT NULL AND d.[ProductUnitOfMeasureID] = s.[ProductUnitOfMeasureID]) OR (d.[ProductUnitOfMeasureID] IS NULL AND s.[ProductUnitOfMeasureID] IS NULL)))" & vbCrLf
        ' Partition fields add equality conditions on each named column to the match; all callers
        ' here pass Nothing, so matching uses the key alone.
        If ((Not astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
            strSQL &= "AND (" & String.Join(") AND (", CType(astrPartitionFields, String()).Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf
        End If
        If blnInsert Then
            ' Source rows with no matching key are inserted with all seven data columns;
            ' __MODIFIED__ is not consulted for inserts.
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSQL &= "    THEN INSERT ([ProductUnitOfMeasureID], [ProductID], [UnitOfMeasureID], [ProductUnitOfMeasureMultiplier], [ProductUomMin], [ProductUomMax], [ProductUomStep])" & vbCrLf
            strSQL &= "    VALUES (s.[ProductUnitOfMeasureID], s.[ProductID], s.[UnitOfMeasureID], s.[ProductUnitOfMeasureMultiplier], s.[ProductUomMin], s.[ProductUomMax], s.[ProductUomStep])" & vbCrLf
        End If
        ' With no partition fields, every table row that no source row matches is deleted; with
        ' partition fields, the delete is limited to rows whose partition columns equal parameters
        ' named after those fields.
        If blnDelete Then
            If ((Not astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", CType(astrPartitionFields, String()).Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSQL &= "    THEN DELETE" & vbCrLf
        End If
        If blnUpdate Then
            ' Matched rows are updated only when their __MODIFIED__ flag is 1, so clean records
            ' uploaded by Sync are matched but left untouched and produce no OUTPUT row.
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strSQL &= "    THEN UPDATE SET d.[ProductID] = s.[ProductID], d.[UnitOfMeasureID] = s.[UnitOfMeasureID], d.[ProductUnitOfMeasureMultiplier] = s.[ProductUnitOfMeasureMultiplier], d.[ProductUomMin] = s.[ProductUomMin], d.[ProductUomMax] = s.[ProductUomMax], d.[ProductUomStep] = s.[ProductUomStep]" & vbCrLf
        End If
        ' Each affected row writes its action and source __RecordIndex__ into the @Output table
        ' variable, and the final SELECT returns those rows for ProcessMerge to read.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSQL &= "SELECT * FROM @Output"
        Return (New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT})
    End Function

    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        ' Uses the same null-aware key match as the MERGE, so a NULL key in #Source deletes table
        ' rows whose key is NULL.
        Dim strSQL As String = "DELETE d" & vbCrLf & "FROM [ProductUnitOfMeasure] d" & vbCrLf & "INNER JOIN [#Source] s ON (((d.[ProductUnitOfMeasureID] IS NOT NULL AND s.[ProductUnitOfMeasureID] IS NOT NULL AND d.[ProductUnitOfMeasureID] = s.[ProductUnitOfMeasureID]) OR (d.[ProductUnitOfMeasureID] IS NULL AND s.[ProductUnitOfMeasureID] IS NULL)))"
        Return (New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT})
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return ("[" & strName.Replace("]", "]]") & "]")
    End Function

    ''' <summary>
    ''' Resolves column positions by name for readers whose column order is not CreateSelect's; each
    ''' field holds the reader ordinal, or -1 when the column is absent.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldProductUnitOfMeasureID As Integer
        Public FieldProductID As Integer
        Public FieldUnitOfMeasureID As Integer
        Public FieldProductUnitOfMeasureMultiplier As Integer
        Public FieldProductUomMin As Integer
        Public FieldProductUomMax As Integer
        Public FieldProductUomStep As Integer

        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            Dim astrFields As New List(Of String)
            For intFieldIndex As Integer = 0 To drReader.FieldCount - 1
                ' Reader column names are lower-cased before lookup, so matching ignores the case
                ' of the column names.
                astrFields.Add(drReader.GetName(intFieldIndex).ToLower)
            Next
            ' The prefix is prepended without lower-casing, so it must be passed in lower case;
            ' with prefix "pu." the key is found at the column named pu.productunitofmeasureid. If
            ' two columns share a name, IndexOf returns the first.
            Me.FieldProductUnitOfMeasureID = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "productunitofmeasureid"))
            Me.FieldProductID = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "productid"))
            Me.FieldUnitOfMeasureID = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "unitofmeasureid"))
            Me.FieldProductUnitOfMeasureMultiplier = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "productunitofmeasuremultiplier"))
            Me.FieldProductUomMin = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "productuommin"))
            Me.FieldProductUomMax = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "productuommax"))
            Me.FieldProductUomStep = astrFields.IndexOf((If(strFieldPrefix, String.Empty) & "productuomstep"))
        End Sub
    End Class

    ''' <summary>
    ''' Result of a bulk merge: the per-action counts from ProcessMerge plus their sum in Total.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Total is the sum of the three counts, for example 2 + 1 + 0 = 3; Integer addition in
            ' VB is checked, so a sum beyond Integer range throws an OverflowException.
            Me.Total = CInt(intInserted + intUpdated + intDeleted)
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Same unfiltered COUNT(*) as GetCount, with the scalar awaited before the command is
    ''' disposed.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CType(Await LoadFromScalarAsync(scCommand), Integer)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductUnitOfMeasure))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same key filter as LoadByID; the task returns Nothing when no row matches.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal gProductUnitOfMeasureID As Guid, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsProductUnitOfMeasure)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[ProductUnitOfMeasureID] = @ProductUnitOfMeasureID"}, New SqlClient.SqlParameter() {CreateParam("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier, gProductUnitOfMeasureID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same insert-or-update choice as Save; flags are cleared only after the awaited command
    ''' completes without an exception.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task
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

    Public Async Function DeleteAsync(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If Not Me.m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same selection of new or dirty records as the synchronous Save, then an awaited merge
    ''' without deletes.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsProductUnitOfMeasure), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Dim oRecord As DbSmsProductUnitOfMeasure
        Dim lstModifiedRecords As New LinkedList(Of DbSmsProductUnitOfMeasure)
        For Each oRecord In lstRecords
            If (oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty) Then
                lstModifiedRecords.AddLast(oRecord)
            End If
        Next
        Return Await BulkMergeAsync(lstModifiedRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, rows whose key is absent from the list are deleted from the whole table.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsProductUnitOfMeasure), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsProductUnitOfMeasure), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Mirrors BulkMerge step by step; the cleanup drop in Finally runs synchronously through
    ''' DropSourceTempTable, and the flags are cleared only after the merge returned.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim oChanges As Changes
        Dim oException As Exception = Nothing
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            If (oException Is Nothing OrElse stTransaction Is Nothing) Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If (Not oException Is Nothing) Then Throw oException
        For Each oRecord As DbSmsProductUnitOfMeasure In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return (oChanges)
    End Function

    ''' <summary>
    ''' Mirrors BulkDelete with awaited table creation, bulk copy and DELETE; the temp table is
    ''' dropped under the same condition.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)
        Dim oException As Exception = Nothing
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each oRecord As DbSmsProductUnitOfMeasure In atRecords
                    Dim drRow As DataRow = dtTable.NewRow
                    oRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                Using oBCP As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    oBCP.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dtTable.Columns
                        oBCP.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    Await oBCP.WriteToServerAsync(dtTable)
                End Using
            End Using
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return Await scDelete.ExecuteNonQueryAsync
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            If (oException Is Nothing OrElse stTransaction Is Nothing) Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If (Not oException Is Nothing) Then Throw oException
    End Function

    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        ' Reads the MERGE OUTPUT rows asynchronously and counts them exactly as ProcessMerge does.
        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync
                    Select Case CType(drReader(0), String).ToLower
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
        Return (New Changes(intInserted, intUpdated, intDeleted))
    End Function

    ''' <summary>
    ''' Same row building and name-based column mapping as UploadMergeRecordsToTemp; only the bulk
    ''' copy write is awaited.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbSmsProductUnitOfMeasure(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        Using dtTable As DataTable = CreateBulkMergeTable()
            For Each oRecord As DbSmsProductUnitOfMeasure In atRecords
                Dim drRow As DataRow = dtTable.NewRow
                oRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            Using oBCP As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                oBCP.DestinationTableName = "#Source"
                For Each oColumn As DataColumn In dtTable.Columns
                    oBCP.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                Await oBCP.WriteToServerAsync(dtTable)
            End Using
        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        ' The SQL must stay identical to CreateMergeSourceTempTable, since both paths feed the
        ' same MERGE text from CreateBulkMerge.
        Dim strSQL As String = "CREATE TABLE [#Source] ([ProductUnitOfMeasureID] UNIQUEIDENTIFIER, [ProductID] INT, [UnitOfMeasureID] INT, [ProductUnitOfMeasureMultiplier] DECIMAL(29,9), [ProductUomMin] DECIMAL(29,9), [ProductUomMax] DECIMAL(29,9), [ProductUomStep] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        Dim strSQL As String = "CREATE TABLE [#Source] ([ProductUnitOfMeasureID] UNIQUEIDENTIFIER)"
        Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
        Dim strSQL As String = "DROP TABLE [#Source]"
        Using scDrop As New SqlCommand(strSQL, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            Await scDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync
    End Function

    ''' <summary>
    ''' Awaited twin of LoadFromCommand: first row only, Nothing when the reader returns no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of DbSmsProductUnitOfMeasure)
        Dim oRecord As DbSmsProductUnitOfMeasure = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                If Await drReader.ReadAsync Then
                    oRecord = New DbSmsProductUnitOfMeasure(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return (oRecord)
    End Function

    ''' <summary>
    ''' Awaited twin of LoadFromCommandList: one object per row through the positional constructor,
    ''' empty list on no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of List(Of DbSmsProductUnitOfMeasure))
        Dim lstRecords As New List(Of DbSmsProductUnitOfMeasure)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsProductUnitOfMeasure(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return (lstRecords)
    End Function
End Class
