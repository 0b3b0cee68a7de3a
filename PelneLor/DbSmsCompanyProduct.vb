' Maps rows of the CompanyProduct table to objects and back, using SqlClient commands built from
' fixed SQL text. Records come either from the public constructor, which creates a new Guid key
' and marks the record new, or from the reader constructors that the load methods use. Property
' setters raise PropertyChanged and set a dirty flag, which Save reads to choose INSERT, UPDATE or
' no command. The bulk path copies records with SqlBulkCopy into a session temp table named
' #Source, runs one MERGE or DELETE join against it, and drops the table afterwards. The create,
' upload, execute and drop steps must therefore run in that order on the same open connection, and
' each public count, load, save, delete and sync method has an Async twin.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbSmsCompanyProduct
     Implements INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to CommandTimeout on the commands this class builds; SqlCommand reads that value in
    ''' seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the extra bit column carried in the merge upload; it holds each record's dirty flag,
    ''' and the MERGE updates a matched row only when it is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' The six bracketed column names in the same order as reader positions 0 to 5 in the
    ''' positional constructor and the column list in CreateSelect.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {
        "[CompanyProductID]",
        "[CompanyID]",
        "[ProductID]",
        "[CompanyProductActive]",
        "[CompanyProductModified]",
        "[CompanyProductRequired]"
    }

    ''' <summary>
    ''' One entry per column, in the order of EscapedSelectFields; every entry here is Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing
    }

    ''' <summary>
    ''' Parallel to FieldLengths, one entry per column, each Nothing for these Guid, BIGINT and BIT
    ''' columns.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing
    }

