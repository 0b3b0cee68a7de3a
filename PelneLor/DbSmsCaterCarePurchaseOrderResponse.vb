' Maps rows of the CaterCarePurchaseOrderResponses table to objects and back over SQL Server, with
' change tracking, single-row loads and saves, and set-based bulk operations. Reader constructors
' build objects, property setters keep the m_blnIsNew and m_blnIsDirty flags, and Save or Delete
' pick an INSERT, UPDATE or DELETE from those flags. Bulk calls run four steps in order on one
' connection: create the session temp table #Source, fill it with SqlBulkCopy, run a MERGE or a
' joined DELETE against it, then drop it. The Async members follow the same steps, awaiting the
' reader, bulk copy and command calls.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbSmsCaterCarePurchaseOrderResponse
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by every property setter, including the key's, but only when the new value differs
    ''' from the stored one; constructors and the bulk flag resets assign fields directly and raise
    ''' nothing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Used as SqlCommand.CommandTimeout, which counts seconds, so each command here may run for
    ''' 30000 seconds, a little over eight hours, before it times out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the extra bit column sent with each merge row; the MERGE updates a matched row only
    ''' when this column is 1, so it carries each record's dirty flag to the server.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracket-escaped column names in the same order as ordinals 0 to 8, which the protected
    ''' reader constructor reads and CreateSelect writes.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[PurchaseOrderResponseID]", "[OrderID]", "[PurchaseOrderResponseNumber]", "[PurchaseOrderResponseIdentifier]", "[PurchaseOrderResponseStatus]", "[PurchaseOrderResponseFailCount]", "[PurchaseOrderResponseFailReason]", "[PurchaseOrderResponseCreated]", "[PurchaseOrderResponseUploaded]"}
    ''' <summary>
    ''' Indexed in step with EscapedSelectFields; Nothing marks a column with no recorded length,
    ''' and the other entries repeat the FieldLength_ values below.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = New Integer?() {Nothing, Nothing, Nothing, 200, Nothing, Nothing, Nothing, 7, 7}
    ''' <summary>
    ''' Every entry is Nothing, indexed in step with EscapedSelectFields.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = New Integer?() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
    ''' <summary>
    ''' The same values as FieldLengths at indexes 3, 7 and 8, addressable by column name instead of
    ''' by index.
    ''' </summary>
    Public Shared ReadOnly FieldLength_PurchaseOrderResponseIdentifier As Integer = 200
    Public Shared ReadOnly FieldLength_PurchaseOrderResponseCreated As Integer = 7
    Public Shared ReadOnly FieldLength_PurchaseOrderResponseUploaded As Integer = 7

    ''' <summary>
    ''' Backing field for the key; it stays 0 until a load, an insert or a merge output writes the
    ''' server-generated value.
    ''' </summary>
    Private m_intPurchaseOrderResponseID As Integer
    Private m_intOrderID As Integer
    Private m_intPurchaseOrderResponseNumber As Integer
    Private m_strPurchaseOrderResponseIdentifier As String
    Private m_intPurchaseOrderResponseStatus As Integer
    Private m_intPurchaseOrderResponseFailCount As Integer
    Private m_strPurchaseOrderResponseFailReason As String
    ''' <summary>
    ''' Created is a plain Date read with CDate, so the column is expected to hold a value; Uploaded
    ''' below is nullable and maps DBNull to Nothing.
    ''' </summary>
    Private m_dPurchaseOrderResponseCreated As Date
    Private m_dPurchaseOrderResponseUploaded As Date?
    ''' <summary>
    ''' True only for objects made with the public parameterless constructor; Save uses it to choose
    ''' INSERT, Delete skips the database while it is set, and a successful Save or bulk merge
    ''' clears it.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except the key's when the value changes; single Save and bulk merge
    ''' clear it, and it reaches the server as the __MODIFIED__ column.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' The key setter raises PropertyChanged but leaves m_blnIsDirty alone, so assigning a new ID
    ''' to a loaded record does not by itself make Save issue an UPDATE; Save and the merge use this
    ''' setter to store server-generated keys.
    ''' </summary>
    Public Property PurchaseOrderResponseID As Integer
        Get
            Return m_intPurchaseOrderResponseID
        End Get
        Set
            ' Equals here is the shared Object.Equals, which compares the boxed integers by value,
            ' so assigning the same number again raises nothing.
            If Not Equals(m_intPurchaseOrderResponseID, Value) Then
                m_intPurchaseOrderResponseID = Value
                RaisePropertyChanged(NameOf(PurchaseOrderResponseID))
            End If
        End Set
    End Property

    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set
            If Not Equals(m_intOrderID, Value) Then
                m_intOrderID = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(OrderID))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseNumber As Integer
        Get
            Return m_intPurchaseOrderResponseNumber
        End Get
        Set
            If Not Equals(m_intPurchaseOrderResponseNumber, Value) Then
                m_intPurchaseOrderResponseNumber = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseNumber))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseIdentifier As String
        Get
            Return m_strPurchaseOrderResponseIdentifier
        End Get
        Set
            ' String comparison is ordinal and case-sensitive, and Nothing differs from an empty
            ' string, so changing "abc" to "ABC", or Nothing to "", marks the record dirty.
            If Not Equals(m_strPurchaseOrderResponseIdentifier, Value) Then
                m_strPurchaseOrderResponseIdentifier = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseIdentifier))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseStatus As Integer
        Get
            Return m_intPurchaseOrderResponseStatus
        End Get
        Set
            If Not Equals(m_intPurchaseOrderResponseStatus, Value) Then
                m_intPurchaseOrderResponseStatus = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseStatus))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseFailCount As Integer
        Get
            Return m_intPurchaseOrderResponseFailCount
        End Get
        Set
            If Not Equals(m_intPurchaseOrderResponseFailCount, Value) Then
                m_intPurchaseOrderResponseFailCount = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseFailCount))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseFailReason As String
        Get
            Return m_strPurchaseOrderResponseFailReason
        End Get
        Set
            If Not Equals(m_strPurchaseOrderResponseFailReason, Value) Then
                m_strPurchaseOrderResponseFailReason = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseFailReason))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseCreated As Date
        Get
            Return m_dPurchaseOrderResponseCreated
        End Get
        Set
            If Not Equals(m_dPurchaseOrderResponseCreated, Value) Then
                m_dPurchaseOrderResponseCreated = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseCreated))
            End If
        End Set
    End Property

    Public Property PurchaseOrderResponseUploaded As Date?
        Get
            Return m_dPurchaseOrderResponseUploaded
        End Get
        Set
            ' A Date? with no value boxes to Nothing, so Nothing to Nothing compares equal and
            ' raises nothing, while Nothing to any date counts as a change.
            If Not Equals(m_dPurchaseOrderResponseUploaded, Value) Then
                m_dPurchaseOrderResponseUploaded = Value
                m_blnIsDirty = True
                RaisePropertyChanged(NameOf(PurchaseOrderResponseUploaded))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A new object is flagged new but not dirty; Save still inserts it because the new flag is
    ''' checked first, and the list Save picks it up through the same flag.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by fixed ordinal, so the reader must return the nine columns in the order CreateSelect
    ''' writes them. The object is neither new nor dirty, so Save on it does nothing until a setter
    ''' changes a value.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        m_intPurchaseOrderResponseID = CInt(drReader(0))
        m_intOrderID = CInt(drReader(1))
        m_intPurchaseOrderResponseNumber = CInt(drReader(2))
        m_strPurchaseOrderResponseIdentifier = CStr(drReader(3))
        m_intPurchaseOrderResponseStatus = CInt(drReader(4))
        m_intPurchaseOrderResponseFailCount = CInt(drReader(5))
        ' IsDBNull is tested first so a NULL fail reason becomes Nothing, matching how SetParams
        ' and SetRowMerge turn Nothing back into DBNull; only this column and Uploaded are checked
        ' for NULL.
        m_strPurchaseOrderResponseFailReason = CStr(If(drReader.IsDBNull(6), Nothing, drReader(6)))
        m_dPurchaseOrderResponseCreated = CDate(drReader(7))
        ' The explicit New Date? makes the If yield either an empty Date? for NULL or the
        ' converted date.
        m_dPurchaseOrderResponseUploaded = If(drReader.IsDBNull(8), Nothing, New Date?(CDate(drReader(8))))
    End Sub

    ''' <summary>
    ''' Reads columns at the positions found by Ordinals, for queries that return them elsewhere or
    ''' with a prefix. A column with ordinal -1 is skipped and its field keeps its default (0,
    ''' Nothing or Date.MinValue). Unlike the public parameterless constructor this leaves
    ''' m_blnIsNew False, so Save on such an object updates by key when it is dirty.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' -1 is what Ordinals stores for a column the reader does not have.
        If oOrdinals.FieldPurchaseOrderResponseID > -1 Then m_intPurchaseOrderResponseID = CInt(drReader(oOrdinals.FieldPurchaseOrderResponseID))
        If oOrdinals.FieldOrderID > -1 Then m_intOrderID = CInt(drReader(oOrdinals.FieldOrderID))
        If oOrdinals.FieldPurchaseOrderResponseNumber > -1 Then m_intPurchaseOrderResponseNumber = CInt(drReader(oOrdinals.FieldPurchaseOrderResponseNumber))
        If oOrdinals.FieldPurchaseOrderResponseIdentifier > -1 Then m_strPurchaseOrderResponseIdentifier = CStr(drReader(oOrdinals.FieldPurchaseOrderResponseIdentifier))
        If oOrdinals.FieldPurchaseOrderResponseStatus > -1 Then m_intPurchaseOrderResponseStatus = CInt(drReader(oOrdinals.FieldPurchaseOrderResponseStatus))
        If oOrdinals.FieldPurchaseOrderResponseFailCount > -1 Then m_intPurchaseOrderResponseFailCount = CInt(drReader(oOrdinals.FieldPurchaseOrderResponseFailCount))
        If oOrdinals.FieldPurchaseOrderResponseFailReason > -1 Then m_strPurchaseOrderResponseFailReason = CStr(If(drReader.IsDBNull(oOrdinals.FieldPurchaseOrderResponseFailReason), Nothing, drReader(oOrdinals.FieldPurchaseOrderResponseFailReason)))
        If oOrdinals.FieldPurchaseOrderResponseCreated > -1 Then m_dPurchaseOrderResponseCreated = CDate(drReader(oOrdinals.FieldPurchaseOrderResponseCreated))
        If oOrdinals.FieldPurchaseOrderResponseUploaded > -1 Then m_dPurchaseOrderResponseUploaded = If(drReader.IsDBNull(oOrdinals.FieldPurchaseOrderResponseUploaded), Nothing, New Date?(CDate(drReader(oOrdinals.FieldPurchaseOrderResponseUploaded))))
    End Sub

    ''' <summary>
    ''' Receives the name produced by NameOf in each setter, so renaming a property keeps the event
    ''' argument in step.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Fills the eight parameters CreateInsert adds, by position, so the order here must match the
    ''' Parameters.Add order there; the key is left out because the server generates it.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = m_intPurchaseOrderResponseNumber
        scCommand.Parameters(2).Value = m_strPurchaseOrderResponseIdentifier
        scCommand.Parameters(3).Value = m_intPurchaseOrderResponseStatus
        scCommand.Parameters(4).Value = m_intPurchaseOrderResponseFailCount
        ' If(x, DBNull.Value) substitutes DBNull when the string is Nothing; an empty string is
        ' sent as it is.
        scCommand.Parameters(5).Value = If(m_strPurchaseOrderResponseFailReason, DBNull.Value)
        scCommand.Parameters(6).Value = m_dPurchaseOrderResponseCreated
        ' On a Date? the two-argument If boxes the date when it has a value and falls back to
        ' DBNull when it is empty, so NULL reaches the column instead of a default date.
        scCommand.Parameters(7).Value = If(m_dPurchaseOrderResponseUploaded, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Follows CreateUpdate's order, where the key is parameter 0 for the WHERE clause, shifting
    ''' every other value one place compared with SetParamsInsert.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intPurchaseOrderResponseID
        scCommand.Parameters(1).Value = m_intOrderID
        scCommand.Parameters(2).Value = m_intPurchaseOrderResponseNumber
        scCommand.Parameters(3).Value = m_strPurchaseOrderResponseIdentifier
        scCommand.Parameters(4).Value = m_intPurchaseOrderResponseStatus
        scCommand.Parameters(5).Value = m_intPurchaseOrderResponseFailCount
        scCommand.Parameters(6).Value = If(m_strPurchaseOrderResponseFailReason, DBNull.Value)
        scCommand.Parameters(7).Value = m_dPurchaseOrderResponseCreated
        scCommand.Parameters(8).Value = If(m_dPurchaseOrderResponseUploaded, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only the key is needed, for the single WHERE parameter of CreateDelete.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intPurchaseOrderResponseID
    End Sub

    ''' <summary>
    ''' Writes one row of the table from CreateBulkMergeTable: columns 0 to 8 in select order and
    ''' column 9 as __MODIFIED__. The key is always written, so a new record sends its current ID,
    ''' which is 0 unless a setter changed it.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_intPurchaseOrderResponseID
        drRow(1) = m_intOrderID
        drRow(2) = m_intPurchaseOrderResponseNumber
        drRow(3) = m_strPurchaseOrderResponseIdentifier
        drRow(4) = m_intPurchaseOrderResponseStatus
        drRow(5) = m_intPurchaseOrderResponseFailCount
        drRow(6) = If(m_strPurchaseOrderResponseFailReason, DBNull.Value)
        drRow(7) = m_dPurchaseOrderResponseCreated
        drRow(8) = If(m_dPurchaseOrderResponseUploaded, DBNull.Value)
        ' A new record that was never edited sends False here; the flag only gates the WHEN
        ' MATCHED update, not the insert branch, so such a record is still inserted when no row
        ' matches.
        drRow(9) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Fills the single-column table from CreateBulkDeleteTable with the key to delete.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_intPurchaseOrderResponseID
    End Sub

    ''' <summary>
    ''' Counts every row; the WHERE and parameter arguments are Nothing, so CreateCount builds a
    ''' plain SELECT COUNT(*).
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Using cmdCount As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(cmdCount))
        End Using
    End Function

    ''' <summary>
    ''' Loads every row unfiltered and unsorted, so the list order is whatever the server returns;
    ''' an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCaterCarePurchaseOrderResponse)
        Using cmdSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(cmdSelect)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the given key; the key goes in as a typed Int parameter
    ''' rather than as part of the SQL text.
    ''' </summary>
    Public Shared Function LoadByID(intPurchaseOrderResponseID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCaterCarePurchaseOrderResponse
        Using cmdSelect As SqlCommand = CreateSelect({"[PurchaseOrderResponseID] = @PurchaseOrderResponseID"}, {CreateParam("@PurchaseOrderResponseID", SqlDbType.Int, intPurchaseOrderResponseID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(cmdSelect)
        End Using
    End Function

    ''' <summary>
    ''' Chooses the statement from the flags: a new record is inserted and takes its generated key,
    ''' a dirty existing record is updated by key, and a clean existing record causes no database
    ''' call.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmdInsert)
                ' The insert batch ends with SELECT * FROM @Output, so the reader's first row
                ' holds the generated key.
                Using drReader As SqlDataReader = cmdInsert.ExecuteReader()
                    Try
                        If drReader.Read() Then
                            ' Assigning through the property raises PropertyChanged for the new
                            ' key; if the reader returns no row the key stays as it was, but the
                            ' flags below are still cleared.
                            PurchaseOrderResponseID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                ' The flags are cleared only after the reader finished without throwing, so a
                ' failed insert leaves the record new and a later Save tries the insert again.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' Reached only for an existing dirty record; if ExecuteNonQuery throws, the flag reset
            ' is skipped and the record stays dirty.
            Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdUpdate)
                cmdUpdate.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A record that was never saved is skipped, since it has no row to remove. The flags are left
    ''' as they are after a delete, so a later Save on the same object runs an UPDATE only if it is
    ''' dirty.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmdDelete)
                cmdDelete.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sends only new or dirty records to a merge that may insert and update but never delete. The
    ''' filtered array, not lstRecords, is what the merge output indexes into, so generated keys
    ''' land on the right objects. With nothing changed, an empty merge still runs and returns
    ''' all-zero Changes.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsCaterCarePurchaseOrderResponse), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim oRecord As DbSmsCaterCarePurchaseOrderResponse
        Dim lstChanged As New LinkedList(Of DbSmsCaterCarePurchaseOrderResponse)
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstChanged.AddLast(oRecord)
            End If
        Next
        Return BulkMerge(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Makes the table mirror lstRecords: unmatched records are inserted, matched records with the
    ''' modified flag are updated, and every table row whose key is not in the list is deleted,
    ''' since no partition fields limit the delete. An empty list therefore deletes every row.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsCaterCarePurchaseOrderResponse), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes the rows whose keys appear in lstRecords, whatever the records' flags, and returns
    ''' the server's affected-row count.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsCaterCarePurchaseOrderResponse), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the merge in four ordered steps: create #Source, bulk copy the records, run the MERGE
    ''' and read its output, drop #Source. Any exception is held, cleanup runs, and the exception is
    ''' rethrown before any flags change, so a failed merge leaves every record's flags as they
    ''' were.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords As DbSmsCaterCarePurchaseOrderResponse(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim oChanges As Changes
        Dim exError As Exception = Nothing
        ' Called outside the Try, so if CREATE TABLE itself throws there is no table and no drop
        ' is attempted.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            ' Rows arrive in array order and the identity column numbers them from 0, so each
            ' row's __RecordIndex__ equals the record's position in atRecords.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using cmdMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = ProcessMerge(atRecords, cmdMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            ' Held rather than thrown at once so the Finally block can decide about the drop
            ' first.
            exError = ex
        Finally
            ' Drops #Source after success, or after a failure with no transaction; after a failure
            ' inside a transaction the drop is skipped, and rolling that transaction back also
            ' undoes the CREATE TABLE.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            Throw exError
        End If
        ' Every record passed in is marked saved, including unmodified ones in a Sync, because
        ' after the merge the table holds their values.
        For Each oRecord As DbSmsCaterCarePurchaseOrderResponse In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return oChanges
    End Function

    ''' <summary>
    ''' Same create, fill, run, drop pattern as BulkMerge, but #Source holds only keys; the result
    ''' is ExecuteNonQuery's rows-affected count, so keys with no matching row add nothing.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbSmsCaterCarePurchaseOrderResponse(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim intDeleted As Integer
        Dim drRow As DataRow
        Dim exError As Exception = Nothing
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            ' The DataTable exists only to feed SqlBulkCopy and is disposed when the copy
            ' finishes.
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each oRecord As DbSmsCaterCarePurchaseOrderResponse In atRecords
                    drRow = dtTable.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    ' Maps each DataTable column to the #Source column of the same name, so the
                    ' copy does not depend on column positions.
                    For Each dcColumn As DataColumn In dtTable.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    sbcCopy.WriteToServer(dtTable)
                End Using
            End Using
            ' Rows are matched on key through the join with #Source; the record objects are not
            ' touched and keep their flags.
            Using cmdDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeleted = cmdDelete.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            Throw exError
        End If
        Return intDeleted
    End Function

    Protected Shared Function ProcessMerge(atRecords As DbSmsCaterCarePurchaseOrderResponse(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    If Not drReader.IsDBNull(2) Then
                        ' Example: if the third record sent is inserted and gets key 57, the
                        ' output row is (57, INSERT, 2) and atRecords(2) receives ID 57. For
                        ' updates the key equals the current one, so the setter sees no change and
                        ' raises nothing.
                        atRecords(CInt(drReader(2))).PurchaseOrderResponseID = CInt(drReader(0))
                    End If
                    ' $action yields INSERT, UPDATE or DELETE; lowering it makes the match
                    ' independent of case, and any other text is ignored.
                    Select Case CStr(drReader(1)).ToLower()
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
    ''' Builds an in-memory table with one row per record in array order, then streams it into
    ''' #Source; ProcessMerge maps output back through the __RecordIndex__ the identity assigns as
    ''' rows arrive.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsCaterCarePurchaseOrderResponse(), scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim drRow As DataRow
        Using dtTable As DataTable = CreateBulkMergeTable()
            For Each oRecord As DbSmsCaterCarePurchaseOrderResponse In atRecords
                drRow = dtTable.NewRow()
                oRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                ' Names map one to one; __RecordIndex__ has no DataTable column, so the server
                ' fills it from IDENTITY(0, 1).
                For Each dcColumn As DataColumn In dtTable.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                sbcCopy.WriteToServer(dtTable)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Columns follow CreateBulkMergeTable plus __RecordIndex__, an identity starting at 0 and
    ''' stepping by 1, and the NOT NULL __MODIFIED__ bit. A # table belongs to the connection's
    ''' session, so create, copy, merge and drop must all use the same SqlConnection.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' String columns are NVARCHAR(MAX) here, so #Source accepts any length; the target table's
        ' own column types apply when the MERGE writes to it.
        Dim strSql As String = "CREATE TABLE [#Source] ([PurchaseOrderResponseID] INT, [OrderID] INT, [PurchaseOrderResponseNumber] INT, [PurchaseOrderResponseIdentifier] NVARCHAR(MAX), [PurchaseOrderResponseStatus] INT, [PurchaseOrderResponseFailCount] INT, [PurchaseOrderResponseFailReason] NVARCHAR(MAX), [PurchaseOrderResponseCreated] DATETIME2(7), [PurchaseOrderResponseUploaded] DATETIME2(7), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using cmdCreate As New SqlCommand(strSql, scConnection, stTransaction)
            cmdCreate.CommandTimeout = SQLTIMEOUT
            cmdCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One key column is enough because CreateBulkDelete joins on the key alone. The name #Source
    ''' is shared with the merge table, so only one bulk operation can hold it on a connection at a
    ''' time.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSql As String = "CREATE TABLE [#Source] ([PurchaseOrderResponseID] INT)"
        Using cmdCreate As New SqlCommand(strSql, scConnection, stTransaction)
            cmdCreate.CommandTimeout = SQLTIMEOUT
            cmdCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Drops whichever #Source the current bulk operation created; it fails if none exists on this
    ''' connection.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSql As String = "DROP TABLE [#Source]"
        Using cmdDrop As New SqlCommand(strSql, scConnection, stTransaction)
            cmdDrop.CommandTimeout = SQLTIMEOUT
            cmdDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must equal the #Source column names because the bulk copy maps by name; the
    ''' DataTable's own name plays no part in the copy.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("CaterCarePurchaseOrderResponses")
        dtTable.Columns.Add("PurchaseOrderResponseID", GetType(Integer))
        dtTable.Columns.Add("OrderID", GetType(Integer))
        dtTable.Columns.Add("PurchaseOrderResponseNumber", GetType(Integer))
        dtTable.Columns.Add("PurchaseOrderResponseIdentifier", GetType(String))
        dtTable.Columns.Add("PurchaseOrderResponseStatus", GetType(Integer))
        dtTable.Columns.Add("PurchaseOrderResponseFailCount", GetType(Integer))
        dtTable.Columns.Add("PurchaseOrderResponseFailReason", GetType(String))
        dtTable.Columns.Add("PurchaseOrderResponseCreated", GetType(Date))
        dtTable.Columns.Add("PurchaseOrderResponseUploaded", GetType(Date))
        ' Boolean column copied into the BIT NOT NULL __MODIFIED__ column; SetRowMerge always
        ' writes it, so the NOT NULL constraint holds.
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtTable
    End Function

    ''' <summary>
    ''' One Integer key column, matching CreateDeleteSourceTempTable.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("CaterCarePurchaseOrderResponses")
        dtTable.Columns.Add("PurchaseOrderResponseID", GetType(Integer))
        Return dtTable
    End Function

    ''' <summary>
    ''' Returns the first column of the first row; GetCount converts it with CInt, and COUNT(*)
    ''' always yields one row, so the value is never Nothing there.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Maps only the first row and ignores any others, using the fixed ordinals of the protected
    ''' constructor; returns Nothing when the command yields no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCaterCarePurchaseOrderResponse
        Dim oRecord As DbSmsCaterCarePurchaseOrderResponse = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    oRecord = New DbSmsCaterCarePurchaseOrderResponse(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Builds one object per row, so an empty result gives an empty list.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCaterCarePurchaseOrderResponse)
        Dim lstRecords As New List(Of DbSmsCaterCarePurchaseOrderResponse)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New DbSmsCaterCarePurchaseOrderResponse(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Widens the three non-Unicode string types to their Unicode forms, e.g. VarChar becomes
    ''' NVarChar; every other type passes through unchanged, and the value is set as given.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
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

    ''' <summary>
    ''' Each WHERE fragment is wrapped in parentheses and joined with AND, e.g. {"a = 1", "b = 2"}
    ''' gives WHERE (a = 1) AND (b = 2). Fragments go into the text as SQL, so values belong in
    ''' aspParams.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "SELECT COUNT(*)" & vbCrLf & "FROM [CaterCarePurchaseOrderResponses]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSql = strSql & vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        Dim cmdCount As New SqlCommand(strSql, scConnection, stTransaction)
        cmdCount.CommandTimeout = SQLTIMEOUT
        ' A SqlParameter can sit in only one command's collection at a time, so these parameter
        ' objects cannot be added to another live command as well.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            cmdCount.Parameters.AddRange(aspParams)
        End If
        Return cmdCount
    End Function

    ''' <summary>
    ''' Overload with no row limit; -1 makes the other overload leave out TOP.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String
        ' Any negative limit omits TOP; 0 is kept, so TOP (0) returns no rows, and 10 gives SELECT
        ' TOP (10).
        If intLimit < 0 Then
            strSql = "SELECT "
        Else
            strSql = "SELECT TOP (" & CStr(intLimit) & ") "
        End If
        ' This column order defines ordinals 0 to 8 read by the protected reader constructor, so
        ' the two must change together.
        strSql &= "[PurchaseOrderResponseID], [OrderID], [PurchaseOrderResponseNumber], [PurchaseOrderResponseIdentifier], [PurchaseOrderResponseStatus], [PurchaseOrderResponseFailCount], [PurchaseOrderResponseFailReason], [PurchaseOrderResponseCreated], [PurchaseOrderResponseUploaded]" & vbCrLf & "FROM [CaterCarePurchaseOrderResponses]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSql = strSql & vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            ' Sort entries are joined with commas as raw SQL, e.g. {"[OrderID]",
            ' "[PurchaseOrderResponseNumber] DESC"}.
            strSql = strSql & vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If
        Dim cmdSelect As New SqlCommand(strSql, scConnection, stTransaction)
        cmdSelect.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            cmdSelect.Parameters.AddRange(aspParams)
        End If
        Return cmdSelect
    End Function

    ''' <summary>
    ''' Parameters are added without values, in the fixed order SetParamsInsert fills by position;
    ''' the key column is absent from the column list because the table generates it.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Declares the output table variable, inserts one row, captures the generated key in it,
        ' then selects it so the reader in Save gets a one-column result.
        Dim strSql As String = "DECLARE @Output TABLE([PurchaseOrderResponseID] INT);" & vbCrLf &
            "INSERT INTO [CaterCarePurchaseOrderResponses] ([OrderID], [PurchaseOrderResponseNumber], [PurchaseOrderResponseIdentifier], [PurchaseOrderResponseStatus], [PurchaseOrderResponseFailCount], [PurchaseOrderResponseFailReason], [PurchaseOrderResponseCreated], [PurchaseOrderResponseUploaded])" & vbCrLf &
            "OUTPUT INSERTED.[PurchaseOrderResponseID] INTO @Output" & vbCrLf &
            "VALUES (@OrderID, @PurchaseOrderResponseNumber, @PurchaseOrderResponseIdentifier, @PurchaseOrderResponseStatus, @PurchaseOrderResponseFailCount, @PurchaseOrderResponseFailReason, @PurchaseOrderResponseCreated, @PurchaseOrderResponseUploaded);" & vbCrLf &
            "SELECT * FROM @Output"
        Dim cmdInsert As New SqlCommand(strSql, scConnection, stTransaction)
        cmdInsert.CommandTimeout = SQLTIMEOUT
        ' NVarChar parameters are added without a size, so each size is taken from the value
        ' assigned.
        cmdInsert.Parameters.Add("@OrderID", SqlDbType.Int)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseNumber", SqlDbType.Int)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseIdentifier", SqlDbType.NVarChar)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseStatus", SqlDbType.Int)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseFailCount", SqlDbType.Int)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseFailReason", SqlDbType.NVarChar)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseCreated", SqlDbType.DateTime2)
        cmdInsert.Parameters.Add("@PurchaseOrderResponseUploaded", SqlDbType.DateTime2)
        Return cmdInsert
    End Function

    ''' <summary>
    ''' Overwrites every non-key column from the parameters, changed or not, for the row with the
    ''' given key; an unknown key updates nothing and raises no error.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "UPDATE [CaterCarePurchaseOrderResponses]" & vbCrLf &
            "SET [OrderID] = @OrderID, [PurchaseOrderResponseNumber] = @PurchaseOrderResponseNumber, [PurchaseOrderResponseIdentifier] = @PurchaseOrderResponseIdentifier, [PurchaseOrderResponseStatus] = @PurchaseOrderResponseStatus, [PurchaseOrderResponseFailCount] = @PurchaseOrderResponseFailCount, [PurchaseOrderResponseFailReason] = @PurchaseOrderResponseFailReason, [PurchaseOrderResponseCreated] = @PurchaseOrderResponseCreated, [PurchaseOrderResponseUploaded] = @PurchaseOrderResponseUploaded" & vbCrLf &
            "WHERE ([PurchaseOrderResponseID] = @PurchaseOrderResponseID)"
        Dim cmdUpdate As New SqlCommand(strSql, scConnection, stTransaction)
        cmdUpdate.CommandTimeout = SQLTIMEOUT
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseID", SqlDbType.Int)
        cmdUpdate.Parameters.Add("@OrderID", SqlDbType.Int)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseNumber", SqlDbType.Int)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseIdentifier", SqlDbType.NVarChar)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseStatus", SqlDbType.Int)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseFailCount", SqlDbType.Int)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseFailReason", SqlDbType.NVarChar)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseCreated", SqlDbType.DateTime2)
        cmdUpdate.Parameters.Add("@PurchaseOrderResponseUploaded", SqlDbType.DateTime2)
        Return cmdUpdate
    End Function

    ''' <summary>
    ''' A key with no row affects nothing and raises no error.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE FROM [CaterCarePurchaseOrderResponses]" & vbCrLf & "WHERE [PurchaseOrderResponseID] = @PurchaseOrderResponseID"
        Dim cmdDelete As New SqlCommand(strSql, scConnection, stTransaction)
        cmdDelete.CommandTimeout = SQLTIMEOUT
        cmdDelete.Parameters.Add("@PurchaseOrderResponseID", SqlDbType.Int)
        Return cmdDelete
    End Function

    ''' <summary>
    ''' Builds the MERGE from the flags: blnInsert adds the NOT MATCHED BY TARGET insert, blnDelete
    ''' the NOT MATCHED BY SOURCE delete, and blnUpdate the MATCHED update gated on __MODIFIED__.
    ''' Every caller in this class passes Nothing for astrPartitionFields, so they never use the
    ''' partition branches. No parameters are added to the command.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Rows match on equal keys, or on both keys being NULL; the output collects the key, the
        ' action and the source row index for each affected row.
        Dim strSql As String = "DECLARE @Output TABLE([PurchaseOrderResponseID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
            "MERGE INTO [CaterCarePurchaseOrderResponses] AS d" & vbCrLf &
            "USING [#Source] AS s" & vbCrLf &
            "ON (((d.[PurchaseOrderResponseID] IS NOT NULL AND s.[PurchaseOrderResponseID] IS NOT NULL AND d.[PurchaseOrderResponseID] = s.[PurchaseOrderResponseID]) OR (d.[PurchaseOrderResponseID] IS NULL AND s.[PurchaseOrderResponseID] IS NULL)))" & vbCrLf
        ' With partition fields, each escaped name is compared between target and source, e.g.
        ' OrderID adds AND (d.[OrderID] = s.[OrderID]).
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSql = strSql & "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
        End If
        ' Inserts take every column except the key, so the table generates a new key and the
        ' source key value is not stored.
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql &= "    THEN INSERT ([OrderID], [PurchaseOrderResponseNumber], [PurchaseOrderResponseIdentifier], [PurchaseOrderResponseStatus], [PurchaseOrderResponseFailCount], [PurchaseOrderResponseFailReason], [PurchaseOrderResponseCreated], [PurchaseOrderResponseUploaded])" & vbCrLf
            strSql &= "    VALUES (s.[OrderID], s.[PurchaseOrderResponseNumber], s.[PurchaseOrderResponseIdentifier], s.[PurchaseOrderResponseStatus], s.[PurchaseOrderResponseFailCount], s.[PurchaseOrderResponseFailReason], s.[PurchaseOrderResponseCreated], s.[PurchaseOrderResponseUploaded])" & vbCrLf
        End If
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields the delete is limited to target rows whose partition
                ' columns equal a parameter named after the field, e.g. @OrderID; such parameters
                ' would have to be added to the command by the caller.
                strSql = strSql & "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSql &= "    THEN DELETE" & vbCrLf
        End If
        If blnUpdate Then
            ' Rows whose __MODIFIED__ bit is 0 match but fall through every clause, so they are
            ' neither updated nor deleted and produce no output row.
            strSql = strSql & "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strSql &= "    THEN UPDATE SET d.[OrderID] = s.[OrderID], d.[PurchaseOrderResponseNumber] = s.[PurchaseOrderResponseNumber], d.[PurchaseOrderResponseIdentifier] = s.[PurchaseOrderResponseIdentifier], d.[PurchaseOrderResponseStatus] = s.[PurchaseOrderResponseStatus], d.[PurchaseOrderResponseFailCount] = s.[PurchaseOrderResponseFailCount], d.[PurchaseOrderResponseFailReason] = s.[PurchaseOrderResponseFailReason], d.[PurchaseOrderResponseCreated] = s.[PurchaseOrderResponseCreated], d.[PurchaseOrderResponseUploaded] = s.[PurchaseOrderResponseUploaded]" & vbCrLf
        End If
        ' INSERTED holds the new or updated key and is NULL for deletes, and s.[__RecordIndex__]
        ' is NULL for deletes because no source row exists; ProcessMerge reads these three columns
        ' in this order.
        strSql &= "OUTPUT INSERTED.[PurchaseOrderResponseID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSql &= "SELECT * FROM @Output"
        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Deletes every target row whose key appears in #Source, using the same key match rule as the
    ''' MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbCrLf &
            "FROM [CaterCarePurchaseOrderResponses] d" & vbCrLf &
            "INNER JOIN [#Source] s ON (((d.[PurchaseOrderResponseID] IS NOT NULL AND s.[PurchaseOrderResponseID] IS NOT NULL AND d.[PurchaseOrderResponseID] = s.[PurchaseOrderResponseID]) OR (d.[PurchaseOrderResponseID] IS NULL AND s.[PurchaseOrderResponseID] IS NULL)))"
        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, e.g. a]b becomes [a]]b], so the
    ''' name stays one identifier.
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Selects rows not yet uploaded whose fail count is below intMaxTries; e.g. with 3, rows with
    ''' counts 0, 1 and 2 qualify and a row at 3 does not. No sort is applied.
    ''' </summary>
    Public Shared Function LoadUploadable(intMaxTries As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCaterCarePurchaseOrderResponse)
        Dim astrWhere As String() = {"[PurchaseOrderResponseUploaded] IS NULL", "[PurchaseOrderResponseFailCount] < @MaxTries"}
        ' Built with New SqlParameter directly rather than CreateParam; for Int the two give the
        ' same parameter.
        Dim aspParams As SqlParameter() = {New SqlParameter("@MaxTries", SqlDbType.Int) With {.Value = intMaxTries}}

        Using cmdSelect As SqlCommand = CreateSelect(astrWhere, aspParams, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(cmdSelect)
        End Using
    End Function

    ''' <summary>
    ''' Holds each column's position in a reader, or -1 when absent, for the public reader
    ''' constructor; it reads only column names, so one instance can serve every row of the same
    ''' reader.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldPurchaseOrderResponseID As Integer
        Public FieldOrderID As Integer
        Public FieldPurchaseOrderResponseNumber As Integer
        Public FieldPurchaseOrderResponseIdentifier As Integer
        Public FieldPurchaseOrderResponseStatus As Integer
        Public FieldPurchaseOrderResponseFailCount As Integer
        Public FieldPurchaseOrderResponseFailReason As Integer
        Public FieldPurchaseOrderResponseCreated As Integer
        Public FieldPurchaseOrderResponseUploaded As Integer
        ''' <summary>
        ''' Names are compared in lower case, so column case does not matter, but the prefix is
        ''' appended as given and must already be lower case; e.g. prefix r_ finds a column named
        ''' R_OrderID.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim strFieldNames As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                strFieldNames.Add(drReader.GetName(intIndex).ToLower)
            Next
            ' If two columns share a name, IndexOf returns the first one's position.
            FieldPurchaseOrderResponseID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponseid"))
            FieldOrderID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "orderid"))
            FieldPurchaseOrderResponseNumber = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponsenumber"))
            FieldPurchaseOrderResponseIdentifier = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponseidentifier"))
            FieldPurchaseOrderResponseStatus = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponsestatus"))
            FieldPurchaseOrderResponseFailCount = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponsefailcount"))
            FieldPurchaseOrderResponseFailReason = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponsefailreason"))
            FieldPurchaseOrderResponseCreated = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponsecreated"))
            FieldPurchaseOrderResponseUploaded = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "purchaseorderresponseuploaded"))
        End Sub
    End Class

    ''' <summary>
    ''' Merge result counts; Total is set once in the constructor as the sum, e.g. 2 inserted, 1
    ''' updated and 0 deleted give Total 3, and it is not recomputed if the public fields change
    ''' later.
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
    ''' Async form of GetCount; the Using spans the Await, so the command is disposed only after the
    ''' scalar arrives.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using cmdCount As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(cmdCount))
        End Using
    End Function

    ''' <summary>
    ''' Async form of LoadAll, with the same empty-list result for an empty table.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCaterCarePurchaseOrderResponse))
        Using cmdSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(cmdSelect)
        End Using
    End Function

    ''' <summary>
    ''' Async form of LoadByID; the task yields Nothing when no row has the key.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intPurchaseOrderResponseID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCaterCarePurchaseOrderResponse)
        Using cmdSelect As SqlCommand = CreateSelect({"[PurchaseOrderResponseID] = @PurchaseOrderResponseID"}, {CreateParam("@PurchaseOrderResponseID", SqlDbType.Int, intPurchaseOrderResponseID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmdSelect)
        End Using
    End Function

    ''' <summary>
    ''' Same flag logic as Save; the flags change only after the awaited reader or update completes
    ''' without error.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmdInsert)
                Using drReader As SqlDataReader = Await cmdInsert.ExecuteReaderAsync()
                    Try
                        If Await drReader.ReadAsync() Then
                            PurchaseOrderResponseID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdUpdate)
                Await cmdUpdate.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Async form of Delete; a record that was never saved is skipped the same way.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmdDelete)
                Await cmdDelete.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Async form of the list Save: filters to new or dirty records, whose array positions the
    ''' merge output indexes into.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCaterCarePurchaseOrderResponse), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim oRecord As DbSmsCaterCarePurchaseOrderResponse
        Dim lstChanged As New LinkedList(Of DbSmsCaterCarePurchaseOrderResponse)
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstChanged.AddLast(oRecord)
            End If
        Next
        Return Await BulkMergeAsync(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async form of Sync, including the delete of every table row whose key is missing from the
    ''' list.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCaterCarePurchaseOrderResponse), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async form of the list Delete, returning the server's affected-row count.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCaterCarePurchaseOrderResponse), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same ordered steps and held-exception handling as BulkMerge, with the create, copy and merge
    ''' awaited.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsCaterCarePurchaseOrderResponse(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim oChanges As Changes
        Dim exError As Exception = Nothing
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using cmdMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = Await ProcessMergeAsync(atRecords, cmdMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            ' Visual Basic does not allow Await inside a Finally block, so the drop here calls the
            ' synchronous DropSourceTempTable.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            Throw exError
        End If
        For Each oRecord As DbSmsCaterCarePurchaseOrderResponse In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return oChanges
    End Function

    ''' <summary>
    ''' Async form of BulkDelete, awaiting the create, the bulk copy and the delete; the drop in
    ''' Finally runs synchronously.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords As DbSmsCaterCarePurchaseOrderResponse(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intDeleted As Integer
        Dim exError As Exception = Nothing
        Dim drRow As DataRow
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each oRecord As DbSmsCaterCarePurchaseOrderResponse In atRecords
                    drRow = dtTable.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtTable.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    Await sbcCopy.WriteToServerAsync(dtTable)
                End Using
            End Using
            Using cmdDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeleted = Await cmdDelete.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            exError = ex
        Finally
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
    ''' Same output handling as ProcessMerge, reading rows asynchronously.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsCaterCarePurchaseOrderResponse(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    ' Deleted rows have no source index, so they are only counted.
                    If Not drReader.IsDBNull(2) Then
                        atRecords(CInt(drReader(2))).PurchaseOrderResponseID = CInt(drReader(0))
                    End If
                    Select Case CStr(drReader(1)).ToLower()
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
    ''' Async form of UploadMergeRecordsToTemp; rows are still added in array order so
    ''' __RecordIndex__ matches array positions.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsCaterCarePurchaseOrderResponse(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using dtTable As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each oRecord As DbSmsCaterCarePurchaseOrderResponse In atRecords
                drRow = dtTable.NewRow()
                oRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtTable.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await sbcCopy.WriteToServerAsync(dtTable)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Async form of CreateMergeSourceTempTable; its column list must stay identical to the
    ''' synchronous one, since both feed the same MERGE text.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] ([PurchaseOrderResponseID] INT, [OrderID] INT, [PurchaseOrderResponseNumber] INT, [PurchaseOrderResponseIdentifier] NVARCHAR(MAX), [PurchaseOrderResponseStatus] INT, [PurchaseOrderResponseFailCount] INT, [PurchaseOrderResponseFailReason] NVARCHAR(MAX), [PurchaseOrderResponseCreated] DATETIME2(7), [PurchaseOrderResponseUploaded] DATETIME2(7), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using cmdCreate As New SqlCommand(strSql, scConnection, stTransaction)
            cmdCreate.CommandTimeout = SQLTIMEOUT
            Await cmdCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async form of CreateDeleteSourceTempTable, creating the same one-column #Source.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] ([PurchaseOrderResponseID] INT)"
        Using cmdCreate As New SqlCommand(strSql, scConnection, stTransaction)
            cmdCreate.CommandTimeout = SQLTIMEOUT
            Await cmdCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async form of DropSourceTempTable, issuing the same DROP TABLE on the caller's connection
    ''' and transaction.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSql As String = "DROP TABLE [#Source]"
        Using cmdDrop As New SqlCommand(strSql, scConnection, stTransaction)
            cmdDrop.CommandTimeout = SQLTIMEOUT
            Await cmdDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Awaits ExecuteScalarAsync and passes the first column of the first row through unchanged.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommand: maps only the first row and yields Nothing when there is
    ''' none.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCaterCarePurchaseOrderResponse)
        Dim oRecord As DbSmsCaterCarePurchaseOrderResponse = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    oRecord = New DbSmsCaterCarePurchaseOrderResponse(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommandList; an empty result gives an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCaterCarePurchaseOrderResponse))
        Dim lstRecords As New List(Of DbSmsCaterCarePurchaseOrderResponse)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstRecords.Add(New DbSmsCaterCarePurchaseOrderResponse(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

End Class
