' Builds the SQL for bulk MERGE and DELETE against the SalesProducts table, loads rows by sale or
' by the composite key, and maps reader columns to ordinals. The bulk commands read from a #Source
' temp table on the same connection, so that table must already be filled before they run. Rows
' are matched on the pair fldSaleID and fldSaleProductID. The merge writes one row per affected
' record to @Output and returns it with a final SELECT, so callers can link each action back to a
' source row through __RecordIndex__. Ordinals resolves column positions once per reader, and
' Changes holds the insert, update and delete counts.
Option Strict On

Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Threading.Tasks

Partial Public Class DbIxrorioSaleProduct
    Implements INotifyPropertyChanged

#Region "Constants"

#End Region

#Region "Properties"

#End Region

#Region "Bulk Merge Support"
    ''' <summary>
    ''' Assembles the MERGE text clause by clause from the three flags, so any mix of insert, update
    ''' and delete can be requested. With all three flags False, only the ON match and the OUTPUT
    ''' remain, and the statement changes no rows. No parameters are added here, so the caller must
    ''' add any that the text refers to before executing.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The key match treats two NULLs as equal. For example, a target row with fldSaleID NULL
        ' and fldSaleProductID 5 matches a source row with NULL and 5, whereas plain equality
        ' would never match them.
        Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
            "MERGE INTO [SalesProducts] AS d" & vbCrLf &
            "USING [#Source] AS s" & vbCrLf &
            "ON (((d.[fldSaleID] IS NOT NULL AND s.[fldSaleID] IS NOT NULL AND d.[fldSaleID] = s.[fldSaleID]) OR (d.[fldSaleID] IS NULL AND s.[fldSaleID] IS NULL))) AND (((d.[fldSaleProductID] IS NOT NULL AND s.[fldSaleProductID] IS NOT NULL AND d.[fldSaleProductID] = s.[fldSaleProductID]) OR (d.[fldSaleProductID] IS NULL AND s.[fldSaleProductID] IS NULL)))" & vbCrLf

        ' Each partition field narrows the match with plain equality. Unlike the key columns, a
        ' NULL partition value on either side therefore never matches. For example, fields
        ' {"StoreID"} append AND (d.[StoreID] = s.[StoreID]).
        If ((Not astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
            strSql &= "AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
        End If

        ' Source rows with no matching target row are inserted with every column, including both
        ' key columns.
        If (blnInsert) Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql &= "    THEN INSERT ([fldSaleID], [fldSaleProductID], [fldSaleProductCode], [fldSaleProductWeight], [fldSaleProductPrice], [fldSaleProductQuantity], [fldSaleProductDescription], [fldSaleProductTax], [fldSaleProductPriceOrg], [fldSaleProductPricePerUnit], [fldSaleProductManualWeight], [fldSaleProductManualPrice], [fldSaleProductWeightBased], [fldSaleProductCostPrice], [GiftCardID], [ScannedBarcode], [IsWeightCalculated], [ParentSaleProductID], [PosKitItemID], [PosKitID], [Notes], [IsSpecial], [PriceBreakPricePerUnitIncTax], [PriceBreakTaxPerItem], [Taxable], [ProductPLU], [Printed], [GiftCardCode], [IsPriceBreak], [PosProductOptionID], [IsSurchargeRow], [IsDiscountable])" & vbCrLf
            strSql &= "    VALUES (s.[fldSaleID], s.[fldSaleProductID], s.[fldSaleProductCode], s.[fldSaleProductWeight], s.[fldSaleProductPrice], s.[fldSaleProductQuantity], s.[fldSaleProductDescription], s.[fldSaleProductTax], s.[fldSaleProductPriceOrg], s.[fldSaleProductPricePerUnit], s.[fldSaleProductManualWeight], s.[fldSaleProductManualPrice], s.[fldSaleProductWeightBased], s.[fldSaleProductCostPrice], s.[GiftCardID], s.[ScannedBarcode], s.[IsWeightCalculated], s.[ParentSaleProductID], s.[PosKitItemID], s.[PosKitID], s.[Notes], s.[IsSpecial], s.[PriceBreakPricePerUnitIncTax], s.[PriceBreakTaxPerItem], s.[Taxable], s.[ProductPLU], s.[Printed], s.[GiftCardCode], s.[IsPriceBreak], s.[PosProductOptionID], s.[IsSurchargeRow], s.[IsDiscountable])" & vbCrLf
        End If
        If (blnDelete) Then
            ' With partition fields, deletion is limited to target rows whose partition columns
            ' equal the @-parameters of the same names, so rows outside that partition survive
            ' even though #Source lacks them. Each field needs a parameter named "@" plus the raw
            ' field name, which is not escaped in this part.
            If ((Not astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                ' Without partition fields, every SalesProducts row that has no match in #Source
                ' is deleted.
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSql &= "    THEN DELETE" & vbCrLf
        End If
        If (blnUpdate) Then
            ' Only matched rows whose modified flag column equals 1 are rewritten, so unchanged
            ' source rows cost no update. The SET list leaves out the two key columns because they
            ' define the match.
            strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strSql &= "    THEN UPDATE SET d.[fldSaleProductCode] = s.[fldSaleProductCode], d.[fldSaleProductWeight] = s.[fldSaleProductWeight], d.[fldSaleProductPrice] = s.[fldSaleProductPrice], d.[fldSaleProductQuantity] = s.[fldSaleProductQuantity], d.[fldSaleProductDescription] = s.[fldSaleProductDescription], d.[fldSaleProductTax] = s.[fldSaleProductTax], d.[fldSaleProductPriceOrg] = s.[fldSaleProductPriceOrg], d.[fldSaleProductPricePerUnit] = s.[fldSaleProductPricePerUnit], d.[fldSaleProductManualWeight] = s.[fldSaleProductManualWeight], d.[fldSaleProductManualPrice] = s.[fldSaleProductManualPrice], d.[fldSaleProductWeightBased] = s.[fldSaleProductWeightBased], d.[fldSaleProductCostPrice] = s.[fldSaleProductCostPrice], d.[GiftCardID] = s.[GiftCardID], d.[ScannedBarcode] = s.[ScannedBarcode], d.[IsWeightCalculated] = s.[IsWeightCalculated], d.[ParentSaleProductID] = s.[ParentSaleProductID], d.[PosKitItemID] = s.[PosKitItemID], d.[PosKitID] = s.[PosKitID], d.[Notes] = s.[Notes], d.[IsSpecial] = s.[IsSpecial], d.[PriceBreakPricePerUnitIncTax] = s.[PriceBreakPricePerUnitIncTax], d.[PriceBreakTaxPerItem] = s.[PriceBreakTaxPerItem], d.[Taxable] = s.[Taxable], d.[ProductPLU] = s.[ProductPLU], d.[Printed] = s.[Printed], d.[GiftCardCode] = s.[GiftCardCode], d.[IsPriceBreak] = s.[IsPriceBreak], d.[PosProductOptionID] = s.[PosProductOptionID], d.[IsSurchargeRow] = s.[IsSurchargeRow], d.[IsDiscountable] = s.[IsDiscountable]" & vbCrLf
        End If
        ' $action yields INSERT, UPDATE or DELETE. For deleted rows there is no source row, so
        ' __RecordIndex__ comes out NULL.
        strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSql &= "SELECT * FROM @Output"

        ' The command is bound to the caller's connection and transaction, which keeps the #Source
        ' temp table visible to it.
        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Deletes every SalesProducts row whose key pair appears in #Source, using the same
    ''' NULL-equals-NULL key comparison as the merge.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbCrLf &
            "FROM [SalesProducts] d" & vbCrLf &
            "INNER JOIN [#Source] s ON (((d.[fldSaleID] IS NOT NULL AND s.[fldSaleID] IS NOT NULL AND d.[fldSaleID] = s.[fldSaleID]) OR (d.[fldSaleID] IS NULL AND s.[fldSaleID] IS NULL))) And (((d.[fldSaleProductID] IS NOT NULL AND s.[fldSaleProductID] IS NOT NULL AND d.[fldSaleProductID] = s.[fldSaleProductID]) OR (d.[fldSaleProductID] IS NULL AND s.[fldSaleProductID] IS NULL)))"

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it, so the name stays a
    ''' single identifier. For example, "a]b" becomes "[a]]b]". A Nothing name throws when Replace
    ''' is called.
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function
#End Region