#Region " Value Properties "

    ''' <summary>
    ''' Backing fields for the six columns. The setters below compare before writing, so assigning
    ''' an unchanged value neither marks the record dirty nor raises an event.
    ''' </summary>
    Private m_gCompanyProductID As System.Guid
    Private m_lngCompanyID As Long
    Private m_lngProductID As Long
    Private m_blnCompanyProductActive As Boolean
    Private m_blnCompanyProductModified As Boolean?
    Private m_blnCompanyProductRequired As Boolean?

    ''' <summary>
    ''' Key property. Unlike the other setters it does not set m_blnIsDirty, so changing only the
    ''' key on a loaded record gives Save nothing to do. The UPDATE, DELETE and MERGE all find the
    ''' row by this value.
    ''' </summary>
    Public Property CompanyProductID As System.Guid
        Get
            Return Me.m_gCompanyProductID
        End Get
        Set(value As System.Guid)
            If Not Object.Equals(Me.m_gCompanyProductID, value) Then
                Me.m_gCompanyProductID = value
                Me.RaisePropertyChanged("CompanyProductID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The remaining setters all follow one pattern: write only on change, set m_blnIsDirty, then
    ''' raise PropertyChanged with the property name, so listeners already see the new value.
    ''' </summary>
    Public Property CompanyID As Long
        Get
            Return Me.m_lngCompanyID
        End Get
        Set(value As Long)
            If Not Object.Equals(Me.m_lngCompanyID, value) Then
                Me.m_lngCompanyID = value
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property ProductID As Long
        Get
            Return Me.m_lngProductID
        End Get
        Set(value As Long)
            If Not Object.Equals(Me.m_lngProductID, value) Then
                Me.m_lngProductID = value
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property CompanyProductActive As Boolean
        Get
            Return Me.m_blnCompanyProductActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(Me.m_blnCompanyProductActive, value) Then
                Me.m_blnCompanyProductActive = value
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("CompanyProductActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable column: Nothing is written as SQL NULL on save, and Object.Equals treats two
    ''' Nothing values as equal, so setting Nothing twice raises only one event.
    ''' </summary>
    Public Property CompanyProductModified As Boolean?
        Get
            Return Me.m_blnCompanyProductModified
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(Me.m_blnCompanyProductModified, value) Then
                Me.m_blnCompanyProductModified = value
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("CompanyProductModified")
            End If
        End Set
    End Property

    Public Property CompanyProductRequired As Boolean?
        Get
            Return Me.m_blnCompanyProductRequired
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(Me.m_blnCompanyProductRequired, value) Then
                Me.m_blnCompanyProductRequired = value
                Me.m_blnIsDirty = True
                Me.RaisePropertyChanged("CompanyProductRequired")
            End If
        End Set
    End Property

#End Region

#Region " Storage and Ordinals "

    ''' <summary>
    ''' Record state. IsNew makes Save choose INSERT over UPDATE and makes Delete skip the record;
    ''' IsDirty makes Save choose UPDATE and fills the __MODIFIED__ column of the bulk merge. Both
    ''' start False for records built from a reader.
    ''' </summary>
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' New record with a key created on the client, so the INSERT supplies CompanyProductID itself.
    ''' The record is new but not dirty, and Save still inserts it because it checks IsNew first.
    ''' </summary>
    Public Sub New()
        Me.m_gCompanyProductID = Guid.NewGuid()
        Me.m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position, so it depends on the column order CreateSelect produces (ID, company,
    ''' product, active, modified, required); a reader with other columns or another order would
    ''' assign the wrong values or fail the casts.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        Me.m_gCompanyProductID = DirectCast(drReader(0), System.Guid)
        Me.m_lngCompanyID = CLng(drReader(1))
        Me.m_lngProductID = CLng(drReader(2))
        Me.m_blnCompanyProductActive = CBool(drReader(3))
        ' IsDBNull is checked first because CBool cannot convert DBNull; a NULL column becomes
        ' Nothing.
        Me.m_blnCompanyProductModified = If(drReader.IsDBNull(4), CType(Nothing, Boolean?), CType(CBool(drReader(4)), Boolean?))
        Me.m_blnCompanyProductRequired = If(drReader.IsDBNull(5), CType(Nothing, Boolean?), CType(CBool(drReader(5)), Boolean?))
    End Sub

    ''' <summary>
    ''' Reads by looked-up position, so it accepts any select that contains some of these columns. A
    ''' field whose ordinal is -1 keeps its default: empty Guid, 0, False or Nothing.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldCompanyProductID > -1 Then Me.m_gCompanyProductID = DirectCast(drReader(oOrdinals.FieldCompanyProductID), System.Guid)
        If oOrdinals.FieldCompanyID > -1 Then Me.m_lngCompanyID = CLng(drReader(oOrdinals.FieldCompanyID))
        If oOrdinals.FieldProductID > -1 Then Me.m_lngProductID = CLng(drReader(oOrdinals.FieldProductID))
        If oOrdinals.FieldCompanyProductActive > -1 Then Me.m_blnCompanyProductActive = CBool(drReader(oOrdinals.FieldCompanyProductActive))
        If oOrdinals.FieldCompanyProductModified > -1 Then Me.m_blnCompanyProductModified = If(drReader.IsDBNull(oOrdinals.FieldCompanyProductModified), CType(Nothing, Boolean?), CType(CBool(drReader(oOrdinals.FieldCompanyProductModified)), Boolean?))
        If oOrdinals.FieldCompanyProductRequired > -1 Then Me.m_blnCompanyProductRequired = If(drReader.IsDBNull(oOrdinals.FieldCompanyProductRequired), CType(Nothing, Boolean?), CType(CBool(drReader(oOrdinals.FieldCompanyProductRequired)), Boolean?))
    End Sub

    ''' <summary>
    ''' Holds the reader position of each column, or -1 when the reader lacks it, so many rows can
    ''' be read with the ordinal constructor without looking names up again.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldCompanyProductID As Integer
        Public FieldCompanyID As Integer
        Public FieldProductID As Integer
        Public FieldCompanyProductActive As Integer
        Public FieldCompanyProductModified As Integer
        Public FieldCompanyProductRequired As Integer

        ''' <summary>
        ''' Column names are lowered before the lookup but the prefix is not, so a prefix matches
        ''' only when given in lower case. With prefix "cp_", a column named "CP_CompanyID" is found
        ''' as "cp_companyid".
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFieldNames As New List(Of String)

            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFieldNames.Add(drReader.GetName(intIndex).ToLower())
            Next

            ' IndexOf returns the first matching position, so with duplicate column names the
            ' earlier one wins. A Nothing prefix is treated as empty.
            Me.FieldCompanyProductID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "companyproductid")
            Me.FieldCompanyID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "companyid")
            Me.FieldProductID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
            Me.FieldCompanyProductActive = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "companyproductactive")
            Me.FieldCompanyProductModified = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "companyproductmodified")
            Me.FieldCompanyProductRequired = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "companyproductrequired")
        End Sub
    End Class

    ''' <summary>
    ''' Raised by the property setters after the backing field changes; the event carries only the
    ''' property name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " SetParams "

    ''' <summary>
    ''' Fills parameters by index, so the order must match the six Parameters.Add calls in
    ''' CreateInsert. A nullable field falls back to DBNull.Value, so a Nothing field is sent as SQL
    ''' NULL.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gCompanyProductID
        scCommand.Parameters(1).Value = Me.m_lngCompanyID
        scCommand.Parameters(2).Value = Me.m_lngProductID
        scCommand.Parameters(3).Value = Me.m_blnCompanyProductActive
        scCommand.Parameters(4).Value = If(Me.m_blnCompanyProductModified, CObj(DBNull.Value))
        scCommand.Parameters(5).Value = If(Me.m_blnCompanyProductRequired, CObj(DBNull.Value))
    End Sub

    ''' <summary>
    ''' Same index order as the parameters of CreateUpdate; index 0 is the key used in its WHERE
    ''' clause, and the rest go to SET.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gCompanyProductID
        scCommand.Parameters(1).Value = Me.m_lngCompanyID
        scCommand.Parameters(2).Value = Me.m_lngProductID
        scCommand.Parameters(3).Value = Me.m_blnCompanyProductActive
        scCommand.Parameters(4).Value = If(Me.m_blnCompanyProductModified, CObj(DBNull.Value))
        scCommand.Parameters(5).Value = If(Me.m_blnCompanyProductRequired, CObj(DBNull.Value))
    End Sub

    ''' <summary>
    ''' Only the key is needed; index 0 is the single parameter of CreateDelete.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gCompanyProductID
    End Sub

    ''' <summary>
    ''' Fills a row of CreateBulkMergeTable by column position. Index 6 is the __MODIFIED__ column,
    ''' so each row records whether its record was dirty. For example, a loaded record with only
    ''' ProductID changed gets 1 there and the MERGE updates it, while an untouched loaded record
    ''' gets 0 and is skipped.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = Me.m_gCompanyProductID
        drRow(1) = Me.m_lngCompanyID
        drRow(2) = Me.m_lngProductID
        drRow(3) = Me.m_blnCompanyProductActive
        drRow(4) = If(Me.m_blnCompanyProductModified, CObj(DBNull.Value))
        drRow(5) = If(Me.m_blnCompanyProductRequired, CObj(DBNull.Value))
        drRow(6) = Me.m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Fills the single-column table from CreateBulkDeleteTable with the key.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = Me.m_gCompanyProductID
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Counts all rows: no WHERE clause or parameters are passed, and the COUNT(*) result from
    ''' ExecuteScalar is converted with CInt.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Loads every row with no filter, sort or TOP limit, in whatever order the server returns
    ''' them.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyProduct)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Looks up one row by key through a parameterized WHERE clause; returns Nothing when no row
    ''' matches.
    ''' </summary>
    Public Shared Function LoadByID(gCompanyProductID As System.Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCompanyProduct
        Using scCommand As SqlCommand = CreateSelect(
            New String() {
                "[CompanyProductID] = @CompanyProductID"
            },
            New SqlParameter() {
                CreateParam("@CompanyProductID", SqlDbType.UniqueIdentifier, gCompanyProductID)
            },
            Nothing,
            scConnection,
            stTransaction
        )
            ' LoadFromCommand reads at most the first row, so the result is one record or Nothing.
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Chooses INSERT for a new record and UPDATE for a loaded record that changed; a loaded,
    ''' unchanged record causes no round trip. The flags are cleared only after ExecuteNonQuery
    ''' returns, so a failed command leaves the record still new or dirty and it can be saved again.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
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
    ''' Deletes by key only for records that came from the database or were saved; a new,
    ''' never-saved record is skipped. The record's flags are not changed, so a later Save on the
    ''' same object does nothing unless the object is dirty.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not Me.m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

