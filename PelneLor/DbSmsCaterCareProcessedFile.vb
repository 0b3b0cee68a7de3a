' Maps rows of the CaterCareProcessedFile table to objects and back, with single-row insert,
' update and delete plus bulk merge and bulk delete, each in a synchronous and an Async form.
' Readers fill objects either through a constructor that reads columns by fixed position or
' through precomputed Ordinals. Save chooses INSERT or UPDATE from the shared m_blnIsNew and
' m_blnIsDirty flags, which the property setters and the save paths maintain. Bulk paths create a
' #Source temp table on the caller's connection, bulk-copy the records into it, run one MERGE or
' joined DELETE against it and then drop it, so two bulk calls must not overlap on one connection.
' Merge output is mapped back by record index to write generated keys into the passed objects and
' to count inserts, updates and deletes.
Imports System.Data.SqlClient

''' <summary>
''' Raises PropertyChanged only when a setter receives a different value. It also tracks whether the
''' row exists yet (m_blnIsNew) and whether any persisted column has changed since the last load or
''' save (m_blnIsDirty).
''' </summary>
Public Class DbSmsCaterCareProcessedFile
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Constructors "


    ''' <summary>
    ''' A record built here is new, so the first Save inserts it. Its ProcessedFileID stays 0 until
    ''' a save writes back the value the database generated.
    ''' </summary>
    Public Sub New()

        m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Reads columns by fixed position 0 to 6, the order CreateSelect emits. It leaves m_blnIsNew
    ''' False, so Save updates a loaded record rather than inserting it. Only OrderID and IsCredit
    ''' are checked for DBNull, and they become empty nullables.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)

        ' The order of these fields must match SELECT field sequence
        m_intProcessedFileID = CInt(drReader.Item(0))
        m_intFileType = CInt(drReader.Item(1))
        m_intSupplier = CInt(drReader.Item(2))
        m_strIdentifier = CStr(drReader.Item(3))
        m_strDisposition = CStr(drReader.Item(4))
        m_intOrderID = If(drReader.IsDBNull(5), New Integer?(), CInt(drReader.Item(5)))
        m_blnIsCredit = If(drReader.IsDBNull(6), New Boolean?(), CBool(drReader.Item(6)))

    End Sub

    ''' <summary>
    ''' Resolves each column's position once per result set, so many rows can then be read through
    ''' the ordinal constructor without name lookups. A position of -1 means the column is absent.
    ''' </summary>
    Public NotInheritable Class Ordinals

        ' This class provides field ordianls to High-Performance Data Reader.
        '
        ' This will speed up the CreateFromReader function by accessing fields by their ordinal (number - fast),
        ' rather than their name (string - slow). 
        '
        ' The only limitation is that the field ordinals in the SELECT statement must match their ordinals
        ' expected by the constructor, however, this is the default behavior of SqlBuilder: when you explicitly
        ' specify the SELECT fields, SqlBuilder creates the constructor in a specific order determined by the 
        ' SelectFields array, and ignores the mapping table completely.

        ' Class Fields
        Public FieldProcessedFileID As Integer
        Public FieldFileType As Integer
        Public FieldSupplier As Integer
        Public FieldIdentifier As Integer
        Public FieldDisposition As Integer
        Public FieldOrderID As Integer
        Public FieldIsCredit As Integer

        ''' <summary>
        ''' Names are lowered before comparing, so column names match regardless of case. However,
        ''' strFieldPrefix is appended unchanged and must itself be lower case to match. For
        ''' example, the prefix "pf_" finds a column named pf_ProcessedFileID in a joined result.
        ''' When names repeat, IndexOf keeps the first.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

            ' Get all field names
            Dim astrFieldNames As New List(Of String)()
            For intOrdinal As Integer = 0 To drReader.FieldCount - 1
                astrFieldNames.Add(drReader.GetName(intOrdinal).ToLower())
            Next

            ' Assign field ordinals
            FieldProcessedFileID = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "processedfileid"))
            FieldFileType = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "filetype"))
            FieldSupplier = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "supplier"))
            FieldIdentifier = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "identifier"))
            FieldDisposition = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "disposition"))
            FieldOrderID = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "orderid"))
            FieldIsCredit = astrFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "iscredit"))

        End Sub

    End Class

    ''' <summary>
    ''' Fills only the fields whose ordinal was found, and a skipped field keeps its default of 0 or
    ''' Nothing. m_blnIsNew stays False here too. If such a record is later changed and saved, the
    ''' UPDATE writes every column, including the defaults of fields that were never read.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)

        ' Use field ordinals
        If oOrdinals.FieldProcessedFileID > -1 Then m_intProcessedFileID = CInt(drReader.Item(oOrdinals.FieldProcessedFileID))
        If oOrdinals.FieldFileType > -1 Then m_intFileType = CInt(drReader.Item(oOrdinals.FieldFileType))
        If oOrdinals.FieldSupplier > -1 Then m_intSupplier = CInt(drReader.Item(oOrdinals.FieldSupplier))
        If oOrdinals.FieldIdentifier > -1 Then m_strIdentifier = CStr(drReader.Item(oOrdinals.FieldIdentifier))
        If oOrdinals.FieldDisposition > -1 Then m_strDisposition = CStr(drReader.Item(oOrdinals.FieldDisposition))
        If oOrdinals.FieldOrderID > -1 Then m_intOrderID = If(drReader.IsDBNull(oOrdinals.FieldOrderID), New Integer?(), CInt(drReader.Item(oOrdinals.FieldOrderID)))
        If oOrdinals.FieldIsCredit > -1 Then m_blnIsCredit = If(drReader.IsDBNull(oOrdinals.FieldIsCredit), New Boolean?(), CBool(drReader.Item(oOrdinals.FieldIsCredit)))

    End Sub

