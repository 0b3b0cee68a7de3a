' Maps rows of the CompanySiteMap table to objects and moves them between SQL Server and memory,
' either one record at a time or in bulk. Single-record Save chooses INSERT or UPDATE from the new
' and dirty flags. List Save, Sync and Delete copy the records into a #Source temp table with
' SqlBulkCopy and then run one MERGE or joined DELETE against it. The MERGE output is read back to
' give inserted records their generated IDs and to count changes. Every command uses the
' connection and optional transaction passed in, and the asynchronous twins follow the same steps.
Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class DbSmsCompanySiteMap : Implements INotifyPropertyChanged

    ''' <summary>
    ''' SQL command timeout (in seconds)
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Name of the extra column, in both the upload DataTable and #Source, that carries each
    ''' record's dirty flag. The MERGE updates a matched row only when this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT list and the reader positions 0 to 5
    ''' used by the loading constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CompanySiteMapID]", "[CompanyID]", "[SiteID]", "[EnableSpotless]", "[EnableWebOrders]", "[EnableCaterCare]"}

    ''' <summary>
    ''' Parallel to EscapedSelectFields position by position; every entry here is Nothing, as is
    ''' every entry of FieldPrecisions.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
    Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}

    ''' <summary>
    ''' True only for objects made with the parameterless constructor, until a save succeeds. It
    ''' decides between INSERT and UPDATE in Save and stops Delete from running a command.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every property setter except CompanySiteMapID when the value actually changes, and
    ''' cleared by a successful save. Rows read from a reader start clean.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Counts of rows a bulk merge inserted, updated and deleted, as read from the MERGE output
    ''' rows.
    ''' </summary>
    Public Structure Changes

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)

            ' Total is the sum of the three counts; for example, 2 inserted, 3 updated and 1
            ' deleted gives 6.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted

        End Sub

    End Structure

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Unlike the other setters, this one does not set the dirty flag, so changing only the ID
    ''' never makes Save issue an UPDATE. Save and ProcessMerge use it to store server-assigned IDs
    ''' while still raising PropertyChanged.
    ''' </summary>
    Public Property CompanySiteMapID As Integer
        Set(value As Integer)
            ' Object.Equals compares the boxed values, so assigning the current value returns here
            ' with no event and no dirty mark; the other setters follow the same pattern.
            If Object.Equals(m_intCompanySiteMapID, value) Then Return
            m_intCompanySiteMapID = value
            RaisePropertyChanged("CompanySiteMapID")
        End Set
        Get
            CompanySiteMapID = m_intCompanySiteMapID
        End Get
    End Property
    Private m_intCompanySiteMapID As Integer

    Public Property CompanyID As Integer
        Set(value As Integer)
            If Object.Equals(m_intCompanyID, value) Then Return
            m_intCompanyID = value
            ' Marks the record for UPDATE by Save and sets its __MODIFIED__ column to 1 in a bulk
            ' merge.
            m_blnIsDirty = True
            RaisePropertyChanged("CompanyID")
        End Set
        Get
            CompanyID = m_intCompanyID
        End Get
    End Property
    Private m_intCompanyID As Integer

    Public Property SiteID As Integer
        Set(value As Integer)
            If Object.Equals(m_intSiteID, value) Then Return
            m_intSiteID = value
            m_blnIsDirty = True
            RaisePropertyChanged("SiteID")
        End Set
        Get
            SiteID = m_intSiteID
        End Get
    End Property
    Private m_intSiteID As Integer

    Public Property EnableSpotless As Boolean
        Set(value As Boolean)
            If Object.Equals(m_blnEnableSpotless, value) Then Return
            m_blnEnableSpotless = value
            m_blnIsDirty = True
            RaisePropertyChanged("EnableSpotless")
        End Set
        Get
            EnableSpotless = m_blnEnableSpotless
        End Get
    End Property
    Private m_blnEnableSpotless As Boolean

    Public Property EnableWebOrders As Boolean
        Set(value As Boolean)
            If Object.Equals(m_blnEnableWebOrders, value) Then Return
            m_blnEnableWebOrders = value
            m_blnIsDirty = True
            RaisePropertyChanged("EnableWebOrders")
        End Set
        Get
            EnableWebOrders = m_blnEnableWebOrders
        End Get
    End Property
    Private m_blnEnableWebOrders As Boolean

    Public Property EnableCaterCare As Boolean
        Set(value As Boolean)
            If Object.Equals(m_blnEnableCaterCare, value) Then Return
            m_blnEnableCaterCare = value
            m_blnIsDirty = True
            RaisePropertyChanged("EnableCaterCare")
        End Set
        Get
            EnableCaterCare = m_blnEnableCaterCare
        End Get
    End Property
    Private m_blnEnableCaterCare As Boolean

    ''' <summary>
    ''' Creates a new record
    ''' </summary>
    Public Sub New()

        ' Only this constructor marks a record new, so its first Save inserts it. The ID stays 0
        ' until the insert returns the generated value.
        m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Loads a record from an SqlDataReader object
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)

        ' Reads by fixed position, so it depends on the reader's columns being in CreateSelect's
        ' order. Fields are written directly, which leaves the record neither new nor dirty and
        ' raises no events. A DBNull in any column fails the implicit conversion.
        m_intCompanySiteMapID = drReader(0)
        m_intCompanyID = drReader(1)
        m_intSiteID = drReader(2)
        m_blnEnableSpotless = drReader(3)
        m_blnEnableWebOrders = drReader(4)
        m_blnEnableCaterCare = drReader(5)

    End Sub

    ''' <summary>
    ''' Loads a record from an SqlDataReader object using ordinals
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)

        ' An ordinal of -1 means the column was not found, so that field keeps its default of 0 or
        ' False. The record counts as already stored, so a later Save updates it rather than
        ' inserting it.
        If oOrdinals.FieldCompanySiteMapID > -1 Then m_intCompanySiteMapID = drReader(oOrdinals.FieldCompanySiteMapID)
        If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = drReader(oOrdinals.FieldCompanyID)
        If oOrdinals.FieldSiteID > -1 Then m_intSiteID = drReader(oOrdinals.FieldSiteID)
        If oOrdinals.FieldEnableSpotless > -1 Then m_blnEnableSpotless = drReader(oOrdinals.FieldEnableSpotless)
        If oOrdinals.FieldEnableWebOrders > -1 Then m_blnEnableWebOrders = drReader(oOrdinals.FieldEnableWebOrders)
        If oOrdinals.FieldEnableCaterCare > -1 Then m_blnEnableCaterCare = drReader(oOrdinals.FieldEnableCaterCare)

    End Sub

    ''' <summary>
    ''' Sends notification of a changed property on this instance to data binding
    ''' listeners
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)

        ' Raised by the setters only after the backing field has actually changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Internally sets parameters for insert queries
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)

        ' Parameter positions 0 to 4 follow the order they are added in CreateInsert. The ID is
        ' left out because the database generates it.
        scCommand.Parameters(0).Value = m_intCompanyID
        scCommand.Parameters(1).Value = m_intSiteID
        scCommand.Parameters(2).Value = m_blnEnableSpotless
        scCommand.Parameters(3).Value = m_blnEnableWebOrders
        scCommand.Parameters(4).Value = m_blnEnableCaterCare

    End Sub

    ''' <summary>
    ''' Internally sets parameters for update queries
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)

        ' Position 0 is the key used in CreateUpdate's WHERE clause; positions 1 to 5 follow its
        ' SET list.
        scCommand.Parameters(0).Value = m_intCompanySiteMapID
        scCommand.Parameters(1).Value = m_intCompanyID
        scCommand.Parameters(2).Value = m_intSiteID
        scCommand.Parameters(3).Value = m_blnEnableSpotless
        scCommand.Parameters(4).Value = m_blnEnableWebOrders
        scCommand.Parameters(5).Value = m_blnEnableCaterCare

    End Sub

    ''' <summary>
    ''' Internally sets parameters for delete queries
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlCommand)

        ' Fills the only parameter that CreateDelete adds.
        scCommand.Parameters(0).Value = m_intCompanySiteMapID

    End Sub

    ''' <summary>
    ''' Internally sets values for a bulk merge data row
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)

        ' Indexes 0 to 6 follow the columns of CreateBulkMergeTable. Index 6 is the __MODIFIED__
        ' flag, so the MERGE leaves a matched record with no changes alone.
        drRow(0) = m_intCompanySiteMapID
        drRow(1) = m_intCompanyID
        drRow(2) = m_intSiteID
        drRow(3) = m_blnEnableSpotless
        drRow(4) = m_blnEnableWebOrders
        drRow(5) = m_blnEnableCaterCare
        drRow(6) = m_blnIsDirty

    End Sub

    ''' <summary>
    ''' Internally sets values for a bulk delete data row
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)

        ' Only the key is needed for the joined DELETE.
        drRow(0) = m_intCompanySiteMapID

    End Sub

    ''' <summary>
    ''' No WHERE clauses or parameters are passed, so it counts every row. The scalar Object
    ''' returned is converted implicitly to Integer.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            GetCount = LoadFromScalar(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' Loads all records from the database
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanySiteMap)

        ' Nothing for where, parameters and sort builds an unfiltered, unordered SELECT with no
        ' TOP clause. The list therefore has one object per table row and is empty for an empty
        ' table.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            LoadAll = LoadFromCommandList(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' Loads a specific record by its primary key from the database
    ''' </summary>

    Public Shared Function LoadByID(intCompanySiteMapID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCompanySiteMap

        ' Filters on the key through a parameter, and LoadFromCommand returns the first row, or
        ' Nothing when the ID does not exist.
        Using scCommand As SqlCommand = CreateSelect( _
            New String() {"[CompanySiteMapID] = @CompanySiteMapID"}, _
            New SqlParameter() {CreateParam("@CompanySiteMapID", SqlDbType.Int, intCompanySiteMapID)}, _
            Nothing, scConnection, stTransaction)
            LoadByID = LoadFromCommand(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' Saves the record to the database
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        ' New records are inserted, and existing ones are updated only if dirty. A record that is
        ' neither makes no database call.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = scCommand.ExecuteReader()
                    Try
                        If drReader.Read() Then
                            ' The insert command returns the generated ID as its single row. It
                            ' goes through the property setter so listeners see the change.
                            CompanySiteMapID = drReader(0)
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                ' Flags are cleared only after the command has run, so an exception leaves the
                ' record new and the next Save inserts it again.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Deletes the record from the database
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        ' A record never saved has no row, so no command runs. Neither flag changes afterwards, so
        ' the object still counts as stored.
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Saves a list of records to the database
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsCompanySiteMap), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        ' Only new or dirty records are uploaded, in list order; the rest are not sent and their
        ' flags are not touched. Delete is off, so table rows missing from the list stay.
        Dim llRecords As New LinkedList(Of DbSmsCompanySiteMap)
        For Each dbc As DbSmsCompanySiteMap In lstRecords
            If dbc.m_blnIsNew OrElse dbc.m_blnIsDirty Then llRecords.AddLast(dbc)
        Next
        ' If no record qualifies, an empty #Source is merged, nothing changes and all counts are
        ' 0.
        Return BulkMerge(llRecords.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Saves a list of records to the database and deletes any
    ''' other records matching the criteria
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsCompanySiteMap), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        ' Every record is uploaded, including unchanged ones, because with delete on, any table
        ' row whose ID is not in #Source is removed. No partition fields are passed, so this
        ' covers the whole table and an empty list deletes every row. Unchanged records match with
        ' __MODIFIED__ 0 and are kept without an update.
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Deletes a list of records from the database if they exist
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsCompanySiteMap), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        ' Only each record's ID is used. IDs with no matching row are ignored, and the result is
        ' the number of rows actually deleted.
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Performs a bulk merge
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords() As DbSmsCompanySiteMap, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        ' The exception is held rather than thrown at once, so the Finally block can decide
        ' whether to drop #Source first.
        Dim excError As Exception = Nothing

        ' Runs before the Try, so if creating #Source fails the exception propagates with nothing
        ' to drop. It also fails if a #Source table already exists in this session.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Nothing for partition fields means the MERGE matches on the ID alone, across the
            ' whole table.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                BulkMerge = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            excError = ex
        Finally
            ' #Source is dropped on success, or after a failure when no transaction was supplied.
            ' After a failure inside a transaction the drop is skipped, and the table remains
            ' until a rollback removes it or the session ends.
            If excError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' The held exception is rethrown only after the drop decision, so callers still see the
        ' original failure.
        If excError IsNot Nothing Then Throw excError

        ' Flags are cleared for every uploaded record only after the whole merge has succeeded,
        ' including matched records that were not updated.
        For Each dbc As DbSmsCompanySiteMap In atRecords
            dbc.m_blnIsNew = False
            dbc.m_blnIsDirty = False
        Next

    End Function

    ''' <summary>
    ''' Performs a bulk delete
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords() As DbSmsCompanySiteMap, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

        Dim excError As Exception = Nothing

        ' Uses a one-column #Source holding just the IDs to delete.
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Using dtSource As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each dbcRecord As DbSmsCompanySiteMap In atRecords
                    drRow = dtSource.NewRow()
                    dbcRecord.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next
                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"
                    ' Columns are mapped by name, so the DataTable's column names must match those
                    ' in #Source.
                    For Each dcColumn As DataColumn In dtSource.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    bcCopy.WriteToServer(dtSource)
                End Using
            End Using
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the number of table rows the join deleted, which becomes
                ' the result.
                BulkDelete = scDelete.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            excError = ex
        Finally
            ' Same drop rule as BulkMerge: the drop is skipped only when the delete failed inside
            ' a transaction.
            If excError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If excError IsNot Nothing Then Throw excError

    End Function

    ''' <summary>
    ''' Reads the merge results, assigns new IDs and returns the counts of changes
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords() As DbSmsCompanySiteMap, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        ' Each output row holds the ID from INSERTED, the $action text and the #Source record
        ' index.
        Using drResults As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drResults.Read()
                    ' Deleted rows have no source row, so their index is NULL and no record is
                    ' touched. For inserts and updates, the index is the 0-based upload position
                    ' in atRecords. For example, with A (new) and B (dirty, ID 7) uploaded in that
                    ' order, A's row has index 0 and gets its new ID, while B's row has index 1
                    ' and is given 7 again, which the setter ignores.
                    If Not drResults.IsDBNull(2) Then
                        Dim intNewID As Integer = drResults(0)
                        Dim intIndex As Integer = drResults(2)
                        atRecords(intIndex).CompanySiteMapID = intNewID
                    End If
                    ' MERGE reports $action as INSERT, UPDATE or DELETE; lowercasing makes the
                    ' comparison independent of case.
                    Select Case CStr(drResults(1)).ToLower()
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

        ' Only actions present in the output are counted, so matched records that were not updated
        ' add nothing.
        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    ''' <summary>
    ''' Copies a list of records to sync into the #Source table in the database
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsCompanySiteMap, scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' Rows are added in array order, and that order decides the __RecordIndex__ values
        ' ProcessMerge uses to map output rows back to records.
        Using dtSource As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each dbcRecord As DbSmsCompanySiteMap In atRecords
                drRow = dtSource.NewRow()
                dbcRecord.SetRowMerge(drRow)
                dtSource.Rows.Add(drRow)
            Next
            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bcCopy.DestinationTableName = "#Source"
                ' Mapping by name leaves __RecordIndex__ out, so SQL Server fills it from its
                ' IDENTITY(0, 1) column. The mapping back relies on rows being numbered 0, 1, 2 in
                ' the order they are copied.
                For Each dcColumn As DataColumn In dtSource.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                bcCopy.WriteToServer(dtSource)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Creates a temporary table in the database for merging a list of records
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' Column types follow the INT and BIT parameter types used for the table. __RecordIndex__
        ' starts at 0 so it lines up with array indexes, and __MODIFIED__ is NOT NULL, so every
        ' uploaded row must carry a flag value.
        Dim strSQL As String = "CREATE TABLE [#Source] ([CompanySiteMapID] INT, [CompanyID] INT, [SiteID] INT, [EnableSpotless] BIT, [EnableWebOrders] BIT, [EnableCaterCare] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCreateSourceTable As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreateSourceTable.CommandTimeout = SQLTIMEOUT
            scCreateSourceTable.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Creates a temporary table in the database for deleting a list of records
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' Holds only the IDs. It shares the name #Source with the merge table, so only one of the
        ' two can exist on a session at a time.
        Dim strSQL As String = "CREATE TABLE [#Source] ([CompanySiteMapID] INT)"

        Using scCreateSourceTable As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreateSourceTable.CommandTimeout = SQLTIMEOUT
            scCreateSourceTable.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Drops the temporary table in the database for merging or deleting a list of records
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' Serves both the merge and the delete flows, since both name their temp table #Source.
        Dim strSQL As String = "DROP TABLE [#Source]"

        Using scDropSource As New SqlCommand(strSQL, scConnection, stTransaction)
            scDropSource.CommandTimeout = SQLTIMEOUT
            scDropSource.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Creates a DataTable object with an appropriate schema for bulk merging
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable

        ' Column names must match #Source exactly because the bulk copy maps by name, and
        ' positions 0 to 6 must match SetRowMerge.
        CreateBulkMergeTable = New DataTable("CompanySiteMap")
        CreateBulkMergeTable.Columns.Add("CompanySiteMapID", GetType(Integer))
        CreateBulkMergeTable.Columns.Add("CompanyID", GetType(Integer))
        CreateBulkMergeTable.Columns.Add("SiteID", GetType(Integer))
        CreateBulkMergeTable.Columns.Add("EnableSpotless", GetType(Boolean))
        CreateBulkMergeTable.Columns.Add("EnableWebOrders", GetType(Boolean))
        CreateBulkMergeTable.Columns.Add("EnableCaterCare", GetType(Boolean))
        CreateBulkMergeTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

    End Function

    ''' <summary>
    ''' Creates a DataTable object with an appropriate schema for bulk deleting
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable

        CreateBulkDeleteTable = New DataTable("CompanySiteMap")
        ' One column is enough because the bulk delete joins on the ID only.
        CreateBulkDeleteTable.Columns.Add("CompanySiteMapID", GetType(Integer))

    End Function

    ''' <summary>
    ''' Loads a scalar value from an SqlCommand object
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

        ' Returns the raw Object from the first column of the first row; callers convert it.
        Return scCommand.ExecuteScalar()

    End Function

    ''' <summary>
    ''' Loads the first record retrieved by an SqlCommand object
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCompanySiteMap

        ' Starts as Nothing so an empty result returns Nothing; only the first row is read, even
        ' if more exist.
        LoadFromCommand = Nothing

        Using drResults As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drResults.Read() Then LoadFromCommand = New DbSmsCompanySiteMap(drResults)
            Finally
                drResults.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Loads all records retrieved by an SqlCommand object into a list
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCompanySiteMap)

        ' Each row becomes a record through the positional constructor, so the command's columns
        ' must be in CreateSelect order.
        LoadFromCommandList = New List(Of DbSmsCompanySiteMap)
        Using drResults As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drResults.Read()
                    LoadFromCommandList.Add(New DbSmsCompanySiteMap(drResults))
                End While
            Finally
                drResults.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Creates an SqlParameter object
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter

        ' Non-Unicode text types are swapped for their Unicode counterparts, so VarChar becomes
        ' NVarChar; all other types pass through unchanged.
        Select Case sdtType
            Case SqlDbType.Char : sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text : sdtType = SqlDbType.NText
        End Select

        Return New SqlParameter(strName, sdtType) With {.Value = objValue}

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for counting records from this table
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine &
            "FROM [CompanySiteMap]"

        ' Each clause is wrapped in parentheses and joined with AND, so {"A = 1", "B = @b"} gives
        ' WHERE (A = 1) AND (B = @b) on separate lines. Clauses go in as raw SQL text, so values
        ' belong in aspParams.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL = strSQL & vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        CreateCount = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateCount.CommandTimeout = SQLTIMEOUT

        ' Parameters are attached only when some are given, matching names used in the where
        ' clauses.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            CreateCount.Parameters.AddRange(aspParams)
        End If

    End Function

    ''' <summary>
    ''' Passes -1 as the limit, which produces no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for selecting a list of records from this table
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String

        ' Any negative limit omits TOP, while 0 or more adds TOP (n), so a limit of 0 returns no
        ' rows.
        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            strSQL = "SELECT TOP (" & intLimit & ") "
        End If
        ' This column order is what the positional constructor and EscapedSelectFields assume.
        strSQL = strSQL & "[CompanySiteMapID], [CompanyID], [SiteID], [EnableSpotless], [EnableWebOrders], [EnableCaterCare]" & vbNewLine &
            "FROM [CompanySiteMap]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL = strSQL & vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            ' Sort entries are joined with commas as raw SQL, for example {"[SiteID]",
            ' "[CompanyID] DESC"}.
            strSQL = strSQL & vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        CreateSelect = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateSelect.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            CreateSelect.Parameters.AddRange(aspParams)
        End If

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for inserting a record into this table
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' The OUTPUT clause writes the generated ID into a table variable, and the final SELECT
        ' returns it as one row for Save to read.
        Dim strSQL As String = "DECLARE @Output TABLE([CompanySiteMapID] INT);" & vbNewLine &
            "INSERT INTO [CompanySiteMap] ([CompanyID], [SiteID], [EnableSpotless], [EnableWebOrders], [EnableCaterCare])" & vbNewLine &
            "OUTPUT INSERTED.[CompanySiteMapID] INTO @Output" & vbNewLine &
            "VALUES (@CompanyID, @SiteID, @EnableSpotless, @EnableWebOrders, @EnableCaterCare);" & vbNewLine &
            "SELECT * FROM @Output"

        CreateInsert = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateInsert.CommandTimeout = SQLTIMEOUT
        ' Parameters are added in the order SetParamsInsert fills them by position, so reordering
        ' either one breaks the mapping.
        CreateInsert.Parameters.Add("@CompanyID", SqlDbType.Int)
        CreateInsert.Parameters.Add("@SiteID", SqlDbType.Int)
        CreateInsert.Parameters.Add("@EnableSpotless", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@EnableWebOrders", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@EnableCaterCare", SqlDbType.Bit)

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for updating a record in this table
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "UPDATE [CompanySiteMap]" & vbNewLine &
            "SET [CompanyID] = @CompanyID, [SiteID] = @SiteID, [EnableSpotless] = @EnableSpotless, [EnableWebOrders] = @EnableWebOrders, [EnableCaterCare] = @EnableCaterCare" & vbNewLine &
            "WHERE ([CompanySiteMapID] = @CompanySiteMapID)"

        CreateUpdate = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateUpdate.CommandTimeout = SQLTIMEOUT
        ' The key parameter comes first to match position 0 in SetParamsUpdate.
        CreateUpdate.Parameters.Add("@CompanySiteMapID", SqlDbType.Int)
        CreateUpdate.Parameters.Add("@CompanyID", SqlDbType.Int)
        CreateUpdate.Parameters.Add("@SiteID", SqlDbType.Int)
        CreateUpdate.Parameters.Add("@EnableSpotless", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@EnableWebOrders", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@EnableCaterCare", SqlDbType.Bit)

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for deleting a record in this table
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "DELETE FROM [CompanySiteMap]" & vbNewLine &
            "WHERE [CompanySiteMapID] = @CompanySiteMapID"

        CreateDelete = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateDelete.CommandTimeout = SQLTIMEOUT
        CreateDelete.Parameters.Add("@CompanySiteMapID", SqlDbType.Int)

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for bulk merging records from #Source to this table
    ''' Returns a table containing the action taken and the record's index
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' The ON clause matches by ID when both sides are non-null, or pairs rows where both IDs
        ' are NULL. Records here always upload an Integer ID, so a new record's 0 matches only a
        ' target row whose ID is 0; otherwise the record is inserted.
        Dim strSQL As String = "DECLARE @Output TABLE([CompanySiteMapID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
            "MERGE INTO [CompanySiteMap] AS d" & vbNewLine &
            "USING [#Source] AS s" & vbNewLine &
            "ON (((d.[CompanySiteMapID] IS NOT NULL AND s.[CompanySiteMapID] IS NOT NULL AND d.[CompanySiteMapID] = s.[CompanySiteMapID]) OR (d.[CompanySiteMapID] IS NULL AND s.[CompanySiteMapID] IS NULL)))" & vbNewLine

        ' Partition fields, when given, add equality conditions on those columns to the match;
        ' every call in this class passes Nothing.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSQL = strSQL & "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If

        ' Unmatched source rows are inserted without their ID, letting the database generate one.
        If blnInsert Then
            strSQL = strSQL & "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL = strSQL & "    THEN INSERT ([CompanyID], [SiteID], [EnableSpotless], [EnableWebOrders], [EnableCaterCare])" & vbNewLine
            strSQL = strSQL & "    VALUES (s.[CompanyID], s.[SiteID], s.[EnableSpotless], s.[EnableWebOrders], s.[EnableCaterCare])" & vbNewLine
        End If

        ' With partition fields, deletions are limited to target rows whose field equals a
        ' parameter named @ plus the field name, which the caller would have to add to the
        ' command. Without them, every unmatched target row is deleted.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSQL = strSQL & "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSQL = strSQL & "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSQL = strSQL & "    THEN DELETE" & vbNewLine
        End If

        ' Matched rows are updated only when __MODIFIED__ is 1; a clean record gets no update and
        ' no output row.
        If blnUpdate Then
            strSQL = strSQL & "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL = strSQL & "    THEN UPDATE SET d.[CompanyID] = s.[CompanyID], d.[SiteID] = s.[SiteID], d.[EnableSpotless] = s.[EnableSpotless], d.[EnableWebOrders] = s.[EnableWebOrders], d.[EnableCaterCare] = s.[EnableCaterCare]" & vbNewLine
        End If

        ' INSERTED gives the new or updated ID, and for deletes both it and the source index are
        ' NULL. OUTPUT INTO followed by SELECT returns these rows to ProcessMerge.
        strSQL = strSQL & "OUTPUT INSERTED.[CompanySiteMapID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSQL = strSQL & "SELECT * FROM @Output"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

    End Function

    ''' <summary>
    ''' Creates an SqlCommand object for bulk deleting records from #Source from this table
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' Deletes target rows joined to #Source by the same ID rule as the merge; IDs with no row
        ' simply join nothing.
        Dim strSQL As String = "DELETE d" & vbNewLine &
            "FROM [CompanySiteMap] d" & vbNewLine &
            "INNER JOIN [#Source] s ON (((d.[CompanySiteMapID] IS NOT NULL AND s.[CompanySiteMapID] IS NOT NULL AND d.[CompanySiteMapID] = s.[CompanySiteMapID]) OR (d.[CompanySiteMapID] IS NULL AND s.[CompanySiteMapID] IS NULL)))"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

    End Function

    ''' <summary>
    ''' Escapes a SQL identifier name with brackets
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String

        ' Closing brackets are doubled so the name cannot end the identifier early; for example,
        ' a]b becomes [a]]b].
        Return "[" & strName.Replace("]", "]]") & "]"

    End Function

    ''' <summary>
    ''' Used for loading a record from an SqlDataReader object using ordinals
    ''' </summary>
    Public NotInheritable Class Ordinals

        ''' <summary>
        ''' Each field holds the reader column position for that property, or -1 when the column is
        ''' absent.
        ''' </summary>
        Public FieldCompanySiteMapID As Integer
        Public FieldCompanyID As Integer
        Public FieldSiteID As Integer
        Public FieldEnableSpotless As Integer
        Public FieldEnableWebOrders As Integer
        Public FieldEnableCaterCare As Integer

        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

            ' Names are lowercased so the matching below ignores case.
            Dim lstFields As New List(Of String)
            For intPos As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intPos).ToLower())
            Next

            ' The optional prefix is lowercased and put before each field name, so prefix "csm_"
            ' finds a column named CSM_SiteID. IndexOf returns the first match, so the earliest of
            ' duplicate names wins, and it returns -1 when none matches.
            FieldCompanySiteMapID = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower() & "companysitemapid")
            FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower() & "companyid")
            FieldSiteID = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower() & "siteid")
            FieldEnableSpotless = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower() & "enablespotless")
            FieldEnableWebOrders = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower() & "enableweborders")
            FieldEnableCaterCare = lstFields.IndexOf(If(strFieldPrefix, String.Empty).ToLower() & "enablecatercare")

        End Sub

    End Class

#Region "Asynchronous methods"

    ''' <summary>
    ''' Returns the count of records in the database for this type
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        ' Same as GetCount, but awaits the scalar; the Object result converts implicitly to
        ' Integer.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(scCommand)
        End Using

    End Function


    ''' <summary>
    ''' Loads all records from the database
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanySiteMap))

        ' The Using block disposes the command only after the awaited read completes.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using

    End Function


    ''' <summary>
    ''' Loads a specific record by its primary key from the database
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intCompanySiteMapID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanySiteMap)

        ' Same key filter as LoadByID; returns Nothing when no row has that ID.
        Using scCommand As SqlCommand = CreateSelect( _
            New String() {"[CompanySiteMapID] = @CompanySiteMapID"}, _
            New SqlParameter() {CreateParam("@CompanySiteMapID", SqlDbType.Int, intCompanySiteMapID)}, _
            Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using

    End Function


    ''' <summary>
    ''' Saves the record to the database
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

        ' Follows Save step for step, awaiting the reader and the non-query; flags are cleared
        ' only after the awaits succeed.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
                    Try
                        If Await drReader.ReadAsync() Then
                            CompanySiteMapID = drReader(0)
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If

    End Function


    ''' <summary>
    ''' Deletes the record from the database
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

        ' As in Delete, a record never saved makes no database call and its flags stay unchanged.
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If

    End Function

    ''' <summary>
    ''' Saves a list of records to the database
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCompanySiteMap), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        ' Same filtering as the synchronous list Save: only new or dirty records are merged, and
        ' nothing is deleted.
        Dim llRecords As New LinkedList(Of DbSmsCompanySiteMap)
        For Each dbc As DbSmsCompanySiteMap In lstRecords
            If dbc.m_blnIsNew OrElse dbc.m_blnIsDirty Then llRecords.AddLast(dbc)
        Next
        Return Await BulkMergeAsync(llRecords.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Saves a list of records to the database and deletes any
    ''' other records matching the criteria
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCompanySiteMap), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        ' Uploads every record with delete on, so any table row whose ID is not in the list is
        ' removed.
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Deletes a list of records from the database if they exist
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCompanySiteMap), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        ' Only IDs are sent; the result is the number of rows actually deleted.
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

    End Function


    ''' <summary>
    ''' Performs a bulk merge
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsCompanySiteMap, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim excError As Exception = Nothing
        ' Assigned only on success and returned after the flags are cleared.
        Dim chgResult As Changes

        ' Runs outside the Try, so a failure here propagates with nothing to drop.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            excError = ex
        Finally
            ' Await is not allowed in a Finally block in Visual Basic, so the synchronous
            ' DropSourceTempTable is used here, with the same skip rule as BulkMerge.
            If excError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If excError IsNot Nothing Then Throw excError

        For Each dbc As DbSmsCompanySiteMap In atRecords
            dbc.m_blnIsNew = False
            dbc.m_blnIsDirty = False
        Next

        Return chgResult

    End Function

    ''' <summary>
    ''' Performs a bulk delete
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsCompanySiteMap, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

        Dim excError As Exception = Nothing
        Dim intResult As Integer

        ' Creates the same one-column #Source as the synchronous delete.
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Using dtSource As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each dbcRecord As DbSmsCompanySiteMap In atRecords
                    drRow = dtSource.NewRow()
                    dbcRecord.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next
                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtSource.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    Await bcCopy.WriteToServerAsync(dtSource)
                End Using
            End Using
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intResult = Await scDelete.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            excError = ex
        Finally
            ' Synchronous drop for the same language reason as in BulkMergeAsync.
            If excError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If excError IsNot Nothing Then Throw excError

        Return intResult

    End Function

    ''' <summary>
    ''' Reads the merge results, assigns new IDs and returns the counts of changes
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsCompanySiteMap, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        ' Same mapping as ProcessMerge: a NULL record index marks a deleted row and is skipped.
        Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drResults.ReadAsync()
                    If Not drResults.IsDBNull(2) Then
                        Dim intNewID As Integer = drResults(0)
                        Dim intIndex As Integer = drResults(2)
                        atRecords(intIndex).CompanySiteMapID = intNewID
                    End If
                    Select Case CStr(drResults(1)).ToLower()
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

    ''' <summary>
    ''' Copies a list of records to sync into the #Source table in the database
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsCompanySiteMap, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Row order here sets the __RecordIndex__ values, as in the synchronous upload.
        Using dtSource As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each dbcRecord As DbSmsCompanySiteMap In atRecords
                drRow = dtSource.NewRow()
                dbcRecord.SetRowMerge(drRow)
                dtSource.Rows.Add(drRow)
            Next
            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtSource.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await bcCopy.WriteToServerAsync(dtSource)
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Creates a temporary table in the database for merging a list of records
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Must stay identical to the schema in CreateMergeSourceTempTable, since both paths upload
        ' the same DataTable layout.
        Dim strSQL As String = "CREATE TABLE [#Source] ([CompanySiteMapID] INT, [CompanyID] INT, [SiteID] INT, [EnableSpotless] BIT, [EnableWebOrders] BIT, [EnableCaterCare] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCreateSourceTable As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreateSourceTable.CommandTimeout = SQLTIMEOUT
            Await scCreateSourceTable.ExecuteNonQueryAsync()
        End Using

    End Function

    ''' <summary>
    ''' Creates a temporary table in the database for deleting a list of records
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Same one-column table as CreateDeleteSourceTempTable.
        Dim strSQL As String = "CREATE TABLE [#Source] ([CompanySiteMapID] INT)"

        Using scCreateSourceTable As New SqlCommand(strSQL, scConnection, stTransaction)
            scCreateSourceTable.CommandTimeout = SQLTIMEOUT
            Await scCreateSourceTable.ExecuteNonQueryAsync()
        End Using

    End Function

    ''' <summary>
    ''' Drops the temporary table in the database for merging or deleting a list of records
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Awaited variant of DropSourceTempTable, with the same statement and timeout.
        Dim strSQL As String = "DROP TABLE [#Source]"

        Using scDropSource As New SqlCommand(strSQL, scConnection, stTransaction)
            scDropSource.CommandTimeout = SQLTIMEOUT
            Await scDropSource.ExecuteNonQueryAsync()
        End Using

    End Function

    ''' <summary>
    ''' Loads a scalar value from an SqlCommand object
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)

        ' Returns the raw first-column value for the caller to convert.
        Return Await scCommand.ExecuteScalarAsync()

    End Function


    ''' <summary>
    ''' Loads the first record retrieved by an SqlCommand object
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCompanySiteMap)

        ' Starts as Nothing so an empty result returns Nothing; only the first row is read.
        Dim dbcResult As DbSmsCompanySiteMap = Nothing

        Using drResults As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drResults.ReadAsync() Then dbcResult = New DbSmsCompanySiteMap(drResults)
            Finally
                drResults.Close()
            End Try
        End Using

        Return dbcResult

    End Function


    ''' <summary>
    ''' Loads all records retrieved by an SqlCommand object into a list
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanySiteMap))

        ' Rows are read by position, so the command's columns must follow CreateSelect's order.
        Dim lstResult As New List(Of DbSmsCompanySiteMap)
        Using drResults As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drResults.ReadAsync()
                    lstResult.Add(New DbSmsCompanySiteMap(drResults))
                End While
            Finally
                drResults.Close()
            End Try
        End Using

        Return lstResult

    End Function

#End Region

End Class
