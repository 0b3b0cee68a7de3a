' Bulk deletes and merges sale-product records by staging them in a session temp table named
' #Source and then running a set-based SQL command against it. Deletes go through BulkDeleteAsync,
' which creates, fills and drops #Source itself. Merges need the steps in order on one connection
' and transaction: CreateMergeSourceTempTableAsync, then UploadMergeRecordsToTempAsync, then
' ProcessMergeAsync with the merge command, then DropSourceTempTableAsync. Only one #Source can
' exist per session, so it must be dropped before it is created again.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbIxrorioSaleProduct
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Returns the row count reported by the delete command built by CreateBulkDelete.
  ''' </summary>
  Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbIxrorioSaleProduct(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)
    Dim iResult As Integer

    Dim drBulk As DataRow

    Dim exException As Exception

    Dim dbRecord As DbIxrorioSaleProduct

    Dim scCol As DataColumn

    ' Any error is held here so the Finally block can decide on the drop, and it is rethrown only
    ' after cleanup.
    exException = Nothing

    ' create source temp table
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

    ' execute
    Try
      ' Each record fills one row with its key values through SetRowDelete, which match the two
      ' columns of the delete temp table.
      Using dtBulk As DataTable = CreateBulkDeleteTable()
        For Each dbRecord In atRecords
          drBulk = dtBulk.NewRow()
          dbRecord.SetRowDelete(drBulk)
          dtBulk.Rows.Add(drBulk)
        Next
        ' Passing the caller's transaction keeps the bulk insert in the same unit of work as the
        ' temp table and the delete.
        Using scBulk As New SqlBulkCopy(scConnection, Nothing, stTransaction)
          scBulk.DestinationTableName = "#Source"
          ' Columns are mapped by name, so each DataTable column name must exist in #Source.
          For Each scCol In dtBulk.Columns
            scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scCol.ColumnName, scCol.ColumnName))
          Next
          Await scBulk.WriteToServerAsync(dtBulk)
        End Using
      End Using
      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        iResult = Await scDelete.ExecuteNonQueryAsync()
      End Using
    Catch exAny As Exception
      exException = exAny

    Finally
      ' drop source temp table
      If (exException Is Nothing) OrElse (stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
    End Try
    ' Reached after the drop, or after skipping it when a transaction is active and something
    ' failed.
    If (Not exException Is Nothing) Then Throw exException
    Return iResult
  End Function

  Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbIxrorioSaleProduct(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
    Dim iInserted As Integer
    Dim iUpdated As Integer
    Dim iDeleted As Integer

    ' Each row returned by the merge carries its action text in column 0.
    Using scReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
      Try
        While Await scReader.ReadAsync()
          ' Matching ignores case. For example, the rows "INSERT", "update" and "Update" give
          ' Changes(1, 2, 0), and any other text is not counted.
          Select Case CStr(scReader(0)).ToLower()
            Case "insert"
              iInserted += 1

            Case "update"
              iUpdated += 1

            Case "delete"
              iDeleted += 1

          End Select
        End While

      Finally
        scReader.Close()
      End Try
    End Using
    Return New Changes(iInserted, iUpdated, iDeleted)
  End Function

  Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbIxrorioSaleProduct(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
    Dim drBulk As DataRow
    Dim dbRecord As DbIxrorioSaleProduct
    Dim scCol As DataColumn

    ' The rows are built from SetRowMerge, which has to fill the NOT NULL __MODIFIED__ column or
    ' the bulk insert fails.
    Using dtBulk As DataTable = CreateBulkMergeTable()
      For Each dbRecord In atRecords
        drBulk = dtBulk.NewRow()
        dbRecord.SetRowMerge(drBulk)
        dtBulk.Rows.Add(drBulk)
      Next
      Using scBulk As New SqlBulkCopy(scConnection, Nothing, stTransaction)
        scBulk.DestinationTableName = "#Source"
        For Each scCol In dtBulk.Columns
          scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scCol.ColumnName, scCol.ColumnName))
        Next
        Await scBulk.WriteToServerAsync(dtBulk)
      End Using
    End Using
  End Function

  Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
    Dim scCommand As SqlClient.SqlCommand

    ' __RecordIndex__ numbers rows from 0 in insert order, so the merge can refer to each uploaded
    ' record by its position.
    Dim strSQL As String = "CREATE TABLE [#Source] ([fldSaleID] BIGINT, [fldSaleProductID] INT, [fldSaleProductCode] NVARCHAR(MAX), [fldSaleProductWeight] SMALLMONEY, [fldSaleProductPrice] MONEY, [fldSaleProductQuantity] INT, [fldSaleProductDescription] NVARCHAR(MAX), [fldSaleProductTax] SMALLMONEY, [fldSaleProductPriceOrg] MONEY, [fldSaleProductPricePerUnit] MONEY, [fldSaleProductManualWeight] BIT, [fldSaleProductManualPrice] BIT, [fldSaleProductWeightBased] BIT, [fldSaleProductCostPrice] SMALLMONEY, [GiftCardID] INT, [ScannedBarcode] NVARCHAR(MAX), [IsWeightCalculated] BIT, [ParentSaleProductID] INT, [PosKitItemID] UNIQUEIDENTIFIER, [PosKitID] UNIQUEIDENTIFIER, [Notes] NVARCHAR(MAX), [IsSpecial] BIT, [PriceBreakPricePerUnitIncTax] MONEY, [PriceBreakTaxPerItem] MONEY, [Taxable] BIT, [ProductPLU] NVARCHAR(MAX), [Printed] BIT, [GiftCardCode] NVARCHAR(MAX), [IsPriceBreak] BIT, [PosProductOptionID] UNIQUEIDENTIFIER, [IsSurchargeRow] BIT, [IsDiscountable] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    Try
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()

    Finally
      scCommand.Dispose()
    End Try
  End Function

  Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
    Dim scCommand As SqlClient.SqlCommand

    ' Holds only the two key columns that identify a sale product to delete.
    Dim strSQL As String = "CREATE TABLE [#Source] ([fldSaleID] BIGINT, [fldSaleProductID] INT)"

    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    Try
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()

    Finally
      scCommand.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Must run on the same connection and session that created #Source.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
    Dim scCommand As SqlClient.SqlCommand

    Dim strSQL As String = "DROP TABLE [#Source]"

    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    Try
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()

    Finally
      scCommand.Dispose()
    End Try
  End Function

End Class
