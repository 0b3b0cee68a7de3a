' Moves DbIxrorioSaleProduct records to and from the SalesProducts table over a caller-supplied
' SqlConnection and optional SqlTransaction. Single-row work uses parameterised SELECT, INSERT,
' UPDATE and DELETE commands, and reads come back through the Load methods, which build one record
' per reader row. Bulk work goes through a session temp table named #Source. The order is: create
' #Source, fill it with SqlBulkCopy from a DataTable whose column names match it, run a set-based
' command against it, then drop it. Both the merge and the delete paths create #Source under the
' same name, so it has to be dropped before the next bulk call on the same connection.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbIxrorioSaleProduct
    Implements INotifyPropertyChanged

#Region "Constants"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Deletes many records in one round trip by bulk-copying their keys into #Source and running
    ''' the CreateBulkDelete command against it, then returns that command's affected-row count. An
    ''' empty array still creates and drops #Source and still runs the delete command. Any failure
    ''' after the temp table exists is caught, held back until cleanup has run, and then thrown
    ''' again.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbIxrorioSaleProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

        Dim intResults As Integer
        Dim drRecord As DataRow
        Dim excError As Exception = Nothing

        ' Runs outside the Try, so if creating #Source fails the exception propagates at once and
        ' no drop is attempted.
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Using dtLines As DataTable = CreateBulkDeleteTable()

                ' A Nothing array throws here inside the Try, so #Source is still dropped before
                ' the error is rethrown.
                For Each dbPart As DbIxrorioSaleProduct In atRecords

                    drRecord = dtLines.NewRow
                    ' Each record writes its own values into its row through SetRowDelete. The row
                    ' must end up holding the two key columns that CreateBulkDeleteTable defines.
                    dbPart.SetRowDelete(drRecord)
                    dtLines.Rows.Add(drRecord)

                Next

                Using bcpCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    bcpCopy.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtLines.Columns
                        ' Columns are mapped by name rather than by position, so every DataTable
                        ' column name must exist in #Source.
                        bcpCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    bcpCopy.WriteToServer(dtLines)

                End Using

            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                intResults = scMerge.ExecuteNonQuery

            End Using

        Catch excCaught As Exception

            excError = excCaught

        Finally

            ' #Source is dropped after success, or after a failure when no transaction was given.
            ' After a failure inside a transaction the drop is skipped, and #Source stays on the
            ' connection until it is dropped or the session ends.
            If (excError Is Nothing) OrElse (stTransaction Is Nothing) Then

                DropSourceTempTable(scConnection, stTransaction)

            End If

        End Try

        If excError IsNot Nothing Then

            Throw excError

        End If

        Return intResults

    End Function

    ''' <summary>
    ''' Runs a merge command built by the caller and counts the action text it returns in the first
    ''' column of each row. For example, rows "INSERT", "update" and "UPDATE" give Changes(1, 2, 0).
    ''' Any other text is ignored and adds to no count.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords As DbIxrorioSaleProduct(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        Dim strAction As String
        Dim intInserts As Integer = 0
        Dim intUpdates As Integer = 0
        Dim intDeletes As Integer = 0

        Using drResults As SqlDataReader = scMerge.ExecuteReader

            Try

                While drResults.Read

                    ' Lower-casing makes the match case-insensitive, so "DELETE" and "delete"
                    ' count the same.
                    strAction = CStr(drResults(0)).ToLower
                    Select Case strAction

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

        ' The three counts are passed in insert, update, delete order.
        Return New Changes(intInserts, intUpdates, intDeletes)

    End Function

    ''' <summary>
    ''' Copies all records into #Source for a merge. CreateMergeSourceTempTable must have run first
    ''' on the same connection and transaction. The rows come from CreateBulkMergeTable, and each
    ''' one is filled by the record's SetRowMerge.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbIxrorioSaleProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction)

        Dim drRecord As DataRow

        Using dtLines As DataTable = CreateBulkMergeTable()

            For Each dbPart As DbIxrorioSaleProduct In atRecords

                drRecord = dtLines.NewRow
                dbPart.SetRowMerge(drRecord)
                dtLines.Rows.Add(drRecord)

            Next

            Using bcpCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                bcpCopy.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtLines.Columns
                    ' __RecordIndex__ has no DataTable column and so gets no mapping. The server
                    ' fills it from its IDENTITY(0, 1) seed as rows arrive.
                    bcpCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                bcpCopy.WriteToServer(dtLines)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Builds the merge staging table with the 32 data columns of SalesProducts plus two
    ''' bookkeeping columns. The column names must match CreateBulkMergeTable exactly, because the
    ''' bulk copy maps by name. __MODIFIED__ is NOT NULL and has no default, so every uploaded row
    ''' has to supply it. SMALLMONEY columns hold values only within about plus or minus
    ''' 214,748.3647, so larger Decimal weights, taxes or cost prices fail on upload.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Using scCreate As New SqlCommand("CREATE TABLE [#Source] ([fldSaleID] BIGINT, [fldSaleProductID] INT, [fldSaleProductCode] NVARCHAR(MAX), [fldSaleProductWeight] SMALLMONEY, [fldSaleProductPrice] MONEY, [fldSaleProductQuantity] INT, [fldSaleProductDescription] NVARCHAR(MAX), [fldSaleProductTax] SMALLMONEY, [fldSaleProductPriceOrg] MONEY, [fldSaleProductPricePerUnit] MONEY, [fldSaleProductManualWeight] BIT, [fldSaleProductManualPrice] BIT, [fldSaleProductWeightBased] BIT, [fldSaleProductCostPrice] SMALLMONEY, [GiftCardID] INT, [ScannedBarcode] NVARCHAR(MAX), [IsWeightCalculated] BIT, [ParentSaleProductID] INT, [PosKitItemID] UNIQUEIDENTIFIER, [PosKitID] UNIQUEIDENTIFIER, [Notes] NVARCHAR(MAX), [IsSpecial] BIT, [PriceBreakPricePerUnitIncTax] MONEY, [PriceBreakTaxPerItem] MONEY, [Taxable] BIT, [ProductPLU] NVARCHAR(MAX), [Printed] BIT, [GiftCardCode] NVARCHAR(MAX), [IsPriceBreak] BIT, [PosProductOptionID] UNIQUEIDENTIFIER, [IsSurchargeRow] BIT, [IsDiscountable] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)", scConnection, stTransaction)

            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Holds only the composite key, fldSaleID plus fldSaleProductID, which is all the bulk delete
    ''' needs.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Using scCreate As New SqlCommand("CREATE TABLE [#Source] ([fldSaleID] BIGINT, [fldSaleProductID] INT)", scConnection, stTransaction)

            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' A local temp table lives for the session, so this drop is what lets a later bulk call create
    ''' #Source again on the same connection.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Using scCreate As New SqlCommand("DROP TABLE [#Source]", scConnection, stTransaction)

            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Defines the in-memory rows for a merge upload. The columns follow the merge #Source table,
    ''' with .NET types that match its SQL types, for example Long for BIGINT, Decimal for MONEY or
    ''' SMALLMONEY, and Guid for UNIQUEIDENTIFIER.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable

        Dim dtResult As New DataTable("SalesProducts")

        dtResult.Columns.Add("fldSaleID", GetType(Long))
        dtResult.Columns.Add("fldSaleProductID", GetType(Integer))
        dtResult.Columns.Add("fldSaleProductCode", GetType(String))
        dtResult.Columns.Add("fldSaleProductWeight", GetType(Decimal))
        dtResult.Columns.Add("fldSaleProductPrice", GetType(Decimal))
        dtResult.Columns.Add("fldSaleProductQuantity", GetType(Integer))
        dtResult.Columns.Add("fldSaleProductDescription", GetType(String))
        dtResult.Columns.Add("fldSaleProductTax", GetType(Decimal))
        dtResult.Columns.Add("fldSaleProductPriceOrg", GetType(Decimal))
        dtResult.Columns.Add("fldSaleProductPricePerUnit", GetType(Decimal))
        dtResult.Columns.Add("fldSaleProductManualWeight", GetType(Boolean))
        dtResult.Columns.Add("fldSaleProductManualPrice", GetType(Boolean))
        dtResult.Columns.Add("fldSaleProductWeightBased", GetType(Boolean))
        dtResult.Columns.Add("fldSaleProductCostPrice", GetType(Decimal))
        dtResult.Columns.Add("GiftCardID", GetType(Integer))
        dtResult.Columns.Add("ScannedBarcode", GetType(String))
        dtResult.Columns.Add("IsWeightCalculated", GetType(Boolean))
        dtResult.Columns.Add("ParentSaleProductID", GetType(Integer))
        dtResult.Columns.Add("PosKitItemID", GetType(Guid))
        dtResult.Columns.Add("PosKitID", GetType(Guid))
        dtResult.Columns.Add("Notes", GetType(String))
        dtResult.Columns.Add("IsSpecial", GetType(Boolean))
        dtResult.Columns.Add("PriceBreakPricePerUnitIncTax", GetType(Decimal))
        dtResult.Columns.Add("PriceBreakTaxPerItem", GetType(Decimal))
        dtResult.Columns.Add("Taxable", GetType(Boolean))
        dtResult.Columns.Add("ProductPLU", GetType(String))
        dtResult.Columns.Add("Printed", GetType(Boolean))
        dtResult.Columns.Add("GiftCardCode", GetType(String))
        dtResult.Columns.Add("IsPriceBreak", GetType(Boolean))
        dtResult.Columns.Add("PosProductOptionID", GetType(Guid))
        dtResult.Columns.Add("IsSurchargeRow", GetType(Boolean))
        dtResult.Columns.Add("IsDiscountable", GetType(Boolean))
        ' This column carries the per-row modified flag. Its name comes from the constant, and the
        ' bulk copy maps it by that name into #Source.
        dtResult.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dtResult

    End Function

    ''' <summary>
    ''' Its two key columns match CreateDeleteSourceTempTable by name and type.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable

        Dim dtResult As New DataTable("SalesProducts")

        dtResult.Columns.Add("fldSaleID", GetType(Long))
        dtResult.Columns.Add("fldSaleProductID", GetType(Integer))

        Return dtResult

    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. It gives Nothing when the query
    ''' returns no rows and DBNull.Value when that cell is NULL, so callers must handle both.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

        Return scCommand.ExecuteScalar

    End Function

    ''' <summary>
    ''' Reads at most one record. It returns Nothing when the command yields no rows, and any later
    ''' rows are ignored.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbIxrorioSaleProduct

        Dim dbResult As DbIxrorioSaleProduct = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try

                If drReader.Read() Then

                    ' The reader constructor reads the current row, so it must run only after Read
                    ' has returned True.
                    dbResult = New DbIxrorioSaleProduct(drReader)

                End If

            Finally

                drReader.Close()

            End Try
        End Using

        Return dbResult

    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no rows match. The list keeps the reader's row
    ''' order, which is set by any ORDER BY in the command.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbIxrorioSaleProduct)

        Dim colResults As New List(Of DbIxrorioSaleProduct)

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try

                While drReader.Read

                    colResults.Add(New DbIxrorioSaleProduct(drReader))

                End While

            Finally

                drReader.Close()

            End Try
        End Using

        Return colResults

    End Function

    ''' <summary>
    ''' Widens non-Unicode character types to their Unicode forms, for example VarChar to NVarChar
    ''' and Text to NText. All other types pass through unchanged. No size is set, so the provider
    ''' infers it from the value.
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

    ''' <summary>
    ''' Builds a row-count query. The WHERE fragments are inserted as given, and their @-names must
    ''' match the parameters passed alongside.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strCommandText As String

        strCommandText = "SELECT COUNT(*)" & vbNewLine &
                   "FROM [SalesProducts]"

        If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then

            ' Each fragment is wrapped in parentheses and the fragments are joined with AND. For
            ' example, {"a = @a", "b = 1 OR c = 2"} becomes WHERE (a = @a) AND (b = 1 OR c = 2).
            ' The parentheses keep an OR inside one fragment from spreading to the others. A
            ' Nothing or empty array adds no WHERE at all.
            strCommandText &= vbNewLine & "WHERE " & "(" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

        End If

        Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then

            ' AddRange attaches the caller's SqlParameter objects themselves to this command.
            scCommand.Parameters.AddRange(aspParams)

        End If

        Return scCommand

    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' A limit of -1 means no TOP clause, so every matching row is returned.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Builds the row SELECT with optional TOP, WHERE and ORDER BY parts. Any negative limit leaves
    ''' out TOP, and a limit of 0 gives TOP (0), which returns no rows.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strCommandText As String

        If intLimit < 0 Then

            strCommandText = "SELECT "

        Else

            strCommandText = "SELECT TOP (" & CStr(intLimit) & ") "

        End If

        ' The column order must stay in step with the DbIxrorioSaleProduct reader constructor used
        ' by the Load methods.
        strCommandText &= "[fldSaleID], [fldSaleProductID], [fldSaleProductCode], [fldSaleProductWeight], [fldSaleProductPrice], [fldSaleProductQuantity], [fldSaleProductDescription], [fldSaleProductTax], [fldSaleProductPriceOrg], [fldSaleProductPricePerUnit], [fldSaleProductManualWeight], [fldSaleProductManualPrice], [fldSaleProductWeightBased], [fldSaleProductCostPrice], [GiftCardID], [ScannedBarcode], [IsWeightCalculated], [ParentSaleProductID], [PosKitItemID], [PosKitID], [Notes], [IsSpecial], [PriceBreakPricePerUnitIncTax], [PriceBreakTaxPerItem], [Taxable], [ProductPLU], [Printed], [GiftCardCode], [IsPriceBreak], [PosProductOptionID], [IsSurchargeRow], [IsDiscountable]" & vbNewLine &
                              "FROM [SalesProducts]"

        If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then

            strCommandText &= vbNewLine & "WHERE " & "(" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

        End If

        If (astrSort IsNot Nothing) AndAlso (astrSort.Length > 0) Then

            ' The sort fragments are joined with commas in array order and inserted as given, so
            ' each may carry ASC or DESC, as in {"[fldSaleID]", "[fldSaleProductID] DESC"}.
            strCommandText &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)

        End If

        Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then

            scCommand.Parameters.AddRange(aspParams)

        End If

        Return scCommand

    End Function

    ''' <summary>
    ''' Returns an INSERT command whose parameters are declared but not yet given values, so the
    ''' caller must set every value before running it. Both key columns are inserted from
    ''' parameters, so the caller supplies fldSaleID and fldSaleProductID.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strCommandText As String

        strCommandText = "INSERT INTO [SalesProducts] ([fldSaleID], [fldSaleProductID], [fldSaleProductCode], [fldSaleProductWeight], [fldSaleProductPrice], [fldSaleProductQuantity], [fldSaleProductDescription], [fldSaleProductTax], [fldSaleProductPriceOrg], [fldSaleProductPricePerUnit], [fldSaleProductManualWeight], [fldSaleProductManualPrice], [fldSaleProductWeightBased], [fldSaleProductCostPrice], [GiftCardID], [ScannedBarcode], [IsWeightCalculated], [ParentSaleProductID], [PosKitItemID], [PosKitID], [Notes], [IsSpecial], [PriceBreakPricePerUnitIncTax], [PriceBreakTaxPerItem], [Taxable], [ProductPLU], [Printed], [GiftCardCode], [IsPriceBreak], [PosProductOptionID], [IsSurchargeRow], [IsDiscountable])" & vbNewLine &
                         "VALUES (@fldSaleID, @fldSaleProductID, @fldSaleProductCode, @fldSaleProductWeight, @fldSaleProductPrice, @fldSaleProductQuantity, @fldSaleProductDescription, @fldSaleProductTax, @fldSaleProductPriceOrg, @fldSaleProductPricePerUnit, @fldSaleProductManualWeight, @fldSaleProductManualPrice, @fldSaleProductWeightBased, @fldSaleProductCostPrice, @GiftCardID, @ScannedBarcode, @IsWeightCalculated, @ParentSaleProductID, @PosKitItemID, @PosKitID, @Notes, @IsSpecial, @PriceBreakPricePerUnitIncTax, @PriceBreakTaxPerItem, @Taxable, @ProductPLU, @Printed, @GiftCardCode, @IsPriceBreak, @PosProductOptionID, @IsSurchargeRow, @IsDiscountable)"

        Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

        ' SqlClient binds these by name, so the order of the Add calls does not need to match the
        ' VALUES list. Each name must still match a placeholder in the command text.
        scCommand.Parameters.Add("@fldSaleID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldSaleProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@fldSaleProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldSaleProductWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldSaleProductPrice", SqlDbType.Money)
        scCommand.Parameters.Add("@fldSaleProductQuantity", SqlDbType.Int)
        scCommand.Parameters.Add("@fldSaleProductDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldSaleProductTax", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldSaleProductPriceOrg", SqlDbType.Money)
        scCommand.Parameters.Add("@fldSaleProductPricePerUnit", SqlDbType.Money)
        scCommand.Parameters.Add("@fldSaleProductManualWeight", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSaleProductManualPrice", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSaleProductWeightBased", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSaleProductCostPrice", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@GiftCardID", SqlDbType.Int)
        scCommand.Parameters.Add("@ScannedBarcode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsWeightCalculated", SqlDbType.Bit)
        scCommand.Parameters.Add("@ParentSaleProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@PosKitItemID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@PosKitID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@Notes", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsSpecial", SqlDbType.Bit)
        scCommand.Parameters.Add("@PriceBreakPricePerUnitIncTax", SqlDbType.Money)
        scCommand.Parameters.Add("@PriceBreakTaxPerItem", SqlDbType.Money)
        scCommand.Parameters.Add("@Taxable", SqlDbType.Bit)
        scCommand.Parameters.Add("@ProductPLU", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Printed", SqlDbType.Bit)
        scCommand.Parameters.Add("@GiftCardCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsPriceBreak", SqlDbType.Bit)
        scCommand.Parameters.Add("@PosProductOptionID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@IsSurchargeRow", SqlDbType.Bit)
        scCommand.Parameters.Add("@IsDiscountable", SqlDbType.Bit)

        Return scCommand

    End Function

    ''' <summary>
    ''' Updates every non-key column of one row found by fldSaleID and fldSaleProductID, so this
    ''' command cannot change a row's key. If no row has that key, ExecuteNonQuery returns 0 and
    ''' nothing changes.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strCommandText As String

        strCommandText = "UPDATE [SalesProducts]" + vbNewLine +
                         "SET [fldSaleProductCode] = @fldSaleProductCode, [fldSaleProductWeight] = @fldSaleProductWeight, [fldSaleProductPrice] = @fldSaleProductPrice, [fldSaleProductQuantity] = @fldSaleProductQuantity, [fldSaleProductDescription] = @fldSaleProductDescription, [fldSaleProductTax] = @fldSaleProductTax, [fldSaleProductPriceOrg] = @fldSaleProductPriceOrg, [fldSaleProductPricePerUnit] = @fldSaleProductPricePerUnit, [fldSaleProductManualWeight] = @fldSaleProductManualWeight, [fldSaleProductManualPrice] = @fldSaleProductManualPrice, [fldSaleProductWeightBased] = @fldSaleProductWeightBased, [fldSaleProductCostPrice] = @fldSaleProductCostPrice, [GiftCardID] = @GiftCardID, [ScannedBarcode] = @ScannedBarcode, [IsWeightCalculated] = @IsWeightCalculated, [ParentSaleProductID] = @ParentSaleProductID, [PosKitItemID] = @PosKitItemID, [PosKitID] = @PosKitID, [Notes] = @Notes, [IsSpecial] = @IsSpecial, [PriceBreakPricePerUnitIncTax] = @PriceBreakPricePerUnitIncTax, [PriceBreakTaxPerItem] = @PriceBreakTaxPerItem, [Taxable] = @Taxable, [ProductPLU] = @ProductPLU, [Printed] = @Printed, [GiftCardCode] = @GiftCardCode, [IsPriceBreak] = @IsPriceBreak, [PosProductOptionID] = @PosProductOptionID, [IsSurchargeRow] = @IsSurchargeRow, [IsDiscountable] = @IsDiscountable" + vbNewLine +
                         "WHERE ([fldSaleID] = @fldSaleID) And ([fldSaleProductID] = @fldSaleProductID)"

        Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

        ' The two key parameters are used only in the WHERE clause, and the rest feed the SET
        ' list. All values start unset and must be filled by the caller.
        scCommand.Parameters.Add("@fldSaleID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldSaleProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@fldSaleProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldSaleProductWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldSaleProductPrice", SqlDbType.Money)
        scCommand.Parameters.Add("@fldSaleProductQuantity", SqlDbType.Int)
        scCommand.Parameters.Add("@fldSaleProductDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldSaleProductTax", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldSaleProductPriceOrg", SqlDbType.Money)
        scCommand.Parameters.Add("@fldSaleProductPricePerUnit", SqlDbType.Money)
        scCommand.Parameters.Add("@fldSaleProductManualWeight", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSaleProductManualPrice", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSaleProductWeightBased", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSaleProductCostPrice", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@GiftCardID", SqlDbType.Int)
        scCommand.Parameters.Add("@ScannedBarcode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsWeightCalculated", SqlDbType.Bit)
        scCommand.Parameters.Add("@ParentSaleProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@PosKitItemID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@PosKitID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@Notes", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsSpecial", SqlDbType.Bit)
        scCommand.Parameters.Add("@PriceBreakPricePerUnitIncTax", SqlDbType.Money)
        scCommand.Parameters.Add("@PriceBreakTaxPerItem", SqlDbType.Money)
        scCommand.Parameters.Add("@Taxable", SqlDbType.Bit)
        scCommand.Parameters.Add("@ProductPLU", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Printed", SqlDbType.Bit)
        scCommand.Parameters.Add("@GiftCardCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsPriceBreak", SqlDbType.Bit)
        scCommand.Parameters.Add("@PosProductOptionID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@IsSurchargeRow", SqlDbType.Bit)
        scCommand.Parameters.Add("@IsDiscountable", SqlDbType.Bit)

        Return scCommand

    End Function

    ''' <summary>
    ''' Removes at most one row, chosen by the composite key. ExecuteNonQuery returns 0 when that
    ''' key is not present.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strCommandText As String

        strCommandText = "DELETE FROM [SalesProducts]" & vbNewLine &
                         "WHERE ([fldSaleID] = @fldSaleID) And ([fldSaleProductID] = @fldSaleProductID)"

        Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

        scCommand.Parameters.Add("@fldSaleID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldSaleProductID", SqlDbType.Int)

        Return scCommand

    End Function
#End Region
End Class
