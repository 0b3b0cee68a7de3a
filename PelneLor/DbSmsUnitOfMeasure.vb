' Maps rows of the [UnitOfMeasure] table to objects and writes them back, one record at a time or
' in bulk. Single-record Save and Delete choose INSERT, UPDATE or DELETE from the new and dirty
' flags, which the property setters, constructors and save paths keep up to date. Bulk operations
' create a per-connection #Source temp table, fill it with SqlBulkCopy, then run one MERGE or
' joined DELETE against it and drop it. The caller opens and owns the connection and any
' transaction. Every sync method has an Async twin that follows the same steps in the same order.
Imports System.Data.SqlClient

Public Class DbSmsUnitOfMeasure
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' A record built this way is new, so the first Save inserts it. Records built from a reader
    ''' keep IsNew at its default of False and are updated instead.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads the three columns by fixed position, so the reader must return them in the order
    ''' CreateSelect emits: ID, description, active. A NULL in any of these columns fails the cast,
    ''' because CType does not turn DBNull into Nothing.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Read the primary key value
        m_intUnitOfMeasureID = CType(drReader(0), Integer)
        ' Read the other values
        m_strUnitOfMeasureDescription = CType(drReader(1), String)
        m_blnUnitOfMeasureActive = CType(drReader(2), Boolean)
    End Sub


    ''' <summary>
    ''' Reads only the columns that Ordinals found; any field whose ordinal is -1 keeps its default
    ''' (0, Nothing or False). This lets the reader come from a query with other columns, a
    ''' different column order or prefixed names.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldUnitOfMeasureID > -1 Then m_intUnitOfMeasureID = CType(drReader(oOrdinals.FieldUnitOfMeasureID), Integer)
        If oOrdinals.FieldUnitOfMeasureDescription > -1 Then m_strUnitOfMeasureDescription = CType(drReader(oOrdinals.FieldUnitOfMeasureDescription), String)
        If oOrdinals.FieldUnitOfMeasureActive > -1 Then m_blnUnitOfMeasureActive = CType(drReader(oOrdinals.FieldUnitOfMeasureActive), Boolean)
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every property setter calls this only after the value has actually changed, so bound
    ''' listeners never see events for no-op assignments.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    
    ''' <summary>
    ''' Resolves column positions once per reader so that each row can be read by index instead of
    ''' by name.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFieldNames As New Generic.List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                ' Names are lowercased so the match ignores case, but the prefix is appended
                ' unchanged. A prefix therefore only matches if the caller passes it in lowercase,
                ' for example "uom_" finding a column named "UOM_UnitOfMeasureID".
                lstFieldNames.Add(drReader.GetName(intField).ToLower)
            Next
            ' IndexOf returns -1 when the column is absent, which the reader constructor treats as
            ' "skip", and it returns the first match if a name appears twice.
            FieldUnitOfMeasureID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "unitofmeasureid")
            FieldUnitOfMeasureDescription = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "unitofmeasuredescription")
            FieldUnitOfMeasureActive = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "unitofmeasureactive")
        End Sub

        Public FieldUnitOfMeasureID As Integer
        Public FieldUnitOfMeasureDescription As Integer
        Public FieldUnitOfMeasureActive As Integer

    End Class ' Ordinals

    ''' <summary>
    ''' Column order matches CreateSelect and the positional reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields() As String = {"[UnitOfMeasureID]", "[UnitOfMeasureDescription]", "[UnitOfMeasureActive]"}

    ''' <summary>
    ''' Parameter positions follow the order in which CreateInsert adds them. The ID is left out
    ''' because the database generates it.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strUnitOfMeasureDescription
        scCommand.Parameters(1).Value = m_blnUnitOfMeasureActive
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intUnitOfMeasureID
        scCommand.Parameters(1).Value = m_strUnitOfMeasureDescription
        scCommand.Parameters(2).Value = m_blnUnitOfMeasureActive
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intUnitOfMeasureID
    End Sub


    ''' <summary>
    ''' Assigned to CommandTimeout on every command built here, which SqlCommand measures in
    ''' seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Must match the BIT column that CreateMergeSourceTempTable declares in #Source; the MERGE
    ''' updates only rows where this flag is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
    ''' <summary>
    ''' Indexed in the same column order as EscapedSelectFields; Nothing means the column has no
    ''' length limit to report.
    ''' </summary>
    Public Shared ReadOnly FieldLengths() As Integer? = {Nothing, 50, Nothing}
    Public Shared ReadOnly FieldPrecisions() As Integer? = {Nothing, Nothing, Nothing}


    Public Shared ReadOnly FieldLength_UnitOfMeasureDescription As Integer = 50

    Private m_intUnitOfMeasureID As Integer
    Private m_strUnitOfMeasureDescription As String
    Private m_blnUnitOfMeasureActive As Boolean
    ''' <summary>
    ''' True only for records that have not yet been inserted; Save, SaveAsync and the bulk merges
    ''' clear it.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by the description and active setters. Save skips the UPDATE when this is False and the
    ''' record is not new.
    ''' </summary>
    Private m_blnIsDirty As Boolean


    Public Property UnitOfMeasureID As Integer
        Get
            Return m_intUnitOfMeasureID
        End Get
        Set(value As Integer)
            ' Unlike the other setters, changing the ID does not mark the record dirty, so Save
            ' sends no UPDATE for an ID-only change. The save paths rely on this when they write
            ' back generated IDs.
            If Not Object.Equals(m_intUnitOfMeasureID, value) Then
                m_intUnitOfMeasureID = value
                RaisePropertyChanged("UnitOfMeasureID")
            End If
        End Set
    End Property

    Public Property UnitOfMeasureDescription As String
        Get
            Return m_strUnitOfMeasureDescription
        End Get
        Set(value As String)
            ' Object.Equals handles Nothing on either side, so changing from Nothing to "" still
            ' counts as a change.
            If Not Object.Equals(m_strUnitOfMeasureDescription, value) Then
                m_strUnitOfMeasureDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("UnitOfMeasureDescription")
            End If
        End Set
    End Property

    Public Property UnitOfMeasureActive As Boolean
        Get
            Return m_blnUnitOfMeasureActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnUnitOfMeasureActive, value) Then
                m_blnUnitOfMeasureActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("UnitOfMeasureActive")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Counts returned by the bulk merges, where Total is the sum of the other three. For example,
    ''' New Changes(2, 1, 0) gives a Total of 3.
    ''' </summary>
    Public Structure Changes

        Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

    End Structure ' Changes


    ''' <summary>
    ''' Counts every row in the table, because no WHERE clauses or parameters are passed.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using 'scCommand
    End Function

    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using 'scCommand
    End Function


    ''' <summary>
    ''' Loads every row in the table unsorted, because no filter, sort or limit is passed.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsUnitOfMeasure)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsUnitOfMeasure))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function


    ''' <summary>
    ''' Returns Nothing when no row has the ID. If several rows matched, only the first one read
    ''' would be returned.
    ''' </summary>
    Public Shared Function LoadByID(intUnitOfMeasureID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsUnitOfMeasure
        Using scCommand As SqlCommand = CreateSelect({"[UnitOfMeasureID] = @UnitOfMeasureID"}, {CreateParam("@UnitOfMeasureID", SqlDbType.Int, intUnitOfMeasureID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadByIDAsync(intUnitOfMeasureID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsUnitOfMeasure)
        Using scCommand As SqlCommand = CreateSelect({"[UnitOfMeasureID] = @UnitOfMeasureID"}, {CreateParam("@UnitOfMeasureID", SqlDbType.Int, intUnitOfMeasureID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using 'scCommand
    End Function


    ''' <summary>
    ''' Inserts a new record, updates a dirty one, and does nothing for a record that is neither. A
    ''' failing command throws before the flags are reset, so the record stays new or dirty and can
    ''' be retried.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' The insert batch ends with SELECT * FROM @Output, so this reader returns the
                ' generated ID as its single column.
                Using drReader As SqlDataReader = scCommand.ExecuteReader
                    Try
                        If drReader.Read Then
                            ' Goes through the property, so listeners receive PropertyChanged for
                            ' the new ID without the record being marked dirty.
                            UnitOfMeasureID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using 'drReader
                ' Cleared even if the reader returned no row; in that case the ID stays at its
                ' previous value.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        End If
    End Sub

    ''' <summary>
    ''' Same steps as Save: reads the generated ID after an insert, or runs an update only when the
    ''' record is dirty.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
                    Try
                        If Await drReader.ReadAsync Then
                            UnitOfMeasureID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using 'drReader
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        End If
    End Function


    ''' <summary>
    ''' New records were never inserted, so nothing is sent for them. The flags are left unchanged,
    ''' so calling Save again on a deleted record runs an UPDATE, not an INSERT.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function


    ''' <summary>
    ''' Only new or dirty records are uploaded, so an all-clean list still creates and drops the
    ''' temp table and returns a zero Changes. Deletion is off, so rows missing from the list are
    ''' kept.
    ''' </summary>
    Public Shared Function Save(lstRecords As Generic.List(Of DbSmsUnitOfMeasure), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim llstDirtyRecords As New Generic.LinkedList(Of DbSmsUnitOfMeasure), dbRecord As DbSmsUnitOfMeasure
        ' Collect all new or dirty records
        For Each dbRecord In lstRecords
            If dbRecord.m_blnIsNew OrElse dbRecord.m_blnIsDirty Then llstDirtyRecords.AddLast(dbRecord)
        Next dbRecord
        ' The filtered array, not the caller's list, is what ProcessMerge indexes by record index,
        ' so IDs are written back to the right objects.
        Return BulkMerge(llstDirtyRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    Public Shared Async Function SaveAsync(lstRecords As Generic.List(Of DbSmsUnitOfMeasure), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim llstDirtyRecords As New Generic.LinkedList(Of DbSmsUnitOfMeasure), dbRecord As DbSmsUnitOfMeasure
        ' Collect all new or dirty records
        For Each dbRecord In lstRecords
            If dbRecord.m_blnIsNew OrElse dbRecord.m_blnIsDirty Then llstDirtyRecords.AddLast(dbRecord)
        Next dbRecord
        Return Await BulkMergeAsync(llstDirtyRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function


    ''' <summary>
    ''' Uploads every record and enables WHEN NOT MATCHED BY SOURCE without a partition, so any
    ''' table row whose ID is not in the list is deleted. Clean records are still uploaded so that
    ''' they count as matched, but their modified flag is 0, so they are not updated.
    ''' </summary>
    Public Shared Function Sync(lstRecords As Generic.List(Of DbSmsUnitOfMeasure), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function SyncAsync(lstRecords As Generic.List(Of DbSmsUnitOfMeasure), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function


    ''' <summary>
    ''' Deletes by ID through a temp-table join. The return value is the number of table rows the
    ''' DELETE affected, not the list length.
    ''' </summary>
    Public Shared Function Delete(lstRecords As Generic.List(Of DbSmsUnitOfMeasure), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(lstRecords As Generic.List(Of DbSmsUnitOfMeasure), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function


    ''' <summary>
    ''' Column positions follow CreateBulkMergeTable. A new record carries ID 0 here, not NULL, so
    ''' in the MERGE it matches no row unless the table actually holds ID 0.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow.Item(0) = m_intUnitOfMeasureID
        drRow.Item(1) = m_strUnitOfMeasureDescription
        drRow.Item(2) = m_blnUnitOfMeasureActive
        drRow.Item(3) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Column 0 is the only column of CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow.Item(0) = m_intUnitOfMeasureID
    End Sub


    ''' <summary>
    ''' Order matters: create #Source, bulk copy into it, run the MERGE, drop #Source, then reset
    ''' flags. An exception is held until the drop has run and is then rethrown, and the flags are
    ''' reset only after a fully successful merge.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords() As DbSmsUnitOfMeasure, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim oChanges As Changes
        Dim exError As Exception = Nothing
        ' Create the temp table
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try

            ' Copy the records into the temp table
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Merge the records into the database
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' ProcessMerge writes generated IDs back into atRecords, so the array passed here
                ' must be the same one that was uploaded.
                oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using 'scMerge

        Catch ex As Exception
            exError = ex
        Finally
            ' The drop runs after success, or after an error outside a transaction. After an error
            ' inside a transaction it is skipped, and #Source is left as it is on the connection.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        ' Rethrown only after the cleanup above, so the flags below stay set on failure.
        If exError IsNot Nothing Then Throw exError

        ' Set the dirty and new flags back to false
        For Each dbRecord In atRecords
            ' Every uploaded record is marked clean, including dirty ones the MERGE had no action
            ' for.
            dbRecord.m_blnIsNew = False
            dbRecord.m_blnIsDirty = False
        Next dbRecord

        Return oChanges
    End Function

    ''' <summary>
    ''' Follows the same create, upload, merge, drop and reset order as BulkMerge, with the same
    ''' rule for when the drop runs.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsUnitOfMeasure, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim exError As Exception = Nothing
        ' Create the temp table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim oChanges As Changes
        Try

            ' Copy the records into the temp table
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            ' Merge the records into the database
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using 'scMerge

        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then Throw exError

        ' Set the dirty and new flags back to false
        For Each dbRecord In atRecords
            dbRecord.m_blnIsNew = False
            dbRecord.m_blnIsDirty = False
        Next dbRecord

        Return oChanges
    End Function


    ''' <summary>
    ''' Uses the same pattern as BulkMerge, but the temp table has only the ID column, and the work
    ''' ends with a joined DELETE instead of a MERGE.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords() As DbSmsUnitOfMeasure, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim exError As Exception = Nothing
        ' Create the temp table
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Dim intRecordsAffected As Integer
        Try

            ' Copy the records into the temp table
            Using dtBulkDelete As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                ' New records are uploaded too, with ID 0, so they delete a row only if one has ID
                ' 0.
                For Each dbRecord In atRecords
                    drRow = dtBulkDelete.NewRow
                    dbRecord.SetRowDelete(drRow)
                    dtBulkDelete.Rows.Add(drRow)
                Next dbRecord
                Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    ' Columns are mapped by name rather than by position, so the DataTable column
                    ' names must match the temp table columns exactly.
                    For Each dcColumn As DataColumn In dtBulkDelete.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next dcColumn
                    sbcCopy.WriteToServer(dtBulkDelete)
                End Using 'sbcCopy
            End Using 'dtBulkDelete

            ' Delete the records in the database
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Counts deleted table rows. Duplicate IDs in the list produce duplicate #Source
                ' rows, but each table row is deleted only once.
                intRecordsAffected = scDelete.ExecuteNonQuery()
            End Using 'scDelete

        Catch ex As Exception
            exError = ex
        Finally
            ' #Source must be dropped before the connection can run another bulk operation,
            ' because CREATE TABLE [#Source] fails while it still exists.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then Throw exError

        Return intRecordsAffected
    End Function

    ''' <summary>
    ''' Async form of BulkDelete with the same temp-table, join and drop order.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsUnitOfMeasure, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim exError As Exception = Nothing
        ' Create the temp table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Dim intRecordsAffected As Integer
        Try

            ' Copy the records into the temp table
            Using dtBulkDelete As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each dbRecord In atRecords
                    drRow = dtBulkDelete.NewRow
                    dbRecord.SetRowDelete(drRow)
                    dtBulkDelete.Rows.Add(drRow)
                Next dbRecord
                Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtBulkDelete.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next dcColumn
                    Await sbcCopy.WriteToServerAsync(dtBulkDelete)
                End Using 'sbcCopy
            End Using 'dtBulkDelete

            ' Delete the records in the database
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intRecordsAffected = Await scDelete.ExecuteNonQueryAsync()
            End Using 'scDelete

        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then Throw exError

        Return intRecordsAffected
    End Function


    ''' <summary>
    ''' Reads the rows of the MERGE OUTPUT. Column 0 is INSERTED.ID, column 1 is $action, and column
    ''' 2 is the source __RecordIndex__, which equals the array position because the identity starts
    ''' at 0 and rows are uploaded in array order.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords() As DbSmsUnitOfMeasure, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                ' Process the resulting rows
                While drReader.Read
                    ' Get the ID and set it to the object
                    If Not drReader.IsDBNull(2) Then
                        ' Get the row index so we know what object to set the ID for
                        atRecords(CInt(drReader(2))).UnitOfMeasureID = CInt(drReader(0))
                    End If
                    ' Get the action taken so we can add to the counts
                    Select Case (CStr(drReader(1))).ToLower
                        ' $action is one of INSERT, UPDATE or DELETE; it is lowercased so the
                        ' comparison ignores case. For example, a new record at index 0 that gets
                        ' ID 42 and a dirty record at index 1 with ID 7 yield rows (42, INSERT, 0)
                        ' and (7, UPDATE, 1). The result is Changes(1, 1, 0), and atRecords(0)
                        ' receives ID 42.
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While ' drReader.Read
            Finally
                drReader.Close()
            End Try
        End Using 'drReader

        ' Delete rows have no source row, so their record index is NULL, the write-back above is
        ' skipped, and they only add to the deleted count.
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Async twin of ProcessMerge that reads the same three output columns.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsUnitOfMeasure, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                ' Process the resulting rows
                While Await drReader.ReadAsync
                    ' Get the ID and set it to the object
                    If Not drReader.IsDBNull(2) Then
                        ' Get the row index so we know what object to set the ID for
                        atRecords(CInt(drReader(2))).UnitOfMeasureID = CInt(drReader(0))
                    End If
                    ' Get the action taken so we can add to the counts
                    Select Case (CStr(drReader(1))).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While ' drReader.Read
            Finally
                drReader.Close()
            End Try
        End Using 'drReader

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function


    ''' <summary>
    ''' Builds an in-memory table of all records and bulk copies it into #Source. __RecordIndex__ is
    ''' not mapped, so the server fills it from the identity column.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsUnitOfMeasure, scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Copy the records into the temp table
        Using dtMerge As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each dbRecord In atRecords
                drRow = dtMerge.NewRow
                dbRecord.SetRowMerge(drRow)
                dtMerge.Rows.Add(drRow)
            Next dbRecord
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                ' Mapping by name lets the four DataTable columns load into the five-column temp
                ' table.
                For Each dcColumn As DataColumn In dtMerge.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next dcColumn
                sbcCopy.WriteToServer(dtMerge)
            End Using 'sbcCopy
        End Using 'dtMerge
    End Sub

    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsUnitOfMeasure, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Copy the records into the temp table
        Using dtMerge As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each dbRecord In atRecords
                drRow = dtMerge.NewRow
                dbRecord.SetRowMerge(drRow)
                dtMerge.Rows.Add(drRow)
            Next dbRecord
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtMerge.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next dcColumn
                Await sbcCopy.WriteToServerAsync(dtMerge)
            End Using 'sbcCopy
        End Using 'dtMerge
    End Function


    ''' <summary>
    ''' The local temp table is visible only to this connection's session, so the upload, the merge
    ''' and the drop must all use the same connection. The description column is NVARCHAR(MAX) here,
    ''' so the 50-character limit is enforced by the target table, not by #Source.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim sql As String = "CREATE TABLE [#Source] ([UnitOfMeasureID] INT, [UnitOfMeasureDescription] NVARCHAR(MAX), [UnitOfMeasureActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCreateTemp As New SqlCommand(sql, scConnection, stTransaction)
            scCreateTemp.CommandTimeout = SQLTIMEOUT
            scCreateTemp.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim sql As String = "CREATE TABLE [#Source] ([UnitOfMeasureID] INT, [UnitOfMeasureDescription] NVARCHAR(MAX), [UnitOfMeasureActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCreateTemp As New SqlCommand(sql, scConnection, stTransaction)
            scCreateTemp.CommandTimeout = SQLTIMEOUT
            Await scCreateTemp.ExecuteNonQueryAsync()
        End Using
    End Function


    ''' <summary>
    ''' Holds only IDs, because BulkDelete matches rows by ID alone.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim sql As String = "CREATE TABLE [#Source] ([UnitOfMeasureID] INT)"
        Using scCreateTemp As New SqlCommand(sql, scConnection, stTransaction)
            scCreateTemp.CommandTimeout = SQLTIMEOUT
            scCreateTemp.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim sql As String = "CREATE TABLE [#Source] ([UnitOfMeasureID] INT)"
        Using scCreateTemp As New SqlCommand(sql, scConnection, stTransaction)
            scCreateTemp.CommandTimeout = SQLTIMEOUT
            Await scCreateTemp.ExecuteNonQueryAsync()
        End Using
    End Function


    ''' <summary>
    ''' Shared by the bulk operations of both kinds, because both name their temp table #Source.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim sql As String = "DROP TABLE [#Source]"
        Using scDropTemp As New SqlCommand(sql, scConnection, stTransaction)
            scDropTemp.CommandTimeout = SQLTIMEOUT
            scDropTemp.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Async form of the drop. The bulk methods shown call the sync DropSourceTempTable from their
    ''' Finally blocks.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim sql As String = "DROP TABLE [#Source]"
        Using scDropTemp As New SqlCommand(sql, scConnection, stTransaction)
            scDropTemp.CommandTimeout = SQLTIMEOUT
            Await scDropTemp.ExecuteNonQueryAsync()
        End Using
    End Function


    ''' <summary>
    ''' Column names and order must match SetRowMerge and the #Source columns created for merges.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtMerge As New DataTable("UnitOfMeasure")
        dtMerge.Columns.Add("UnitOfMeasureID", GetType(Integer))
        dtMerge.Columns.Add("UnitOfMeasureDescription", GetType(String))
        dtMerge.Columns.Add("UnitOfMeasureActive", GetType(Boolean))
        dtMerge.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtMerge
    End Function

    ''' <summary>
    ''' Column name must match the #Source column created for deletes.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtBulkDelete As New DataTable("UnitOfMeasure")
        dtBulkDelete.Columns.Add("UnitOfMeasureID", GetType(Integer))
        Return dtBulkDelete
    End Function


    ''' <summary>
    ''' Returns the first column of the first row, or Nothing if the query returns no rows.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function


    ''' <summary>
    ''' Reads at most one row and returns Nothing when there is none. The row must have the
    ''' positional column layout of CreateSelect.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsUnitOfMeasure
        Dim dbRecord As DbSmsUnitOfMeasure = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If drReader.Read Then
                    dbRecord = New DbSmsUnitOfMeasure(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommand with the same one-row, Nothing-when-empty behaviour.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsUnitOfMeasure)
        Dim dbRecord As DbSmsUnitOfMeasure = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                If Await drReader.ReadAsync Then
                    dbRecord = New DbSmsUnitOfMeasure(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function


    ''' <summary>
    ''' Returns an empty list, not Nothing, when the query yields no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsUnitOfMeasure)
        Dim lstRecords As New Generic.List(Of DbSmsUnitOfMeasure)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsUnitOfMeasure(drReader))
                End While ' drReader.Read
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommandList; it also returns an empty list for no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsUnitOfMeasure))
        Dim lstRecords As New Generic.List(Of DbSmsUnitOfMeasure)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsUnitOfMeasure(drReader))
                End While ' drReader.Read
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function


    ''' <summary>
    ''' Maps non-Unicode string types to their Unicode equivalents; every other type passes through
    ''' unchanged.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Select Case sdtType
            Case SqlDbType.Char : sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text : sdtType = SqlDbType.NText
        End Select
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Each WHERE clause is wrapped in parentheses and joined with AND, so {"a = 1", "b = 2"}
    ''' becomes "WHERE (a = 1)" followed by "AND (b = 2)" on the next line. Clause text is inserted
    ''' as-is, so values must come through aspParams.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT COUNT(*)" & vbNewLine & "FROM [UnitOfMeasure]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    ''' <summary>
    ''' A limit of -1 means no TOP clause, which returns every matching row.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String
        ' Any negative limit omits TOP. A limit of 0 produces TOP (0), which returns no rows, and
        ' 5 produces "SELECT TOP (5) ".
        If intLimit < 0 Then
            sql = "SELECT "
        Else
            sql = "SELECT TOP (" & intLimit & ") "
        End If
        sql &= "[UnitOfMeasureID], [UnitOfMeasureDescription], [UnitOfMeasureActive]" & vbNewLine & "FROM [UnitOfMeasure]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort expressions are joined with commas and inserted verbatim after ORDER BY.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function


    ''' <summary>
    ''' The generated ID is routed through a table variable and then selected, so Save reads it as
    ''' an ordinary result row.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "DECLARE @Output TABLE([UnitOfMeasureID] INT);" & vbNewLine &
            "INSERT INTO [UnitOfMeasure] ([UnitOfMeasureDescription], [UnitOfMeasureActive])" & vbNewLine &
            "OUTPUT INSERTED.[UnitOfMeasureID] INTO @Output" & vbNewLine &
            "VALUES (@UnitOfMeasureDescription, @UnitOfMeasureActive);" & vbNewLine &
            "SELECT * FROM @Output"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@UnitOfMeasureDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@UnitOfMeasureActive", SqlDbType.Bit)
        Return scCommand
    End Function

    ''' <summary>
    ''' SetParamsUpdate fills the parameters by position in the order they are added here: ID,
    ''' description, active.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "UPDATE [UnitOfMeasure]" & vbNewLine &
            "SET [UnitOfMeasureDescription] = @UnitOfMeasureDescription, [UnitOfMeasureActive] = @UnitOfMeasureActive" & vbNewLine &
            "WHERE ([UnitOfMeasureID] = @UnitOfMeasureID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@UnitOfMeasureID", SqlDbType.Int)
        scCommand.Parameters.Add("@UnitOfMeasureDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@UnitOfMeasureActive", SqlDbType.Bit)
        Return scCommand
    End Function

    ''' <summary>
    ''' Deletes at most the one row whose ID equals the parameter.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "DELETE FROM [UnitOfMeasure]" & vbNewLine &
            "WHERE [UnitOfMeasureID] = @UnitOfMeasureID"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@UnitOfMeasureID", SqlDbType.Int)
        Return scCommand
    End Function


    ''' <summary>
    ''' Matches source and target rows by ID. The NULL branch of the ON clause pairs NULL IDs with
    ''' each other, though SetRowMerge always writes a number. The insert, delete and update clauses
    ''' are appended only when their flags are set.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "DECLARE @Output TABLE([UnitOfMeasureID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
            "MERGE INTO [UnitOfMeasure] AS d" & vbNewLine &
            "USING [#Source] AS s" & vbNewLine &
            "ON (((d.[UnitOfMeasureID] IS NOT NULL AND s.[UnitOfMeasureID] IS NOT NULL AND d.[UnitOfMeasureID] = s.[UnitOfMeasureID]) OR (d.[UnitOfMeasureID] IS NULL AND s.[UnitOfMeasureID] IS NULL)))" & vbNewLine
        ' When partition fields are given, they are added to the match condition as equalities
        ' between target and source.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            sql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
        End If
        If blnInsert Then
            sql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            sql &= "    THEN INSERT ([UnitOfMeasureDescription], [UnitOfMeasureActive])" & vbNewLine
            sql &= "    VALUES (s.[UnitOfMeasureDescription], s.[UnitOfMeasureActive])" & vbNewLine
        End If
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, only unmatched target rows whose field equals an
                ' @parameter of the same name are deleted. CreateBulkMerge adds no parameters, so
                ' the caller must supply them.
                sql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
            Else
                sql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            sql &= "    THEN DELETE" & vbNewLine
        End If
        If blnUpdate Then
            ' Only source rows flagged as modified are updated; matched clean rows produce no
            ' action and no output row.
            sql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            sql &= "    THEN UPDATE SET d.[UnitOfMeasureDescription] = s.[UnitOfMeasureDescription], d.[UnitOfMeasureActive] = s.[UnitOfMeasureActive]" & vbNewLine
        End If
        ' Output rows carry the ID, the action and the source record index that ProcessMerge reads
        ' by position 0, 1 and 2.
        sql &= "OUTPUT INSERTED.[UnitOfMeasureID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        sql &= "SELECT * FROM @Output"
        Return New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Deletes every target row whose ID appears in #Source, using the same NULL-aware matching as
    ''' the MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "DELETE d" & vbNewLine &
            "FROM [UnitOfMeasure] d" & vbNewLine &
            "INNER JOIN [#Source] s ON (((d.[UnitOfMeasureID] IS NOT NULL AND s.[UnitOfMeasureID] IS NOT NULL AND d.[UnitOfMeasureID] = s.[UnitOfMeasureID]) OR (d.[UnitOfMeasureID] IS NULL AND s.[UnitOfMeasureID] IS NULL)))"
        Return New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function


    ''' <summary>
    ''' Doubles any closing bracket before wrapping the name, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function


    ''' <summary>
    ''' Uses a fixed literal filter, so no parameters are needed.
    ''' </summary>
    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsUnitOfMeasure)
        Using scCommand As SqlCommand = CreateSelect({"[UnitOfMeasureActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsUnitOfMeasure))
        Using scCommand As SqlCommand = CreateSelect({"[UnitOfMeasureActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function


End Class ' DbSmsUnitOfMeasure
