' Stores product records in SQL Server, either deleting one record directly or sending whole lists
' through bulk operations. Each batch call runs in the same order: create a temporary source
' table, upload the records into it, run one merge or delete command against it, then drop the
' table. SaveAsync and SyncAsync both go through BulkMergeAsync and differ only in which records
' they send and whether the merge may delete. The new and dirty flags decide what SaveAsync sends,
' and a successful merge clears them.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged
    '------------------------------------------------------------------------------
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        ' A record still marked new has no stored row, so no command is sent.
        If m_blnIsNew Then Return

        Using scCommand = CreateDelete(scConnection, stTransaction)
            Me.SetParamsDelete(scCommand)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function


#Region "Synchronize"
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbIxrorioProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lnkRecords As New LinkedList(Of DbIxrorioProduct)
        For Each tRecord In lstRecords
            ' Only changed records are uploaded; a list with one new, one dirty and one unchanged
            ' record sends two, and the unchanged one is left alone.
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then lnkRecords.AddLast(tRecord)
        Next
        Dim cCount = Await BulkMergeAsync(lnkRecords.ToArray, True, True, False, scConnection, stTransaction)
        Return cCount
    End Function
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbIxrorioProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Every record is sent, changed or not, and the merge command is built with deletion
        ' enabled as well as insert and update.
        Dim cCount = Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
        Return cCount
    End Function
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbIxrorioProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Dim cCount = Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
        Return cCount
    End Function
    Protected Shared Async Function BulkMergeAsync(atRecords() As DbIxrorioProduct, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim ceError As Exception = Nothing
        ' The temp table is created outside the Try, so if creating it fails the exception
        ' propagates at once and no drop is attempted.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim Changes As Changes
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                Changes = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            ceError = ex
        Finally
            ' The table is dropped after success, or after a failure when no transaction was
            ' supplied; after a failure inside a caller's transaction the drop is skipped and the
            ' exception is rethrown below.
            If ceError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If ceError IsNot Nothing Then Throw ceError

        ' Flags are cleared only after an error-free merge and only on the records passed in, so
        ' records that SaveAsync filtered out keep their state.
        For Each tRecord In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return Changes
    End Function
    Protected Shared Async Function BulkDeleteAsync(atRecords() As DbIxrorioProduct, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim ceError As Exception = Nothing
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Dim cCount As Integer
        Try
            Using tTable As DataTable = CreateBulkDeleteTable()
                Dim rowDelete As DataRow
                For Each tRecord In atRecords
                    rowDelete = tTable.NewRow
                    tRecord.SetRowDelete(rowDelete)
                    tTable.Rows.Add(rowDelete)
                Next
                Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    ' Each DataTable column maps to the #Source column with the same name.
                    scBulk.DestinationTableName = "#Source"
                    For Each tColumn As DataColumn In tTable.Columns
                        scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName))
                    Next
                    Await scBulk.WriteToServerAsync(tTable)
                End Using
            End Using

            Using scCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The returned count is the number of affected rows that the delete command
                ' reports.
                cCount = Await scCommand.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            ceError = ex
        Finally
            If ceError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If ceError IsNot Nothing Then Throw ceError

        Return cCount
    End Function
#End Region
End Class
