' Maps rows of the CompanyLink table (a GUID key and two integer company IDs) to objects that
' track whether they are new or changed, and reads and writes them through ADO.NET on a
' SqlConnection and optional transaction supplied by the caller. Single records are loaded by ID
' or all at once, then saved with INSERT or UPDATE chosen from IsNew and IsDirty flags that the
' property setters and Save maintain. List operations bulk-copy the records into a session temp
' table #Source, run a MERGE or a joined DELETE against CompanyLink, then drop the temp table.
' Create, upload, statement and drop must therefore run in that order on one open connection. Each
' public operation has an async twin built from the same command builders.
Imports System.Data.SqlClient

Public Class DbSmsCompanyLink
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to SqlCommand.CommandTimeout, which counts seconds, so every command here may run
    ''' for up to 30000 seconds before the client gives up.
    ''' </summary>
    Public Const SQLTIMEOUT = 30000
    ''' <summary>
    ''' Column name of the per-row changed flag, used in the bulk-merge DataTable and in the MERGE's
    ''' WHEN MATCHED test; the CREATE TABLE text for #Source spells the same name out, so the two
    ''' must be changed together.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD = "__MODIFIED__"
    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT column list and the reader positions
    ''' 0, 1 and 2 that the positional constructor reads.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CompanyLinkID]", "[SourceCompanyID]", "[DestCompanyID]"}


#Region "Schema Definition"
    ''' <summary>
    ''' One entry per column, in the same order as EscapedSelectFields; every entry is Nothing, so
    ''' no length or precision is recorded for the GUID and integer columns.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, Nothing}
    Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing}
#End Region

#Region "Private Member Variables"
    Private m_gCompanyLinkID As Guid
    Private m_intSourceCompanyID As Integer
    Private m_intDestCompanyID As Integer
    ''' <summary>
    ''' True only for objects made by the parameterless constructor, until a Save or bulk merge
    ''' succeeds; it selects INSERT over UPDATE and stops the instance Delete from sending any
    ''' statement.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by the SourceCompanyID and DestCompanyID setters but not by the CompanyLinkID setter; it
    ''' selects UPDATE in Save and is uploaded as the __MODIFIED__ flag that gates updates in a bulk
    ''' merge.
    ''' </summary>
    Private m_blnIsDirty As Boolean
#End Region

#Region "Public Properties"
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Property CompanyLinkID As Guid
        Get
            Return m_gCompanyLinkID
        End Get
        Set(value As Guid)
            ' Shared Object.Equals compares the boxed GUIDs by value, so assigning the current
            ' value raises no event. Changing the key does not mark the record dirty, so Save on a
            ' loaded record whose only change is the ID sends no statement.
            If Equals(m_gCompanyLinkID, value) Then Return
            m_gCompanyLinkID = value
            RaisePropertyChanged("CompanyLinkID")
        End Set
    End Property

    Public Property SourceCompanyID As Integer
        Get
            Return m_intSourceCompanyID
        End Get
        Set(value As Integer)
            ' Equal values return early, so assigning the same number again neither marks the
            ' record dirty nor raises PropertyChanged.
            If Equals(m_intSourceCompanyID, value) Then Return
            m_intSourceCompanyID = value
            m_blnIsDirty = True
            RaisePropertyChanged("SourceCompanyID")
        End Set
    End Property

    Public Property DestCompanyID As Integer
        Get
            Return m_intDestCompanyID
        End Get
        Set(value As Integer)
            If Equals(m_intDestCompanyID, value) Then Return
            m_intDestCompanyID = value
            m_blnIsDirty = True
            RaisePropertyChanged("DestCompanyID")
        End Set
    End Property

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' The GUID is made on the client, so the key is known before the INSERT. IsDirty stays
        ' False here, yet Save still inserts because it checks IsNew first.
        m_gCompanyLinkID = Guid.NewGuid()

        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by fixed positions 0, 1 and 2, so the command's column list must start with
    ''' CompanyLinkID, SourceCompanyID and DestCompanyID, as CreateSelect writes it. A DBNull in any
    ''' of them makes CType throw. IsNew is left False, so the loaded object is treated as an
    ''' existing row.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        MyBase.New()

        m_gCompanyLinkID = CType(drReader(0), Guid)
        m_intSourceCompanyID = CType(drReader(1), Integer)
        m_intDestCompanyID = CType(drReader(2), Integer)
    End Sub

    ''' <summary>
    ''' Reads by positions resolved once per result set, for queries whose columns come in another
    ''' order or carry a prefix. A column whose ordinal is -1 is skipped, and its field keeps its
    ''' default value (Guid.Empty or 0). The object counts as existing, not new.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldCompanyLinkID > -1 Then m_gCompanyLinkID = CType(drReader(oOrdinals.FieldCompanyLinkID), Guid)
        If oOrdinals.FieldSourceCompanyID > -1 Then m_intSourceCompanyID = CType(drReader(oOrdinals.FieldSourceCompanyID), Integer)
        If oOrdinals.FieldDestCompanyID > -1 Then m_intDestCompanyID = CType(drReader(oOrdinals.FieldDestCompanyID), Integer)
    End Sub
