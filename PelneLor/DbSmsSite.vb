' Maps rows of the [Site] table to objects that track whether they are new or edited, and moves
' them to and from SQL Server one record at a time or in bulk. Single records use parameterised
' INSERT, UPDATE and DELETE commands built by the Create helpers and filled by the SetParams
' methods, whose parameter positions must match each other. Bulk saves, syncs and deletes first
' upload rows into a #Source temp table with SqlBulkCopy. They then run one MERGE or joined DELETE
' against that table and map the returned keys back to the array by upload position. Each public
' operation has an Async twin that follows the same steps.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient

Public Class DbSmsSite
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to the CommandTimeout of every command built here; SqlCommand reads that property
    ''' as a number of seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the extra BIT column in the bulk merge DataTable and in #Source; it carries each
    ''' record's dirty flag so the MERGE updates a matched row only when the flag is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT list in CreateSelect and the reader
    ''' ordinals 0 to 6 used by the positional constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {
        "[SiteID]",
        "[Name]",
        "[SpotlessOrderUploadEndpoint]",
        "[SpotlessOrderUploadPassword]",
        "[WebOrderUploadEndpoint]",
        "[WebOrderUploadPassword]",
        "[Enabled]"
    }
    Public Shared ReadOnly FieldLengths As Integer?() = {
        Nothing,
        50,
        100,
        50,
        100,
        50,
        Nothing
    }
    ''' <summary>
    ''' Precision per column in the same order; every entry is Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing
    }
    ''' <summary>
    ''' Named copies of the lengths above, one per string column, so callers can check a value's
    ''' length without indexing FieldLengths.
    ''' </summary>
    Public Shared ReadOnly FieldLength_Name As Integer = 50
    Public Shared ReadOnly FieldLength_SpotlessOrderUploadEndpoint As Integer = 100
    Public Shared ReadOnly FieldLength_SpotlessOrderUploadPassword As Integer = 50
    Public Shared ReadOnly FieldLength_WebOrderUploadEndpoint As Integer = 100
    Public Shared ReadOnly FieldLength_WebOrderUploadPassword As Integer = 50

    'Data Fields
    Private m_intSiteID As Integer
    Private m_strName As String
    ''' <summary>
    ''' The endpoint and password fields hold Nothing for a database NULL; every write helper turns
    ''' Nothing back into DBNull.Value.
    ''' </summary>
    Private m_strSpotlessOrderUploadEndpoint As String
    Private m_strSpotlessOrderUploadPassword As String
    Private m_strWebOrderUploadEndpoint As String
    Private m_strWebOrderUploadPassword As String
    Private m_blnEnabled As Boolean

    'Other Fields
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Every property setter except SiteID sets this when the value changes, and a successful save
    ''' clears it. Together with m_blnIsNew, which only the parameterless constructor sets, it
    ''' chooses insert, update or nothing in Save, and it is sent as __MODIFIED__ in bulk merges.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Changing SiteID raises PropertyChanged but does not mark the record dirty, so a changed key
    ''' alone never makes Save issue an UPDATE; Save and the merge readers also assign the key
    ''' through this setter.
    ''' </summary>
    Public Property SiteID As Integer
        Get
            Return m_intSiteID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intSiteID, value) Then
                m_intSiteID = value
                RaisePropertyChanged("SiteID")
            End If
        End Set
    End Property
    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(value As String)
            ' For strings, Object.Equals compares by value and treats two Nothing values as equal,
            ' so only a real change marks the record dirty and raises the event.
            If Not Object.Equals(m_strName, value) Then
                m_strName = value
                m_blnIsDirty = True
                RaisePropertyChanged("Name")
            End If
        End Set
    End Property
    Public Property SpotlessOrderUploadEndpoint As String
        Get
            Return m_strSpotlessOrderUploadEndpoint
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSpotlessOrderUploadEndpoint, value) Then
                m_strSpotlessOrderUploadEndpoint = value
                m_blnIsDirty = True
                RaisePropertyChanged("SpotlessOrderUploadEndpoint")
            End If
        End Set
    End Property
    Public Property SpotlessOrderUploadPassword As String
        Get
            Return m_strSpotlessOrderUploadPassword
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSpotlessOrderUploadPassword, value) Then
                m_strSpotlessOrderUploadPassword = value
                m_blnIsDirty = True
                RaisePropertyChanged("SpotlessOrderUploadPassword")
            End If
        End Set
    End Property
    Public Property WebOrderUploadEndpoint As String
        Get
            Return m_strWebOrderUploadEndpoint
        End Get
        Set(value As String)
            If Not Object.Equals(m_strWebOrderUploadEndpoint, value) Then
                m_strWebOrderUploadEndpoint = value
                m_blnIsDirty = True
                RaisePropertyChanged("WebOrderUploadEndpoint")
            End If
        End Set
    End Property
    Public Property WebOrderUploadPassword As String
        Get
            Return m_strWebOrderUploadPassword
        End Get
        Set(value As String)
            If Not Object.Equals(m_strWebOrderUploadPassword, value) Then
                m_strWebOrderUploadPassword = value
                m_blnIsDirty = True
                RaisePropertyChanged("WebOrderUploadPassword")
            End If
        End Set
    End Property
    Public Property Enabled As Boolean
        Get
            Return m_blnEnabled
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnEnabled, value) Then
                m_blnEnabled = value
                m_blnIsDirty = True
                RaisePropertyChanged("Enabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Objects built here count as new: Save inserts them and Delete skips them until they are
    ''' saved. SiteID stays 0 until the insert returns the generated key.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub
    ''' <summary>
    ''' Reads a row by fixed ordinals 0 to 6, so it expects the column order produced by
    ''' CreateSelect. SiteID, Name and Enabled are converted without a DBNull check and must be
    ''' non-NULL; the four endpoint and password columns map NULL to Nothing. The object is left as
    ''' existing and unmodified.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        m_intSiteID = CInt(drReader.Item(0))
        m_strName = CStr(drReader.Item(1))
        m_strSpotlessOrderUploadEndpoint = CStr(If(drReader.IsDBNull(2), Nothing, drReader.Item(2)))
        m_strSpotlessOrderUploadPassword = CStr(If(drReader.IsDBNull(3), Nothing, drReader.Item(3)))
        m_strWebOrderUploadEndpoint = CStr(If(drReader.IsDBNull(4), Nothing, drReader.Item(4)))
        m_strWebOrderUploadPassword = CStr(If(drReader.IsDBNull(5), Nothing, drReader.Item(5)))
        m_blnEnabled = CBool(drReader.Item(6))
    End Sub
    ''' <summary>
    ''' Reads only the columns whose ordinal in oOrdinals is not -1, so a query may return a subset
    ''' of the columns or prefixed copies of them. Absent fields keep their defaults (0, Nothing,
    ''' False), and the object is treated as existing and unmodified.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        If oOrdinals.FieldSiteID > -1 Then m_intSiteID = CInt(drReader.Item(oOrdinals.FieldSiteID))
        If oOrdinals.FieldName > -1 Then m_strName = CStr(drReader.Item(oOrdinals.FieldName))
        If oOrdinals.FieldSpotlessOrderUploadEndpoint > -1 Then m_strSpotlessOrderUploadEndpoint = CStr(If(drReader.IsDBNull(oOrdinals.FieldSpotlessOrderUploadEndpoint), Nothing, drReader.Item(oOrdinals.FieldSpotlessOrderUploadEndpoint)))
        If oOrdinals.FieldSpotlessOrderUploadPassword > -1 Then m_strSpotlessOrderUploadPassword = CStr(If(drReader.IsDBNull(oOrdinals.FieldSpotlessOrderUploadPassword), Nothing, drReader.Item(oOrdinals.FieldSpotlessOrderUploadPassword)))
        If oOrdinals.FieldWebOrderUploadEndpoint > -1 Then m_strWebOrderUploadEndpoint = CStr(If(drReader.IsDBNull(oOrdinals.FieldWebOrderUploadEndpoint), Nothing, drReader.Item(oOrdinals.FieldWebOrderUploadEndpoint)))
        If oOrdinals.FieldWebOrderUploadPassword > -1 Then m_strWebOrderUploadPassword = CStr(If(drReader.IsDBNull(oOrdinals.FieldWebOrderUploadPassword), Nothing, drReader.Item(oOrdinals.FieldWebOrderUploadPassword)))
        If oOrdinals.FieldEnabled > -1 Then m_blnEnabled = CBool(drReader.Item(oOrdinals.FieldEnabled))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Fires PropertyChanged with the given name; the setters call it only after the field has
    ''' actually changed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Fills the six parameters of CreateInsert by position, so their order must stay the same as
    ''' there, with Name first and Enabled last. Nothing becomes DBNull.Value so the column is
    ''' written as NULL; the CType to Object gives both branches of If a common type.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strName
        scCommand.Parameters(1).Value = If(m_strSpotlessOrderUploadEndpoint Is Nothing, DBNull.Value, CType(m_strSpotlessOrderUploadEndpoint, Object))
        scCommand.Parameters(2).Value = If(m_strSpotlessOrderUploadPassword Is Nothing, DBNull.Value, CType(m_strSpotlessOrderUploadPassword, Object))
        scCommand.Parameters(3).Value = If(m_strWebOrderUploadEndpoint Is Nothing, DBNull.Value, CType(m_strWebOrderUploadEndpoint, Object))
        scCommand.Parameters(4).Value = If(m_strWebOrderUploadPassword Is Nothing, DBNull.Value, CType(m_strWebOrderUploadPassword, Object))
        scCommand.Parameters(5).Value = m_blnEnabled
    End Sub
    ''' <summary>
    ''' Same values as SetParamsInsert, but SiteID sits at position 0 for the WHERE clause of
    ''' CreateUpdate, which shifts every other value up by one.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intSiteID
        scCommand.Parameters(1).Value = m_strName
        scCommand.Parameters(2).Value = If(m_strSpotlessOrderUploadEndpoint Is Nothing, DBNull.Value, CType(m_strSpotlessOrderUploadEndpoint, Object))
        scCommand.Parameters(3).Value = If(m_strSpotlessOrderUploadPassword Is Nothing, DBNull.Value, CType(m_strSpotlessOrderUploadPassword, Object))
        scCommand.Parameters(4).Value = If(m_strWebOrderUploadEndpoint Is Nothing, DBNull.Value, CType(m_strWebOrderUploadEndpoint, Object))
        scCommand.Parameters(5).Value = If(m_strWebOrderUploadPassword Is Nothing, DBNull.Value, CType(m_strWebOrderUploadPassword, Object))
        scCommand.Parameters(6).Value = m_blnEnabled
    End Sub
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intSiteID
    End Sub

    ''' <summary>
    ''' Fills one bulk merge row with columns 0 to 6 in CreateBulkMergeTable order; column 7 is the
    ''' __MODIFIED__ flag.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow.Item(0) = m_intSiteID
        drRow.Item(1) = m_strName
        drRow.Item(2) = If(m_strSpotlessOrderUploadEndpoint Is Nothing, DBNull.Value, CType(m_strSpotlessOrderUploadEndpoint, Object))
        drRow.Item(3) = If(m_strSpotlessOrderUploadPassword Is Nothing, DBNull.Value, CType(m_strSpotlessOrderUploadPassword, Object))
        drRow.Item(4) = If(m_strWebOrderUploadEndpoint Is Nothing, DBNull.Value, CType(m_strWebOrderUploadEndpoint, Object))
        drRow.Item(5) = If(m_strWebOrderUploadPassword Is Nothing, DBNull.Value, CType(m_strWebOrderUploadPassword, Object))
        drRow.Item(6) = m_blnEnabled

        ' The dirty flag decides whether a matched row is updated: a loaded but unchanged record
        ' is sent with 0, and the MERGE leaves its database row alone.
        drRow.Item(7) = m_blnIsDirty
    End Sub
    ''' <summary>
    ''' Only SiteID goes into the single-column table from CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow.Item(0) = m_intSiteID
    End Sub

    ''' <summary>
    ''' Counts every row in [Site], since no filter is passed to CreateCount; ExecuteScalar returns
    ''' the COUNT(*) value, which CInt converts.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function
    ''' <summary>
    ''' Returns every row of [Site] in whatever order the server picks, since no sort is passed; an
    ''' empty table gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsSite)
        Using scCommand As SqlCommand = CreateSelect(CType(Nothing, String()), CType(Nothing, SqlParameter()), Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function
    ''' <summary>
    ''' Filters by key through a parameter and returns the first row read, or Nothing when no row
    ''' has that SiteID.
    ''' </summary>
    Public Shared Function LoadByID(ByVal intSiteID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsSite
        Using scCommand As SqlCommand = CreateSelect(New String() {"[SiteID] = @SiteID"}, New SqlParameter() {CreateParam("@SiteID", SqlDbType.Int, intSiteID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Chooses the command from the flags: a new record is inserted, an existing dirty record is
    ''' updated, and an existing clean record causes no database call. The flags are cleared only
    ''' after the command has run, so an exception leaves them unchanged and a retry repeats the
    ''' same action.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' The insert script returns the generated key as a one-row result set from its
                ' @Output table variable, so it runs as a reader rather than a non-query.
                Using drResults As SqlDataReader = scCommand.ExecuteReader
                    Try
                        If drResults.Read Then
                            ' Assigning through the property raises PropertyChanged for SiteID; if
                            ' no row comes back, the key stays as it was.
                            Me.SiteID = CInt(drResults.Item(0))
                        End If
                    Finally
                        drResults.Close()
                    End Try
                End Using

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
    ''' Deletes by the current SiteID and skips a record that was never saved. The flags are not
    ''' changed, so the object still counts as existing afterwards.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sends only new or dirty records to BulkMerge, with insert and update on and delete off, so
    ''' table rows missing from the list are left alone. An empty or all-clean list still creates
    ''' #Source and runs the MERGE with no source rows, and returns all-zero Changes.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsSite), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Dim lstSaveRecords As New LinkedList(Of DbSmsSite)
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstSaveRecords.AddLast(oRecord)
            End If
        Next
        ' The record indexes that come back from the MERGE refer to positions in this filtered
        ' array, not in lstRecords.
        Return BulkMerge(lstSaveRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Makes [Site] match the list. Every record is uploaded, new ones are inserted and dirty
    ''' matched ones are updated. Because no partition is passed, the MERGE also deletes every table
    ''' row whose SiteID is not in the list, so an empty list deletes every row of [Site].
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsSite), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Deletes the rows whose SiteID appears in the list and returns the number of rows removed;
    ''' the records' flags are not touched.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsSite), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the shared bulk pipeline: create #Source, upload the records, run the generated MERGE
    ''' and read its output, then drop #Source. The three flags choose which MERGE clauses are
    ''' generated. On success every record in the array is marked as existing and unmodified, and
    ''' new records have received their SiteID from ProcessMerge.
    ''' </summary>
    Protected Shared Function BulkMerge(ByVal atRecords() As DbSmsSite,
                                        ByVal blnInsert As Boolean,
                                        ByVal blnUpdate As Boolean,
                                        ByVal blnDelete As Boolean,
                                        ByVal scConnection As SqlConnection,
                                        ByVal stTransaction As SqlTransaction) As Changes
        Dim oException As Exception = Nothing
        Dim oReturn As Changes

        'Create temp table
        CreateMergeSourceTempTable(scConnection, stTransaction)

        ' Table creation sits outside the Try, so if it fails the exception propagates at once and
        ' no drop is attempted.
        Try
            'Upload records into server
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            'Merge records
            Using scMerging = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oReturn = ProcessMerge(atRecords, scMerging, scConnection, stTransaction)
            End Using

        Catch ex As Exception
            ' The exception is kept and rethrown after cleanup, which lets the drop decision in
            ' Finally see whether anything failed.
            oException = ex

        Finally
            ' The temp table is dropped after success, and also after a failure when no
            ' transaction was given. After a failure inside a caller's transaction no drop is
            ' issued and #Source stays in place; while it exists, another bulk call on the same
            ' connection cannot create it again.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        ' Flags are cleared for every uploaded record, including the clean ones passed through
        ' Sync, and only when no exception occurred.
        For Each oRecord In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oReturn
    End Function
    ''' <summary>
    ''' Uses the same temp table lifecycle as BulkMerge, but #Source has only a SiteID column and
    ''' the work is a joined DELETE. The result is ExecuteNonQuery's affected row count, so a SiteID
    ''' that matches no row, or that repeats in the list, adds nothing: listing SiteID 5 twice
    ''' removes and counts one row.
    ''' </summary>
    Protected Shared Function BulkDelete(ByVal atRecords() As DbSmsSite,
                                         ByVal scConnection As SqlConnection,
                                         ByVal stTransaction As SqlTransaction) As Integer
        Dim oException As Exception = Nothing
        Dim intReturn As Integer

        'Create temp table
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            'Upload records into server
            Using dtbBulk As DataTable = CreateBulkDeleteTable()
                Dim drNew As DataRow
                For Each oRecord In atRecords
                    drNew = dtbBulk.NewRow
                    oRecord.SetRowDelete(drNew)
                    dtbBulk.Rows.Add(drNew)
                Next

                ' Columns are mapped by name rather than by position, so the DataTable column
                ' names must equal the #Source column names.
                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dtbBulk.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    scBulkCopy.WriteToServer(dtbBulk)
                End Using
            End Using

            'Delete records
            Using scDeleting As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intReturn = scDeleting.ExecuteNonQuery
            End Using

        Catch ex As Exception
            oException = ex

        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        Return intReturn
    End Function
    Protected Shared Function ProcessMerge(ByVal atRecords() As DbSmsSite,
                                           ByVal scMerge As SqlCommand,
                                           ByVal scConnection As SqlConnection,
                                           ByVal stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drRead As SqlDataReader = scMerge.ExecuteReader
            Try
                Dim strAction As String
                Do While drRead.Read
                    ' Deleted table rows have no source row, so their record index is NULL and no
                    ' record is touched. For an update, the SiteID written back equals the current
                    ' one, so the setter raises no event.
                    If Not drRead.IsDBNull(2) Then
                        ' For example, uploading three records where only the second is new can
                        ' yield the row (57, INSERT, 1), which sets atRecords(1).SiteID to 57 and
                        ' counts one insert.
                        atRecords(CInt(drRead.Item(2))).SiteID = CInt(drRead.Item(0))
                    End If

                    ' MERGE reports $action as INSERT, UPDATE or DELETE; lower-casing makes the
                    ' comparison independent of that casing, and any other text is not counted.
                    strAction = CStr(drRead.Item(1)).ToLower
                    If strAction = "insert" Then
                        intInserted += 1
                    ElseIf strAction = "update" Then
                        intUpdated += 1
                    ElseIf strAction = "delete" Then
                        intDeleted += 1
                    End If
                Loop
            Finally
                drRead.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds a DataTable with one row per record in array order and bulk copies it into #Source.
    ''' __RecordIndex__ is not a DataTable column, so the server fills it from its IDENTITY,
    ''' numbering the rows 0, 1, 2 and so on.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbSmsSite,
                                                  ByVal scConnection As SqlConnection,
                                                  ByVal stTransaction As SqlTransaction)
        Using dtbBulk As DataTable = CreateBulkMergeTable()
            Dim drNew As DataRow
            For Each oRecord In atRecords
                drNew = dtbBulk.NewRow
                oRecord.SetRowMerge(drNew)
                dtbBulk.Rows.Add(drNew)
            Next

            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"
                For Each oColumn As DataColumn In dtbBulk.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                scBulkCopy.WriteToServer(dtbBulk)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The # prefix makes this a session-local temp table. Every string column is NVARCHAR(MAX), so
    ''' the upload itself accepts strings of any length. __MODIFIED__ is NOT NULL, and SetRowMerge
    ''' always supplies it.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "CREATE TABLE [#Source] ([SiteID] INT, [Name] NVARCHAR(MAX), [SpotlessOrderUploadEndpoint] NVARCHAR(MAX), [SpotlessOrderUploadPassword] NVARCHAR(MAX), [WebOrderUploadEndpoint] NVARCHAR(MAX), [WebOrderUploadPassword] NVARCHAR(MAX), [Enabled] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The delete variant holds just the key.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "CREATE TABLE [#Source] ([SiteID] INT)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Shared by the merge and delete paths, including the async ones, because both use the same
    ''' #Source name.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names match #Source so the name-based bulk copy mappings line up, and the column
    ''' order matches SetRowMerge's indexes 0 to 7. The table name is not used by the bulk copy,
    ''' which writes to #Source.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtbBulk As New DataTable("Site")
        dtbBulk.Columns.Add("SiteID", GetType(Integer))
        dtbBulk.Columns.Add("Name", GetType(String))
        dtbBulk.Columns.Add("SpotlessOrderUploadEndpoint", GetType(String))
        dtbBulk.Columns.Add("SpotlessOrderUploadPassword", GetType(String))
        dtbBulk.Columns.Add("WebOrderUploadEndpoint", GetType(String))
        dtbBulk.Columns.Add("WebOrderUploadPassword", GetType(String))
        dtbBulk.Columns.Add("Enabled", GetType(Boolean))

        dtbBulk.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dtbBulk
    End Function
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtbBulk As New DataTable("Site")
        dtbBulk.Columns.Add("SiteID", GetType(Integer))

        Return dtbBulk
    End Function

    ''' <summary>
    ''' Returns the first column of the first row; for CreateCount that is the count.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar
    End Function
    ''' <summary>
    ''' Reads at most one row, ignores any further rows, and returns Nothing for an empty result.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsSite
        'Run the command
        Using drRead As SqlDataReader = scCommand.ExecuteReader
            Dim oReturn As DbSmsSite = Nothing
            Try
                'Create the new object
                If drRead.Read Then oReturn = New DbSmsSite(drRead)
            Finally
                drRead.Close()
            End Try
            Return oReturn
        End Using
    End Function
    ''' <summary>
    ''' Builds one object per row with the positional constructor, so the command must select
    ''' columns in CreateSelect order.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsSite)
        Dim lstRecords As New List(Of DbSmsSite)

        'Run the command to load the records
        Using drRead As SqlDataReader = scCommand.ExecuteReader
            Try
                'Loop through records
                Do While drRead.Read
                    lstRecords.Add(New DbSmsSite(drRead))
                Loop
            Finally
                drRead.Close()
            End Try
            Return lstRecords
        End Using
    End Function

    ''' <summary>
    ''' Widens the non-Unicode string types to their N forms, so a caller passing VarChar still
    ''' sends Unicode text; every other type passes through unchanged.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Select Case sdtType
            Case SqlDbType.Char : sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text : sdtType = SqlDbType.NText
        End Select

        Dim scNew As New SqlParameter(strName, sdtType)
        scNew.Value = objValue
        Return scNew
    End Function

    Protected Shared Function CreateCount(ByVal astrWhere() As String,
                                          ByVal aspParams() As SqlParameter,
                                          ByVal scConnection As SqlConnection,
                                          ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "SELECT COUNT(*)" & vbCrLf &
                               "FROM [Site]"

        'Add the where statement
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSql &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        'Add the provided params
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function
    ''' <summary>
    ''' Overload without a row limit; passing -1 selects every matching row.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
                                           ByVal aspParams() As SqlParameter,
                                           ByVal astrSort() As String,
                                           ByVal scConnection As SqlConnection,
                                           ByVal stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Any negative limit omits TOP; a limit of zero or more adds TOP (n), so a limit of 0 returns
    ''' no rows. WHERE is built as in CreateCount, and the sort entries are joined with commas after
    ''' ORDER BY as raw SQL. The SELECT list order is what the positional constructor reads.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
                                           ByVal aspParams() As SqlParameter,
                                           ByVal astrSort() As String,
                                           ByVal intLimit As Integer,
                                           ByVal scConnection As SqlConnection,
                                           ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String
        If intLimit < 0 Then
            strSql = "SELECT "
        Else
            strSql = "SELECT TOP (" & intLimit & ") "
        End If
        strSql &= "[SiteID], [Name], [SpotlessOrderUploadEndpoint], [SpotlessOrderUploadPassword], [WebOrderUploadEndpoint], [WebOrderUploadPassword], [Enabled]" & vbCrLf &
                  "FROM [Site]"

        'Add the where statement
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSql &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        'Add the sort string
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSql &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        'Add the provided params
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function

    ''' <summary>
    ''' The OUTPUT clause writes the server-generated SiteID into a table variable, which the final
    ''' SELECT returns, so Save reads it as a one-row result. The parameter order must match
    ''' SetParamsInsert.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DECLARE @Output TABLE([SiteID] INT);" & vbCrLf &
                               "INSERT INTO [Site] ([Name], [SpotlessOrderUploadEndpoint], [SpotlessOrderUploadPassword], [WebOrderUploadEndpoint], [WebOrderUploadPassword], [Enabled])" & vbCrLf &
                               "OUTPUT INSERTED.[SiteID] INTO @Output" & vbCrLf &
                               "VALUES (@Name, @SpotlessOrderUploadEndpoint, @SpotlessOrderUploadPassword, @WebOrderUploadEndpoint, @WebOrderUploadPassword, @Enabled);" & vbCrLf &
                               "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' Add the parameters
        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpotlessOrderUploadEndpoint", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpotlessOrderUploadPassword", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WebOrderUploadEndpoint", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WebOrderUploadPassword", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Enabled", SqlDbType.Bit)

        Return scCommand
    End Function
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "UPDATE [Site]" & vbCrLf &
                               "SET [Name] = @Name, [SpotlessOrderUploadEndpoint] = @SpotlessOrderUploadEndpoint, [SpotlessOrderUploadPassword] = @SpotlessOrderUploadPassword, [WebOrderUploadEndpoint] = @WebOrderUploadEndpoint, [WebOrderUploadPassword] = @WebOrderUploadPassword, [Enabled] = @Enabled" & vbCrLf &
                               "WHERE ([SiteID] = @SiteID)"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' Add the parameters
        scCommand.Parameters.Add("@SiteID", SqlDbType.Int)
        scCommand.Parameters.Add("@Name", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpotlessOrderUploadEndpoint", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpotlessOrderUploadPassword", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WebOrderUploadEndpoint", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WebOrderUploadPassword", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Enabled", SqlDbType.Bit)

        Return scCommand
    End Function
    ''' <summary>
    ''' Has a single parameter, filled by SetParamsDelete.
    ''' </summary>
    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE FROM [Site]" & vbCrLf &
                               "WHERE [SiteID] = @SiteID"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' Add the parameters
        scCommand.Parameters.Add("@SiteID", SqlDbType.Int)

        Return scCommand
    End Function

    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean,
                                              ByVal blnUpdate As Boolean,
                                              ByVal blnDelete As Boolean,
                                              ByVal astrPartitionFields() As String,
                                              ByVal scConnection As SqlConnection,
                                              ByVal stTransaction As SqlTransaction) As SqlCommand
        ' A new record uploads SiteID 0, so it goes to the insert branch unless [Site] holds a row
        ' with SiteID 0, in which case it pairs with that row instead.
        Dim strSql As String = "DECLARE @Output TABLE([SiteID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                               "MERGE INTO [Site] AS d" & vbCrLf &
                               "USING [#Source] AS s" & vbCrLf &
                               "ON (((d.[SiteID] IS NOT NULL AND s.[SiteID] IS NOT NULL AND d.[SiteID] = s.[SiteID]) OR (d.[SiteID] IS NULL AND s.[SiteID] IS NULL)))" & vbCrLf

        'Add partitioning if provided
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            ' Each field becomes d.[field] = s.[field]; for example, {"X"} appends AND (d.[X] =
            ' s.[X]) to the match condition.
            strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf
        End If

        'When not matched (insert)
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql &= "    THEN INSERT ([Name], [SpotlessOrderUploadEndpoint], [SpotlessOrderUploadPassword], [WebOrderUploadEndpoint], [WebOrderUploadPassword], [Enabled])" & vbCrLf
            strSql &= "    VALUES (s.[Name], s.[SpotlessOrderUploadEndpoint], s.[SpotlessOrderUploadPassword], s.[WebOrderUploadEndpoint], s.[WebOrderUploadPassword], s.[Enabled])" & vbCrLf
        End If

        'When not matched (delete)
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partitions, only unmatched table rows whose partition columns equal the
                ' @field parameters are deleted, which limits a sync to one partition.
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
            Else
                ' Without partitions, every table row absent from #Source is deleted.
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSql &= "    THEN DELETE" & vbCrLf
        End If

        'When matched (update)
        If blnUpdate Then
            ' Matched rows whose uploaded flag is 0 are left unchanged and produce no output row.
            strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strSql &= "    THEN UPDATE SET d.[Name] = s.[Name], d.[SpotlessOrderUploadEndpoint] = s.[SpotlessOrderUploadEndpoint], d.[SpotlessOrderUploadPassword] = s.[SpotlessOrderUploadPassword], d.[WebOrderUploadEndpoint] = s.[WebOrderUploadEndpoint], d.[WebOrderUploadPassword] = s.[WebOrderUploadPassword], d.[Enabled] = s.[Enabled]" & vbCrLf
        End If

        'Add the output and return
        strSql &= "OUTPUT INSERTED.[SiteID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        ' Selecting from @Output returns the captured rows as the reader's result; for deletions,
        ' both SiteID and __RecordIndex__ are NULL there.
        strSql &= "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        Return scCommand
    End Function
    ''' <summary>
    ''' Deletes each [Site] row that has a partner in #Source under the same key match as the MERGE;
    ''' a row matched by several source rows is deleted once.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbCrLf &
                               "FROM [Site] d" & vbCrLf &
                               "INNER JOIN [#Source] s ON (((d.[SiteID] IS NOT NULL AND s.[SiteID] IS NOT NULL AND d.[SiteID] = s.[SiteID]) OR (d.[SiteID] IS NULL AND s.[SiteID] IS NULL)))"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        Return scCommand
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Resolves column positions by name for the flexible constructor; a position of -1 means the
    ''' column is not in the result set.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldSiteID As Integer
        Public FieldName As Integer
        Public FieldSpotlessOrderUploadEndpoint As Integer
        Public FieldSpotlessOrderUploadPassword As Integer
        Public FieldWebOrderUploadEndpoint As Integer
        Public FieldWebOrderUploadPassword As Integer
        Public FieldEnabled As Integer

        Public Sub New(ByVal drReader As SqlDataReader,
                       Optional ByVal strFieldPrefix As String = Nothing)

            'Load the list of columns from the Data Reader
            Dim lstFields As New List(Of String)
            ' Names are lower-cased so the lookup ignores case; IndexOf returns the first match,
            ' so when names repeat the earliest column wins.
            For intAttempt As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intAttempt).ToLower)
            Next

            'Get the ordinal for each field
            FieldSiteID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "siteid")
            FieldName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "name")
            FieldSpotlessOrderUploadEndpoint = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "spotlessorderuploadendpoint")
            FieldSpotlessOrderUploadPassword = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "spotlessorderuploadpassword")
            FieldWebOrderUploadEndpoint = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "weborderuploadendpoint")
            FieldWebOrderUploadPassword = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "weborderuploadpassword")
            FieldEnabled = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "enabled")
        End Sub

    End Class

    ''' <summary>
    ''' Holds the number of rows a bulk merge inserted, updated and deleted; the default value is
    ''' all zeros.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' For example, 2 inserts, 3 updates and 1 delete give a Total of 6.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Each async method below mirrors its synchronous counterpart step for step, awaiting the
    ''' reader, read, scalar and bulk copy calls.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSite))
        Using scCommand As SqlCommand = CreateSelect(CType(Nothing, String()), CType(Nothing, SqlParameter()), Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function
    Public Shared Async Function LoadByIDAsync(ByVal intSiteID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsSite)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[SiteID] = @SiteID"}, New SqlParameter() {CreateParam("@SiteID", SqlDbType.Int, intSiteID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Makes the same insert, update or skip decision as Save and clears the flags only after the
    ''' awaited command completes.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drResults As SqlDataReader = Await scCommand.ExecuteReaderAsync
                    Try
                        If Await drResults.ReadAsync Then
                            Me.SiteID = CInt(drResults.Item(0))
                        End If
                    Finally
                        drResults.Close()
                    End Try
                End Using

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function
    ''' <summary>
    ''' Like Delete, skips a record that was never saved and leaves the flags unchanged.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function

    ''' <summary>
    ''' Filters to new or dirty records exactly as the synchronous Save does before awaiting the
    ''' bulk merge.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsSite), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstSaveRecords As New LinkedList(Of DbSmsSite)
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstSaveRecords.AddLast(oRecord)
            End If
        Next
        Return Await BulkMergeAsync(lstSaveRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsSite), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsSite), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the same pipeline as BulkMerge. The drop in Finally calls the synchronous
    ''' DropSourceTempTable, so that cleanup blocks the calling thread.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbSmsSite,
                                                   ByVal blnInsert As Boolean,
                                                   ByVal blnUpdate As Boolean,
                                                   ByVal blnDelete As Boolean,
                                                   ByVal scConnection As SqlConnection,
                                                   ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim oException As Exception = Nothing
        Dim oReturn As Changes

        'Create temp table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            'Upload records into server
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            'Merge records
            Using scMerging = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oReturn = Await ProcessMergeAsync(atRecords, scMerging, scConnection, stTransaction)
            End Using

        Catch ex As Exception
            oException = ex

        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        For Each oRecord In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oReturn
    End Function
    ''' <summary>
    ''' Mirrors BulkDelete, including the rule that no drop is issued after a failure inside a
    ''' transaction.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbSmsSite,
                                                    ByVal scConnection As SqlConnection,
                                                    ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim oException As Exception = Nothing
        Dim intReturn As Integer

        'Create temp table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            'Upload records into server
            Using dtbBulk As DataTable = CreateBulkDeleteTable()
                Dim drNew As DataRow
                For Each oRecord In atRecords
                    drNew = dtbBulk.NewRow
                    oRecord.SetRowDelete(drNew)
                    dtbBulk.Rows.Add(drNew)
                Next

                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dtbBulk.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    Await scBulkCopy.WriteToServerAsync(dtbBulk)
                End Using
            End Using

            'Delete records
            Using scDeleting As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intReturn = Await scDeleting.ExecuteNonQueryAsync
            End Using

        Catch ex As Exception
            oException = ex

        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        Return intReturn
    End Function
    ''' <summary>
    ''' Uses the same result mapping as ProcessMerge: the record index selects the array position,
    ''' and the $action text selects the counter.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbSmsSite,
                                                      ByVal scMerge As SqlCommand,
                                                      ByVal scConnection As SqlConnection,
                                                      ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drRead As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                Dim strAction As String
                Do While Await drRead.ReadAsync
                    If Not drRead.IsDBNull(2) Then
                        atRecords(CInt(drRead.Item(2))).SiteID = CInt(drRead.Item(0))
                    End If

                    strAction = CStr(drRead.Item(1)).ToLower
                    If strAction = "insert" Then
                        intInserted += 1
                    ElseIf strAction = "update" Then
                        intUpdated += 1
                    ElseIf strAction = "delete" Then
                        intDeleted += 1
                    End If
                Loop
            Finally
                drRead.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds and uploads the rows in array order, as UploadMergeRecordsToTemp does, so
    ''' __RecordIndex__ again equals the array position.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbSmsSite,
                                                                  ByVal scConnection As SqlConnection,
                                                                  ByVal stTransaction As SqlTransaction) As Task
        Using dtbBulk As DataTable = CreateBulkMergeTable()
            Dim drNew As DataRow
            For Each oRecord In atRecords
                drNew = dtbBulk.NewRow
                oRecord.SetRowMerge(drNew)
                dtbBulk.Rows.Add(drNew)
            Next

            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"
                For Each oColumn As DataColumn In dtbBulk.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                Await scBulkCopy.WriteToServerAsync(dtbBulk)
            End Using
        End Using
    End Function
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] ([SiteID] INT, [Name] NVARCHAR(MAX), [SpotlessOrderUploadEndpoint] NVARCHAR(MAX), [SpotlessOrderUploadPassword] NVARCHAR(MAX), [WebOrderUploadEndpoint] NVARCHAR(MAX), [WebOrderUploadPassword] NVARCHAR(MAX), [Enabled] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] ([SiteID] INT)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
    ''' <summary>
    ''' Async form of DropSourceTempTable with the same statement.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync
    End Function
    ''' <summary>
    ''' Reads at most one row and returns Nothing for an empty result, as LoadFromCommand does.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsSite)
        'Run the command
        Using drRead As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Dim oReturn As DbSmsSite = Nothing
            Try
                'Create the new object
                If Await drRead.ReadAsync Then oReturn = New DbSmsSite(drRead)
            Finally
                drRead.Close()
            End Try
            Return oReturn
        End Using
    End Function
    ''' <summary>
    ''' Builds one object per row with the positional constructor, so the command must select
    ''' columns in CreateSelect order.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsSite))
        Dim lstRecords As New List(Of DbSmsSite)

        'Run the command to load the records
        Using drRead As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                'Loop through records
                Do While Await drRead.ReadAsync
                    lstRecords.Add(New DbSmsSite(drRead))
                Loop
            Finally
                drRead.Close()
            End Try
            Return lstRecords
        End Using
    End Function

End Class
