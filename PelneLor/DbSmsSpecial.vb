''' <summary>
''' Maps rows of the Specials table to objects and back, tracking changes so that each save sends
''' only the statement a record needs. Reads go through CreateSelect or CreateCount and build
''' instances from a data reader, either by fixed column position or through the Ordinals lookup.
''' Single-record Save and Delete run parameterized INSERT, UPDATE or DELETE statements, chosen by
''' the new and dirty flags. List operations bulk-copy records into a session temp table named
''' #Source, then run one MERGE or joined DELETE against Specials and read back generated keys and
''' action counts. The temp-table steps must run in the order create, upload, execute, drop, on one
''' open connection and the same transaction; every synchronous public operation has an async twin
''' that follows the same steps.
''' </summary>
Public Class DbSmsSpecial

    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the property setters only when the assigned value differs from the stored one, so
    ''' assigning a value a field already holds never notifies bindings.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Constants"

    ''' <summary>
    ''' Applied to every command's CommandTimeout, which ADO.NET counts in seconds, so each
    ''' statement may run for up to 30000 seconds before it times out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Name of the extra bit column carried in #Source and in the upload DataTable; each row holds
    ''' its record's dirty flag, and the MERGE updates a matched row only when this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the order the positional reader constructor expects: index 0 is
    ''' the key and index 6 the nullable web-only flag. FieldLengths and FieldPrecisions are
    ''' parallel arrays indexed the same way.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {
        "[SpecialID]",
        "[SpecialDescription]",
        "[SpecialStartDate]",
        "[SpecialEndDate]",
        "[SpecialActive]",
        "[SpecialAllLevels]",
        "[SpecialWebOnly]"
    }

    ''' <summary>
    ''' Maximum text length per column, aligned by index with EscapedSelectFields; only the
    ''' description at index 1 has a limit, and Nothing marks a column with no length.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {
        Nothing,
        250,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing
    }

    ''' <summary>
    ''' Numeric precision per column in the same order; no column of this table has one, so every
    ''' entry is Nothing.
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
    ''' The same 250 limit as FieldLengths(1), exposed by name so callers can check a description
    ''' without indexing the array.
    ''' </summary>
    Public Shared ReadOnly FieldLength_SpecialDescription As Integer = 250


#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Key of the row; it stays 0 on a new record until Save or a bulk merge writes back the value
    ''' the database generated.
    ''' </summary>
    Private m_intSpecialID As Integer

    Private m_strSpecialDescription As String

    Private m_dSpecialStartDate As DateTime

    Private m_dSpecialEndDate As DateTime

    Private m_blnSpecialActive As Boolean

    Private m_blnSpecialAllLevels As Boolean

    ''' <summary>
    ''' Nullable because the column accepts NULL: Nothing is written as DBNull, and a DBNull read
    ''' back becomes Nothing.
    ''' </summary>
    Private m_blnSpecialWebOnly As Boolean?


    ''' <summary>
    ''' True only for records built with the public parameterless constructor; Save uses it to
    ''' choose INSERT over UPDATE, and Delete skips records still marked new because they have no
    ''' row yet.
    ''' </summary>
    Private m_blnIsNew As Boolean

    ''' <summary>
    ''' Set by every setter except SpecialID's; Save issues an UPDATE only when this is set, and the
    ''' bulk merge copies it into the modified flag column.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Changing the key raises PropertyChanged but does not mark the record dirty, so writing back
    ''' a generated key after an insert leaves the record clean.
    ''' </summary>
    Public Property SpecialID() As Integer
        Get

            Return m_intSpecialID

        End Get
        Set(value As Integer)

            ' Each setter follows this compare-then-assign pattern; an equal value leaves the
            ' field, the dirty flag and the event all untouched.
            If Object.Equals(Me.m_intSpecialID, value) = False Then

                Me.m_intSpecialID = value

                Me.RaisePropertyChanged("SpecialID")

            End If

        End Set
    End Property

    Public Property SpecialDescription() As String
        Get

            Return m_strSpecialDescription

        End Get
        Set(value As String)

            ' Object.Equals accepts Nothing on either side, so Nothing over Nothing is not a
            ' change, while Nothing against an empty string is and marks the record dirty.
            If Object.Equals(Me.m_strSpecialDescription, value) = False Then

                Me.m_strSpecialDescription = value

                Me.m_blnIsDirty = True

                Me.RaisePropertyChanged("SpecialDescription")

            End If

        End Set
    End Property

    Public Property SpecialStartDate() As DateTime
        Get

            Return m_dSpecialStartDate

        End Get
        Set(value As DateTime)

            If Object.Equals(Me.m_dSpecialStartDate, value) = False Then

                Me.m_dSpecialStartDate = value

                Me.m_blnIsDirty = True

                Me.RaisePropertyChanged("SpecialStartDate")

            End If

        End Set
    End Property

    Public Property SpecialEndDate() As DateTime
        Get

            Return m_dSpecialEndDate

        End Get
        Set(value As DateTime)

            If Object.Equals(Me.m_dSpecialEndDate, value) = False Then

                Me.m_dSpecialEndDate = value

                Me.m_blnIsDirty = True

                Me.RaisePropertyChanged("SpecialEndDate")

            End If

        End Set
    End Property

    Public Property SpecialActive() As Boolean
        Get

            Return m_blnSpecialActive

        End Get
        Set(value As Boolean)

            If Object.Equals(Me.m_blnSpecialActive, value) = False Then

                Me.m_blnSpecialActive = value

                Me.m_blnIsDirty = True

                Me.RaisePropertyChanged("SpecialActive")

            End If

        End Set
    End Property

    Public Property SpecialAllLevels() As Boolean
        Get

            Return m_blnSpecialAllLevels

        End Get
        Set(value As Boolean)

            If Object.Equals(Me.m_blnSpecialAllLevels, value) = False Then

                Me.m_blnSpecialAllLevels = value

                Me.m_blnIsDirty = True

                Me.RaisePropertyChanged("SpecialAllLevels")

            End If

        End Set
    End Property

    Public Property SpecialWebOnly() As Boolean?
        Get

            Return m_blnSpecialWebOnly

        End Get
        Set(value As Boolean?)

            ' For the nullable flag, Nothing and False compare unequal, so switching between them
            ' counts as a change and marks the record dirty.
            If Object.Equals(Me.m_blnSpecialWebOnly, value) = False Then

                Me.m_blnSpecialWebOnly = value

                Me.m_blnIsDirty = True

                Me.RaisePropertyChanged("SpecialWebOnly")

            End If

        End Set
    End Property


#End Region

#Region "Constructors"

    ''' <summary>
    ''' Starts a record that has no row yet: marked new but not dirty, with key 0 and every other
    ''' field at its type default until set.
    ''' </summary>
    Public Sub New()

        Me.m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Fills the fields directly by column position, bypassing the setters so no events fire and
    ''' the record starts neither new nor dirty. The reader's columns must be in the order
    ''' CreateSelect produces; only the web-only column is checked for DBNull.
    ''' </summary>
    Protected Sub New(drReader As SqlClient.SqlDataReader)
        Me.m_intSpecialID = drReader(0)
        Me.m_strSpecialDescription = drReader(1)
        Me.m_dSpecialStartDate = drReader(2)
        Me.m_dSpecialEndDate = drReader(3)
        Me.m_blnSpecialActive = drReader(4)
        Me.m_blnSpecialAllLevels = drReader(5)
        ' A DBNull web-only value becomes Nothing; any other value is converted with CBool and
        ' wrapped in a nullable.
        Me.m_blnSpecialWebOnly = If(drReader.IsDBNull(6), Nothing, New Boolean?(CBool(drReader(6))))

    End Sub

    ''' <summary>
    ''' For readers whose column layout is not fixed: each field is read at the ordinal Ordinals
    ''' found and keeps its default when that ordinal is -1. Like the positional constructor, it
    ''' yields a record that is neither new nor dirty.
    ''' </summary>
    Public Sub New(drReader As SqlClient.SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldSpecialID > -1 Then Me.m_intSpecialID = drReader(oOrdinals.FieldSpecialID)
        If oOrdinals.FieldSpecialDescription > -1 Then Me.m_strSpecialDescription = drReader(oOrdinals.FieldSpecialDescription)
        If oOrdinals.FieldSpecialStartDate > -1 Then Me.m_dSpecialStartDate = drReader(oOrdinals.FieldSpecialStartDate)
        If oOrdinals.FieldSpecialEndDate > -1 Then Me.m_dSpecialEndDate = drReader(oOrdinals.FieldSpecialEndDate)
        If oOrdinals.FieldSpecialActive > -1 Then Me.m_blnSpecialActive = drReader(oOrdinals.FieldSpecialActive)
        If oOrdinals.FieldSpecialAllLevels > -1 Then Me.m_blnSpecialAllLevels = drReader(oOrdinals.FieldSpecialAllLevels)
        If oOrdinals.FieldSpecialWebOnly > -1 Then Me.m_blnSpecialWebOnly = If(drReader.IsDBNull(oOrdinals.FieldSpecialWebOnly), Nothing, New Boolean?(CBool(drReader(oOrdinals.FieldSpecialWebOnly))))
    End Sub

#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Shared by all setters, which pass the property name as a plain string, so renaming a
    ''' property means updating that string too.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Fills the parameters CreateInsert creates by position, so this order must match the order
    ''' they are added there; the key is left out because the database generates it. A web-only
    ''' value of Nothing is sent as DBNull.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlClient.SqlCommand)

        scCommand.Parameters(0).Value = Me.m_strSpecialDescription

        scCommand.Parameters(1).Value = Me.m_dSpecialStartDate

        scCommand.Parameters(2).Value = Me.m_dSpecialEndDate

        scCommand.Parameters(3).Value = Me.m_blnSpecialActive

        scCommand.Parameters(4).Value = Me.m_blnSpecialAllLevels

        scCommand.Parameters(5).Value = If(Me.m_blnSpecialWebOnly, DBNull.Value)


    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlClient.SqlCommand)

        scCommand.Parameters(0).Value = Me.m_intSpecialID

        scCommand.Parameters(1).Value = Me.m_strSpecialDescription

        scCommand.Parameters(2).Value = Me.m_dSpecialStartDate

        scCommand.Parameters(3).Value = Me.m_dSpecialEndDate

        scCommand.Parameters(4).Value = Me.m_blnSpecialActive

        scCommand.Parameters(5).Value = Me.m_blnSpecialAllLevels

        scCommand.Parameters(6).Value = If(Me.m_blnSpecialWebOnly, DBNull.Value)

    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlClient.SqlCommand)

        scCommand.Parameters(0).Value = Me.m_intSpecialID

    End Sub

    ''' <summary>
    ''' Writes one upload row for the bulk merge in the column order of CreateBulkMergeTable. The
    ''' key is written even for new records; their 0 matches no existing row unless the table holds
    ''' a row keyed 0, which sends them to the insert branch.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)


        drRow(0) = Me.m_intSpecialID

        drRow(1) = Me.m_strSpecialDescription

        drRow(2) = Me.m_dSpecialStartDate

        drRow(3) = Me.m_dSpecialEndDate

        drRow(4) = Me.m_blnSpecialActive

        drRow(5) = Me.m_blnSpecialAllLevels

        drRow(6) = If(Me.m_blnSpecialWebOnly, DBNull.Value)


        ' Column 7 is the modified flag: a clean record that matches an existing row is left alone
        ' by the MERGE, while a dirty one overwrites it.
        drRow(7) = Me.m_blnIsDirty

    End Sub

    ''' <summary>
    ''' Only the key is needed, since CreateBulkDelete joins on SpecialID alone.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)


        drRow(0) = Me.m_intSpecialID


    End Sub