#End Region

#Region " Field Lengths "

    ''' <summary>
    ''' CommandTimeout is measured in seconds, so every command built here may run for up to 30000
    ''' s, about 8.3 hours, before timing out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the bulk-merge column that carries m_blnIsDirty. The MERGE rewrites a matched row
    ''' only when this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT list and the fixed-position
    ''' constructor. Index i here, in FieldLengths and in FieldPrecisions always refers to the same
    ''' column.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = { _
        "[" & "ProcessedFileID" & "]", _
        "[" & "FileType" & "]", _
        "[" & "Supplier" & "]", _
        "[" & "Identifier" & "]", _
        "[" & "Disposition" & "]", _
        "[" & "OrderID" & "]", _
        "[" & "IsCredit" & "]" _
    }

    ''' <summary>
    ''' Maximum lengths by column position, with Nothing for columns that have no length. Only the
    ''' two string columns carry one: index 3 (Identifier) is 20 and index 4 (Disposition) is 200.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = { _
        Nothing, _
        Nothing, _
        Nothing, _
        20, _
        200, _
        Nothing, _
        Nothing _
    }

    ''' <summary>
    ''' Precision by column position; every entry is Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = { _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing _
    }

    ''' <summary>
    ''' Named copies of the Identifier and Disposition lengths, the same values held at indexes 3
    ''' and 4 of FieldLengths.
    ''' </summary>
    Public Shared ReadOnly FieldLength_Identifier As Integer = 20
    Public Shared ReadOnly FieldLength_Disposition As Integer = 200

#End Region

#Region " Fields "

    ''' <summary>
    ''' Key of the row. It is 0 for a record that has not been saved and is written back after an
    ''' insert or merge.
    ''' </summary>
    Private m_intProcessedFileID As Integer

    Private m_intFileType As Integer
    Private m_intSupplier As Integer
    Private m_strIdentifier As String
    Private m_strDisposition As String
    ''' <summary>
    ''' OrderID and IsCredit are nullable, and an empty value travels to and from the database as
    ''' DBNull.
    ''' </summary>
    Private m_intOrderID As Integer?
    Private m_blnIsCredit As Boolean?

    ''' <summary>
    ''' True only for records from the parameterless constructor, until a successful save. It makes
    ''' Save choose INSERT over UPDATE and stops Delete from running.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except ProcessedFileID's and cleared by a successful save. It decides
    ''' whether Save updates, and it becomes the __MODIFIED__ flag in bulk merges.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region " Properties "

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handlers run synchronously on the calling thread. This includes calls from inside the save
    ''' and merge code when a generated key is written back.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Changing the key does not set m_blnIsDirty, so assigning it alone makes Save do nothing for
    ''' a loaded record. After any later change, the UPDATE targets the row that has the new key.
    ''' </summary>
    Public Property ProcessedFileID() As Integer
        Get
            Return m_intProcessedFileID
        End Get
        Set(value As Integer)
            ' Object.Equals boxes both values, so an equal Integer raises no event. Every other
            ' setter follows the same rule.
            If Not Object.Equals(m_intProcessedFileID, value) Then
                m_intProcessedFileID = value
                RaisePropertyChanged("ProcessedFileID")
            End If
        End Set
    End Property


    Public Property FileType() As Integer
        Get
            Return m_intFileType
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intFileType, value) Then
                m_intFileType = value
                ' A real change marks the record dirty, so the next Save issues an UPDATE and a
                ' bulk merge flags it as modified.
                m_blnIsDirty = True
                RaisePropertyChanged("FileType")
            End If
        End Set
    End Property

    Public Property Supplier() As Integer
        Get
            Return m_intSupplier
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intSupplier, value) Then
                m_intSupplier = value
                m_blnIsDirty = True
                RaisePropertyChanged("Supplier")
            End If
        End Set
    End Property

    Public Property Identifier() As String
        Get
            Return m_strIdentifier
        End Get
        Set(value As String)
            ' Strings compare by exact content, so changing only the letter case still counts as a
            ' change and marks the record dirty.
            If Not Object.Equals(m_strIdentifier, value) Then
                m_strIdentifier = value
                m_blnIsDirty = True
                RaisePropertyChanged("Identifier")
            End If
        End Set
    End Property

    Public Property Disposition() As String
        Get
            Return m_strDisposition
        End Get
        Set(value As String)
            If Not Object.Equals(m_strDisposition, value) Then
                m_strDisposition = value
                m_blnIsDirty = True
                RaisePropertyChanged("Disposition")
            End If
        End Set
    End Property

    Public Property OrderID() As Integer?
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer?)
            ' Nothing and an empty Integer? box to the same null reference, so clearing an already
            ' empty OrderID raises no event and leaves the dirty flag alone.
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property IsCredit() As Boolean?
        Get
            Return m_blnIsCredit
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnIsCredit, value) Then
                m_blnIsCredit = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsCredit")
            End If
        End Set
    End Property

