' Maps one row of the CXmlOrders table to an object that tracks whether it is new or changed, and
' moves such objects to and from SQL Server. Single rows are read through CreateSelect and the
' reader constructors, and written by Save. Save picks an INSERT for a new object or an UPDATE for
' a dirty one, then clears both flags. Lists are written in bulk: the records are copied into a
' session temp table [#Source] with SqlBulkCopy, a MERGE or a joined DELETE runs against it, and
' the temp table is dropped in a Finally block. [#Source] has a fixed name and lives on the
' connection, so all steps of one bulk call must share one connection and transaction, and two
' bulk calls cannot overlap on one connection. The column order is shared by the SELECT list, the
' positional constructor, the parameter setters and the DataTable builders, so all of them must
' change together.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Valtatia.Data

Namespace Global.Valtatia.SMSOrders.Data
''' <summary>
''' Holds the six column values in private fields plus two flags, m_blnIsNew and m_blnIsDirty, which
''' decide what Save does. Property setters raise PropertyChanged only when the assigned value
''' differs from the stored one.
''' </summary>
Public Class DbSmsCXmlOrder
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CommandTimeout is measured in seconds, so every command built here may run for 30000 s, a
    ''' little over eight hours, before the client gives up.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gCXmlOrderID As Guid

    ''' <summary>
    ''' Key used in every WHERE, MERGE ON and DELETE join. Its setter raises PropertyChanged but
    ''' leaves m_blnIsDirty alone, so changing only the key does not make Save issue an UPDATE. Any
    ''' UPDATE that does run filters on the current key value.
    ''' </summary>
    Public Property CXmlOrderID As Guid
        Get
            Return m_gCXmlOrderID
        End Get
        Set
            ' Object.Equals boxes both Guids and compares them by value, so assigning the same key
            ' again raises no event.
            If Not Object.Equals(m_gCXmlOrderID, Value) Then
                m_gCXmlOrderID = Value
                RaisePropertyChanged("CXmlOrderID")
            End If
        End Set
    End Property

    Private m_gCXmlSourceID As Guid
    ''' <summary>
    ''' Set by every setter except the key's, and cleared after a successful Save, SaveAsync or bulk
    ''' merge. Save issues an UPDATE only when this is True and the record is not new.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property CXmlSourceID As Guid
        Get
            Return m_gCXmlSourceID
        End Get
        Set
            If Not Object.Equals(m_gCXmlSourceID, Value) Then
                m_gCXmlSourceID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CXmlSourceID")
            End If
        End Set
    End Property

    Private m_strCXmlSourceOrderPayload As String

    Public Property CXmlSourceOrderPayload As String
        Get
            Return m_strCXmlSourceOrderPayload
        End Get
        Set
            ' Object.Equals compares strings by value and treats Nothing and an empty string as
            ' different. Replacing Nothing with "" therefore marks the record dirty, and the next
            ' save writes an empty string instead of NULL.
            If Not Object.Equals(m_strCXmlSourceOrderPayload, Value) Then
                m_strCXmlSourceOrderPayload = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CXmlSourceOrderPayload")
            End If
        End Set
    End Property

    Private m_strCXmlOrderAggregatorOrderID As String

    Public Property CXmlOrderAggregatorOrderID As String
        Get
            Return m_strCXmlOrderAggregatorOrderID
        End Get
        Set
            If Not Object.Equals(m_strCXmlOrderAggregatorOrderID, Value) Then
                m_strCXmlOrderAggregatorOrderID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CXmlOrderAggregatorOrderID")
            End If
        End Set
    End Property

    Private m_strCXmlOrderIdentifierJson As String

    Public Property CXmlOrderIdentifierJson As String
        Get
            Return m_strCXmlOrderIdentifierJson
        End Get
        Set
            If Not Object.Equals(m_strCXmlOrderIdentifierJson, Value) Then
                m_strCXmlOrderIdentifierJson = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CXmlOrderIdentifierJson")
            End If
        End Set
    End Property

    Private m_intOrderID As Integer

    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set
            If Not Object.Equals(m_intOrderID, Value) Then
                m_intOrderID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only for objects made with the parameterless constructor, until their first successful
    ''' save. Reader-built objects start with False, so Save on them can only UPDATE.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Creates a record that has no row in the table yet. A fresh random key is assigned on the
    ''' client, so the INSERT needs no key from the server.
    ''' </summary>
    Public Sub New()

        m_gCXmlOrderID = Guid.NewGuid()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads columns by position, so it relies on the order produced by CreateSelect: ID, source
    ''' ID, payload, aggregator ID, identifier JSON, order ID. The three string columns map DBNull
    ''' to Nothing, while both Guid columns and OrderID are cast directly, so a NULL there would
    ''' throw. Both flags stay False, so Save sends nothing until a setter changes a value.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)

        m_gCXmlOrderID = drReader(0)
        m_gCXmlSourceID = drReader(1)
        m_strCXmlSourceOrderPayload = If(drReader.IsDBNull(2), Nothing, drReader(2))
        m_strCXmlOrderAggregatorOrderID = If(drReader.IsDBNull(3), Nothing, drReader(3))
        m_strCXmlOrderIdentifierJson = If(drReader.IsDBNull(4), Nothing, drReader(4))
        m_intOrderID = drReader(5)
    End Sub

    ''' <summary>
    ''' Reads by positions looked up once per result set, for queries whose column set or order
    ''' differs from CreateSelect's. A column the Ordinals object did not find (-1) is skipped, and
    ''' its field keeps its default: Guid.Empty, Nothing or 0. Reusing one Ordinals for every row
    ''' avoids a name search per row.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        If oOrdinals.FieldCXmlOrderID > -1 Then
            m_gCXmlOrderID = drReader(oOrdinals.FieldCXmlOrderID)
        End If
        If oOrdinals.FieldCXmlSourceID > -1 Then
            m_gCXmlSourceID = drReader(oOrdinals.FieldCXmlSourceID)
        End If
        If oOrdinals.FieldCXmlSourceOrderPayload > -1 Then
            m_strCXmlSourceOrderPayload = If(drReader.IsDBNull(oOrdinals.FieldCXmlSourceOrderPayload), Nothing, drReader(oOrdinals.FieldCXmlSourceOrderPayload))
        End If
        If oOrdinals.FieldCXmlOrderAggregatorOrderID > -1 Then
            m_strCXmlOrderAggregatorOrderID = If(drReader.IsDBNull(oOrdinals.FieldCXmlOrderAggregatorOrderID), Nothing, drReader(oOrdinals.FieldCXmlOrderAggregatorOrderID))
        End If
        If oOrdinals.FieldCXmlOrderIdentifierJson > -1 Then
            m_strCXmlOrderIdentifierJson = If(drReader.IsDBNull(oOrdinals.FieldCXmlOrderIdentifierJson), Nothing, drReader(oOrdinals.FieldCXmlOrderIdentifierJson))
        End If
        If oOrdinals.FieldOrderID > -1 Then
            m_intOrderID = drReader(oOrdinals.FieldOrderID)
        End If
    End Sub

    ''' <summary>
    ''' Called by each setter after the field is assigned, so handlers that read the property
    ''' already see the new value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Positions 0 to 5 must match the order in which CreateInsert adds its parameters. Nothing
    ''' strings become DBNull.Value. The CType to Object gives both branches of If one common type.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_gCXmlOrderID
        scCommand.Parameters(1).Value = m_gCXmlSourceID
        scCommand.Parameters(2).Value = If(m_strCXmlSourceOrderPayload Is Nothing, DBNull.Value, CType(m_strCXmlSourceOrderPayload, Object))
        scCommand.Parameters(3).Value = If(m_strCXmlOrderAggregatorOrderID Is Nothing, DBNull.Value, CType(m_strCXmlOrderAggregatorOrderID, Object))
        scCommand.Parameters(4).Value = If(m_strCXmlOrderIdentifierJson Is Nothing, DBNull.Value, CType(m_strCXmlOrderIdentifierJson, Object))
        scCommand.Parameters(5).Value = m_intOrderID
    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_gCXmlOrderID
        scCommand.Parameters(1).Value = m_gCXmlSourceID
        scCommand.Parameters(2).Value = If(m_strCXmlSourceOrderPayload Is Nothing, DBNull.Value, CType(m_strCXmlSourceOrderPayload, Object))
        scCommand.Parameters(3).Value = If(m_strCXmlOrderAggregatorOrderID Is Nothing, DBNull.Value, CType(m_strCXmlOrderAggregatorOrderID, Object))
        scCommand.Parameters(4).Value = If(m_strCXmlOrderIdentifierJson Is Nothing, DBNull.Value, CType(m_strCXmlOrderIdentifierJson, Object))
        scCommand.Parameters(5).Value = m_intOrderID
    End Sub

    ''' <summary>
    ''' Only the key is needed, because CreateDelete adds a single parameter.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_gCXmlOrderID
    End Sub

    ''' <summary>
    ''' Positions follow CreateBulkMergeTable. SqlBulkCopy maps these DataTable columns to [#Source]
    ''' by their names, not by these positions.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)

        drRow(0) = m_gCXmlOrderID
        drRow(1) = m_gCXmlSourceID
        drRow(2) = m_strCXmlSourceOrderPayload
        drRow(3) = m_strCXmlOrderAggregatorOrderID
        drRow(4) = m_strCXmlOrderIdentifierJson
        drRow(5) = m_intOrderID
    End Sub

    ''' <summary>
    ''' CreateBulkDeleteTable has only the key column, so only position 0 is filled.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)

        drRow(0) = m_gCXmlOrderID
    End Sub
    ''' <summary>
    ''' No WHERE clauses are passed, so every row in CXmlOrders is counted. The Object returned by
    ''' ExecuteScalar is converted to Integer on return.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

        Using cmCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromScalar(cmCommand)
        End Using
    End Function

    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Using cmCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(cmCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns every row with no ORDER BY, so the list follows whatever order the server produces.
    ''' An empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCXmlOrder)

        Using cmCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(cmCommand)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCXmlOrder))

        Using cmCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(cmCommand)
        End Using
    End Function

    ''' <summary>
    ''' The key travels as a typed UniqueIdentifier parameter rather than as text in the query. The
    ''' result is Nothing when no row has this key.
    ''' </summary>
    Public Shared Function LoadByID(ByVal gCXmlOrderID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCXmlOrder

        Using cmCommand As SqlCommand = CreateSelect({"[CXmlOrderID] = @CXmlOrderID"}, {CreateParam("@CXmlOrderID", SqlDbType.UniqueIdentifier, gCXmlOrderID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(cmCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(ByVal gCXmlOrderID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCXmlOrder)

        Using cmCommand As SqlCommand = CreateSelect({"[CXmlOrderID] = @CXmlOrderID"}, {CreateParam("@CXmlOrderID", SqlDbType.UniqueIdentifier, gCXmlOrderID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmCommand)
        End Using
    End Function

    ''' <summary>
    ''' A new record is inserted even if no setter ran, a loaded and changed record is updated, and
    ''' a loaded unchanged one causes no round trip. The flags are reset only after ExecuteNonQuery
    ''' returns, so a failed command leaves the record marked for another attempt. An UPDATE that
    ''' matches no row raises no error here.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

        If m_blnIsNew Then

            Using cmCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmCommand)
                cmCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then

            Using cmCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmCommand)
                cmCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Makes the same choice as Save but awaits the command. The flags are reset after the await,
    ''' so a faulted task leaves them unchanged.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

        If m_blnIsNew Then

            Using cmCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmCommand)
                Await cmCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then

            Using cmCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmCommand)
                Await cmCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' A record never saved has no row, so nothing is sent. m_blnIsNew stays False afterwards, so a
    ''' later Save on this object issues an UPDATE only if the object is dirty, and never re-inserts
    ''' it.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

        If Not m_blnIsNew Then

            Using cmCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmCommand)
                cmCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

        If Not m_blnIsNew Then

            Using cmCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmCommand)
                Await cmCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Filters the list to new or dirty records and merges only those, with insert and update
    ''' enabled and delete disabled, so rows missing from the list stay in the table. Example: five
    ''' records, two new and one dirty, upload three rows. The returned Changes counts only rows the
    ''' MERGE actually touched, so a dirty record whose values equal the stored ones adds nothing.
    ''' An empty filtered list still creates and drops the temp table and returns all zeros.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsCXmlOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

        Dim rsSaveRecords As New LinkedList(Of DbSmsCXmlOrder)  'records that need to be saved (new/dirty)
        For Each rec In lstRecords
            If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then rsSaveRecords.AddLast(rec)
        Next

        Return BulkMerge(rsSaveRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsCXmlOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        Dim rsSaveRecords As New LinkedList(Of DbSmsCXmlOrder)  'records that need to be saved (new/dirty)
        For Each rec In lstRecords
            If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then rsSaveRecords.AddLast(rec)
        Next

        Return Await BulkMergeAsync(rsSaveRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Merges every listed record with delete enabled and no partition fields, so afterwards the
    ''' table holds exactly the listed rows. Any stored row whose key is absent from the list is
    ''' deleted, so an empty list deletes every row in CXmlOrders.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsCXmlOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsCXmlOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes the rows whose keys appear in the list and returns the server's affected-row count.
    ''' Keys with no stored row add nothing to the count, and the records' flags are not touched.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsCXmlOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsCXmlOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs a fixed sequence: create the temp table, upload, merge, drop. The CREATE sits outside
    ''' the Try, so if it fails there is no table to drop. Everything after it is covered by the
    ''' Finally, so a failed upload or merge still drops [#Source] and the next bulk call on this
    ''' connection can create it again. The list should hold each key once, because MERGE raises an
    ''' error when one target row matches more than one source row.
    ''' </summary>
    Private Shared Function BulkMerge(ByVal atRecords As DbSmsCXmlOrder(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using cmMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' Assigning to the function name sets the return value while still letting the
                ' Using and the Finally run.
                BulkMerge = ProcessMerge(atRecords, cmMerge, scConnection, stTransaction)
            End Using

        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only when the merge succeeded. Every record, including those the MERGE left
        ' untouched, is now treated as stored and clean.
        For Each rec In atRecords
            rec.m_blnIsNew = False
            rec.m_blnIsDirty = False
        Next
    End Function

    ''' <summary>
    ''' Async counterpart of BulkMerge; the drop in its Finally block calls the synchronous
    ''' DropSourceTempTable.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsCXmlOrder(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

        Dim chResult As Changes

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using cmMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chResult = Await ProcessMergeAsync(atRecords, cmMerge, scConnection, stTransaction)
            End Using

        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        For Each rec In atRecords
            rec.m_blnIsNew = False
            rec.m_blnIsDirty = False
        Next

        Return chResult
    End Function

    ''' <summary>
    ''' Uploads only the keys into a one-column [#Source] and deletes by joining on it. The Return
    ''' inside Try still runs the Finally, so the temp table is dropped after the count is taken.
    ''' </summary>
    Private Shared Function BulkDelete(ByVal atRecords As DbSmsCXmlOrder(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer

        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Using dtTable As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow

                For Each rec In atRecords

                    drRow = dtTable.NewRow()
                    rec.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next

                ' Passing the transaction enlists the bulk copy in it. [#Source] is visible only
                ' because the copy uses the same connection that created it.
                Using sbcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"

                    ' Maps every column by name, so the copy does not depend on column positions
                    ' in [#Source].
                    For Each dcColumn As DataColumn In dtTable.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    sbcCopy.WriteToServer(dtTable)
                End Using
            End Using

            Using cmDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return cmDelete.ExecuteNonQuery()
            End Using

        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Async counterpart of BulkDelete, with the same order of create, upload, delete and drop.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsCXmlOrder(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Using dtTable As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow

                For Each rec In atRecords

                    drRow = dtTable.NewRow()
                    rec.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next

                Using sbcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtTable.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    sbcCopy.WriteToServer(dtTable)
                End Using
            End Using

            Using cmDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return Await cmDelete.ExecuteNonQueryAsync()
            End Using

        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    Private Shared Function ProcessMerge(ByVal atRecords As DbSmsCXmlOrder(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

        Dim intInserted, intUpdated, intDeleted As Integer
        Dim strKey As String

        Using drOutput As SqlDataReader = scMerge.ExecuteReader()

            Try
                While drOutput.Read()

                    ' Column 0 is the action; a value outside the three cases below is counted
                    ' nowhere.
                    strKey = CStr(drOutput(0)).ToLower

                    Select Case strKey
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While

            Finally
                ' The reader must be closed before the caller's DROP TABLE can run on the same
                ' connection. Close here and the Dispose of the Using both ensure that.
                drOutput.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    Private Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsCXmlOrder(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intInserted, intUpdated, intDeleted As Integer
        Dim strKey As String

        Using drOutput As SqlDataReader = Await scMerge.ExecuteReaderAsync()

            Try
                While Await drOutput.ReadAsync()

                    strKey = CStr(drOutput(0)).ToLower

                    Select Case strKey
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While

            Finally
                drOutput.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds an in-memory DataTable with one row per record, in list order, and bulk-copies it
    ''' into [#Source]. __RecordIndex__ is not in the DataTable, so the IDENTITY(0, 1) column
    ''' numbers the rows as they arrive.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsCXmlOrder(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Using dtTable As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow

            For Each rec In atRecords

                drRow = dtTable.NewRow()
                rec.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next

            Using sbcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtTable.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                sbcCopy.WriteToServer(dtTable)
            End Using
        End Using
    End Sub

    Private Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbSmsCXmlOrder(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Using dtTable As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow

            For Each rec In atRecords

                drRow = dtTable.NewRow()
                rec.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next

            Using sbcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtTable.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                Await sbcCopy.WriteToServerAsync(dtTable)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the merge staging table with the six CXmlOrders columns plus __RecordIndex__, which
    ''' the MERGE OUTPUT clause returns. NVARCHAR(MAX) lets strings of any length be staged. A #
    ''' name keeps the table local to this connection's session, and creating it while it still
    ''' exists fails, which is why the bulk methods drop it in a Finally.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Dim strTempTableCreate As String = "CREATE TABLE [#Source] ([CXmlOrderID] UNIQUEIDENTIFIER, [CXmlSourceID] UNIQUEIDENTIFIER, [CXmlSourceOrderPayload] NVARCHAR(MAX), [CXmlOrderAggregatorOrderID] NVARCHAR(MAX), [CXmlOrderIdentifierJson] NVARCHAR(MAX), [OrderID] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using cmCreateTempTable As SqlCommand = New SqlCommand(strTempTableCreate, scConnection, stTransaction)
            cmCreateTempTable.CommandTimeout = SQLTIMEOUT
            cmCreateTempTable.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Dim strTempTableCreate As String = "CREATE TABLE [#Source] ([CXmlOrderID] UNIQUEIDENTIFIER, [CXmlSourceID] UNIQUEIDENTIFIER, [CXmlSourceOrderPayload] NVARCHAR(MAX), [CXmlOrderAggregatorOrderID] NVARCHAR(MAX), [CXmlOrderIdentifierJson] NVARCHAR(MAX), [OrderID] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using cmCreateTempTable As SqlCommand = New SqlCommand(strTempTableCreate, scConnection, stTransaction)
            cmCreateTempTable.CommandTimeout = SQLTIMEOUT
            Await cmCreateTempTable.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Delete staging needs only the key column, matching CreateBulkDeleteTable.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Dim strTempTableCreate As String = "CREATE TABLE [#Source] ([CXmlOrderID] UNIQUEIDENTIFIER)"

        Using cmCreateTempTable As SqlCommand = New SqlCommand(strTempTableCreate, scConnection, stTransaction)
            cmCreateTempTable.CommandTimeout = SQLTIMEOUT
            cmCreateTempTable.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Dim strTempTableCreate As String = "CREATE TABLE [#Source] ([CXmlOrderID] UNIQUEIDENTIFIER)"

        Using cmCreateTempTable As SqlCommand = New SqlCommand(strTempTableCreate, scConnection, stTransaction)
            cmCreateTempTable.CommandTimeout = SQLTIMEOUT
            Await cmCreateTempTable.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Runs with the same connection and transaction that created [#Source], so it reaches the same
    ''' session table.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Dim strSqlCommandText As String = "DROP TABLE [#Source]"

        Using cmDropTempTable As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction)
            cmDropTempTable.CommandTimeout = SQLTIMEOUT
            cmDropTempTable.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Dim strSqlCommandText As String = "DROP TABLE [#Source]"

        Using cmDropTempTable As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction)
            cmDropTempTable.CommandTimeout = SQLTIMEOUT
            Await cmDropTempTable.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Column names must equal the [#Source] column names, because the upload maps by name. Column
    ''' types match the .NET values that SetRowMerge assigns.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable

        Dim dtTable As DataTable = New DataTable("CXmlOrders")
        dtTable.Columns.Add("CXmlOrderID", GetType(Guid))
        dtTable.Columns.Add("CXmlSourceID", GetType(Guid))
        dtTable.Columns.Add("CXmlSourceOrderPayload", GetType(String))
        dtTable.Columns.Add("CXmlOrderAggregatorOrderID", GetType(String))
        dtTable.Columns.Add("CXmlOrderIdentifierJson", GetType(String))
        dtTable.Columns.Add("OrderID", GetType(Integer))
        Return dtTable
    End Function

    ''' <summary>
    ''' Holds the single key column, matching CreateDeleteSourceTempTable.
    ''' </summary>
    Private Shared Function CreateBulkDeleteTable() As DataTable

        Dim dtTable As DataTable = New DataTable("CXmlOrders")
        dtTable.Columns.Add("CXmlOrderID", GetType(Guid))
        Return dtTable
    End Function
    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, or Nothing when no row comes back.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object

        Return scCommand.ExecuteScalar()
    End Function

    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)

        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Builds an object from the first row only through the positional constructor. Further rows
    ''' are ignored, and an empty result gives Nothing. The Return inside Try still closes the
    ''' reader in Finally.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsCXmlOrder

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                If drReader.Read() Then
                    Return New DbSmsCXmlOrder(drReader)
                Else
                    Return Nothing
                End If

            Finally
                drReader.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Holds the result in a local, so the reader is closed in Finally before the value is
    ''' returned.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsCXmlOrder)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Dim dcDbSmsCXmlOrder As DbSmsCXmlOrder = Nothing

            Try

                If Await drReader.ReadAsync() Then
                    dcDbSmsCXmlOrder = New DbSmsCXmlOrder(drReader)
                End If

            Finally
                drReader.Close()
            End Try

            Return dcDbSmsCXmlOrder
        End Using
    End Function

    ''' <summary>
    ''' Adds one record per row; an empty result gives an empty list.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsCXmlOrder)

        Dim lstResult As New List(Of DbSmsCXmlOrder)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                While drReader.Read()
                    lstResult.Add(New DbSmsCXmlOrder(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstResult
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsCXmlOrder))

        Dim lstResult As New List(Of DbSmsCXmlOrder)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                While Await drReader.ReadAsync()
                    lstResult.Add(New DbSmsCXmlOrder(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstResult
    End Function

    ''' <summary>
    ''' The SQL type is set explicitly, so the server receives the declared type rather than one
    ''' inferred from the value.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSqlCommandText As String = "SELECT COUNT(*)" & vbCrLf &
            "FROM [CXmlOrders]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSqlCommandText &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

        Dim cmCommand As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction)
        cmCommand.CommandTimeout = SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then cmCommand.Parameters.AddRange(aspParams)

        Return cmCommand
    End Function

    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' intLimit below zero means no TOP clause; zero or more adds TOP (n), so 0 returns no rows.
    ''' The column list is in the order the positional constructor reads. Sort strings are joined
    ''' with commas, e.g. {"[OrderID] DESC", "[CXmlOrderID]"} gives ORDER BY [OrderID] DESC,
    ''' [CXmlOrderID].
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSqlCommandText As String

        If intLimit < 0 Then
            strSqlCommandText = "SELECT "
        Else
            strSqlCommandText = "SELECT TOP (" & intLimit & ") "
        End If

        strSqlCommandText &= "[CXmlOrderID], [CXmlSourceID], [CXmlSourceOrderPayload], " & _
            "[CXmlOrderAggregatorOrderID], [CXmlOrderIdentifierJson], [OrderID]" & vbCrLf & _
            "FROM [CXmlOrders]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSqlCommandText &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then strSqlCommandText &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)

        Dim cmCommand As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction)
        cmCommand.CommandTimeout = SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then cmCommand.Parameters.AddRange(aspParams)

        Return cmCommand
    End Function

    ''' <summary>
    ''' Adds typed but empty parameters. SetParamsInsert fills them by position, so the Add order
    ''' here must match that method.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSqlCommandText As String = "INSERT INTO [CXmlOrders] ([CXmlOrderID], [CXmlSourceID], [CXmlSourceOrderPayload], " & _
            "[CXmlOrderAggregatorOrderID], [CXmlOrderIdentifierJson], [OrderID])" & vbCrLf & _
            "VALUES (@CXmlOrderID, @CXmlSourceID, @CXmlSourceOrderPayload, @CXmlOrderAggregatorOrderID, @CXmlOrderIdentifierJson, @OrderID)"

        Dim cmCommand As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        cmCommand.Parameters.Add("@CXmlOrderID", SqlDbType.UniqueIdentifier)
        cmCommand.Parameters.Add("@CXmlSourceID", SqlDbType.UniqueIdentifier)
        cmCommand.Parameters.Add("@CXmlSourceOrderPayload", SqlDbType.NVarChar)
        cmCommand.Parameters.Add("@CXmlOrderAggregatorOrderID", SqlDbType.NVarChar)
        cmCommand.Parameters.Add("@CXmlOrderIdentifierJson", SqlDbType.NVarChar)
        cmCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        Return cmCommand
    End Function

    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSqlCommandText As String = "UPDATE [CXmlOrders]" & vbCrLf & _
            "SET [CXmlSourceID] = @CXmlSourceID, [CXmlSourceOrderPayload] = @CXmlSourceOrderPayload, " & _
            "[CXmlOrderAggregatorOrderID] = @CXmlOrderAggregatorOrderID, [CXmlOrderIdentifierJson] = @CXmlOrderIdentifierJson, " & _
            "[OrderID] = @OrderID" & vbCrLf & _
            "WHERE ([CXmlOrderID] = @CXmlOrderID)"

        Dim cmCommand As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        cmCommand.Parameters.Add("@CXmlOrderID", SqlDbType.UniqueIdentifier)
        cmCommand.Parameters.Add("@CXmlSourceID", SqlDbType.UniqueIdentifier)
        cmCommand.Parameters.Add("@CXmlSourceOrderPayload", SqlDbType.NVarChar)
        cmCommand.Parameters.Add("@CXmlOrderAggregatorOrderID", SqlDbType.NVarChar)
        cmCommand.Parameters.Add("@CXmlOrderIdentifierJson", SqlDbType.NVarChar)
        cmCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        Return cmCommand
    End Function

    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSqlCommandText As String = "DELETE FROM [CXmlOrders]" & vbCrLf & _
            "WHERE [CXmlOrderID] = @CXmlOrderID"

        Dim cmCommand As SqlCommand = New SqlCommand(strSqlCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        cmCommand.Parameters.Add("@CXmlOrderID", SqlDbType.UniqueIdentifier)
        Return cmCommand
    End Function

    ''' <summary>
    ''' Builds one batch: declare a table variable, MERGE [#Source] into CXmlOrders, OUTPUT each
    ''' action with its source row index into the variable, then SELECT it back for ProcessMerge.
    ''' The ON test treats two NULL keys as equal, unlike plain =. The flags add WHEN clauses:
    ''' insert source keys missing from the table, delete table rows missing from the source, and
    ''' update only when a non-key column differs, so unchanged rows are neither written nor
    ''' counted.
    ''' </summary>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        'http://www.mssqltips.com/sqlservertip/1704/using-merge-in-sql-server-to-insert-update-and-delete-at-the-same-time/

        Dim strSqlCommandText As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
            "MERGE INTO [CXmlOrders] AS d" & vbCrLf & _
            "USING [#Source] AS s" & vbCrLf & _
            "ON (((d.[CXmlOrderID] IS NOT NULL AND s.[CXmlOrderID] IS NOT NULL AND d.[CXmlOrderID] = s.[CXmlOrderID]) OR (d.[CXmlOrderID] IS NULL AND s.[CXmlOrderID] IS NULL)))" & vbCrLf

        ' Partition fields narrow the match to rows that also agree on those columns. The bulk
        ' methods here pass Nothing, so this branch is skipped for them.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSqlCommandText &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
        End If

        If blnInsert Then
            strSqlCommandText &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSqlCommandText &= "    THEN INSERT ([CXmlOrderID], [CXmlSourceID], [CXmlSourceOrderPayload], [CXmlOrderAggregatorOrderID], [CXmlOrderIdentifierJson], [OrderID])" & vbCrLf
            strSqlCommandText &= "    VALUES (s.[CXmlOrderID], s.[CXmlSourceID], s.[CXmlSourceOrderPayload], s.[CXmlOrderAggregatorOrderID], s.[CXmlOrderIdentifierJson], s.[OrderID])" & vbCrLf
        End If

        If blnDelete Then

            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, deletion is limited to target rows whose partition
                ' columns equal a parameter named after each field.
                strSqlCommandText &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                ' Without partition fields, this covers every row in the table whose key is absent
                ' from [#Source].
                strSqlCommandText &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If

            strSqlCommandText &= "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate Then
            ' COLLATE DATABASE_DEFAULT on both sides avoids a collation conflict between the temp
            ' table, which takes tempdb's collation, and the target table. Example: a stored
            ' payload of NULL against a source payload of 'x' fails the NULL-aware equality, so
            ' the row is updated; both NULL passes it, so no update.
            strSqlCommandText &= "WHEN MATCHED AND ((NOT ((d.[CXmlSourceID] IS NOT NULL AND s.[CXmlSourceID] IS NOT NULL AND d.[CXmlSourceID] = s.[CXmlSourceID]) OR (d.[CXmlSourceID] IS NULL AND s.[CXmlSourceID] IS NULL))) OR (NOT ((d.[CXmlSourceOrderPayload] IS NOT NULL AND s.[CXmlSourceOrderPayload] IS NOT NULL AND d.[CXmlSourceOrderPayload] COLLATE DATABASE_DEFAULT = s.[CXmlSourceOrderPayload] COLLATE DATABASE_DEFAULT) OR (d.[CXmlSourceOrderPayload] IS NULL AND s.[CXmlSourceOrderPayload] IS NULL))) OR (NOT ((d.[CXmlOrderAggregatorOrderID] IS NOT NULL AND s.[CXmlOrderAggregatorOrderID] IS NOT NULL AND d.[CXmlOrderAggregatorOrderID] COLLATE DATABASE_DEFAULT = s.[CXmlOrderAggregatorOrderID] COLLATE DATABASE_DEFAULT) OR (d.[CXmlOrderAggregatorOrderID] IS NULL AND s.[CXmlOrderAggregatorOrderID] IS NULL))) OR (NOT ((d.[CXmlOrderIdentifierJson] IS NOT NULL AND s.[CXmlOrderIdentifierJson] IS NOT NULL AND d.[CXmlOrderIdentifierJson] COLLATE DATABASE_DEFAULT = s.[CXmlOrderIdentifierJson] COLLATE DATABASE_DEFAULT) OR (d.[CXmlOrderIdentifierJson] IS NULL AND s.[CXmlOrderIdentifierJson] IS NULL))) OR (NOT ((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] = s.[OrderID]) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL))))" & vbCrLf
            strSqlCommandText &= "    THEN UPDATE SET d.[CXmlSourceID] = s.[CXmlSourceID], d.[CXmlSourceOrderPayload] = s.[CXmlSourceOrderPayload], d.[CXmlOrderAggregatorOrderID] = s.[CXmlOrderAggregatorOrderID], d.[CXmlOrderIdentifierJson] = s.[CXmlOrderIdentifierJson], d.[OrderID] = s.[OrderID]" & vbCrLf
        End If

        ' OUTPUT into a table variable plus a separate SELECT returns the actions as an ordinary
        ' result set. For a deleted row s.[__RecordIndex__] is NULL, because no source row exists.
        strSqlCommandText &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSqlCommandText &= "SELECT * FROM @Output"

        Return New SqlCommand(strSqlCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Deletes through an inner join on the key with the same NULL-aware test as the merge, so only
    ''' stored rows whose key is in [#Source] are removed.
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSqlCommandText As String = "DELETE d" & vbCrLf & _
            "FROM [CXmlOrders] d" & vbCrLf & _
            "INNER JOIN [#Source] s ON (((d.[CXmlOrderID] IS NOT NULL AND s.[CXmlOrderID] IS NOT NULL AND d.[CXmlOrderID] = s.[CXmlOrderID]) OR (d.[CXmlOrderID] IS NULL AND s.[CXmlOrderID] IS NULL)))"

        Return New SqlCommand(strSqlCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Doubles each closing bracket before wrapping, e.g. a]b becomes [a]]b], so a field name
    ''' cannot end the quoted identifier early.
    ''' </summary>
    Private Shared Function EscapeSqlName(ByVal strName As String) As String

        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Looks up by OrderID rather than by key. The query has no ORDER BY and LoadFromCommand keeps
    ''' only the first row, so if several rows share an OrderID, which one is returned is not fixed.
    ''' </summary>
    Public Shared Function LoadOrderByID(ByVal intOrderID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCXmlOrder

        Using cmCommand As SqlCommand = CreateSelect({"[OrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(cmCommand)
        End Using
    End Function

    Public Shared Async Function LoadByOrderIDAsync(ByVal intOrderID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCXmlOrder)

        Using cmCommand As SqlCommand = CreateSelect({"[OrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmCommand)
        End Using
    End Function

    ''' <summary>
    ''' Built once per result set to hold each field's column position, or -1 when the field is
    ''' absent, for the ordinal-based constructor.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldCXmlOrderID, FieldCXmlSourceID, FieldCXmlSourceOrderPayload, FieldCXmlOrderAggregatorOrderID, FieldCXmlOrderIdentifierJson, FieldOrderID As Integer

        ''' <summary>
        ''' Names are lowercased before the search but the prefix is not, so the prefix must be
        ''' given in lower case to match. IndexOf compares whole names, so "orderid" never matches
        ''' "cxmlorderid", and if a name occurs twice the first position wins. Example: prefix "o_"
        ''' with columns O_CXmlOrderID at 0 and O_OrderID at 3 gives FieldCXmlOrderID 0,
        ''' FieldOrderID 3 and -1 for the rest.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

            Dim lstFields As List(Of String) = New List(Of String)

            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next

            FieldCXmlOrderID = lstFields.IndexOf((If(strFieldPrefix, String.Empty)) & "cxmlorderid")
            FieldCXmlSourceID = lstFields.IndexOf((If(strFieldPrefix, String.Empty)) & "cxmlsourceid")
            FieldCXmlSourceOrderPayload = lstFields.IndexOf((If(strFieldPrefix, String.Empty)) & "cxmlsourceorderpayload")
            FieldCXmlOrderAggregatorOrderID = lstFields.IndexOf((If(strFieldPrefix, String.Empty)) & "cxmlorderaggregatororderid")
            FieldCXmlOrderIdentifierJson = lstFields.IndexOf((If(strFieldPrefix, String.Empty)) & "cxmlorderidentifierjson")
            FieldOrderID = lstFields.IndexOf((If(strFieldPrefix, String.Empty)) & "orderid")
        End Sub
    End Class

    ''' <summary>
    ''' Counts returned by the bulk merges, filled from the MERGE output rows.
    ''' </summary>
    Public Structure Changes
        Public Total, Inserted, Updated, Deleted As Integer

        ''' <summary>
        ''' Total is the sum of the three counts, e.g. 2 inserts, 1 update and 0 deletes give Total
        ''' 3.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)

            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Bracketed column names in the same order as the column list in CreateSelect, so a query
    ''' built from them matches the positional constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CXmlOrderID]", "[CXmlSourceID]", "[CXmlSourceOrderPayload]", "[CXmlOrderAggregatorOrderID]", "[CXmlOrderIdentifierJson]", "[OrderID]"}

End Class
End Namespace
