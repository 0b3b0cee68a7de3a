Imports System.ComponentModel
Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders
Partial Public Class DbSmsPackSize
    Implements INotifyPropertyChanged

    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Column in both the DataTable and #Source that carries each record's dirty flag; matched rows
    ''' are updated only where it is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    '
    ' Entity property information
    '

    Public Shared ReadOnly EscapedSelectFields As String() = New String() {
        "[PackSizeID]", 
        "[PackSizeDescription]", 
        "[PackSizeEnabled]"
    }

    ''' <summary>
    ''' Indexed like EscapedSelectFields, with Nothing for columns that have no length. The value 20
    ''' matches the NVARCHAR(20) description column.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Nullable(Of Integer)() = New Nullable(Of Integer)() {
        Nothing,
        20,
        Nothing
    }

    Public Shared ReadOnly FieldPrecisions As Nullable(Of Integer)() = New Nullable(Of Integer)() {
        Nothing,
        Nothing,
        Nothing
    }

    Public Shared ReadOnly FieldLength_PackSizeDescription As Integer = 20

    '
    ' Entity field values
    '

    ' [PackSizeID] INT
    Private m_intPackSizeID As Integer

    ' [PackSizeDescription] NVARCHAR(20)
    Private m_strPackSizeDescription As String

    ' [PackSizeEnabled] BIT
    Private m_blnPackSizeEnabled As Boolean

    ' Field information indexes
    Public NotInheritable Class Ordinals

        Public FieldPackSizeID As Integer
        Public FieldPackSizeDescription As Integer
        Public FieldPackSizeEnabled As Integer

        ''' <summary>
        ''' Column names are lower-cased before the lookup, so strFieldPrefix only matches if it is
        ''' given in lower case. When a name appears twice, the first column wins.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

            ' Prepare the field name lookup
            Dim lstFields As New List(Of String)
            For iField As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(iField).ToLower())
            Next

            ' Locate the index of all the fields
            FieldPackSizeID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "packsizeid"))
            FieldPackSizeDescription = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "packsizedescription"))
            FieldPackSizeEnabled = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "packsizeenabled"))

        End Sub

    End Class

    ' Bulk operation results
    Public Structure Changes

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is the sum of the three counts. For example, 2 inserted, 1 updated and 0 deleted
        ''' give a Total of 3.
        ''' </summary>
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)

            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted

        End Sub

    End Structure

    '
    ' Entity properties
    '

    Public Property PackSizeID As Integer
        Get
            Return m_intPackSizeID
        End Get
        Set(value As Integer)
            ' Unlike the other setters, this one leaves m_blnIsDirty alone. Assigning the
            ' generated identifier after an insert or merge therefore does not mark the record as
            ' modified.
            If Not Object.Equals(m_intPackSizeID, value) Then
                m_intPackSizeID = value
                RaisePropertyChanged("PackSizeID")
            End If
        End Set
    End Property

    Public Property PackSizeDescription As String
        Get
            Return m_strPackSizeDescription
        End Get
        Set(value As String)
            If Not Object.Equals(m_strPackSizeDescription, value) Then
                m_strPackSizeDescription = value

                ' Mark record as modified
                m_blnIsDirty = True

                RaisePropertyChanged("PackSizeDescription")
            End If
        End Set
    End Property

    Public Property PackSizeEnabled As Boolean
        Get
            Return m_blnPackSizeEnabled
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnPackSizeEnabled, value) Then
                m_blnPackSizeEnabled = value

                ' Mark record as modified
                m_blnIsDirty = True

                RaisePropertyChanged("PackSizeEnabled")
            End If
        End Set
    End Property

    '
    ' Entity state
    '

    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    '
    ' Entity events
    '

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    '
    ' Entity constructors
    '

    Public Sub New()
        ' Provided for explicit empty initialization by external code

        m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Positions 0 to 2 must match the column order built in CreateSelect. Records built here are
    ''' neither new nor dirty, so Save sends nothing until a property changes.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Assume that all the fields are present and in the expected order.
        ' This should be the case when SELECT * queries are used to load
        ' the records.
        ' Entity implementations using JOINS may require a custom constructor
        ' that explicitly loads each property from the data reader using ordinal
        ' references with alias prefixes.

        m_intPackSizeID = drReader.Item(0)
        m_strPackSizeDescription = drReader.Item(1)
        m_blnPackSizeEnabled = drReader.Item(2)

    End Sub

    ''' <summary>
    ''' A field the reader lacks has ordinal -1 and keeps its default value.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As DbSmsPackSize.Ordinals)

        If oOrdinals.FieldPackSizeID > -1 Then
            m_intPackSizeID = drReader.Item(oOrdinals.FieldPackSizeID)
        End If

        If oOrdinals.FieldPackSizeDescription > -1 Then
            m_strPackSizeDescription = drReader.Item(oOrdinals.FieldPackSizeDescription)
        End If

        If oOrdinals.FieldPackSizeEnabled > -1 Then
            m_blnPackSizeEnabled = drReader.Item(oOrdinals.FieldPackSizeEnabled)
        End If

    End Sub

    '
    ' Entity events
    '

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        ' This method is called anytime the value of any of the object's properties
        ' have been modified. The entity data-binding does the rest.

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))

    End Sub

    '
    ' Entity SQL operations
    '

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' Set parameter values for insert command

        scCommand.Parameters(0).Value = m_strPackSizeDescription
        ' Parameter positions follow the order in which CreateInsert adds them.
        scCommand.Parameters(1).Value = m_blnPackSizeEnabled

    End Sub

    ''' <summary>
    ''' Parameter positions follow CreateUpdate, with the identifier first.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' Set parameter values for update command

        scCommand.Parameters(0).Value = m_intPackSizeID
        scCommand.Parameters(1).Value = m_strPackSizeDescription
        scCommand.Parameters(2).Value = m_blnPackSizeEnabled

    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        ' Set parameter values for the delete command

        scCommand.Parameters(0).Value = m_intPackSizeID

    End Sub

    ''' <summary>
    ''' Column positions follow CreateBulkMergeTable, and column 3 carries the dirty flag into
    ''' __MODIFIED__.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        ' Set a data-row for bulk merge

        drRow(0) = m_intPackSizeID
        drRow(1) = m_strPackSizeDescription
        drRow(2) = m_blnPackSizeEnabled
        drRow(3) = m_blnIsDirty

    End Sub

    Protected Sub SetRowDelete(drRow As DataRow)
        ' Set a data-row for bulk delete

        drRow(0) = m_intPackSizeID

    End Sub

    '
    ' Entity loading and saving
    '

    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

            ' COUNT(*) comes back as an Object and is converted to Integer on return.
            Return LoadFromScalar(scCommand)

        End Using

    End Function

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsPackSize)

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return LoadFromCommandList(scCommand)

        End Using

    End Function

    Public Shared Function LoadByID(intPackSizeID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsPackSize

        Using scCommand As SqlCommand = CreateSelect(
                {
                    "[PackSizeID] = @PackSizeID"
                },
                {
                    CreateParam("@PackSizeID", SqlDbType.Int, intPackSizeID)
                }, Nothing, scConnection, stTransaction)

            Return LoadFromCommand(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' A new record is inserted and takes the generated ID, and an existing record is updated only
    ''' when dirty. Otherwise nothing is sent.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' Save an individual record
        ' Use the bulk merge operations to save multiple records efficiently

        ' Determine if this is an insert or update operation
        If m_blnIsNew Then

            ' New record, insert the record
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                ' Set command values and execute the insert
                SetParamsInsert(scCommand)

                ' Execute the insert and retrieve the inserted identifier value

                Using drReader As SqlDataReader = scCommand.ExecuteReader()

                    Try

                        If drReader.Read() Then

                            ' Update the record identifier with the insert value
                            PackSizeID = drReader.Item(0)

                        End If

                    Finally
                        drReader.Close()
                    End Try

                End Using

                ' The flags are cleared only after the reader has finished, so an exception during
                ' the insert leaves the record marked new.
                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        ElseIf m_blnIsDirty Then

            ' Existing record, update the record
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

                ' Set command values and execute the update
                SetParamsUpdate(scCommand)

                ' Execute the update
                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Sub

    ''' <summary>
    ''' A record that was never saved has no row and is skipped. The flags stay unchanged after the
    ''' delete.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' Delete an individual record
        ' Use the bulk merge command to save multiple records efficiently

        If Not m_blnIsNew Then

            ' Only delete existing records
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

                ' Set the command values and execute the delete
                SetParamsDelete(scCommand)

                ' Execute the delete
                scCommand.ExecuteNonQuery()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Only new or dirty records are uploaded. With none pending, an empty merge still runs and
    ''' returns Changes with all counts at zero. Unlisted table rows are never deleted here.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsPackSize), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsPackSize.Changes
        ' Save the records in a bulk fashion

        Dim lstSave As New LinkedList(Of DbSmsPackSize)

        For Each tRecord As DbSmsPackSize In lstRecords
            ' Include only records that have been inserted or modified
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then lstSave.AddLast(tRecord)
        Next

        ' Return the merge results
        Return BulkMerge(lstSave.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Listed records not found in the table are inserted, matched ones are updated only when
    ''' dirty, and table rows missing from the list are deleted.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsPackSize), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsPackSize.Changes
        ' Synchronize the record list into the database
        ' The database table is made to match the content of the list

        ' Return the merge results
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Returns the number of table rows removed; listed IDs that are not in the table are not
    ''' counted.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsPackSize), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        ' Delete all the specified records.
        ' Secondary tables and instances must be deleted separately

        ' Return the merge results
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

    End Function

    Protected Shared Function BulkMerge(atRecords As DbSmsPackSize(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As DbSmsPackSize.Changes
        ' Bulk save the bulk records into the database
        ' Use the merge statement to insert, update, and delete from a source record set.
        ' SQL Server 2008 or higher required

        Dim udtChanges As DbSmsPackSize.Changes
        Dim exError As Exception = Nothing

        ' Create the source temporary table
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try

            ' Upload the records into the temp table
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Create the merge command
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                ' Execute the merge command
                udtChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)

            End Using

        Catch ex As Exception
            exError = ex
        Finally
            ' Inside a transaction a failure leaves [#Source] in place. The caller must roll back
            ' or drop it before the next bulk call on this connection, because creating it again
            ' fails.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                ' Make sure to always clean up, unless running within a transaction
                ' An exception within a transaction requires a manual cleanup
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        ' Throw error if it occurred
        If exError IsNot Nothing Then Throw exError

        ' The flags are cleared only after the merge succeeded, so on any error the records keep
        ' them and a repeated save sends them again. Sync passes every listed record and clears
        ' all of them, including unmodified ones.
        For Each obj As DbSmsPackSize In atRecords
            obj.m_blnIsNew = False
            obj.m_blnIsDirty = False
        Next

        Return udtChanges

    End Function

    Protected Shared Function BulkDelete(atRecords As DbSmsPackSize(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        ' Bulk delete the specified records from the database
        ' Use the bulk insert operation for optimal performance

        Dim intDeleted As Integer
        Dim exError As Exception = Nothing

        ' Create the source temporary table
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try

            ' Prepare the temporary table value
            Using dtRecords As DataTable = CreateBulkDeleteTable()

                ' Insert records
                For Each tRecord As DbSmsPackSize In atRecords

                    ' Create a new record for insert
                    Dim drRecord As DataRow = dtRecords.NewRow()

                    ' Set the values for insert
                    tRecord.SetRowDelete(drRecord)

                    ' Add to the data table
                    dtRecords.Rows.Add(drRecord)

                Next

                ' Create a bulk copy instance 
                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    ' Specify temp target table
                    scBulkCopy.DestinationTableName = "#Source"

                    ' Make sure all the columns are mapped properly.
                    ' The table column order may have changed at some point.

                    For Each objColumn As DataColumn In dtRecords.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
                    Next

                    ' Bulk upload the data to the temp source table
                    scBulkCopy.WriteToServer(dtRecords)

                End Using

            End Using

            ' Create the delete command
            Using scBulkDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' Execute the delete command
                intDeleted = scBulkDelete.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                ' Make sure to always clean up, unless running within a transaction
                ' An exception within a transaction requires a manual cleanup
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        ' Throw error if it occurred
        If exError IsNot Nothing Then Throw exError

        Return intDeleted

    End Function

    Protected Shared Function ProcessMerge(atRecords As DbSmsPackSize(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As DbSmsPackSize.Changes
        ' Execute the merge command and extract the identifier values
        ' This procedure may also perform extra operations after the merge is completed

        ' Execute the merge command
        Using drReader As SqlDataReader = scMerge.ExecuteReader()

            ' Count the action taken
            Dim intInserted As Integer = 0
            Dim intUpdated As Integer = 0
            Dim intDeleted As Integer = 0

            Try

                ' Loop through inserts and updates and assign the database identifiers
                Do While drReader.Read()

                    ' Rows removed by the merge have no source row, so their index is NULL and
                    ' they map back to no record. For example, the third uploaded record has index
                    ' 2 and takes the identifier from its output row. Updated rows return their
                    ' own ID, which the setter ignores because the value is unchanged.
                    If Not drReader.IsDBNull(2) Then
                        ' Updated records, assign the identifiers
                        atRecords(drReader.Item(2)).PackSizeID = drReader.Item(0)
                    End If

                    ' Count the action
                    Select Case CStr(drReader.Item(1)).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select

                Loop

            Finally
                drReader.Close()
            End Try

            ' Return summery
            Return New DbSmsPackSize.Changes(intInserted, intUpdated, intDeleted)

        End Using

    End Function

    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsPackSize(), scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Upload the records for merge into the temporary table

        ' Prepare the temporary table value
        Using dtRecords As DataTable = CreateBulkMergeTable()

            ' Insert records
            For Each tRecord As DbSmsPackSize In atRecords

                ' Create a new record for insert
                Dim drRecord As DataRow = dtRecords.NewRow()

                ' Set the values for insert
                tRecord.SetRowMerge(drRecord)

                ' Add to the data table
                dtRecords.Rows.Add(drRecord)

            Next

            ' Create a bulk copy instance 
            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                ' Specify temp target table
                scBulkCopy.DestinationTableName = "#Source"

                ' Make sure all the columns are mapped properly.
                ' The table column order may have changed at some point.

                For Each objColumn As DataColumn In dtRecords.Columns
                    ' Mapping by name lets the DataTable column order differ from #Source.
                    ' __RecordIndex__ has no DataTable column, so the server fills it in.
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
                Next

                ' Bulk upload the data to the temp source table
                scBulkCopy.WriteToServer(dtRecords)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' [#Source] belongs to the session, so only one bulk call may run at a time on a connection,
    ''' and CREATE fails if an earlier call left the table behind. __RecordIndex__ numbers the
    ''' uploaded rows from 0 in upload order, and ProcessMerge uses that number as the position in
    ''' atRecords. The description column is NVARCHAR(MAX), so the 20 character limit only applies
    ''' at the MERGE into [PackSize], not on upload.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Create the merge source table in the current database for the current session

        ' Declare the query to create the source temp table
        Const strCreateSource As String =
            "CREATE TABLE [#Source] (" &
                "[PackSizeID] INT, " &
                "[PackSizeDescription] NVARCHAR(MAX), " &
                "[PackSizeEnabled] BIT, " &
                "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                "[__MODIFIED__] BIT NOT NULL" &
            ")"

        ' Create the source temporary table
        Using scCommand As New SqlCommand(strCreateSource, scConnection, stTransaction)

            ' Set the command timeout
            scCommand.CommandTimeout = SQLTIMEOUT

            ' Create the temp table
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Create the source table in the current database for the current session

        ' Declare the query to create the source temp table
        Const strCreateSource As String =
            "CREATE TABLE [#Source] (" &
                "[PackSizeID] INT" &
            ")"

        ' Create the source temporary table
        Using scCommand As New SqlCommand(strCreateSource, scConnection, stTransaction)

            ' Set the command timeout
            scCommand.CommandTimeout = SQLTIMEOUT

            ' Create the temp table
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Drop the source table in the current database for the current session

        ' Declare the query to drop the source temp table
        Const strCreateSource As String = "DROP TABLE [#Source]"

        ' Drop the source temporary table
        Using scCommand As New SqlCommand(strCreateSource, scConnection, stTransaction)

            ' Set the command timeout
            scCommand.CommandTimeout = SQLTIMEOUT

            ' Drop the temp table
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    Protected Shared Function CreateBulkMergeTable() As DataTable
        ' Create the data table used to upload the records for merge

        Dim dtTable As New DataTable("PackSize")

        dtTable.Columns.Add("PackSizeID", GetType(Integer))
        dtTable.Columns.Add("PackSizeDescription", GetType(String))
        dtTable.Columns.Add("PackSizeEnabled", GetType(Boolean))
        ' These names must match the #Source columns, because the bulk copy maps columns by name.
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dtTable

    End Function

    Protected Shared Function CreateBulkDeleteTable() As DataTable
        ' Create the data table used to upload the records for delete

        Dim dtTable As New DataTable("PackSize")

        dtTable.Columns.Add("PackSizeID", GetType(Integer))

        Return dtTable

    End Function

    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        ' Load and return the scalar value

        Return scCommand.ExecuteScalar()

    End Function

    ''' <summary>
    ''' Returns Nothing when the command yields no row; only the first row is read.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsPackSize
        ' Load a single record from the specified command and
        ' return a new instance populated with the record values

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                If drReader.Read() Then
                    Return New DbSmsPackSize(drReader)
                End If

            Finally
                drReader.Close()
            End Try

            Return Nothing

        End Using

    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsPackSize)
        ' Load the records from the specified command and return
        ' a list of records.

        Dim lstReturn As New List(Of DbSmsPackSize)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                Do While drReader.Read()
                    lstReturn.Add(New DbSmsPackSize(drReader))
                Loop

            Finally
                drReader.Close()
            End Try

            Return lstReturn

        End Using

    End Function

    '
    ' Entity SQL commands
    '

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' Use the unicode types for all the character parameters

        Select Case sdtType
            ' Non-Unicode character types are mapped to their Unicode forms; all other types pass
            ' through unchanged.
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
        ' Create the record count command

        Dim strQuery As String = "SELECT COUNT(*)" & vbCrLf & "FROM [PackSize]"

        ' Each condition is wrapped in parentheses before joining with AND, so {"a = 1 OR b = 2",
        ' "c = 3"} gives WHERE (a = 1 OR b = 2) AND (c = 3). Conditions go into the SQL text as
        ' given, and values belong in aspParams.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strQuery = strQuery & vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand

    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Create the record select command

        Dim strQuery As String

        ' A negative limit means no TOP. A limit of 0 gives TOP (0) and returns no rows.
        If intLimit < 0 Then
            strQuery = "SELECT "
        Else
            strQuery = "SELECT TOP (" & CStr(intLimit) & ") "
        End If

        ' The constructor that takes no ordinals depends on this column order.
        strQuery &= "[PackSizeID], [PackSizeDescription], [PackSizeEnabled]" & vbCrLf & "FROM [PackSize]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strQuery = strQuery & vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strQuery = strQuery & vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand

    End Function

    ''' <summary>
    ''' OUTPUT INTO a table variable followed by SELECT returns the generated ID as a one-row
    ''' result, which Save reads.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Create the insert command returning the inserted identifier

        Const strQuery As String =
            "DECLARE @Output TABLE([PackSizeID] INT);" & vbCrLf &
            "INSERT INTO [PackSize] ([PackSizeDescription], [PackSizeEnabled])" & vbCrLf &
            "OUTPUT INSERTED.[PackSizeID] INTO @Output" & vbCrLf &
            "VALUES (@PackSizeDescription, @PackSizeEnabled);" & vbCrLf &
            "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@PackSizeDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@PackSizeEnabled", SqlDbType.Bit)

        Return scCommand

    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Create the update command

        Const strQuery As String =
            "UPDATE [PackSize]" & vbCrLf &
            "SET [PackSizeDescription] = @PackSizeDescription, [PackSizeEnabled] = @PackSizeEnabled" & vbCrLf &
            "WHERE ([PackSizeID] = @PackSizeID)"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@PackSizeID", SqlDbType.Int)
        scCommand.Parameters.Add("@PackSizeDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@PackSizeEnabled", SqlDbType.Bit)

        Return scCommand

    End Function

    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Create the delete command

        Const strQuery As String =
            "DELETE FROM [PackSize]" & vbCrLf &
            "WHERE [PackSizeID] = @PackSizeID"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@PackSizeID", SqlDbType.Int)

        Return scCommand

    End Function

    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Create the merge command from the temporary source table

        Dim strQuery As String =
            "DECLARE @Output TABLE([PackSizeID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
            "MERGE INTO [PackSize] AS d" & vbCrLf &
            "USING [#Source] AS s" & vbCrLf &
            "ON (((d.[PackSizeID] IS NOT NULL AND s.[PackSizeID] IS NOT NULL AND d.[PackSizeID] = s.[PackSizeID]) OR (d.[PackSizeID] IS NULL AND s.[PackSizeID] IS NULL)))" & vbCrLf

        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strQuery = strQuery & "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
        End If

        If blnInsert Then
            strQuery &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strQuery &= "    THEN INSERT ([PackSizeDescription], [PackSizeEnabled])" & vbCrLf
            strQuery &= "    VALUES (s.[PackSizeDescription], s.[PackSizeEnabled])" & vbCrLf
        End If

        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' Each partition field limits deletes to rows where that field equals a parameter
                ' named @ plus the field name. This method adds no parameters, so the caller must
                ' add them to the returned command.
                strQuery = strQuery & "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                ' With no partition fields, every table row whose ID is absent from the source is
                ' deleted, so Sync with an empty list empties [PackSize].
                strQuery &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strQuery &= "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate Then
            ' Matched rows whose flag is 0 are left as they are. They produce no output row and
            ' are not counted as updated.
            strQuery = strQuery & "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strQuery &= "    THEN UPDATE SET d.[PackSizeDescription] = s.[PackSizeDescription], d.[PackSizeEnabled] = s.[PackSizeEnabled]" & vbCrLf
        End If

        ' For deleted rows the INSERTED column is NULL, and s.[__RecordIndex__] is NULL whenever
        ' there is no source row.
        strQuery &= "OUTPUT INSERTED.[PackSizeID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strQuery &= "SELECT * FROM @Output"

        Return New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Each target row whose ID appears in #Source is removed once, and the returned count is the
    ''' number of rows removed from [PackSize].
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Create the delete command joined to the temporary source table

        Const strQuery As String =
            "DELETE d" & vbCrLf &
            "FROM [PackSize] d" & vbCrLf &
            "INNER JOIN [#Source] s ON (((d.[PackSizeID] IS NOT NULL AND s.[PackSizeID] IS NOT NULL AND d.[PackSizeID] = s.[PackSizeID]) OR (d.[PackSizeID] IS NULL AND s.[PackSizeID] IS NULL)))"

        Return New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Closing brackets are doubled so the name stays one identifier. For example, a]b becomes
    ''' [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String

        Return "[" & strName.Replace("]", "]]") & "]"

    End Function

End Class
End Namespace