#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Counts every row of Specials, as no filter is passed; the Object from ExecuteScalar is
    ''' converted to Integer on return.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer


        Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

            Return LoadFromScalar(scCommand)

        End Using

    End Function



    ''' <summary>
    ''' Returns all rows in whatever order the server chooses, since no sort is given; an empty
    ''' table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbSmsSpecial)


        Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return LoadFromCommandList(scCommand)

        End Using

    End Function



    ''' <summary>
    ''' Returns Nothing when no row has this key, because LoadFromCommand only builds a record after
    ''' a successful Read.
    ''' </summary>
    Public Shared Function LoadByID(intSpecialID As Integer, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As DbSmsSpecial

        Using scCommand As SqlClient.SqlCommand = CreateSelect({"[SpecialID] = @SpecialID"}, {CreateParam("@SpecialID", SqlDbType.Int, intSpecialID)}, Nothing, scConnection, stTransaction)

            Return LoadFromCommand(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Chooses the statement from the flags. A new record is inserted and receives its generated
    ''' key, an existing dirty record is updated by key, and an existing clean record causes no
    ''' database call. After either write the record is neither new nor dirty.
    ''' </summary>
    Public Sub Save(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)

        If Me.m_blnIsNew Then

            Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)

                Me.SetParamsInsert(scCommand)

                Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader

                    Try

                        ' The insert batch ends by selecting from its output table, so the first
                        ' column of the first row is the key just generated; if no row comes back
                        ' the key keeps its old value, but the flags are still cleared below.
                        If drReader.Read Then

                            Me.SpecialID = drReader(0)

                        End If

                    Finally

                        drReader.Close()

                    End Try

                End Using

                ' Cleared only after the reader completes; if ExecuteReader throws, the record
                ' stays new and a retry inserts it again.
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False

            End Using

        ElseIf Me.m_blnIsDirty Then

            Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)

                Me.SetParamsUpdate(scCommand)

                ' The affected-row count is not read, so the flags below are cleared whether or
                ' not a row matched the key.
                scCommand.ExecuteNonQuery()

                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False

            End Using

        End If

    End Sub


    ''' <summary>
    ''' Sends a delete by key only for records that came from or were saved to the database; a new
    ''' record has no row and nothing is sent. The flags are left as they were afterwards.
    ''' </summary>
    Public Sub Delete(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)

        If Not Me.m_blnIsNew Then

            Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)

                Me.SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Filters the list to records that are new or dirty and sends only those through one MERGE,
    ''' with insert and update on and delete off, so rows missing from the list are never removed.
    ''' Example: of five records where one was edited and two were created, three rows are uploaded,
    ''' and Changes reports 2 inserted and 1 updated. If nothing is left after filtering, the merge
    ''' still runs and returns all zeros.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsSpecial), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes


        ' Kept in list order, which becomes the upload order and so the index ProcessMerge uses to
        ' write generated keys back.
        Dim llChanges As New LinkedList(Of DbSmsSpecial)

        For Each tRecord As DbSmsSpecial In lstRecords

            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
                llChanges.AddLast(tRecord)
            End If

        Next

        Return BulkMerge(llChanges.ToArray, True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Uploads every record, not just changed ones, with deletion on and no partition fields, so
    ''' any row in Specials whose key is not in the list is deleted; an empty list deletes every row
    ''' in the table. Clean records that match existing rows are counted as neither inserted nor
    ''' updated.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsSpecial), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes

        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Deletes every row whose key appears in the list in one statement and returns how many rows
    ''' were removed; the records' flags are left as they were.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsSpecial), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer

        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the merge sequence on the caller's connection: create #Source, bulk upload, MERGE,
    ''' drop. The connection must already be open, and a given transaction takes part in every step.
    ''' On success every record passed in is marked neither new nor dirty, including ones the MERGE
    ''' did not touch.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords() As DbSmsSpecial, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes


        Dim colChanges As Changes
        Dim oError As Exception = Nothing

        ' Created outside the Try, so a failure here propagates at once and no drop is attempted
        ' for a table that was never made.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try

            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scCommand As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                colChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)

            End Using

        Catch ex As Exception

            ' Held rather than thrown so the Finally can decide about the drop before the error is
            ' rethrown below.
            oError = ex

        Finally

            ' The drop runs on success, or on failure when no transaction was passed. Inside a
            ' transaction that failed it is skipped, so an error from the drop cannot replace the
            ' original one, and the table is left for the caller's rollback or the end of the
            ' session to remove.
            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

        End Try

        If oError IsNot Nothing Then Throw oError

        ' Reached only when no error was stored, so the flags are cleared only after the MERGE
        ' results have been fully read.
        For Each tRecord In atRecords

            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False

        Next

        Return colChanges


    End Function

    ''' <summary>
    ''' Same create, upload, execute, drop sequence as BulkMerge, but with a key-only #Source and a
    ''' joined DELETE; the result is the server's count of deleted rows, so keys not present in
    ''' Specials add nothing to it.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords() As DbSmsSpecial, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Integer

        Dim intChanges As Integer
        Dim oError As Exception = Nothing

        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try

            Using dtSource As DataTable = CreateBulkDeleteTable()

                Dim drRow As DataRow

                For Each tRecord In atRecords

                    drRow = dtSource.NewRow

                    tRecord.SetRowDelete(drRow)

                    dtSource.Rows.Add(drRow)

                Next

                ' Uses the caller's connection and transaction, because a local temp table such as
                ' #Source is visible only to the session that created it.
                Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)

                    sbcCopy.DestinationTableName = "#Source"

                    For Each tColumn As DataColumn In dtSource.Columns

                        ' Columns are mapped by name, not position, because the DataTable and the
                        ' temp table are defined separately.
                        sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))

                    Next

                    sbcCopy.WriteToServer(dtSource)

                End Using

            End Using

            Using scCommand As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                intChanges = scCommand.ExecuteNonQuery

            End Using

        Catch ex As Exception

            oError = ex

        Finally

            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

        End Try

        If oError IsNot Nothing Then Throw oError

        Return intChanges


    End Function

    ''' <summary>
    ''' Reads the MERGE output rows, each holding the affected key, the action name and the source
    ''' row index. For rows that came from #Source the returned key is written back to the record at
    ''' that index; rows deleted for missing from the source have a NULL index and are only counted.
    ''' Example: an output row (17, INSERT, 2) sets atRecords(2).SpecialID to 17 and adds one to the
    ''' insert count.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords() As DbSmsSpecial, scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drChanges As SqlClient.SqlDataReader = scMerge.ExecuteReader

            Try

                Dim intRowIndex As Integer
                Dim strAction As String

                Do While drChanges.Read

                    ' Skipping a NULL index avoids touching the array for deleted rows, whose
                    ' INSERTED key is NULL as well.
                    If Not drChanges.IsDBNull(2) Then

                        intRowIndex = drChanges(2)

                        ' Goes through the property setter, so a new key raises PropertyChanged;
                        ' for updates the key is unchanged and no event fires.
                        atRecords(intRowIndex).SpecialID = drChanges(0)

                    End If

                    ' $action yields upper-case names; lowering them lets the cases match, and any
                    ' other value is not counted.
                    strAction = CType(drChanges(1), String).ToLower

                    Select Case strAction
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select

                Loop

            Finally

                drChanges.Close()

            End Try

        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    ''' <summary>
    ''' Builds one DataTable row per record in array order and bulk-copies them into #Source, where
    ''' the identity column numbers them from 0; ProcessMerge relies on the first record getting 0,
    ''' the second 1, and so on.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsSpecial, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        Using dtSource As DataTable = CreateBulkMergeTable()

            Dim drRow As DataRow

            For Each tRecord In atRecords

                drRow = dtSource.NewRow

                tRecord.SetRowMerge(drRow)

                dtSource.Rows.Add(drRow)

            Next

            Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)

                sbcCopy.DestinationTableName = "#Source"

                For Each tColumn As DataColumn In dtSource.Columns

                    sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))

                Next

                sbcCopy.WriteToServer(dtSource)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Temp table for the merge, with NVARCHAR(MAX) for the description so this table adds no
    ''' length limit of its own. __RecordIndex__ is filled by the identity and has no DataTable
    ''' column, so the name-based mapping leaves it to the server.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        Dim strCommand As String

        strCommand = "CREATE TABLE [#Source] (" &
                     "[SpecialID] INT, " &
                     "[SpecialDescription] NVARCHAR(MAX), " &
                     "[SpecialStartDate] DATETIME, " &
                     "[SpecialEndDate] DATETIME, " &
                     "[SpecialActive] BIT, " &
                     "[SpecialAllLevels] BIT, " &
                     "[SpecialWebOnly] BIT, " &
                     "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                     "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"

        Using scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Key-only temp table for BulkDelete; it uses the same #Source name as the merge table, so a
    ''' second bulk call on the same connection fails while a previous #Source still exists.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        Dim strCommand As String

        strCommand = "CREATE TABLE [#Source] (" &
                     "[SpecialID] INT)"

        Using scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Used by the synchronous and async bulk paths alike; DROP TABLE fails if #Source does not
    ''' exist.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        Dim strCommand As String

        strCommand = "DROP TABLE [#Source]"

        Using scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Column names must match CreateMergeSourceTempTable because SqlBulkCopy maps by name, and the
    ''' order must match SetRowMerge's indexes 0 to 7. SpecialWebOnly is typed Boolean here and
    ''' receives DBNull for Nothing.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable

        Dim dtSource As New DataTable("Specials")

        dtSource.Columns.Add("SpecialID", GetType(Integer))
        dtSource.Columns.Add("SpecialDescription", GetType(String))
        dtSource.Columns.Add("SpecialStartDate", GetType(DateTime))
        dtSource.Columns.Add("SpecialEndDate", GetType(DateTime))
        dtSource.Columns.Add("SpecialActive", GetType(Boolean))
        dtSource.Columns.Add("SpecialAllLevels", GetType(Boolean))
        dtSource.Columns.Add("SpecialWebOnly", GetType(Boolean))
        dtSource.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dtSource

    End Function

    ''' <summary>
    ''' Single key column, written at index 0 by SetRowDelete.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable

        Dim dtSource As New DataTable("Specials")

        dtSource.Columns.Add("SpecialID", GetType(Integer))

        Return dtSource

    End Function


