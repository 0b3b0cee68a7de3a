' Writes DbIxrorioSaleProduct records to SQL Server, either one at a time or as a batch. The
' single-record save uses the m_blnIsNew and m_blnIsDirty flags to choose between insert and
' update, and it clears both flags once the command runs. Single delete skips records that were
' never stored. Bulk save and sync both go through BulkMergeAsync: it stages the records in a temp
' table, runs one merge command, and then marks every passed record as clean. Bulk delete hands
' the whole list to BulkDeleteAsync.
Imports System.Data.SqlClient

Partial Public Class DbIxrorioSaleProduct
#Region " Save "

    ''' <exclude />
    Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
      ' A new record always takes the insert path, even when it is also dirty. The flags are reset
      ' only after the awaited command returns, so a failed command leaves the record still
      ' pending.
      If Me.m_blnIsNew Then
        Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
          SetParamsInsert(cmdInsert)
          Await cmdInsert.ExecuteNonQueryAsync
          Me.m_blnIsNew = False
          Me.m_blnIsDirty = False
        End Using
      ElseIf Me.m_blnIsDirty Then
        Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
          SetParamsUpdate(cmdUpdate)
          Await cmdUpdate.ExecuteNonQueryAsync
          Me.m_blnIsNew = False
          Me.m_blnIsDirty = False
        End Using
      End If
    End Function

#End Region

#Region " Delete "

    ''' <exclude />
    Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
      ' A record that was never stored has no row to remove, so no command is sent.
      If Not Me.m_blnIsNew Then
        Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)

          SetParamsDelete(cmdDelete)

          Await cmdDelete.ExecuteNonQueryAsync
        End Using
      End If
    End Function

#End Region

    '''''''''''''''''''''''''''''''''''''''''''''''
    '' Bulk Save
    ''

#Region " BulkSave "

    ''' <exclude />
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbIxrorioSaleProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
      Dim lstChangedRecords As New LinkedList(Of DbIxrorioSaleProduct)
      For Each record As DbIxrorioSaleProduct In lstRecords
        ' Only pending records are uploaded. For example, 10 records with 3 new and 2 dirty send 5
        ' to the merge.
        If record.m_blnIsNew OrElse record.m_blnIsDirty Then
          lstChangedRecords.AddLast(record)
        End If
      Next record
      ' Insert and update are enabled here, but delete is passed as False.
      Return Await BulkMergeAsync(lstChangedRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

#End Region

#Region " BulkSync "

    ''' <exclude />
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbIxrorioSaleProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
      ' Every record is sent whatever its flags, and delete is passed as True, unlike bulk save.
      Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

#End Region

#Region " BulkDelete "

    ''' <exclude />
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbIxrorioSaleProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
      Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

#End Region

#Region " BulkMerge "

    ''' <exclude />
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbIxrorioSaleProduct, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
      ' The exception is kept so that cleanup in Finally can depend on whether the merge failed.
      Dim oException As Exception = Nothing
      Dim cgChanges As Changes
      ' The temp table is created before the Try, so a failure here propagates without running the
      ' cleanup below.
      Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
      Try
        Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
        Using cmdMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
          cgChanges = Await ProcessMergeAsync(atRecords, cmdMerge, scConnection, stTransaction)
        End Using
      Catch ex As Exception
        oException = ex
      Finally
        ' The table is dropped after success or when there is no transaction. After a failure
        ' inside a transaction it is left in place.
        If oException Is Nothing OrElse stTransaction Is Nothing Then
          DropSourceTempTable(scConnection, stTransaction)
        End If
      End Try
      If Not oException Is Nothing Then
        ' The error is raised only after cleanup, so no record flags are cleared.
        Throw oException
      End If
      ' Flags are reset only after a successful merge.
      For Each record As DbIxrorioSaleProduct In atRecords
        record.m_blnIsNew = False
        record.m_blnIsDirty = False
      Next record
      Return cgChanges
    End Function

#End Region

  End Class