#End Region

#Region " Bulk Functions "

    ''' <summary>
    ''' Bulk save sends only new or dirty records, and the merge runs with insert and update enabled
    ''' and delete disabled, so rows missing from the list stay in the table. If no record
    ''' qualifies, the temp-table round trip still runs with zero rows.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsCompanyProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim lstChanged As New LinkedList(Of DbSmsCompanyProduct)

        For Each tRecord As DbSmsCompanyProduct In lstRecords
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
                lstChanged.AddLast(tRecord)
            End If
        Next

        Return BulkMerge(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Sends every record and enables delete, so any table row whose key is not in the list is
    ''' removed. Example: the table holds A, B, X, Y, Z, and the list holds A (dirty), B (clean) and
    ''' a new C. The result is one insert (C), one update (A) and three deletes (X, Y, Z), with B
    ''' untouched and Total 5.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsCompanyProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the number of table rows deleted, as reported by the DELETE join; keys that are not
    ''' in the table add nothing.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsCompanyProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Counts of MERGE actions. Total is computed once in the constructor, so New Changes(1, 1, 3)
    ''' gives Total 5, and assigning a field later does not update Total.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Creates #Source, bulk-uploads the records, executes the MERGE and counts its output, then
    ''' drops #Source. The three flags choose which MERGE clauses are emitted. Any exception is
    ''' caught so the drop decision can be made, and is thrown again afterwards; record flags are
    ''' cleared only after success.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords As DbSmsCompanyProduct(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim exException As Exception = Nothing
        Dim SmsCompanyProduct As Changes

        ' Created before the Try, so if this step fails there is no table to drop and the
        ' exception propagates directly.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Partition fields are passed as Nothing, so the MERGE matches on the key alone, and
            ' an enabled delete clause covers the whole table.
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                SmsCompanyProduct = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exException = ex
        Finally
            ' The drop runs after success, or after a failure when no transaction was passed;
            ' after a failure inside a transaction no drop is issued and #Source stays on the
            ' connection.
            If exException Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Thrown only after the Finally block, so the drop decision has already been made.
        If exException IsNot Nothing Then Throw exException

        ' Every record passed in is marked saved and clean, including records the MERGE left
        ' untouched.
        For Each tRecord As DbSmsCompanyProduct In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return SmsCompanyProduct
    End Function

    ''' <summary>
    ''' Same create, upload, execute and drop order as BulkMerge, but #Source holds only keys and
    ''' the command is a DELETE join; the flags on the record objects are not changed.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbSmsCompanyProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim exException As Exception = Nothing
        Dim intRecords As Integer

        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Using dtBulkRecords As DataTable = CreateBulkDeleteTable()

                For Each tRecord As DbSmsCompanyProduct In atRecords
                    Dim drRow As DataRow = dtBulkRecords.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dtBulkRecords.Rows.Add(drRow)
                Next

                ' Columns are mapped by name, so the DataTable column names must equal the #Source
                ' column names.
                Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulk.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtBulkRecords.Columns
                        scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    scBulk.WriteToServer(dtBulkRecords)
                End Using
            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the number of rows removed from CompanyProduct.
                intRecords = scCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            exException = ex
        Finally
            If exException Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If exException IsNot Nothing Then Throw exException

        Return intRecords
    End Function

    ''' <summary>
    ''' Reads the rows that the final SELECT of the MERGE batch returns. Column 0 is the $action
    ''' text, lowered before matching, and each row adds one to the counter for its action; rows
    ''' with any other text are ignored. The record index in column 1 is not read here.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords As DbSmsCompanyProduct(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intRecordsInserted As Integer
        Dim intRecordsUpdated As Integer
        Dim intRecordsDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    Select Case CStr(drReader(0)).ToLower()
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

        Return New Changes(intRecordsInserted, intRecordsUpdated, intRecordsDeleted)
    End Function

    ''' <summary>
    ''' Builds one DataTable row per record through SetRowMerge and bulk-copies the rows into
    ''' #Source within the given transaction; #Source must already exist on this connection.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsCompanyProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using dtBulkRecords As DataTable = CreateBulkMergeTable()

            For Each tRecord As DbSmsCompanyProduct In atRecords
                Dim drRow As DataRow = dtBulkRecords.NewRow()
                tRecord.SetRowMerge(drRow)
                dtBulkRecords.Rows.Add(drRow)
            Next

            ' Mapping by name skips the __RecordIndex__ identity column, which the server numbers
            ' from 0 in upload order. It also lines up __MODIFIED__, whose position differs
            ' between the DataTable and #Source.
            Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulk.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtBulkRecords.Columns
                    scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                scBulk.WriteToServer(dtBulkRecords)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' #Source is a session temp table seen only on this connection, and creating it a second
        ' time before a drop fails, which is why the bulk paths drop it afterwards. __MODIFIED__
        ' is NOT NULL, and SetRowMerge always fills it.
        Const SQL As String = "CREATE TABLE [#Source] ([CompanyProductID] UNIQUEIDENTIFIER, [CompanyID] BIGINT, [ProductID] BIGINT, [CompanyProductActive] BIT, [CompanyProductModified] BIT, [CompanyProductRequired] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Key-only variant for BulkDelete. It uses the same #Source name, so a bulk merge and a bulk
    ''' delete cannot overlap on one connection.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Const SQL As String = "CREATE TABLE [#Source] ([CompanyProductID] UNIQUEIDENTIFIER)"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Drops #Source; the bulk callers decide whether to call it based on whether an error occurred
    ''' and a transaction is in use.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Const SQL As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The column order here must match the indexes 0 to 6 in SetRowMerge, and the names must match
    ''' #Source for the name-based bulk mapping.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("CompanyProduct")
        dtTable.Columns.Add("CompanyProductID", GetType(System.Guid))
        dtTable.Columns.Add("CompanyID", GetType(Long))
        dtTable.Columns.Add("ProductID", GetType(Long))
        dtTable.Columns.Add("CompanyProductActive", GetType(Boolean))
        ' Nullable columns are typed Boolean; a DBNull.Value from SetRowMerge is stored as a null
        ' cell and uploaded as NULL.
        dtTable.Columns.Add("CompanyProductModified", GetType(Boolean))
        dtTable.Columns.Add("CompanyProductRequired", GetType(Boolean))
        dtTable.Columns.Add(DbSmsCompanyProduct.BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtTable
    End Function

    ''' <summary>
    ''' Single Guid column matching the table from CreateDeleteSourceTempTable.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("CompanyProduct")
        dtTable.Columns.Add("CompanyProductID", GetType(System.Guid))
        Return dtTable
    End Function

#End Region

#Region " Static Functions "

    ''' <summary>
    ''' Returns the first column of the first row as an Object for the caller to convert.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Reads at most one row and ignores any others. It uses the positional constructor, so the
    ''' command must select the columns in the order CreateSelect uses.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCompanyProduct
        Dim tRecord As DbSmsCompanyProduct = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then tRecord = New DbSmsCompanyProduct(drReader)
            Finally
                drReader.Close()
            End Try
        End Using

        Return tRecord
    End Function

    ''' <summary>
    ''' Builds one record per row with the positional constructor; an empty result gives an empty
    ''' list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCompanyProduct)
        Dim lstRecords As New List(Of DbSmsCompanyProduct)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New DbSmsCompanyProduct(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Swaps non-Unicode string types for their Unicode counterparts before building the parameter;
    ''' other types pass through. For example, VarChar becomes NVarChar, and UniqueIdentifier stays
    ''' as it is.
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
    ''' Each WHERE fragment is wrapped in parentheses and joined with AND, so a fragment containing
    ''' OR keeps its meaning. Example: {"a = 1", "b = 2 OR c = 3"} gives WHERE (a = 1) AND (b = 2 OR
    ''' c = 3). Fragments are inserted as raw SQL, and values are passed through aspParams, as
    ''' LoadByID does.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = "SELECT COUNT(*)" & vbNewLine &
        "FROM [CompanyProduct]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    ''' <summary>
    ''' Overload without a row limit; -1 means no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' A negative intLimit leaves out TOP, while zero or more adds TOP (n), so 0 returns no rows
    ''' and 5 returns at most five. Sort fragments are joined with commas after ORDER BY. The column
    ''' list order is the one the positional reader constructor expects.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = If(intLimit < 0, "SELECT ", "SELECT TOP (" & intLimit & ") ") &
        "[CompanyProductID], [CompanyID], [ProductID], [CompanyProductActive], [CompanyProductModified], [CompanyProductRequired]" & vbNewLine &
        "FROM [CompanyProduct]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    ''' <summary>
    ''' Parameters are added in the order SetParamsInsert fills them by index; the key comes from
    ''' the client, so the INSERT supplies all six columns.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Const SQL As String = "INSERT INTO [CompanyProduct] ([CompanyProductID], [CompanyID], [ProductID], [CompanyProductActive], [CompanyProductModified], [CompanyProductRequired])" & vbNewLine &
        "VALUES (@CompanyProductID, @CompanyID, @ProductID, @CompanyProductActive, @CompanyProductModified, @CompanyProductRequired)"

        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT

        scCommand.Parameters.Add("@CompanyProductID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@CompanyID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@ProductID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@CompanyProductActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@CompanyProductModified", SqlDbType.Bit)
        scCommand.Parameters.Add("@CompanyProductRequired", SqlDbType.Bit)

        Return scCommand
    End Function

    ''' <summary>
    ''' Updates every non-key column from the record, not only the changed ones; the parameter order
    ''' matches SetParamsUpdate.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Const SQL As String = "UPDATE [CompanyProduct]" & vbNewLine &
        "SET [CompanyID] = @CompanyID, [ProductID] = @ProductID, [CompanyProductActive] = @CompanyProductActive, [CompanyProductModified] = @CompanyProductModified, [CompanyProductRequired] = @CompanyProductRequired" & vbNewLine &
        "WHERE ([CompanyProductID] = @CompanyProductID)"

        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT

        scCommand.Parameters.Add("@CompanyProductID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@CompanyID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@ProductID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@CompanyProductActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@CompanyProductModified", SqlDbType.Bit)
        scCommand.Parameters.Add("@CompanyProductRequired", SqlDbType.Bit)

        Return scCommand
    End Function

    ''' <summary>
    ''' Single parameter, filled at index 0 by SetParamsDelete.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Const SQL As String = "DELETE FROM [CompanyProduct]" & vbNewLine &
        "WHERE [CompanyProductID] = @CompanyProductID"

        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT

        scCommand.Parameters.Add("@CompanyProductID", SqlDbType.UniqueIdentifier)

        Return scCommand
    End Function

    ''' <summary>
    ''' Builds one batch: a table variable collects the MERGE OUTPUT, and a final SELECT returns it
    ''' for ProcessMerge to count. Rows match when their keys are equal or when both keys are NULL.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
        "MERGE INTO [CompanyProduct] AS d" & vbNewLine &
        "USING [#Source] AS s" & vbNewLine &
        "ON (((d.[CompanyProductID] IS NOT NULL AND s.[CompanyProductID] IS NOT NULL AND d.[CompanyProductID] = s.[CompanyProductID]) OR (d.[CompanyProductID] IS NULL AND s.[CompanyProductID] IS NULL)))" & vbNewLine

        ' Optional partition fields add column equality conditions to the ON clause, each name
        ' escaped with EscapeSqlName.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSQL &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If

        ' Source rows with no matching key are inserted, whatever their __MODIFIED__ value.
        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([CompanyProductID], [CompanyID], [ProductID], [CompanyProductActive], [CompanyProductModified], [CompanyProductRequired])" & vbNewLine
            strSQL &= "    VALUES (s.[CompanyProductID], s.[CompanyID], s.[ProductID], s.[CompanyProductActive], s.[CompanyProductModified], s.[CompanyProductRequired])" & vbNewLine
        End If

        ' With partition fields, the delete applies only to target rows whose partition columns
        ' equal parameters named @field, which must be added to the command separately. Without
        ' them, every unmatched target row is deleted.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSQL &= "    THEN DELETE" & vbNewLine
        End If

        ' Matched rows are updated only when the uploaded __MODIFIED__ bit is 1, so clean records
        ' in a Sync neither rewrite their rows nor appear in the output.
        If blnUpdate Then
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(DbSmsCompanyProduct.BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL &= "    THEN UPDATE SET d.[CompanyID] = s.[CompanyID], d.[ProductID] = s.[ProductID], d.[CompanyProductActive] = s.[CompanyProductActive], d.[CompanyProductModified] = s.[CompanyProductModified], d.[CompanyProductRequired] = s.[CompanyProductRequired]" & vbNewLine
        End If

        ' OUTPUT writes one row per action taken, with $action as INSERT, UPDATE or DELETE and the
        ' record index of the source row. A deleted target row has no source row, so its index is
        ' NULL.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSQL &= "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
        Return scCommand
    End Function

    ''' <summary>
    ''' Deletes each table row whose key appears in #Source, using the same key-or-both-NULL match
    ''' as the merge.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Const SQL As String = "DELETE d" & vbNewLine &
        "FROM [CompanyProduct] d" & vbNewLine &
        "INNER JOIN [#Source] s ON (((d.[CompanyProductID] IS NOT NULL AND s.[CompanyProductID] IS NOT NULL AND d.[CompanyProductID] = s.[CompanyProductID]) OR (d.[CompanyProductID] IS NULL AND s.[CompanyProductID] IS NULL)))"

        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        Return scCommand
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it. Example: a]b becomes
    ''' [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

#End Region

#Region " Async Methods "

    ''' <summary>
    ''' Async twin of GetCount; the command is disposed after the awaited scalar completes.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadAll, with no filter, sort or limit.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyProduct))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadByID; completes with Nothing when the key is not found.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(gCompanyProductID As System.Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyProduct)
        Using scCommand As SqlCommand = CreateSelect(
            New String() {
                "[CompanyProductID] = @CompanyProductID"
            },
            New SqlParameter() {
                CreateParam("@CompanyProductID", SqlDbType.UniqueIdentifier, gCompanyProductID)
            },
            Nothing,
            scConnection,
            stTransaction
        )
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same INSERT-or-UPDATE choice as Save. The flags are cleared after the awaited command
    ''' completes, so a faulted task leaves them set.
    ''' </summary>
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

    ''' <summary>
    ''' Same rule as Delete: only records not flagged new issue the DELETE, and the flags are not
    ''' changed.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not Me.m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Async twin of the bulk Save: keeps only new or dirty records and merges them without
    ''' deletes.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCompanyProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstChanged As New LinkedList(Of DbSmsCompanyProduct)

        For Each tRecord As DbSmsCompanyProduct In lstRecords
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
                lstChanged.AddLast(tRecord)
            End If
        Next

        Return Await BulkMergeAsync(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async twin of Sync; table rows whose keys are missing from the list are deleted.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCompanyProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async twin of the bulk Delete; completes with the number of rows removed.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCompanyProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async version of BulkMerge, with the same create, upload, merge and conditional drop order,
    ''' and with flags cleared only after success.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsCompanyProduct(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim exException As Exception = Nothing
        Dim SmsCompanyProduct As Changes

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                SmsCompanyProduct = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exException = ex
        Finally
            If exException Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If exException IsNot Nothing Then Throw exException

        For Each tRecord As DbSmsCompanyProduct In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return SmsCompanyProduct
    End Function

    ''' <summary>
    ''' Async version of BulkDelete; completes with the affected row count of the DELETE join.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords As DbSmsCompanyProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim exException As Exception = Nothing
        Dim intRecords As Integer

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Using dtBulkRecords As DataTable = CreateBulkDeleteTable()

                For Each tRecord As DbSmsCompanyProduct In atRecords
                    Dim drRow As DataRow = dtBulkRecords.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dtBulkRecords.Rows.Add(drRow)
                Next

                Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulk.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtBulkRecords.Columns
                        scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    Await scBulk.WriteToServerAsync(dtBulkRecords)
                End Using
            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intRecords = Await scCommand.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            exException = ex
        Finally
            If exException Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If exException IsNot Nothing Then Throw exException

        Return intRecords
    End Function

    ''' <summary>
    ''' Async counterpart of ProcessMerge, counting actions case-insensitively in the same way.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsCompanyProduct(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intRecordsInserted As Integer
        Dim intRecordsUpdated As Integer
        Dim intRecordsDeleted As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    Select Case CStr(drReader(0)).ToLower()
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

        Return New Changes(intRecordsInserted, intRecordsUpdated, intRecordsDeleted)
    End Function

    ''' <summary>
    ''' Async upload into the existing #Source, mapping columns by name as the synchronous version
    ''' does.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsCompanyProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using dtBulkRecords As DataTable = CreateBulkMergeTable()

            For Each tRecord As DbSmsCompanyProduct In atRecords
                Dim drRow As DataRow = dtBulkRecords.NewRow()
                tRecord.SetRowMerge(drRow)
                dtBulkRecords.Rows.Add(drRow)
            Next

            Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulk.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtBulkRecords.Columns
                    scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                Await scBulk.WriteToServerAsync(dtBulkRecords)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same #Source definition as CreateMergeSourceTempTable; the two must stay in step when
    ''' columns change.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Const SQL As String = "CREATE TABLE [#Source] ([CompanyProductID] UNIQUEIDENTIFIER, [CompanyID] BIGINT, [ProductID] BIGINT, [CompanyProductActive] BIT, [CompanyProductModified] BIT, [CompanyProductRequired] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Same key-only #Source as the synchronous variant.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Const SQL As String = "CREATE TABLE [#Source] ([CompanyProductID] UNIQUEIDENTIFIER)"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async drop of #Source, with the same command text and timeout as DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Const SQL As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCompanyProduct.SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Awaited ExecuteScalar; the caller converts the Object result.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Reads at most one row by position; completes with Nothing on an empty result.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCompanyProduct)
        Dim tRecord As DbSmsCompanyProduct = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then tRecord = New DbSmsCompanyProduct(drReader)
            Finally
                drReader.Close()
            End Try
        End Using

        Return tRecord
    End Function

    ''' <summary>
    ''' Collects every row by position into a new list, which is empty when no rows come back.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanyProduct))
        Dim lstRecords As New List(Of DbSmsCompanyProduct)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstRecords.Add(New DbSmsCompanyProduct(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

#End Region

End Class