#End Region

#Region "Dynamic Select"

    ''' <summary>
    ''' Counts every row of the table with no filter through ExecuteScalar, and CInt converts the
    ''' COUNT(*) value that comes back.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateCount(Nothing, Nothing, scConnection, stTransaction)

            Return CInt(DbSmsCaterCareProcessedFile.LoadFromScalar(scCommand))

        End Using

    End Function

    ''' <summary>
    ''' Reads every row into records that are neither new nor dirty. No ORDER BY is given, so the
    ''' order is whatever the server returns.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCaterCareProcessedFile)

        Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return DbSmsCaterCareProcessedFile.LoadFromCommandList(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Filters on the key through a parameter rather than by concatenating the value. Returns
    ''' Nothing when no row has that ID; if several match, only the first is read.
    ''' </summary>
    Public Shared Function LoadByID(intProcessedFileID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCaterCareProcessedFile

        Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateSelect({"[" & "ProcessedFileID" & "] = @ProcessedFileID"}, {DbSmsCaterCareProcessedFile.CreateParam("@ProcessedFileID", SqlDbType.Int, intProcessedFileID)}, Nothing, scConnection, stTransaction)

            Return DbSmsCaterCareProcessedFile.LoadFromCommand(scCommand)

        End Using

    End Function
#End Region

#Region " Insert / Update / Delete "

    ''' <summary>
    ''' Inserts a new record, updates a dirty existing one, and does nothing when the record is
    ''' neither. The flags are cleared only after the command has run, so a failure leaves the
    ''' record to be retried.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        If m_blnIsNew Then

            ' The INSERT hands back the generated key as a one-row result, which is read here.
            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateInsert(scConnection, stTransaction)

                Me.SetParamsInsert(scCommand)

                Using drReader As SqlDataReader = scCommand.ExecuteReader()

                    Try

                        If drReader.Read() Then

                            ' Assigning through the property raises PropertyChanged for the new
                            ' key. If no row came back, the ID stays 0, yet the flags below are
                            ' still cleared.
                            Me.ProcessedFileID = CInt(drReader.Item(0))

                        End If

                    Finally

                        drReader.Close()

                    End Try

                End Using

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        ElseIf m_blnIsDirty Then

            ' Every column is written, not only the changed ones, and the row is matched by the
            ' record's current ProcessedFileID. If no row has that ID, the statement affects
            ' nothing and raises no error.
            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateUpdate(scConnection, stTransaction)

                Me.SetParamsUpdate(scCommand)

                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Deletes the row by key unless the record was never saved. The flags are left unchanged, so a
    ''' later Save on an unchanged record does nothing, and on a dirty record it issues an UPDATE
    ''' that matches no row.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        If Not m_blnIsNew Then

            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateDelete(scConnection, stTransaction)

                Me.SetParamsDelete(scCommand)

                scCommand.ExecuteNonQuery()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Sends only new or dirty records to one MERGE that may insert and update but never delete, so
    ''' unchanged records are skipped entirely. For example, of 5 records with 1 new and 2 dirty, 3
    ''' are uploaded and the result is Inserted 1, Updated 2, Total 3.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsCaterCareProcessedFile), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        ' Create List of objects that need processing
        Dim lnkRecords As New LinkedList(Of DbSmsCaterCareProcessedFile)

        For Each oRecord As DbSmsCaterCareProcessedFile In lstRecords
            ' A shared member may read the private flags of any instance of the class, which lets
            ' this filter run without public accessors.
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lnkRecords.AddLast(oRecord)
            End If
        Next

        ' Perform Bulk Merge
        Return BulkMerge(lnkRecords.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Uploads every record and runs a MERGE with delete enabled and no partition fields. Any table
    ''' row whose ProcessedFileID is not among the records is therefore deleted, and passing an
    ''' empty list deletes every row. Unchanged records are uploaded too but are rewritten only when
    ''' dirty.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsCaterCareProcessedFile), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        ' Perform Bulk Merge
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Deletes rows whose ProcessedFileID equals that of any passed record and returns the count
    ''' the server reports. The records' own flags are not changed.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsCaterCareProcessedFile), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        ' Perform Bulk Merge
        Return DbSmsCaterCareProcessedFile.BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Runs the temp-table sequence in order: create, upload, merge, drop. The create runs before
    ''' Try, so if it fails nothing is dropped and its exception passes straight out. Records are
    ''' marked saved only after both the merge and the drop succeed.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords As DbSmsCaterCareProcessedFile(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        Dim oException As Exception = Nothing
        Dim oChanges As Changes

        ' Create source table
        DbSmsCaterCareProcessedFile.CreateMergeSourceTempTable(scConnection, stTransaction)

        Try

            ' Upload records to source table
            DbSmsCaterCareProcessedFile.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Begin merge
            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                ' Execute merge
                oChanges = DbSmsCaterCareProcessedFile.ProcessMerge(atRecords, scCommand, scConnection, stTransaction)

            End Using

        Catch exException As Exception
            ' Holding the exception lets the Finally block decide whether to drop the temp table
            ' before the error is rethrown.
            oException = exException
        Finally
            ' Drop source table
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCaterCareProcessedFile.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If

        ' Every uploaded record is marked as existing and clean, including unchanged ones passed
        ' to Sync.
        For Each oRecord As DbSmsCaterCareProcessedFile In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges

    End Function

    ''' <summary>
    ''' Follows the same create, upload, run, drop sequence as BulkMerge, but #Source holds only
    ''' keys and the statement is a DELETE joined to it.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbSmsCaterCareProcessedFile(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

        Dim oException As Exception = Nothing
        Dim intRecordsAffected As Integer

        ' Create source table
        DbSmsCaterCareProcessedFile.CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try

            ' Upload records to source table
            Using oTable As DataTable = DbSmsCaterCareProcessedFile.CreateBulkDeleteTable()

                Dim oRow As DataRow

                For Each oRecord As DbSmsCaterCareProcessedFile In atRecords

                    oRow = oTable.NewRow()
                    oRecord.SetRowDelete(oRow)
                    oTable.Rows.Add(oRow)

                Next

                ' Passing the transaction enlists the bulk copy in it, so the uploaded keys are
                ' visible to the DELETE that follows on the same connection.
                Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    oBulkCopy.DestinationTableName = "#Source"

                    ' Each DataTable column is mapped by name to the #Source column of the same
                    ' name.
                    For Each oColumn As DataColumn In oTable.Columns
                        oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next

                    oBulkCopy.WriteToServer(oTable)

                End Using

            End Using

            ' Begin delete
            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateBulkDelete(scConnection, stTransaction)

                ' Each deleted table row is counted once. Keys that match no row add nothing, and
                ' a key passed twice still deletes only one row.
                intRecordsAffected = scCommand.ExecuteNonQuery()

            End Using

        Catch exException As Exception
            oException = exException
        Finally
            ' Drop source table
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCaterCareProcessedFile.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return intRecordsAffected

    End Function

    ''' <summary>
    ''' Reads the MERGE output rows, each holding the affected key, the action name and the source
    ''' record index, and writes keys back into the array by that index. For example, if
    ''' atRecords(2) was new and received key 57, the row (57, INSERT, 2) sets
    ''' atRecords(2).ProcessedFileID to 57 and adds one to the insert count.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords As DbSmsCaterCareProcessedFile(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        Dim intCountInserted As Integer
        Dim intCountUpdated As Integer
        Dim intCountDeleted As Integer
        Dim intRecordIndex As Integer

        Using drRecords As SqlDataReader = scMerge.ExecuteReader()

            Try

                While drRecords.Read()

                    ' A deleted row has no source row, so its record index is NULL and no record
                    ' is touched; it is only counted.
                    If Not drRecords.IsDBNull(2) Then
                        intRecordIndex = CInt(drRecords(2))
                        ' The index is valid because #Source numbers its rows from 0 in upload
                        ' order, which is the array's order. For an update the key is the record's
                        ' own, so the setter sees an equal value and raises no event.
                        atRecords(intRecordIndex).ProcessedFileID = CInt(drRecords(0))
                    End If

                    ' $action yields the words INSERT, UPDATE or DELETE in upper case, and
                    ' lowering them lets these lower-case cases match.
                    Select Case CStr(drRecords(1)).ToLower()

                        Case "insert"
                            intCountInserted += 1
                        Case "update"
                            intCountUpdated += 1
                        Case "delete"
                            intCountDeleted += 1

                    End Select

                End While

            Finally

                drRecords.Close()

            End Try

        End Using

        Return New Changes(intCountInserted, intCountUpdated, intCountDeleted)

    End Function

    ''' <summary>
    ''' Converts each record into a row of the merge DataTable in array order, then bulk-copies the
    ''' whole table into #Source in one call.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsCaterCareProcessedFile(), scConnection As SqlConnection, stTransaction As SqlTransaction)

        Dim oRow As DataRow

        Using oTable As DataTable = DbSmsCaterCareProcessedFile.CreateBulkMergeTable()

            For Each oRecord As DbSmsCaterCareProcessedFile In atRecords

                oRow = oTable.NewRow()
                oRecord.SetRowMerge(oRow)
                oTable.Rows.Add(oRow)

            Next

            Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                oBulkCopy.DestinationTableName = "#Source"

                ' Name mappings are needed because #Source has the server-filled __RecordIndex__
                ' column between IsCredit and __MODIFIED__. Copying by position would line the
                ' modified flag up with __RecordIndex__ and leave the NOT NULL __MODIFIED__ column
                ' without a value. Leaving __RecordIndex__ unmapped lets the server number the
                ' rows.
                For Each oColumn As DataColumn In oTable.Columns
                    oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next

                oBulkCopy.WriteToServer(oTable)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' The string columns are NVARCHAR(MAX), so the upload itself never truncates them.
    ''' __RecordIndex__ numbers rows 0, 1, 2 in insert order, and __MODIFIED__ must be supplied for
    ''' every row. The statement fails if a #Source table already exists on this connection.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Dim strSQL As String = "CREATE TABLE [#Source] ([ProcessedFileID] INT, [FileType] INT, [Supplier] INT, [Identifier] NVARCHAR(MAX), [Disposition] NVARCHAR(MAX), [OrderID] INT, [IsCredit] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

            scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            scCommand.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' Holds only the keys that BulkDelete joins against.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Dim strSQL As String = "CREATE TABLE [#Source] ([ProcessedFileID] INT)"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

            scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            scCommand.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' Called from the Finally blocks of the bulk paths. It fails if #Source does not exist on the
    ''' connection.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Dim strSQL As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

            scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            scCommand.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' Column order here is the index order that SetRowMerge writes, 0 to 7, with the modified flag
    ''' last. The key column is included so that existing records can be matched.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable

        Dim oTable As New DataTable("CaterCareProcessedFile")

        With oTable.Columns
            .Add("ProcessedFileID", GetType(Int32))
            .Add("FileType", GetType(Int32))
            .Add("Supplier", GetType(Int32))
            .Add("Identifier", GetType(String))
            .Add("Disposition", GetType(String))
            .Add("OrderID", GetType(Int32))
            .Add("IsCredit", GetType(Boolean))
            .Add(DbSmsCaterCareProcessedFile.BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With

        Return oTable

    End Function

    ''' <summary>
    ''' The single key column is what SetRowDelete fills at index 0.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable

        Dim oTable As New DataTable("CaterCareProcessedFile")

        With oTable.Columns
            .Add("ProcessedFileID", GetType(Int32))
        End With

        Return oTable

    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the result has no rows.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

        Return scCommand.ExecuteScalar()

    End Function

    ''' <summary>
    ''' Reads at most one row, and any further rows are discarded when the reader closes. Because
    ''' the fixed-position constructor is used, the command must select the columns in
    ''' CreateSelect's order.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCaterCareProcessedFile

        Dim oRecord As DbSmsCaterCareProcessedFile = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                If drReader.Read() Then

                    oRecord = New DbSmsCaterCareProcessedFile(drReader)

                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return oRecord

    End Function

    ''' <summary>
    ''' Builds one record per row with the fixed-position constructor. An empty result gives an
    ''' empty list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCaterCareProcessedFile)

        Dim lstRecords As New List(Of DbSmsCaterCareProcessedFile)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                While drReader.Read()

                    lstRecords.Add(New DbSmsCaterCareProcessedFile(drReader))

                End While

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function

    ''' <summary>
    ''' Replaces the non-Unicode character types with their Unicode counterparts, so VarChar becomes
    ''' NVarChar, and passes every other type through unchanged. objValue is stored exactly as
    ''' given.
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

        Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine & "FROM [CaterCareProcessedFile]"
        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Return DbSmsCaterCareProcessedFile.CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' A negative intLimit selects all rows, while 0 or more adds TOP (n), so TOP (0) returns no
    ''' rows. The column list is fixed in the order the fixed-position constructor reads.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String

        If intLimit < 0 Then

            strSQL = "SELECT "

        Else

            strSQL = "SELECT TOP (" & intLimit & ") "

        End If

        strSQL &= "[" & "ProcessedFileID" & "], [" & "FileType" & "], [" & "Supplier" & "], [" & "Identifier" & "], [" & "Disposition" & "], [" & "OrderID" & "], [" & "IsCredit" & "]" & vbNewLine & "FROM [CaterCareProcessedFile]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            ' Sort entries are raw expressions joined by commas, for example {"[Supplier]",
            ' "[OrderID] DESC"}.
            strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function
    ''' <summary>
    ''' The key is left out of the column list for the database to supply and is read back with
    ''' OUTPUT. Parameters are added in the order SetParamsInsert fills them by index 0 to 5, so
    ''' reordering one side requires reordering the other.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' OUTPUT goes into a table variable followed by a SELECT. SQL Server rejects OUTPUT
        ' without INTO on a table with enabled triggers but accepts this form.
        Dim strSQL As String = "DECLARE @Output TABLE([" & "ProcessedFileID" & "] INT);" & vbNewLine & "INSERT INTO [CaterCareProcessedFile] ([" & "FileType" & "], [" & "Supplier" & "], [" & "Identifier" & "], [" & "Disposition" & "], [" & "OrderID" & "], [" & "IsCredit" & "])" & vbNewLine & "OUTPUT INSERTED.[" & "ProcessedFileID" & "] INTO @Output" & vbNewLine & "VALUES (@FileType, @Supplier, @Identifier, @Disposition, @OrderID, @IsCredit);" & vbNewLine & "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

        With scCommand
            .CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            .Parameters.Add("@FileType", SqlDbType.Int)
            .Parameters.Add("@Supplier", SqlDbType.Int)
            .Parameters.Add("@Identifier", SqlDbType.NVarChar)
            .Parameters.Add("@Disposition", SqlDbType.NVarChar)
            .Parameters.Add("@OrderID", SqlDbType.Int)
            .Parameters.Add("@IsCredit", SqlDbType.Bit)
        End With

        Return scCommand

    End Function

    ''' <summary>
    ''' Parameter 0 is the key used in WHERE, and parameters 1 to 6 are the columns; SetParamsUpdate
    ''' fills them by these same indexes.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "UPDATE [CaterCareProcessedFile]" & vbNewLine & "SET [" & "FileType" & "] = @FileType, [" & "Supplier" & "] = @Supplier, [" & "Identifier" & "] = @Identifier, [" & "Disposition" & "] = @Disposition, [" & "OrderID" & "] = @OrderID, [" & "IsCredit" & "] = @IsCredit" & vbNewLine & "WHERE ([" & "ProcessedFileID" & "] = @ProcessedFileID)"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

        With scCommand
            .CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            .Parameters.Add("@ProcessedFileID", SqlDbType.Int)
            .Parameters.Add("@FileType", SqlDbType.Int)
            .Parameters.Add("@Supplier", SqlDbType.Int)
            .Parameters.Add("@Identifier", SqlDbType.NVarChar)
            .Parameters.Add("@Disposition", SqlDbType.NVarChar)
            .Parameters.Add("@OrderID", SqlDbType.Int)
            .Parameters.Add("@IsCredit", SqlDbType.Bit)
        End With

        Return scCommand

    End Function

    ''' <summary>
    ''' The single key parameter is filled by SetParamsDelete at index 0.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "DELETE FROM [CaterCareProcessedFile]" & vbNewLine & "WHERE [" & "ProcessedFileID" & "] = @ProcessedFileID"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

        With scCommand
            .CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            .Parameters.Add("@ProcessedFileID", SqlDbType.Int)
        End With

        Return scCommand

    End Function

    ''' <summary>
    ''' Builds one MERGE of #Source into the table, adding a WHEN branch for each enabled action.
    ''' Every affected key, action and source index is collected in a table variable that the final
    ''' SELECT returns.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "DECLARE @Output TABLE([ProcessedFileID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
                               "MERGE INTO [CaterCareProcessedFile] AS d" & vbNewLine & _
                               "USING [#Source] AS s" & vbNewLine & _
                               "ON (((d.[" & "ProcessedFileID" & "] IS NOT NULL AND s.[" & "ProcessedFileID" & "] IS NOT NULL AND d.[" & "ProcessedFileID" & "] = s.[" & "ProcessedFileID" & "]) OR (d.[" & "ProcessedFileID" & "] IS NULL AND s.[" & "ProcessedFileID" & "] IS NULL)))" & vbNewLine
        ' Rows match on equal keys, or when both keys are NULL. A new record's key in #Source is 0
        ' rather than NULL, so it is inserted unless the table already holds a row with key 0.
        ' Partition fields add an equality condition for each column the caller names.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & DbSmsCaterCareProcessedFile.EscapeSqlName(strField) & " = s." & DbSmsCaterCareProcessedFile.EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If

        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([" & "FileType" & "], [" & "Supplier" & "], [" & "Identifier" & "], [" & "Disposition" & "], [" & "OrderID" & "], [" & "IsCredit" & "])" & vbNewLine
            strSQL &= "    VALUES (s.[" & "FileType" & "], s.[" & "Supplier" & "], s.[" & "Identifier" & "], s.[" & "Disposition" & "], s.[" & "OrderID" & "], s.[" & "IsCredit" & "])" & vbNewLine
        End If

        If blnDelete Then
            ' With partition fields, deletion is limited to target rows whose partition columns
            ' equal parameters named @ followed by the field name, and the caller must add those
            ' parameters to the command.
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & DbSmsCaterCareProcessedFile.EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                ' Without partition fields, every table row absent from #Source is deleted.
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSQL &= "    THEN DELETE" & vbNewLine
        End If

        If blnUpdate Then
            ' Only matched rows flagged as modified are rewritten. The other matches produce no
            ' output row and are not counted.
            strSQL &= "WHEN MATCHED AND " & DbSmsCaterCareProcessedFile.EscapeSqlName(DbSmsCaterCareProcessedFile.BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL &= "    THEN UPDATE SET d.[" & "FileType" & "] = s.[" & "FileType" & "], d.[" & "Supplier" & "] = s.[" & "Supplier" & "], d.[" & "Identifier" & "] = s.[" & "Identifier" & "], d.[" & "Disposition" & "] = s.[" & "Disposition" & "], d.[" & "OrderID" & "] = s.[" & "OrderID" & "], d.[" & "IsCredit" & "] = s.[" & "IsCredit" & "]" & vbNewLine
        End If

        ' INSERTED gives the new or updated key and is NULL for a deleted row, whose source index
        ' is NULL too because no source row exists.
        strSQL &= "OUTPUT INSERTED.[" & "ProcessedFileID" & "], $action, s.[" & "__RecordIndex__" & "] INTO @Output;" & vbNewLine
        strSQL &= "SELECT * FROM @Output"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Deletes table rows whose key appears in #Source. The NULL branch applies only to NULL keys,
    ''' which SetRowDelete never writes.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "DELETE d" & vbNewLine & _
                               "FROM [CaterCareProcessedFile] d" & vbNewLine & _
                               "INNER JOIN [#Source] s ON (((d.[" & "ProcessedFileID" & "] IS NOT NULL AND s.[" & "ProcessedFileID" & "] IS NOT NULL AND d.[" & "ProcessedFileID" & "] = s.[" & "ProcessedFileID" & "]) OR (d.[" & "ProcessedFileID" & "] IS NULL AND s.[" & "ProcessedFileID" & "] IS NULL)))"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String

        Return "[" & strName.Replace("]", "]]") & "]"

    End Function

#End Region

#Region " Parameters and Row Sets "

    ''' <summary>
    ''' Indexes follow CreateInsert's parameter order. Empty nullables become DBNull so the column
    ''' is written as NULL.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intFileType
        scCommand.Parameters(1).Value = m_intSupplier
        scCommand.Parameters(2).Value = m_strIdentifier
        scCommand.Parameters(3).Value = m_strDisposition
        scCommand.Parameters(4).Value = If(m_intOrderID.HasValue, CObj(m_intOrderID.Value), DBNull.Value)
        scCommand.Parameters(5).Value = If(m_blnIsCredit.HasValue, CObj(m_blnIsCredit.Value), DBNull.Value)
    End Sub
    ''' <summary>
    ''' Index 0 is the WHERE key, and the remaining indexes follow CreateUpdate's column order.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intProcessedFileID
        scCommand.Parameters(1).Value = m_intFileType
        scCommand.Parameters(2).Value = m_intSupplier
        scCommand.Parameters(3).Value = m_strIdentifier
        scCommand.Parameters(4).Value = m_strDisposition
        scCommand.Parameters(5).Value = If(m_intOrderID.HasValue, CObj(m_intOrderID.Value), DBNull.Value)
        scCommand.Parameters(6).Value = If(m_blnIsCredit.HasValue, CObj(m_blnIsCredit.Value), DBNull.Value)
    End Sub
    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intProcessedFileID
    End Sub

    ''' <summary>
    ''' Indexes follow CreateBulkMergeTable's columns. The key is always written, so a new record is
    ''' uploaded with 0, and index 7 carries m_blnIsDirty as the modified flag.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)

        drRow(0) = m_intProcessedFileID

        drRow(1) = m_intFileType
        drRow(2) = m_intSupplier
        drRow(3) = m_strIdentifier
        drRow(4) = m_strDisposition
        drRow(5) = If(m_intOrderID.HasValue, CObj(m_intOrderID.Value), DBNull.Value)
        drRow(6) = If(m_blnIsCredit.HasValue, CObj(m_blnIsCredit.Value), DBNull.Value)
        drRow(7) = m_blnIsDirty

    End Sub

    ''' <summary>
    ''' Writes only the key, into the delete table's single column.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)

        drRow(0) = m_intProcessedFileID

    End Sub

#End Region

#Region " Changes "

    ''' <summary>
    ''' Counts of MERGE output rows by action, where Total is their sum; for example, 2 inserted, 1
    ''' updated and 0 deleted give Total 3.
    ''' </summary>
    Public Structure Changes

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)

            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted

        End Sub

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

    End Structure
#End Region

#Region "Async Dynamic Select"

    ''' <summary>
    ''' Same query as GetCount, with the scalar awaited.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

            Return CInt(Await LoadFromScalarAsync(scCommand))

        End Using

    End Function

    ''' <summary>
    ''' Same unfiltered, unordered select as LoadAll, with the reads awaited.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCaterCareProcessedFile))

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandListAsync(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Same keyed, parameterised lookup as LoadByID, returning Nothing when no row matches.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intProcessedFileID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCaterCareProcessedFile)

        Using scCommand As SqlCommand = CreateSelect({"[ProcessedFileID] = @ProcessedFileID"}, {CreateParam("@ProcessedFileID", SqlDbType.Int, intProcessedFileID)}, Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandAsync(scCommand)

        End Using

    End Function

#End Region

#Region " Async Insert / Update / Delete "

    ''' <summary>
    ''' Mirrors Save step for step with awaited calls. The same flags decide between INSERT, UPDATE
    ''' and doing nothing.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

        If m_blnIsNew Then

            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                Me.SetParamsInsert(scCommand)

                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

                    Try

                        If Await drReader.ReadAsync() Then

                            Me.ProcessedFileID = CInt(drReader.Item(0))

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

                Me.SetParamsUpdate(scCommand)

                Await scCommand.ExecuteNonQueryAsync()

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Function

    ''' <summary>
    ''' Awaited form of Delete, likewise skipped for unsaved records and leaving the flags
    ''' unchanged.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

        If Not m_blnIsNew Then

            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

                Me.SetParamsDelete(scCommand)

                Await scCommand.ExecuteNonQueryAsync()

            End Using

        End If

    End Function

    ''' <summary>
    ''' Uses the same filter as the synchronous Save, so only new or dirty records reach the merge.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCaterCareProcessedFile), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        ' Create List of objects that need processing
        Dim lnkRecords As New LinkedList(Of DbSmsCaterCareProcessedFile)

        For Each oRecord As DbSmsCaterCareProcessedFile In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lnkRecords.AddLast(oRecord)
            End If
        Next

        ' Perform Bulk Merge
        Return Await BulkMergeAsync(lnkRecords.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Like Sync, this deletes every table row whose key is not in the list, including all rows
    ''' when the list is empty.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCaterCareProcessedFile), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        ' Perform Bulk Merge
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCaterCareProcessedFile), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        ' Perform Bulk Merge
        Return Await DbSmsCaterCareProcessedFile.BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

    End Function


    ''' <summary>
    ''' Follows BulkMerge's create, upload, merge, drop order, with the create, upload and merge
    ''' steps awaited.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsCaterCareProcessedFile(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim oException As Exception = Nothing
        Dim oChanges As Changes

        ' Create source table
        Await DbSmsCaterCareProcessedFile.CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try

            ' Upload records to source table
            Await DbSmsCaterCareProcessedFile.UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            ' Begin merge
            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                ' Execute merge
                oChanges = Await DbSmsCaterCareProcessedFile.ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)

            End Using

        Catch exException As Exception
            oException = exException
        Finally
            ' Drop source table
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCaterCareProcessedFile.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If

        For Each oRecord As DbSmsCaterCareProcessedFile In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges

    End Function

    ''' <summary>
    ''' Awaited form of BulkDelete, with the same order of steps and the same rule for dropping
    ''' #Source.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords As DbSmsCaterCareProcessedFile(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

        Dim oException As Exception = Nothing
        Dim intRecordsAffected As Integer

        ' Create source table
        Await DbSmsCaterCareProcessedFile.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try

            ' Upload records to source table
            Using oTable As DataTable = DbSmsCaterCareProcessedFile.CreateBulkDeleteTable()

                Dim oRow As DataRow

                For Each oRecord As DbSmsCaterCareProcessedFile In atRecords

                    oRow = oTable.NewRow()
                    oRecord.SetRowDelete(oRow)
                    oTable.Rows.Add(oRow)

                Next

                Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    oBulkCopy.DestinationTableName = "#Source"

                    For Each oColumn As DataColumn In oTable.Columns
                        oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next

                    Await oBulkCopy.WriteToServerAsync(oTable)

                End Using

            End Using

            ' Begin delete
            Using scCommand As SqlCommand = DbSmsCaterCareProcessedFile.CreateBulkDelete(scConnection, stTransaction)

                intRecordsAffected = Await scCommand.ExecuteNonQueryAsync()

            End Using

        Catch exException As Exception
            oException = exException
        Finally
            ' Drop source table
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCaterCareProcessedFile.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return intRecordsAffected

    End Function


    ''' <summary>
    ''' Maps output rows to records and counts them exactly as ProcessMerge does, but reads the rows
    ''' asynchronously.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsCaterCareProcessedFile(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intCountInserted As Integer
        Dim intCountUpdated As Integer
        Dim intCountDeleted As Integer
        Dim intRecordIndex As Integer

        Using drRecords As SqlDataReader = Await scMerge.ExecuteReaderAsync()

            Try

                While Await drRecords.ReadAsync()

                    If Not drRecords.IsDBNull(2) Then
                        intRecordIndex = CInt(drRecords(2))
                        atRecords(intRecordIndex).ProcessedFileID = CInt(drRecords(0))
                    End If

                    Select Case CStr(drRecords(1)).ToLower()

                        Case "insert"
                            intCountInserted += 1

                        Case "update"
                            intCountUpdated += 1

                        Case "delete"
                            intCountDeleted += 1

                    End Select

                End While

            Finally

                drRecords.Close()

            End Try

        End Using

        Return New Changes(intCountInserted, intCountUpdated, intCountDeleted)

    End Function

    ''' <summary>
    ''' Builds the same DataTable in array order as UploadMergeRecordsToTemp and awaits the bulk
    ''' copy.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsCaterCareProcessedFile(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Dim oRow As DataRow

        Using oTable As DataTable = DbSmsCaterCareProcessedFile.CreateBulkMergeTable()

            For Each oRecord As DbSmsCaterCareProcessedFile In atRecords

                oRow = oTable.NewRow()
                oRecord.SetRowMerge(oRow)
                oTable.Rows.Add(oRow)

            Next

            Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                oBulkCopy.DestinationTableName = "#Source"

                ' Name mappings again keep __RecordIndex__ unmapped so the server numbers the rows
                ' in upload order.
                For Each oColumn As DataColumn In oTable.Columns
                    oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next

                Await oBulkCopy.WriteToServerAsync(oTable)

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Creates the same #Source layout as CreateMergeSourceTempTable and fails the same way if the
    ''' table already exists.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Dim strSQL As String = "CREATE TABLE [#Source] ([ProcessedFileID] INT, [FileType] INT, [Supplier] INT, [Identifier] NVARCHAR(MAX), [Disposition] NVARCHAR(MAX), [OrderID] INT, [IsCredit] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

            scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    ''' <summary>
    ''' Creates the key-only #Source used by BulkDeleteAsync.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Dim strSQL As String = "CREATE TABLE [#Source] ([ProcessedFileID] INT)"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

            scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    ''' <summary>
    ''' Awaited form of DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Dim strSQL As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

            scCommand.CommandTimeout = DbSmsCaterCareProcessedFile.SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function


    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the result is empty.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)

        Return Await scCommand.ExecuteScalarAsync()

    End Function

    ''' <summary>
    ''' Reads at most one row with the fixed-position constructor, so the column order must match
    ''' CreateSelect.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCaterCareProcessedFile)

        Dim oRecord As DbSmsCaterCareProcessedFile = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                If Await drReader.ReadAsync() Then

                    oRecord = New DbSmsCaterCareProcessedFile(drReader)

                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return oRecord

    End Function

    ''' <summary>
    ''' Returns an empty list rather than Nothing when the query yields no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCaterCareProcessedFile))

        Dim lstRecords As New List(Of DbSmsCaterCareProcessedFile)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                While Await drReader.ReadAsync()

                    lstRecords.Add(New DbSmsCaterCareProcessedFile(drReader))

                End While

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function

#End Region


End Class