#End Region

#Region "Private/Protected Methods"
    ''' <summary>
    ''' The name travels as a plain string, so the names the setters pass must match the property
    ''' names for bound listeners to react.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gCompanyLinkID
        scCommand.Parameters(1).Value = m_intSourceCompanyID
        scCommand.Parameters(2).Value = m_intDestCompanyID
    End Sub

    ''' <summary>
    ''' CreateUpdate adds its parameters in the same order as CreateInsert, so the same positional
    ''' assignments fill both the SET values and the WHERE key.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gCompanyLinkID
        scCommand.Parameters(1).Value = m_intSourceCompanyID
        scCommand.Parameters(2).Value = m_intDestCompanyID
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gCompanyLinkID
    End Sub


    ''' <summary>
    ''' Column positions follow CreateBulkMergeTable. Position 3 is the __MODIFIED__ column, filled
    ''' from IsDirty so that the MERGE updates only changed rows.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_gCompanyLinkID
        drRow(1) = m_intSourceCompanyID
        drRow(2) = m_intDestCompanyID
        drRow(3) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Fills the single key column of the table built by CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_gCompanyLinkID
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds an unfiltered COUNT(*) and casts the scalar; COUNT(*) without grouping always yields
    ''' one row, so the cast never sees Nothing.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CType(LoadFromScalar(scCommand), Integer)
        End Using
    End Function

    ''' <summary>
    ''' No sort terms are passed, so rows come back in whatever order the server chooses.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyLink)
        Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' The key is sent as a UNIQUEIDENTIFIER parameter rather than spliced into the SQL text; the
    ''' result is Nothing when no row has that ID.
    ''' </summary>
    Public Shared Function LoadByID(gCompanyLinkID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCompanyLink
        Using scCommand = CreateSelect({ _
            "[CompanyLinkID] = @CompanyLinkID"}, { _
                CreateParam("@CompanyLinkID", SqlDbType.UniqueIdentifier, gCompanyLinkID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Picks the statement from the flags: IsNew means INSERT; otherwise IsDirty means an UPDATE of
    ''' both company IDs; otherwise there is no round trip at all. Flags are cleared only after
    ''' ExecuteNonQuery returns, so a statement that throws leaves the object eligible for another
    ''' Save.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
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

    ''' <summary>
    ''' A record that was never saved has no row in the table, so nothing is sent for it.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Counts reported by a bulk merge. Total is computed once in the constructor; for example, New
    ''' Changes(2, 1, 0) gives Total 3, and later writes to the public fields do not refresh it.
    ''' </summary>
    Public Structure Changes
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer
    End Structure

    ''' <summary>
    ''' Only new or dirty records are uploaded, and the MERGE runs without its delete branch: new
    ''' rows are inserted, and matched rows flagged dirty are updated. When nothing qualifies, the
    ''' temp table is still created and dropped, and the result is all zeros. Only the uploaded
    ''' records have their flags cleared; the rest already had both flags False.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsCompanyLink), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim llDirtyRecords As New LinkedList(Of DbSmsCompanyLink)
        For Each dbr In lstRecords
            If dbr.m_blnIsNew OrElse dbr.m_blnIsDirty Then llDirtyRecords.AddLast(dbr)
        Next
        Return BulkMerge(llDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Treats the list as the complete contents of CompanyLink. Every record is uploaded; unmatched
    ''' ones are inserted, matched ones with IsDirty set are updated, and every table row whose
    ''' CompanyLinkID is absent from the list is deleted, so an empty list deletes all rows.
    ''' Example: one new record, one edited loaded record, one unchanged loaded record and one table
    ''' row missing from the list give Changes(1, 1, 1), with Total 3.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsCompanyLink), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes by key through a temp-table join and returns the server's affected-row count.
    ''' Records whose ID is not in the table, including records never saved, add nothing to that
    ''' count, and the objects' flags are not touched.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsCompanyLink), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function
#End Region

#Region "Protected Bulk Methods"
    ''' <summary>
    ''' The order matters: #Source must exist before the upload, and the MERGE reads it, so all
    ''' steps share one connection and transaction. Creating the table sits outside the Try, so if
    ''' that step throws, the exception propagates directly and no drop is attempted. Flags on the
    ''' passed records are cleared only after the whole merge has succeeded.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords As DbSmsCompanyLink(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim chgResult As Changes
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Dim exCaught As Exception = Nothing
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exCaught = ex
        Finally
            ' Without a transaction the drop runs even after a failure, so #Source is not left
            ' behind to make the next bulk call's CREATE TABLE on this connection fail on the
            ' existing name. When a failure happens inside a caller's transaction, the drop is
            ' skipped and #Source stays on that connection.
            If exCaught Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If Not exCaught Is Nothing Then Throw exCaught

        ' Reached only when every step succeeded.
        For Each dbr In atRecords
            dbr.m_blnIsNew = False
            dbr.m_blnIsDirty = False
        Next
        Return chgResult
    End Function

    ''' <summary>
    ''' Follows the same create, fill, run and drop sequence as BulkMerge, using the one-column
    ''' variant of #Source.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbSmsCompanyLink(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim intRecordsAffected As Integer
        Dim drNewRow As DataRow
        Dim exCaught As Exception = Nothing

        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Using dtTempRecords = CreateBulkDeleteTable()
                For Each dbr In atRecords
                    drNewRow = dtTempRecords.NewRow()
                    dbr.SetRowDelete(drNewRow)
                    dtTempRecords.Rows.Add(drNewRow)
                Next

                ' SqlBulkCopy is given the caller's transaction so the upload is part of it.
                ' DestinationTableName names the session-local temp table created above on this
                ' same connection.
                Using scBulkInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkInsert.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtTempRecords.Columns
                        scBulkInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    scBulkInsert.WriteToServer(dtTempRecords)
                End Using
            End Using

            ' ExecuteNonQuery returns the number of CompanyLink rows the join removed.
            Using scCommand = CreateBulkDelete(scConnection, stTransaction)
                intRecordsAffected = scCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            exCaught = ex
        Finally
            If exCaught Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If Not exCaught Is Nothing Then Throw exCaught

        Return intRecordsAffected
    End Function
#End Region

#Region "Protected Bulk Merge Methods"
    ''' <summary>
    ''' Counts OUTPUT rows by the MERGE action text, which SQL Server reports as INSERT, UPDATE or
    ''' DELETE and which is lowercased before matching; any other value is ignored. Output rows
    ''' INSERT, INSERT, DELETE give Changes(2, 0, 1). A matched row that meets no WHEN clause
    ''' produces no output, so unchanged records are not counted.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords As DbSmsCompanyLink(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserts As Integer
        Dim intUpdates As Integer
        Dim intDeletes As Integer

        Using drResults As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drResults.Read()
                    Select Case CType(drResults(0), String).ToLower()
                        Case "insert"
                            intInserts += 1
                        Case "update"
                            intUpdates += 1
                        Case "delete"
                            intDeletes += 1
                    End Select
                End While
            Finally
                drResults.Close()
            End Try
        End Using

        Return New Changes(intInserts, intUpdates, intDeletes)
    End Function

    ''' <summary>
    ''' Builds the rows in list order. The DataTable has no __RecordIndex__ column, so the server
    ''' fills it from the temp table's identity.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsCompanyLink(), scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim drNewRow As DataRow
        Using dtTempRecords = CreateBulkMergeTable()
            For Each dbr In atRecords
                drNewRow = dtTempRecords.NewRow()
                dbr.SetRowMerge(drNewRow)
                dtTempRecords.Rows.Add(drNewRow)
            Next

            Using scBulkInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkInsert.DestinationTableName = "#Source"
                ' Mapping by name is required: #Source has __RecordIndex__ between the company IDs
                ' and __MODIFIED__, so mapping by position would put the flag into the identity
                ' column.
                For Each dcColumn As DataColumn In dtTempRecords.Columns
                    scBulkInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                scBulkInsert.WriteToServer(dtTempRecords)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates a local temp table visible only to this connection's session. __RecordIndex__ is an
    ''' IDENTITY(0, 1) column that the upload leaves to the server. __MODIFIED__ is NOT NULL, so
    ''' every uploaded row must carry a flag, which SetRowMerge always writes. Creating the table a
    ''' second time on the same connection before it is dropped fails.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSqlCreate As String = "CREATE TABLE [#Source] ([CompanyLinkID] UNIQUEIDENTIFIER, [SourceCompanyID] INT, [DestCompanyID] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scTempCreate As New SqlCommand(strSqlCreate, scConnection, stTransaction)
            scTempCreate.CommandTimeout = SQLTIMEOUT
            scTempCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Holds only the keys that the joined DELETE matches on.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSqlCreate As String = "CREATE TABLE [#Source] ([CompanyLinkID] UNIQUEIDENTIFIER)"
        Using scTempCreate As New SqlCommand(strSqlCreate, scConnection, stTransaction)
            scTempCreate.CommandTimeout = SQLTIMEOUT
            scTempCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Serves both bulk paths, because both name the table #Source; it must run on the connection
    ''' that created the table.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSqlDrop As String = "DROP TABLE [#Source]"
        Using scTempDrop As New SqlCommand(strSqlDrop, scConnection, stTransaction)
            scTempDrop.CommandTimeout = SQLTIMEOUT
            scTempDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must match those of #Source, because the bulk copy maps by name; the
    ''' DataTable's own name is not used by the copy.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTempTable As New DataTable("CompanyLink")
        dtTempTable.Columns.Add("CompanyLinkID", GetType(Guid))
        dtTempTable.Columns.Add("SourceCompanyID", GetType(Integer))
        dtTempTable.Columns.Add("DestCompanyID", GetType(Integer))
        dtTempTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dtTempTable
    End Function

    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTempTable As New DataTable("CompanyLink")
        dtTempTable.Columns.Add("CompanyLinkID", GetType(Guid))

        Return dtTempTable
    End Function
#End Region

#Region "Protected Data Reader Methods"
    ''' <summary>
    ''' Returns the raw first column of the first row: Nothing when no row comes back and DBNull for
    ''' a SQL NULL. Callers do the casting.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Reads at most one row and ignores any others; Nothing means the query returned no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCompanyLink
        Dim nrResult As DbSmsCompanyLink = Nothing
        Using drReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then nrResult = New DbSmsCompanyLink(drReader)
            Finally
                drReader.Close()
            End Try
        End Using

        Return nrResult
    End Function

    ''' <summary>
    ''' Builds one object per row through the positional constructor, so the command must select the
    ''' three columns first and in order. An empty result gives an empty list, never Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCompanyLink)
        Dim lstResults As New List(Of DbSmsCompanyLink)
        Using drReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstResults.Add(New DbSmsCompanyLink(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstResults
    End Function


#End Region

#Region "Protected Data Access Methods"
    ''' <summary>
    ''' Swaps the ANSI string types for their Unicode counterparts, so string values are sent as
    ''' NChar, NVarChar or NText; every other type passes through unchanged.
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

    Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlSelect As String = _
            "SELECT COUNT(*)" & vbCrLf & _
            "FROM [CompanyLink]"
        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then strSqlSelect &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

        Dim scSelect As New SqlCommand(strSqlSelect, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then scSelect.Parameters.AddRange(aspParams)
        Return scSelect
    End Function

    ''' <summary>
    ''' A limit of -1 means no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Any negative limit omits TOP; 0 or more yields SELECT TOP (n), so 10 gives SELECT TOP (10)
    ''' and 0 returns no rows. Sort entries are joined with commas as raw ORDER BY terms. The column
    ''' list is fixed in the order the positional reader constructor expects.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlSelect As String = _
            If(intLimit < 0, "SELECT ", "SELECT TOP (" & intLimit & ") ") & _
            "[CompanyLinkID], [SourceCompanyID], [DestCompanyID]" & vbCrLf & _
            "FROM [CompanyLink]"
        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then strSqlSelect &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then strSqlSelect &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)

        Dim scSelect As New SqlCommand(strSqlSelect, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then scSelect.Parameters.AddRange(aspParams)
        Return scSelect
    End Function

    ''' <summary>
    ''' Parameters are added in the order that SetParamsInsert fills them by position; reordering
    ''' these Add calls would send values to the wrong columns.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlInsert As String = _
            "INSERT INTO [CompanyLink] ([CompanyLinkID], [SourceCompanyID], [DestCompanyID])" & vbCrLf & _
            "VALUES (@CompanyLinkID, @SourceCompanyID, @DestCompanyID)"
        Dim scCommand As New SqlCommand(strSqlInsert, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@CompanyLinkID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@SourceCompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@DestCompanyID", SqlDbType.Int)
        Return scCommand
    End Function

    ''' <summary>
    ''' The key appears only in the WHERE clause, so an UPDATE cannot change CompanyLinkID.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlUpdate As String = _
            "UPDATE [CompanyLink]" & vbCrLf & _
            "SET [SourceCompanyID] = @SourceCompanyID, [DestCompanyID] = @DestCompanyID" & vbCrLf & _
            "WHERE ([CompanyLinkID] = @CompanyLinkID)"
        Dim scCommand As New SqlCommand(strSqlUpdate, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@CompanyLinkID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@SourceCompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@DestCompanyID", SqlDbType.Int)
        Return scCommand
    End Function

    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlDelete As String = _
            "DELETE FROM [CompanyLink]" & vbCrLf & _
            "WHERE [CompanyLinkID] = @CompanyLinkID"
        Dim scCommand As New SqlCommand(strSqlDelete, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@CompanyLinkID", SqlDbType.UniqueIdentifier)
        Return scCommand
    End Function

    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlMerge As String = _
            "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
            "MERGE INTO [CompanyLink] AS d" & vbCrLf & _
            "USING [#Source] AS s" & vbCrLf & _
            "ON (((d.[CompanyLinkID] IS NOT NULL AND s.[CompanyLinkID] IS NOT NULL AND d.[CompanyLinkID] = s.[CompanyLinkID]) OR (d.[CompanyLinkID] IS NULL AND s.[CompanyLinkID] IS NULL)))" & vbCrLf

        ' For fields A and B this appends AND (d.[A] = s.[A]) AND (d.[B] = s.[B]) to the ON
        ' condition, so both sides must also agree on each partition field.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then strSqlMerge &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf

        If blnInsert Then
            strSqlMerge &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSqlMerge &= "    THEN INSERT ([CompanyLinkID], [SourceCompanyID], [DestCompanyID])" & vbCrLf
            strSqlMerge &= "    VALUES (s.[CompanyLinkID], s.[SourceCompanyID], s.[DestCompanyID])" & vbCrLf
        End If

        If blnDelete Then
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' The parameter name uses the field text without escaping, unlike the column
                ' reference, so each partition field name must also be a valid parameter name.
                strSqlMerge &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                strSqlMerge &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSqlMerge &= "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate Then
            strSqlMerge &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strSqlMerge &= "    THEN UPDATE SET d.[SourceCompanyID] = s.[SourceCompanyID], d.[DestCompanyID] = s.[DestCompanyID]" & vbCrLf
        End If

        ' $action yields INSERT, UPDATE or DELETE; a delete has no source row, so the
        ' __RecordIndex__ recorded for it is NULL.
        strSqlMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSqlMerge &= "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strSqlMerge, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        Return scCommand
    End Function

    ''' <summary>
    ''' Joins on the same NULL-aware key test as the MERGE, so a NULL key in #Source also deletes
    ''' target rows whose key is NULL.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSqlDelete As String = _
            "DELETE d" & vbCrLf & _
            "FROM [CompanyLink] d" & vbCrLf & _
            "INNER JOIN [#Source] s ON (((d.[CompanyLinkID] IS NOT NULL AND s.[CompanyLinkID] IS NOT NULL AND d.[CompanyLinkID] = s.[CompanyLinkID]) OR (d.[CompanyLinkID] IS NULL AND s.[CompanyLinkID] IS NULL)))"

        Dim scCommand As New SqlCommand(strSqlDelete, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        Return scCommand
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Resolves column positions once per result set, so the Ordinals constructor of the outer
    ''' class can read many rows without looking up names.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldCompanyLinkID As Integer
        Public FieldSourceCompanyID As Integer
        Public FieldDestCompanyID As Integer

        ''' <summary>
        ''' Names are compared in lowercase, but the prefix is not lowercased, so it matches only
        ''' when passed in lowercase. A missing column gives -1, and when names repeat, the first
        ''' position wins.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstColumns As New List(Of String)
            For intColumn As Integer = 0 To drReader.FieldCount - 1
                lstColumns.Add(drReader.GetName(intColumn).ToLower())
            Next

            FieldCompanyLinkID = lstColumns.IndexOf(If(strFieldPrefix, String.Empty) & "companylinkid")
            FieldSourceCompanyID = lstColumns.IndexOf(If(strFieldPrefix, String.Empty) & "sourcecompanyid")
            FieldDestCompanyID = lstColumns.IndexOf(If(strFieldPrefix, String.Empty) & "destcompanyid")
        End Sub
    End Class
#End Region

#Region "Async Methods"
    ''' <summary>
    ''' The async methods below reuse the same command builders and flag rules as their synchronous
    ''' counterparts.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CType(Await LoadFromScalarAsync(scCommand), Integer)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyLink))
        Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(gCompanyLinkID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyLink)
        Using scCommand = CreateSelect({ _
            "[CompanyLinkID] = @CompanyLinkID"}, { _
                CreateParam("@CompanyLinkID", SqlDbType.UniqueIdentifier, gCompanyLinkID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same flag logic as Save; the flags change only after the awaited statement completes.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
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

    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Selects new or dirty records the same way as the synchronous list Save.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCompanyLink), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim llDirtyRecords As New LinkedList(Of DbSmsCompanyLink)
        For Each dbr In lstRecords
            If dbr.m_blnIsNew OrElse dbr.m_blnIsDirty Then llDirtyRecords.AddLast(dbr)
        Next
        Return Await BulkMergeAsync(llDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, removes every table row whose key is not in the list, so an empty list clears the
    ''' table.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCompanyLink), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCompanyLink), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Visual Basic does not allow Await inside a Finally block, so the exception is held in
    ''' exCaught, and the drop in Finally calls the synchronous DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsCompanyLink(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim chgResult As Changes
        Dim exCaught As Exception = Nothing

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exCaught = ex
        Finally
            If exCaught Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If Not exCaught Is Nothing Then Throw exCaught

        For Each dbr In atRecords
            dbr.m_blnIsNew = False
            dbr.m_blnIsDirty = False
        Next
        Return chgResult
    End Function

    ''' <summary>
    ''' Only the create, copy and delete steps are awaited; the drop in Finally is synchronous for
    ''' the same reason as in BulkMergeAsync.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords As DbSmsCompanyLink(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intRecordsAffected As Integer
        Dim drNewRow As DataRow
        Dim exCaught As Exception = Nothing

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtTempRecords = CreateBulkDeleteTable()
                For Each dbr In atRecords
                    drNewRow = dtTempRecords.NewRow()
                    dbr.SetRowDelete(drNewRow)
                    dtTempRecords.Rows.Add(drNewRow)
                Next

                Using scBulkInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkInsert.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtTempRecords.Columns
                        scBulkInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    Await scBulkInsert.WriteToServerAsync(dtTempRecords)
                End Using
            End Using

            Using scCommand = CreateBulkDelete(scConnection, stTransaction)
                intRecordsAffected = Await scCommand.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            exCaught = ex
        Finally
            If exCaught Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If Not exCaught Is Nothing Then Throw exCaught

        Return intRecordsAffected
    End Function

    Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsCompanyLink(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserts As Integer
        Dim intUpdates As Integer
        Dim intDeletes As Integer

        Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drResults.ReadAsync()
                    Select Case CType(drResults(0), String).ToLower()
                        Case "insert"
                            intInserts += 1
                        Case "update"
                            intUpdates += 1
                        Case "delete"
                            intDeletes += 1
                    End Select
                End While
            Finally
                drResults.Close()
            End Try
        End Using

        Return New Changes(intInserts, intUpdates, intDeletes)
    End Function

    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsCompanyLink(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim drNewRow As DataRow
        Using dtTempRecords = CreateBulkMergeTable()
            For Each dbr In atRecords
                drNewRow = dtTempRecords.NewRow()
                dbr.SetRowMerge(drNewRow)
                dtTempRecords.Rows.Add(drNewRow)
            Next

            ' Maps columns by name for the same reason as UploadMergeRecordsToTemp, since the
            ' identity column sits between the data columns and the flag.
            Using scBulkInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkInsert.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtTempRecords.Columns
                    scBulkInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await scBulkInsert.WriteToServerAsync(dtTempRecords)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Must produce the same #Source layout as CreateMergeSourceTempTable, because both feed
    ''' CreateBulkMerge.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSqlCreate As String = "CREATE TABLE [#Source] ([CompanyLinkID] UNIQUEIDENTIFIER, [SourceCompanyID] INT, [DestCompanyID] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scTempCreate As New SqlCommand(strSqlCreate, scConnection, stTransaction)
            scTempCreate.CommandTimeout = SQLTIMEOUT
            Await scTempCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSqlCreate As String = "CREATE TABLE [#Source] ([CompanyLinkID] UNIQUEIDENTIFIER)"
        Using scTempCreate As New SqlCommand(strSqlCreate, scConnection, stTransaction)
            scTempCreate.CommandTimeout = SQLTIMEOUT
            Await scTempCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Runs the same statement as DropSourceTempTable, for callers that can await it.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strSqlDrop As String = "DROP TABLE [#Source]"
        Using scTempDrop As New SqlCommand(strSqlDrop, scConnection, stTransaction)
            scTempDrop.CommandTimeout = SQLTIMEOUT
            Await scTempDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Same single-row result as LoadFromCommand: Nothing when the query returns no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCompanyLink)
        Dim nrResult As DbSmsCompanyLink = Nothing
        Using drReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then nrResult = New DbSmsCompanyLink(drReader)
            Finally
                drReader.Close()
            End Try
        End Using

        Return nrResult
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no rows come back.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanyLink))
        Dim lstResults As New List(Of DbSmsCompanyLink)
        Using drReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstResults.Add(New DbSmsCompanyLink(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstResults
    End Function
#End Region

End Class