#Region "Load Methods"
    ''' <summary>
    ''' Filters on fldSaleID through a BigInt parameter rather than by splicing the value into the
    ''' SQL. The Using block disposes the command once the list has been loaded.
    ''' </summary>
    Public Shared Function LoadBySaleID(lngSaleID As Long, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbIxrorioSaleProduct)
        Using cmdSelect As SqlCommand = CreateSelect({"[fldSaleID] = @fldSaleID"}, {New SqlParameter("@fldSaleID", SqlDbType.BigInt) With {.Value = lngSaleID}}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(cmdSelect)
        End Using
    End Function

#End Region

#Region "Helper Classes"
    ''' <summary>
    ''' Caches the column position of each field for one reader, so per-row reads can index by
    ''' number instead of searching by name.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldSaleID As Integer
        Public FieldSaleProductID As Integer
        Public FieldSaleProductCode As Integer
        Public FieldSaleProductWeight As Integer
        Public FieldSaleProductPrice As Integer
        Public FieldSaleProductQuantity As Integer
        Public FieldSaleProductDescription As Integer
        Public FieldSaleProductTax As Integer
        Public FieldSaleProductPriceOrg As Integer
        Public FieldSaleProductPricePerUnit As Integer
        Public FieldSaleProductManualWeight As Integer
        Public FieldSaleProductManualPrice As Integer
        Public FieldSaleProductWeightBased As Integer
        Public FieldSaleProductCostPrice As Integer
        Public FieldGiftCardID As Integer
        Public FieldScannedBarcode As Integer
        Public FieldIsWeightCalculated As Integer
        Public FieldParentSaleProductID As Integer
        Public FieldPosKitItemID As Integer
        Public FieldPosKitID As Integer
        Public FieldNotes As Integer
        Public FieldIsSpecial As Integer
        Public FieldPriceBreakPricePerUnitIncTax As Integer
        Public FieldPriceBreakTaxPerItem As Integer
        Public FieldTaxable As Integer
        Public FieldProductPLU As Integer
        Public FieldPrinted As Integer
        Public FieldGiftCardCode As Integer
        Public FieldIsPriceBreak As Integer
        Public FieldPosProductOptionID As Integer
        Public FieldIsSurchargeRow As Integer
        Public FieldIsDiscountable As Integer

        ''' <summary>
        ''' Column names are lowercased but the prefix is not, so a prefix must be given in lower
        ''' case to match. For example, prefix "sp_" finds column "SP_fldSaleID", while "SP_" finds
        ''' nothing.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFieldNames As New List(Of String)

            ' Collects every column name in reader order, so a name's list index equals its reader
            ' ordinal.
            For intField As Integer = 0 To drReader.FieldCount - 1
                lstFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' IndexOf returns -1 when a column is absent, which lets callers tell a missing column
            ' apart from one at position 0. If a name appears twice, the first position wins.
            FieldSaleID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleid"))
            FieldSaleProductID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductid"))
            FieldSaleProductCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductcode"))
            FieldSaleProductWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductweight"))
            FieldSaleProductPrice = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductprice"))
            FieldSaleProductQuantity = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductquantity"))
            FieldSaleProductDescription = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductdescription"))
            FieldSaleProductTax = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproducttax"))
            FieldSaleProductPriceOrg = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductpriceorg"))
            FieldSaleProductPricePerUnit = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductpriceperunit"))
            FieldSaleProductManualWeight = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductmanualweight"))
            FieldSaleProductManualPrice = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductmanualprice"))
            FieldSaleProductWeightBased = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductweightbased"))
            FieldSaleProductCostPrice = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsaleproductcostprice"))
            FieldGiftCardID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "giftcardid"))
            FieldScannedBarcode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "scannedbarcode"))
            FieldIsWeightCalculated = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "isweightcalculated"))
            FieldParentSaleProductID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "parentsaleproductid"))
            FieldPosKitItemID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "poskititemid"))
            FieldPosKitID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "poskitid"))
            FieldNotes = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "notes"))
            FieldIsSpecial = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "isspecial"))
            FieldPriceBreakPricePerUnitIncTax = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "pricebreakpriceperunitinctax"))
            FieldPriceBreakTaxPerItem = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "pricebreaktaxperitem"))
            FieldTaxable = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "taxable"))
            FieldProductPLU = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "productplu"))
            FieldPrinted = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "printed"))
            FieldGiftCardCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "giftcardcode"))
            FieldIsPriceBreak = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "ispricebreak"))
            FieldPosProductOptionID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "posproductoptionid"))
            FieldIsSurchargeRow = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "issurchargerow"))
            FieldIsDiscountable = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "isdiscountable"))

        End Sub

    End Class

    ''' <summary>
    ''' Counts of rows affected by one bulk operation, split by kind of change.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            ' Total is the sum of the three counts. For example, 3 inserted, 2 updated and 1
            ' deleted give a Total of 6.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

#End Region

#Region "Async Methods"
    ''' <summary>
    ''' Passing Nothing for both filter arguments counts the whole table. The scalar result is
    ''' narrowed with CInt, so it must convert to Integer.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using cmdCount As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(cmdCount))
        End Using
    End Function

    ''' <summary>
    ''' Awaiting inside the Using block keeps the command alive until the load finishes, and only
    ''' then disposes it.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbIxrorioSaleProduct))
        Using cmdSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(cmdSelect)
        End Using
    End Function

    ''' <summary>
    ''' Selects by the full composite key with typed parameters: fldSaleID as BigInt and
    ''' fldSaleProductID as Int.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(lngSaleID As Long, intSaleProductID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbIxrorioSaleProduct)
        Using cmdSelect As SqlCommand = CreateSelect({"[fldSaleID] = @fldSaleID", "[fldSaleProductID] = @fldSaleProductID"}, {CreateParam("@fldSaleID", SqlDbType.BigInt, lngSaleID), CreateParam("@fldSaleProductID", SqlDbType.Int, intSaleProductID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmdSelect)
        End Using
    End Function
#End Region

End Class