#End Region

#Region "Load Helper Methods"

    ''' <summary>
    ''' Returns ExecuteScalar's raw Object for the caller to convert; a command that returns no rows
    ''' gives Nothing.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlClient.SqlCommand) As Object

        Return scCommand.ExecuteScalar()

    End Function

    ''' <summary>
    ''' Builds a record from the first row only, through the positional constructor, and ignores any
    ''' further rows; with no rows it returns Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlClient.SqlCommand) As DbSmsSpecial

        Dim tRecord As DbSmsSpecial = Nothing

        Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()

            Try

                If drReader.Read Then

                    tRecord = New DbSmsSpecial(drReader)

                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return tRecord

    End Function

    ''' <summary>
    ''' Builds one record per row in reader order; the columns must follow the positional layout of
    ''' CreateSelect.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlClient.SqlCommand) As List(Of DbSmsSpecial)

        Dim lstRecords As New List(Of DbSmsSpecial)

        Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()

            Try

                Do While drReader.Read

                    lstRecords.Add(New DbSmsSpecial(drReader))

                Loop

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function

    ''' <summary>
    ''' Swaps the non-Unicode character types for their Unicode forms, so values are sent as NCHAR,
    ''' NVARCHAR or NTEXT; other types pass through. Example: SqlDbType.VarChar yields an NVarChar
    ''' parameter.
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

        Dim spParam As New SqlClient.SqlParameter(strName, sdtType) With {
             .Value = objValue
        }

        Return spParam

    End Function

#End Region

#Region "Create Command Methods"

    ''' <summary>
    ''' Builds a COUNT(*) query, wrapping each where fragment in parentheses and joining them with
    ''' AND. Example: {"A = 1", "B = 2"} gives WHERE (A = 1) AND (B = 2) over two lines. Fragments
    ''' go in as raw SQL text, so values belong in aspParams.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlClient.SqlParameter, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        strSQL = "SELECT COUNT(*)" & vbNewLine &
                "FROM [Specials]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

        End If

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand

    End Function

    ''' <summary>
    ''' Overload without a row limit; it passes -1 so no TOP is emitted.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlClient.SqlParameter, astrSort() As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' A negative limit leaves out TOP; zero or more emits TOP (n), so a limit of 0 returns no
    ''' rows. Sort entries are joined with commas after ORDER BY exactly as given, and where
    ''' fragments are combined as in CreateCount.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlClient.SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            strSQL = "SELECT TOP (" & intLimit & ") "
        End If

        ' This column order is what the positional constructor and EscapedSelectFields assume by
        ' index.
        strSQL &= "[SpecialID], " &
                  "[SpecialDescription], " &
                  "[SpecialStartDate], " &
                  "[SpecialEndDate], " &
                  "[SpecialActive], " &
                  "[SpecialAllLevels], " &
                  "[SpecialWebOnly]" & vbNewLine &
                  "FROM [Specials]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

        End If

        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then

            strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)

        End If

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand

    End Function


    ''' <summary>
    ''' The key is captured with OUTPUT into a table variable and returned by the final SELECT, so
    ''' ExecuteReader yields one single-column row holding the new SpecialID. Parameters are added
    ''' in the order SetParamsInsert fills them.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        strSQL = "DECLARE @Output TABLE([SpecialID] INT);" & vbNewLine &
                 "INSERT INTO [Specials] ([SpecialDescription], [SpecialStartDate], [SpecialEndDate], [SpecialActive], [SpecialAllLevels], [SpecialWebOnly])" & vbNewLine &
                 "OUTPUT INSERTED.[SpecialID] INTO @Output" & vbNewLine &
                 "VALUES (@SpecialDescription, @SpecialStartDate, @SpecialEndDate, @SpecialActive, @SpecialAllLevels, @SpecialWebOnly);" & vbNewLine &
                 "SELECT * FROM @Output"

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {
             .CommandTimeout = SQLTIMEOUT
        }

        scCommand.Parameters.Add("@SpecialDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpecialStartDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@SpecialEndDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@SpecialActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@SpecialAllLevels", SqlDbType.Bit)
        scCommand.Parameters.Add("@SpecialWebOnly", SqlDbType.Bit)

        Return scCommand

    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        strSQL = "UPDATE [Specials]" & vbNewLine &
                 "SET [SpecialDescription] = @SpecialDescription, [SpecialStartDate] = @SpecialStartDate, [SpecialEndDate] = @SpecialEndDate, [SpecialActive] = @SpecialActive, [SpecialAllLevels] = @SpecialAllLevels, [SpecialWebOnly] = @SpecialWebOnly" & vbNewLine &
                 "WHERE ([SpecialID] = @SpecialID)"

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        scCommand.Parameters.Add("@SpecialID", SqlDbType.Int)
        scCommand.Parameters.Add("@SpecialDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpecialStartDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@SpecialEndDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@SpecialActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@SpecialAllLevels", SqlDbType.Bit)
        scCommand.Parameters.Add("@SpecialWebOnly", SqlDbType.Bit)

        Return scCommand

    End Function

    ''' <summary>
    ''' One key parameter, filled by SetParamsDelete.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        strSQL = "DELETE FROM [Specials]" & vbNewLine &
                 "WHERE [SpecialID] = @SpecialID"

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        scCommand.Parameters.Add("@SpecialID", SqlDbType.Int)

        Return scCommand

    End Function

    ''' <summary>
    ''' Builds the MERGE text from the three switches. The ON clause also pairs a NULL key with a
    ''' NULL key, but uploaded keys are never NULL since the field is an Integer, so new records
    ''' carrying 0 go to the insert branch. Each enabled branch is appended in turn, and the OUTPUT
    ''' captures key, action and source index for ProcessMerge.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        strSQL = "DECLARE @Output TABLE([SpecialID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
                 "MERGE INTO [Specials] AS d" & vbNewLine &
                 "USING [#Source] AS s" & vbNewLine &
                 "ON (((d.[SpecialID] IS NOT NULL AND s.[SpecialID] IS NOT NULL AND d.[SpecialID] = s.[SpecialID]) OR (d.[SpecialID] IS NULL AND s.[SpecialID] IS NULL)))" & vbNewLine

        ' Optional partition fields add equality conditions on those columns to the match, each
        ' name bracketed by EscapeSqlName.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then

            strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine

        End If

        ' Inserts take every data column from the source row but not the key, which the table
        ' generates.
        If blnInsert Then

            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([SpecialDescription], [SpecialStartDate], [SpecialEndDate], [SpecialActive], [SpecialAllLevels], [SpecialWebOnly])" & vbNewLine
            strSQL &= "    VALUES (s.[SpecialDescription], s.[SpecialStartDate], s.[SpecialEndDate], s.[SpecialActive], s.[SpecialAllLevels], s.[SpecialWebOnly])" & vbNewLine

        End If

        ' With no partition fields, every target row lacking a source match is deleted, which is
        ' how Sync removes rows missing from its list.
        If blnDelete Then

            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then

                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine

            Else

                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine

            End If

            strSQL &= "    THEN DELETE" & vbNewLine

        End If

        ' Fires only for matched rows whose modified flag is 1, so clean records pass through
        ' without being written or counted.
        If blnUpdate Then

            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL &= "    THEN UPDATE SET d.[SpecialDescription] = s.[SpecialDescription], d.[SpecialStartDate] = s.[SpecialStartDate], d.[SpecialEndDate] = s.[SpecialEndDate], d.[SpecialActive] = s.[SpecialActive], d.[SpecialAllLevels] = s.[SpecialAllLevels], d.[SpecialWebOnly] = s.[SpecialWebOnly]" & vbNewLine

        End If

        ' INSERTED gives the new or updated key and is NULL for deletes; s.__RecordIndex__ is NULL
        ' for target rows that had no source row.
        strSQL &= "OUTPUT INSERTED.[SpecialID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSQL &= "SELECT * FROM @Output"

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {
             .CommandTimeout = SQLTIMEOUT
        }

        Return scCommand

    End Function

    ''' <summary>
    ''' Deletes every Specials row whose key appears in #Source, using the same key condition as the
    ''' merge.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSQL As String

        strSQL = "DELETE d" & vbNewLine &
                 "FROM [Specials] d" & vbNewLine &
                 "INNER JOIN [#Source] s ON (((d.[SpecialID] IS NOT NULL AND s.[SpecialID] IS NOT NULL AND d.[SpecialID] = s.[SpecialID]) OR (d.[SpecialID] IS NULL AND s.[SpecialID] IS NULL)))"

        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {
             .CommandTimeout = SQLTIMEOUT
        }

        Return scCommand

    End Function

#End Region

#Region "Support Methods"

    ''' <summary>
    ''' Brackets a name and doubles any closing bracket inside it, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String

        Return "[" & strName.Replace("]", "]]") & "]"

    End Function


#End Region


#Region "Support Classes"

    ''' <summary>
    ''' Column positions looked up by name from a reader, so the public reader constructor can
    ''' handle result sets with extra, reordered or missing columns; each field holds -1 when its
    ''' column is absent.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldSpecialID As Integer
        Public FieldSpecialDescription As Integer
        Public FieldSpecialStartDate As Integer
        Public FieldSpecialEndDate As Integer
        Public FieldSpecialActive As Integer
        Public FieldSpecialAllLevels As Integer
        Public FieldSpecialWebOnly As Integer

        ''' <summary>
        ''' Names are lower-cased before the search but the prefix is not, so the prefix must be
        ''' lower case: s_ finds a column named S_SpecialID, while S_ finds nothing. If two columns
        ''' share a name, IndexOf returns the first.
        ''' </summary>
        Public Sub New(drReader As SqlClient.SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim nmFields As New List(Of String)

            For intIndex As Integer = 0 To drReader.FieldCount - 1
                nmFields.Add(drReader.GetName(intIndex).ToLower)
            Next

            FieldSpecialID = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialid"))
            FieldSpecialDescription = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialdescription"))
            FieldSpecialStartDate = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialstartdate"))
            FieldSpecialEndDate = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialenddate"))
            FieldSpecialActive = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialactive"))
            FieldSpecialAllLevels = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialalllevels"))
            FieldSpecialWebOnly = nmFields.IndexOf((If(strFieldPrefix, String.Empty) & "specialwebonly"))
        End Sub

    End Class

    ''' <summary>
    ''' Result of a bulk merge; Total is set once in the constructor as the sum of the three counts,
    ''' so 2 inserted, 1 updated and 0 deleted give 3.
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

#End Region

#Region "Asynchronous Methods"

    ''' <summary>
    ''' Async counterpart of GetCount, with the same Object-to-Integer conversion on return.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)


        Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

            Return Await LoadFromScalarAsync(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Async counterpart of LoadAll; an empty table yields an empty list.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecial))


        Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandListAsync(scCommand)

        End Using

    End Function


    ''' <summary>
    ''' Async counterpart of LoadByID; it completes with Nothing when the key has no row.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intSpecialID As Integer, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSmsSpecial)

        Using scCommand As SqlClient.SqlCommand = CreateSelect({"[SpecialID] = @SpecialID"}, {CreateParam("@SpecialID", SqlDbType.Int, intSpecialID)}, Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandAsync(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Same branching and flag handling as Save, with the execute and read steps awaited.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task

        If Me.m_blnIsNew Then

            Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)

                Me.SetParamsInsert(scCommand)

                Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync

                    Try

                        If Await drReader.ReadAsync Then

                            Me.SpecialID = drReader(0)

                        End If

                    Finally

                        drReader.Close()

                    End Try

                End Using

                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False

            End Using

        ElseIf Me.m_blnIsDirty Then

            Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)

                Me.SetParamsUpdate(scCommand)

                Await scCommand.ExecuteNonQueryAsync

                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False

            End Using

        End If

    End Function

    ''' <summary>
    ''' Async counterpart of Delete; new records still send nothing.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task

        If Not Me.m_blnIsNew Then

            Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)

                Me.SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync

            End Using

        End If

    End Function


    ''' <summary>
    ''' Same filtering to new or dirty records as the synchronous list Save, followed by the awaited
    ''' merge.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsSpecial), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

        Dim llChanges As New LinkedList(Of DbSmsSpecial)

        For Each tRecord As DbSmsSpecial In lstRecords

            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
                llChanges.AddLast(tRecord)
            End If

        Next

        Return Await BulkMergeAsync(llChanges.ToArray, True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Async Sync: all records are uploaded and rows missing from the list are deleted.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsSpecial), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Async counterpart of the list Delete, returning the deleted row count.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsSpecial), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)

        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Mirrors BulkMerge step for step: the temp table is created, filled and merged
    ''' asynchronously, while the drop in Finally calls the synchronous DropSourceTempTable under
    ''' the same rule.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsSpecial, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)


        Dim colChanges As Changes
        Dim oError As Exception = Nothing

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try

            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scCommand As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                colChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)

            End Using

        Catch ex As Exception

            oError = ex

        Finally

            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

        End Try

        If oError IsNot Nothing Then Throw oError

        For Each tRecord In atRecords

            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False

        Next

        Return colChanges


    End Function

    ''' <summary>
    ''' Async mirror of BulkDelete, with the same drop rule and the same count of deleted rows.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsSpecial, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)

        Dim intChanges As Integer
        Dim oError As Exception = Nothing

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try

            Using dtSource As DataTable = CreateBulkDeleteTable()

                Dim drRow As DataRow

                For Each tRecord In atRecords

                    drRow = dtSource.NewRow

                    tRecord.SetRowDelete(drRow)

                    dtSource.Rows.Add(drRow)

                Next

                Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)

                    sbcCopy.DestinationTableName = "#Source"

                    For Each tColumn As DataColumn In dtSource.Columns

                        sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))

                    Next

                    Await sbcCopy.WriteToServerAsync(dtSource)

                End Using

            End Using

            Using scCommand As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                intChanges = Await scCommand.ExecuteNonQueryAsync

            End Using

        Catch ex As Exception

            oError = ex

        Finally

            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

        End Try

        If oError IsNot Nothing Then Throw oError

        Return intChanges


    End Function

    ''' <summary>
    ''' Same output handling as ProcessMerge, reading rows with ReadAsync and writing keys back by
    ''' source index.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsSpecial, scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drChanges As SqlClient.SqlDataReader = Await scMerge.ExecuteReaderAsync

            Try

                Dim intRowIndex As Integer
                Dim strAction As String

                Do While Await drChanges.ReadAsync

                    If Not drChanges.IsDBNull(2) Then

                        intRowIndex = drChanges(2)

                        atRecords(intRowIndex).SpecialID = drChanges(0)

                    End If

                    strAction = CType(drChanges(1), String).ToLower

                    Select Case strAction
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select

                Loop

            Finally

                drChanges.Close()

            End Try

        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    ''' <summary>
    ''' Async mirror of UploadMergeRecordsToTemp; array order again fixes each row's identity index.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsSpecial, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

        Using dtSource As DataTable = CreateBulkMergeTable()

            Dim drRow As DataRow

            For Each tRecord In atRecords

                drRow = dtSource.NewRow

                tRecord.SetRowMerge(drRow)

                dtSource.Rows.Add(drRow)

            Next

            Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)

                sbcCopy.DestinationTableName = "#Source"

                For Each tColumn As DataColumn In dtSource.Columns

                    sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))

                Next

                Await sbcCopy.WriteToServerAsync(dtSource)

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Must create the same columns as CreateMergeSourceTempTable, because the shared upload table
    ''' and the MERGE text assume that layout.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

        Dim strCommand As String

        strCommand = "CREATE TABLE [#Source] (" &
                     "[SpecialID] INT, " &
                     "[SpecialDescription] NVARCHAR(MAX), " &
                     "[SpecialStartDate] DATETIME, " &
                     "[SpecialEndDate] DATETIME, " &
                     "[SpecialActive] BIT, " &
                     "[SpecialAllLevels] BIT, " &
                     "[SpecialWebOnly] BIT, " &
                     "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                     "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"

        Using scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync

        End Using

    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

        Dim strCommand As String

        strCommand = "CREATE TABLE [#Source] (" &
                     "[SpecialID] INT)"

        Using scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync

        End Using

    End Function

    ''' <summary>
    ''' Awaitable form of DropSourceTempTable, with the same failure when #Source is absent.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

        Dim strCommand As String

        strCommand = "DROP TABLE [#Source]"

        Using scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync

        End Using

    End Function


    ''' <summary>
    ''' Async counterpart of LoadFromScalar; the raw Object is returned for the caller to convert.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlClient.SqlCommand) As Task(Of Object)

        Return Await scCommand.ExecuteScalarAsync

    End Function

    ''' <summary>
    ''' Async counterpart of LoadFromCommand: first row only, Nothing when there are no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlClient.SqlCommand) As Task(Of DbSmsSpecial)

        Dim tRecord As DbSmsSpecial = Nothing

        Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync

            Try

                If Await drReader.ReadAsync Then

                    tRecord = New DbSmsSpecial(drReader)

                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return tRecord

    End Function

    ''' <summary>
    ''' Async counterpart of LoadFromCommandList, one record per row in reader order.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlClient.SqlCommand) As Task(Of List(Of DbSmsSpecial))

        Dim lstRecords As New List(Of DbSmsSpecial)

        Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync

            Try

                Do While Await drReader.ReadAsync

                    lstRecords.Add(New DbSmsSpecial(drReader))

                Loop

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function


#End Region

End Class
