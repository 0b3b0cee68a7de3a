Imports System.Threading.Tasks
Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders
Partial Public Class DbSmsPackSize

    ' ReSharper disable once MemberCanBePrivate.Global
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        ' The count comes back as an Object and is converted to Integer on return.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

            Return Await LoadFromScalarAsync(scCommand)

        End Using

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsPackSize))

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandListAsync(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this ID.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intPackSizeID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsPackSize)

        Using scCommand As SqlCommand = CreateSelect(
                {
                    "[PackSizeID] = @PackSizeID"
                },
                {
                    CreateParam("@PackSizeID", SqlDbType.Int, intPackSizeID)
                }, Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandAsync(scCommand)

        End Using

    End Function

    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        ' Save an individual record
        ' Use the bulk merge operations to save multiple records efficiently

        ' Determine if this is an insert or update operation
        If m_blnIsNew Then

            ' New record, insert the record
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                ' Set command values and execute the insert
                SetParamsInsert(scCommand)

                ' Execute the insert and retrieve the inserted identifier value

                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

                    Try

                        If Await drReader.ReadAsync() Then

                            ' Once the command is executed, the value of the bound parameters
                            ' are updated with the database generated values.
                            ' Update the record identifier with the insert value

                            PackSizeID = drReader.Item(0)

                        End If

                    Finally
                        drReader.Close()
                    End Try

                End Using

                ' The identifier was set through the property, which leaves the dirty flag alone.
                ' Both flags are cleared only after the reader has closed without an exception.
                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        ElseIf m_blnIsDirty Then

            ' Existing record, update the record
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

                ' Set command values and execute the update
                SetParamsUpdate(scCommand)

                ' Execute the update
                Await scCommand.ExecuteNonQueryAsync()

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Function

    ''' <summary>
    ''' A record that was never saved has no row and is skipped.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        ' Delete an individual record
        ' Use the bulk merge command to save multiple records efficiently

        If Not m_blnIsNew Then

            ' Only delete existing records
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

                ' Set the command values and execute the delete
                SetParamsDelete(scCommand)

                ' Execute the delete
                Await scCommand.ExecuteNonQueryAsync()

            End Using

        End If

    End Function

    ''' <summary>
    ''' As in Save, only new or dirty records are uploaded, and unlisted table rows are never
    ''' deleted.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsPackSize), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsPackSize.Changes)
        ' Save the records in a bulk fashion

        Dim lstSave As New LinkedList(Of DbSmsPackSize)

        For Each tRecord As DbSmsPackSize In lstRecords
            ' Include only records that have been inserted or modified
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then lstSave.AddLast(tRecord)
        Next

        ' Return the merge results
        Return Await BulkMergeAsync(lstSave.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Table rows missing from the list are deleted, so an empty list empties [PackSize]. Matched
    ''' records are updated only when dirty.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsPackSize), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsPackSize.Changes)
        ' Synchronize the record list into the database
        ' The database table is made to match the content of the list

        ' Return the merge results
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Returns the number of rows removed; the records' flags are not changed.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsPackSize), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        ' Delete all the specified records.
        ' Secondary tables and instances must be deleted separately

        ' Return the merge results
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsPackSize(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of DbSmsPackSize.Changes)
        ' Bulk save the bulk records into the database
        ' Use the merge statement to insert, update, and delete from a source record set.
        ' SQL Server 2008 or higher required

        ' Create the source temporary table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        ' The temp table is created before the Try, so a failure there leaves nothing to drop.
        Dim exError As Exception = Nothing
        Dim udtChanges As DbSmsPackSize.Changes

        Try

            ' Upload the records into the temp table
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            ' Create the merge command
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                ' Execute the merge command
                udtChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

            End Using

        Catch ex As Exception
            exError = ex
        Finally
            ' Visual Basic does not allow Await inside a Finally block, so the blocking drop is
            ' used here. The cleanup rule is the same as in BulkMerge.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                ' Make sure to always clean up, unless running within a transaction
                ' An exception within a transaction requires a manual cleanup
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        ' Throw error if it occurred
        If exError IsNot Nothing Then Throw exError

        ' The flags are cleared only when the merge completed without error, so after a failure
        ' the records are sent again on the next save.
        For Each obj As DbSmsPackSize In atRecords
            obj.m_blnIsNew = False
            obj.m_blnIsDirty = False
        Next

        Return udtChanges

    End Function

    Protected Shared Async Function BulkDeleteAsync(atRecords As DbSmsPackSize(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        ' Bulk delete the specified records into the database
        ' Use the bulk insert operation for optimal performance

        ' Create the source temporary table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Dim exError As Exception = Nothing
        Dim intDeleted As Integer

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
                    Await scBulkCopy.WriteToServerAsync(dtRecords)

                End Using

            End Using

            ' Create the delete command
            Using scBulkDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' Execute the delete command
                intDeleted = Await scBulkDelete.ExecuteNonQueryAsync()

            End Using

        Catch ex As Exception
            exError = ex
        Finally
            ' The blocking drop is used because Await cannot appear in a Finally block. Inside a
            ' transaction, a failure leaves [#Source] for the caller to roll back or drop.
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

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsPackSize(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of DbSmsPackSize.Changes)
        ' Execute the merge command and extract the identifier values
        ' This procedure may also perform extra operations after the merge is completed

        ' Execute the merge command
        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()

            ' Count the action taken
            Dim intInserted As Integer = 0
            Dim intUpdated As Integer = 0
            Dim intDeleted As Integer = 0

            Try

                ' Loop through inserts and updates and assign the database identifiers
                Do While Await drReader.ReadAsync()

                    ' As in ProcessMerge, deleted rows have a NULL source index and are skipped.
                    ' The index gives the record's position in atRecords.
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

    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsPackSize(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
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
                    ' Columns are mapped by name, and __RecordIndex__ is left for the identity to
                    ' number the rows in upload order.
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
                Next

                ' Bulk upload the data to the temp source table
                Await scBulkCopy.WriteToServerAsync(dtRecords)

            End Using

        End Using

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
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
            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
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
            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Drop the source table in the current database for the current session

        ' Declare the query to drop the source temp table
        Const strCreateSource As String = "DROP TABLE [#Source]"

        ' Drop the source temporary table
        Using scCommand As New SqlCommand(strCreateSource, scConnection, stTransaction)

            ' Set the command timeout
            scCommand.CommandTimeout = SQLTIMEOUT

            ' Drop the temp table
            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        ' Load and return the scalar value

        Return Await scCommand.ExecuteScalarAsync()

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsPackSize)
        ' Load a single record from the specified command and
        ' return a new instance populated with the record values

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                ' Returns Nothing when no row comes back; only the first row is read.
                If Await drReader.ReadAsync() Then
                    Return New DbSmsPackSize(drReader)
                End If

            Finally
                drReader.Close()
            End Try

            Return Nothing

        End Using

    End Function

    ' ReSharper disable once MemberCanBePrivate.Global
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsPackSize))
        ' Load the records from the specified command and return
        ' a list of records.

        Dim lstReturn As New List(Of DbSmsPackSize)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                Do While Await drReader.ReadAsync()
                    lstReturn.Add(New DbSmsPackSize(drReader))
                Loop

            Finally
                drReader.Close()
            End Try

            Return lstReturn

        End Using

    End Function

End Class
End Namespace
