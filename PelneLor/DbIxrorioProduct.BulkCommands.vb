' Builds set-based SQL commands that bring the [Product] table in line with rows staged in a
' [#Source] temporary table. It also holds a bracket-quoting helper, a loader for active products
' and a holder of column positions. The staged rows must already be in [#Source] on the same
' connection before either command runs, because a # table belongs to the session that created it.
' CreateBulkMerge inserts, updates or deletes by product code and reports each change with the
' staged row's [__RecordIndex__]. CreateBulkDelete removes every product whose code matches a
' staged row. Both commands use the caller's connection and transaction and the class-wide
' SQLTIMEOUT value.
Imports System.Data.SqlClient

Partial Public Class DbIxrorioProduct
	Implements System.ComponentModel.INotifyPropertyChanged

	#Region " Bulk Methods "

	''' <summary>
	''' Returns an unexecuted command whose text depends on the three flags. At least one flag must
	''' be true, because SQL Server rejects a MERGE with no WHEN clause. The partition fields narrow
	''' both matching and deletion. When deletion is requested with partition fields, the caller
	''' must add one parameter per field before running the command. Running it returns one result
	''' row for each inserted, updated or deleted product.
	''' </summary>
	Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Collects the MERGE OUTPUT rows. NVARCHAR(10) is wide enough for the action names INSERT,
		' UPDATE and DELETE, and the BIGINT column receives the staged row index.
		Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" + vbNewLine
		' Codes match when they are equal or when both are NULL, because a plain = never matches
		' NULL; without this, a staged row with a NULL code would be inserted again on every run.
		' COLLATE DATABASE_DEFAULT on both sides avoids a collation conflict between [#Source],
		' whose text columns may carry tempdb's collation, and [Product].
		strSql += "MERGE INTO [Product] AS d" + vbNewLine & "USING [#Source] AS s" + vbNewLine + "ON (((d.[fldProductCode] IS NOT NULL AND s.[fldProductCode] IS NOT NULL AND d.[fldProductCode] COLLATE DATABASE_DEFAULT = s.[fldProductCode] COLLATE DATABASE_DEFAULT) OR (d.[fldProductCode] IS NULL AND s.[fldProductCode] IS NULL)))" + vbNewLine

		' add partition conditions
		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			' Each partition field adds an equality to the ON clause, so a staged row only matches
			' a product in the same partition. For example, {"fldSpecieCode"} appends AND
			' (d.[fldSpecieCode] = s.[fldSpecieCode]). Because this uses a plain =, a NULL
			' partition value on either side never matches.
			strSql += "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) + ")" + vbNewLine
		End If

		If blnInsert Then
			' Staged rows with no matching product become new rows, with every listed column
			' copied from the staged row, the code included.
			strSql += "WHEN NOT MATCHED BY TARGET" + vbNewLine
			strSql += "    THEN INSERT ([fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductMinLevel2], [fldProductMaxLevel], [fldProductLevelDays], [fldProductLevelDays2], [fldProductLastPrint], [fldProductTriger], [fldProductLastWarning], [fldProductMaxLevel2], [fldProductLevelWeight], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductPackedWeight], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductCustom1], [fldProductCustom2], [fldProductCustom3], [fldProductCustomText1], [fldProductCustomText2], [fldProductRetailReadyPackage], [fldPriceRetailCost], [fldPriceRetailPrice1], [fldPriceRetailPrice2], [fldPriceRetailPrice3], [fldPriceRetailPrice4], [fldPriceRetailPrice5], [fldPriceRetailPrice6], [fldProductRetailReadyDescription], [fldProductPickedTarget], [fldProductPickedTargetWeight], [fldProductRetailReadyFixWeight], [fldProductPiecesDependent], [fldPriceRetailPrice7], [fldPriceRetailPrice8], [fldPriceRetailPrice9], [fldPriceRetailPrice10], [fldProductHideReplenishment], [fldProductWarningDays], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductCustom4], [fldProductCustom5], [ProductIsSynch], [ProductLabel], [ProductPrice2], [ProductPosForeColor], [ProductPosBackColor], [ProductPosSortOrder], [ProductMinPrice], [PosAllowDiscount], [IgnoreVariableMeasure], [ProductGLCode], [fldMSARoastCombiOvenGradeID], [fldMSASousVideDicedGradeID], [fldMSARoastCold2GradeID], [fldMSARoastCold10GradeID], [fldModifiedDate], [fldProductCartonTareWeight], [IntegrationSystemProductSource], [IntegrationSystemProductID], [ProductFamilyBarcode], [fldProductNutritionTransFats], [fldProductNutritionPolyunsaturatedFats], [fldProductNutritionMonounsaturatedFats])" + vbNewLine
			' The VALUES list is positional, so its order must stay the same as the column list
			' above. A column added to one list must go in at the same place in the other.
			strSql += "    VALUES (s.[fldProductCode], s.[fldProductEANBarcode], s.[fldProductGeneralStatement], s.[fldProductDescription], s.[fldProductFixWeight], s.[fldProductMinWeight], s.[fldProductMaxWeight], s.[fldProductMSAGrade], s.[fldProductHungStyle], s.[fldMSAGrillGradeID], s.[fldMSACornGradeID], s.[fldMSARoastGradeID], s.[fldMSAStirFryGradeID], s.[fldMSASlowCookGradeID], s.[fldMSAThinSliceGradeID], s.[fldProductActive], s.[fldProductEnterPieces], s.[fldProductPrice], s.[fldProductUseExpiry], s.[fldProductTareWeight], s.[fldProductTypeID], s.[fldProductTax], s.[fldProductWeightBase], s.[fldSpecieCode], s.[fldProductPackage], s.[fldProductGrade], s.[fldProductAccountingCode], s.[fldProductMinLevel], s.[fldProductValue], s.[fldProductLevel], s.[fldProductPieces], s.[fldProductMinLevel2], s.[fldProductMaxLevel], s.[fldProductLevelDays], s.[fldProductLevelDays2], s.[fldProductLastPrint], s.[fldProductTriger], s.[fldProductLastWarning], s.[fldProductMaxLevel2], s.[fldProductLevelWeight], s.[fldProductCounter], s.[fldProductShelfSize], s.[fldProductPicked], s.[fldProductLocationID], s.[fldProductCustCode], s.[fldProductNonInventory], s.[fldProductPackets], s.[fldProductPacked], s.[fldProductPackedWeight], s.[fldProductNutritionAllergens], s.[fldProductNutritionIngredients], s.[fldProductNutritionPotassium], s.[fldProductNutritionSodium], s.[fldProductNutritionSugars], s.[fldProductNutritionCarbTotal], s.[fldProductNutritionFat], s.[fldProductNutritionFatTotal], s.[fldProductNutritionProtein], s.[fldProductNutritionEnergy], s.[fldProductNutritionSize], s.[fldProductNutritionServes], s.[fldProductCategoryID], s.[fldProductCustom1], s.[fldProductCustom2], s.[fldProductCustom3], s.[fldProductCustomText1], s.[fldProductCustomText2], s.[fldProductRetailReadyPackage], s.[fldPriceRetailCost], s.[fldPriceRetailPrice1], s.[fldPriceRetailPrice2], s.[fldPriceRetailPrice3], s.[fldPriceRetailPrice4], s.[fldPriceRetailPrice5], s.[fldPriceRetailPrice6], s.[fldProductRetailReadyDescription], s.[fldProductPickedTarget], s.[fldProductPickedTargetWeight], s.[fldProductRetailReadyFixWeight], s.[fldProductPiecesDependent], s.[fldPriceRetailPrice7], s.[fldPriceRetailPrice8], s.[fldPriceRetailPrice9], s.[fldPriceRetailPrice10], s.[fldProductHideReplenishment], s.[fldProductWarningDays], s.[fldMSAShabuShabuGradeID], s.[fldMSAYakinikuGradeID], s.[fldProductFrozen], s.[fldProductExport], s.[fldProductCustom4], s.[fldProductCustom5], s.[ProductIsSynch], s.[ProductLabel], s.[ProductPrice2], s.[ProductPosForeColor], s.[ProductPosBackColor], s.[ProductPosSortOrder], s.[ProductMinPrice], s.[PosAllowDiscount], s.[IgnoreVariableMeasure], s.[ProductGLCode], s.[fldMSARoastCombiOvenGradeID], s.[fldMSASousVideDicedGradeID], s.[fldMSARoastCold2GradeID], s.[fldMSARoastCold10GradeID], s.[fldModifiedDate], s.[fldProductCartonTareWeight], s.[IntegrationSystemProductSource], s.[IntegrationSystemProductID], s.[ProductFamilyBarcode], s.[fldProductNutritionTransFats], s.[fldProductNutritionPolyunsaturatedFats], s.[fldProductNutritionMonounsaturatedFats])" + vbNewLine
		End If

		' Deletion removes products that have no staged counterpart. [#Source] must therefore hold
		' the complete wanted set for the rows in scope, not just the changed rows.
		If blnDelete Then
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				' With partition fields, only unmatched products in the partition named by the @
				' parameters are deleted. For {"fldSpecieCode"} the clause reads WHEN NOT MATCHED
				' BY SOURCE AND (d.[fldSpecieCode] = @fldSpecieCode). The caller must add a
				' parameter named @ followed by the field name exactly as it was passed. Products
				' in other partitions are left untouched.
				strSql += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) + ")" + vbNewLine
			Else
				' Without partition fields, every product absent from [#Source] is deleted, so an
				' empty [#Source] clears the whole table.
				strSql += "WHEN NOT MATCHED BY SOURCE" + vbNewLine
			End If
			strSql += "    THEN DELETE" + vbNewLine
		End If

		If blnUpdate Then
			' Matched rows are updated only when the staged modified-flag column holds 1. Other
			' matched rows keep their stored values and produce no OUTPUT row. The column named by
			' BULK_MERGE_MODIFIED_FLAG_FIELD must exist in [#Source].
			strSql += "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			' The code is the match key, so it is left out of the SET list. Every other inserted
			' column is copied, which means a NULL in the staged row overwrites the stored value.
			strSql += "    THEN UPDATE SET d.[fldProductEANBarcode] = s.[fldProductEANBarcode], d.[fldProductGeneralStatement] = s.[fldProductGeneralStatement], d.[fldProductDescription] = s.[fldProductDescription], d.[fldProductFixWeight] = s.[fldProductFixWeight], d.[fldProductMinWeight] = s.[fldProductMinWeight], d.[fldProductMaxWeight] = s.[fldProductMaxWeight], d.[fldProductMSAGrade] = s.[fldProductMSAGrade], d.[fldProductHungStyle] = s.[fldProductHungStyle], d.[fldMSAGrillGradeID] = s.[fldMSAGrillGradeID], d.[fldMSACornGradeID] = s.[fldMSACornGradeID], d.[fldMSARoastGradeID] = s.[fldMSARoastGradeID], d.[fldMSAStirFryGradeID] = s.[fldMSAStirFryGradeID], d.[fldMSASlowCookGradeID] = s.[fldMSASlowCookGradeID], d.[fldMSAThinSliceGradeID] = s.[fldMSAThinSliceGradeID], d.[fldProductActive] = s.[fldProductActive], d.[fldProductEnterPieces] = s.[fldProductEnterPieces], d.[fldProductPrice] = s.[fldProductPrice], d.[fldProductUseExpiry] = s.[fldProductUseExpiry], d.[fldProductTareWeight] = s.[fldProductTareWeight], d.[fldProductTypeID] = s.[fldProductTypeID], d.[fldProductTax] = s.[fldProductTax], d.[fldProductWeightBase] = s.[fldProductWeightBase], d.[fldSpecieCode] = s.[fldSpecieCode], d.[fldProductPackage] = s.[fldProductPackage], d.[fldProductGrade] = s.[fldProductGrade], d.[fldProductAccountingCode] = s.[fldProductAccountingCode], d.[fldProductMinLevel] = s.[fldProductMinLevel], d.[fldProductValue] = s.[fldProductValue], d.[fldProductLevel] = s.[fldProductLevel], d.[fldProductPieces] = s.[fldProductPieces], d.[fldProductMinLevel2] = s.[fldProductMinLevel2], d.[fldProductMaxLevel] = s.[fldProductMaxLevel], d.[fldProductLevelDays] = s.[fldProductLevelDays], d.[fldProductLevelDays2] = s.[fldProductLevelDays2], d.[fldProductLastPrint] = s.[fldProductLastPrint], d.[fldProductTriger] = s.[fldProductTriger], d.[fldProductLastWarning] = s.[fldProductLastWarning], d.[fldProductMaxLevel2] = s.[fldProductMaxLevel2], d.[fldProductLevelWeight] = s.[fldProductLevelWeight], d.[fldProductCounter] = s.[fldProductCounter], d.[fldProductShelfSize] = s.[fldProductShelfSize], d.[fldProductPicked] = s.[fldProductPicked], d.[fldProductLocationID] = s.[fldProductLocationID], d.[fldProductCustCode] = s.[fldProductCustCode], d.[fldProductNonInventory] = s.[fldProductNonInventory], d.[fldProductPackets] = s.[fldProductPackets], d.[fldProductPacked] = s.[fldProductPacked], d.[fldProductPackedWeight] = s.[fldProductPackedWeight], d.[fldProductNutritionAllergens] = s.[fldProductNutritionAllergens], d.[fldProductNutritionIngredients] = s.[fldProductNutritionIngredients], d.[fldProductNutritionPotassium] = s.[fldProductNutritionPotassium], d.[fldProductNutritionSodium] = s.[fldProductNutritionSodium], d.[fldProductNutritionSugars] = s.[fldProductNutritionSugars], d.[fldProductNutritionCarbTotal] = s.[fldProductNutritionCarbTotal], d.[fldProductNutritionFat] = s.[fldProductNutritionFat], d.[fldProductNutritionFatTotal] = s.[fldProductNutritionFatTotal], d.[fldProductNutritionProtein] = s.[fldProductNutritionProtein], d.[fldProductNutritionEnergy] = s.[fldProductNutritionEnergy], d.[fldProductNutritionSize] = s.[fldProductNutritionSize], d.[fldProductNutritionServes] = s.[fldProductNutritionServes], d.[fldProductCategoryID] = s.[fldProductCategoryID], d.[fldProductCustom1] = s.[fldProductCustom1], d.[fldProductCustom2] = s.[fldProductCustom2], d.[fldProductCustom3] = s.[fldProductCustom3], d.[fldProductCustomText1] = s.[fldProductCustomText1], d.[fldProductCustomText2] = s.[fldProductCustomText2], d.[fldProductRetailReadyPackage] = s.[fldProductRetailReadyPackage], d.[fldPriceRetailCost] = s.[fldPriceRetailCost], d.[fldPriceRetailPrice1] = s.[fldPriceRetailPrice1], d.[fldPriceRetailPrice2] = s.[fldPriceRetailPrice2], d.[fldPriceRetailPrice3] = s.[fldPriceRetailPrice3], d.[fldPriceRetailPrice4] = s.[fldPriceRetailPrice4], d.[fldPriceRetailPrice5] = s.[fldPriceRetailPrice5], d.[fldPriceRetailPrice6] = s.[fldPriceRetailPrice6], d.[fldProductRetailReadyDescription] = s.[fldProductRetailReadyDescription], d.[fldProductPickedTarget] = s.[fldProductPickedTarget], d.[fldProductPickedTargetWeight] = s.[fldProductPickedTargetWeight], d.[fldProductRetailReadyFixWeight] = s.[fldProductRetailReadyFixWeight], d.[fldProductPiecesDependent] = s.[fldProductPiecesDependent], d.[fldPriceRetailPrice7] = s.[fldPriceRetailPrice7], d.[fldPriceRetailPrice8] = s.[fldPriceRetailPrice8], d.[fldPriceRetailPrice9] = s.[fldPriceRetailPrice9], d.[fldPriceRetailPrice10] = s.[fldPriceRetailPrice10], d.[fldProductHideReplenishment] = s.[fldProductHideReplenishment], d.[fldProductWarningDays] = s.[fldProductWarningDays], d.[fldMSAShabuShabuGradeID] = s.[fldMSAShabuShabuGradeID], d.[fldMSAYakinikuGradeID] = s.[fldMSAYakinikuGradeID], d.[fldProductFrozen] = s.[fldProductFrozen], d.[fldProductExport] = s.[fldProductExport], d.[fldProductCustom4] = s.[fldProductCustom4], d.[fldProductCustom5] = s.[fldProductCustom5], d.[ProductIsSynch] = s.[ProductIsSynch], d.[ProductLabel] = s.[ProductLabel], d.[ProductPrice2] = s.[ProductPrice2], d.[ProductPosForeColor] = s.[ProductPosForeColor], d.[ProductPosBackColor] = s.[ProductPosBackColor], d.[ProductPosSortOrder] = s.[ProductPosSortOrder], d.[ProductMinPrice] = s.[ProductMinPrice], d.[PosAllowDiscount] = s.[PosAllowDiscount], d.[IgnoreVariableMeasure] = s.[IgnoreVariableMeasure], d.[ProductGLCode] = s.[ProductGLCode], d.[fldMSARoastCombiOvenGradeID] = s.[fldMSARoastCombiOvenGradeID], d.[fldMSASousVideDicedGradeID] = s.[fldMSASousVideDicedGradeID], d.[fldMSARoastCold2GradeID] = s.[fldMSARoastCold2GradeID], d.[fldMSARoastCold10GradeID] = s.[fldMSARoastCold10GradeID], d.[fldModifiedDate] = s.[fldModifiedDate], d.[fldProductCartonTareWeight] = s.[fldProductCartonTareWeight], d.[IntegrationSystemProductSource] = s.[IntegrationSystemProductSource], d.[IntegrationSystemProductID] = s.[IntegrationSystemProductID], d.[ProductFamilyBarcode] = s.[ProductFamilyBarcode], d.[fldProductNutritionTransFats] = s.[fldProductNutritionTransFats], d.[fldProductNutritionPolyunsaturatedFats] = s.[fldProductNutritionPolyunsaturatedFats], d.[fldProductNutritionMonounsaturatedFats] = s.[fldProductNutritionMonounsaturatedFats]" + vbNewLine
		End If

		' $action gives INSERT, UPDATE or DELETE for each affected row, and s.[__RecordIndex__]
		' ties that row back to its staged row. A DELETE has no source row, so its index comes
		' back NULL. Writing into a table variable, rather than straight to the client, keeps the
		' statement valid if [Product] has enabled triggers, which a bare OUTPUT clause does not
		' allow.
		strSql += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		' Hands the collected rows back as the command's result set, for the caller to read after
		' running the merge.
		strSql += "SELECT * FROM @Output"

		' The command is built but not run. stTransaction may be Nothing when the connection has
		' no pending transaction; otherwise it must be that connection's active transaction.
		Dim scommandRet As New SqlCommand(strSql, scConnection, stTransaction)
		' SQLTIMEOUT replaces the 30-second default of SqlCommand for this statement.
		scommandRet.CommandTimeout = SQLTIMEOUT
		Return scommandRet

	End Function

	''' <summary>
	''' Builds, without running, a command that deletes every [Product] row whose code matches a
	''' staged row in [#Source], using the same NULL-aware, collation-neutral match as the merge.
	''' Unlike the merge's delete branch, it ignores partitions and returns no rows. The caller can
	''' learn only the affected row count.
	''' </summary>
	Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim strSql As String = "DELETE d" + vbNewLine
		' Two NULL codes also count as a match, so a single staged row with a NULL code deletes
		' every product whose code is NULL. Duplicate staged codes still delete each matching
		' product only once.
		strSql += "FROM [Product] d" & vbNewLine & "INNER JOIN [#Source] s ON (((d.[fldProductCode] IS NOT NULL AND s.[fldProductCode] IS NOT NULL AND d.[fldProductCode] COLLATE DATABASE_DEFAULT = s.[fldProductCode] COLLATE DATABASE_DEFAULT) OR (d.[fldProductCode] IS NULL AND s.[fldProductCode] IS NULL)))"

		' Uses the same connection, transaction and timeout rules as the merge command.
		Dim scommandRet As New SqlCommand(strSql, scConnection, stTransaction)
		scommandRet.CommandTimeout = SQLTIMEOUT
		Return scommandRet

	End Function

	#End Region

	''' <summary>
	''' Wraps a name in square brackets and doubles any closing bracket inside it, so SQL Server
	''' reads the whole name as one identifier. For example, a]b becomes [a]]b]. A Nothing name
	''' throws, because Replace is called on it.
	''' </summary>
	Protected Shared Function EscapeSqlName(ByVal strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	' return all active products
	Public Shared Function LoadAllActive(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbIxrorioProduct)
		' Keeps only products whose [fldProductActive] equals 1, so a product with NULL in that
		' column is not returned. Because the Return sits inside Using, LoadFromCommandList runs
		' before the command is disposed.
		Using cmd As SqlCommand = CreateSelect(New String() {"[fldProductActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(cmd)
		End Using
	End Function

	Partial Public NotInheritable Class Ordinals
		''' <summary>
		''' Each field is an Integer that stays 0 until it is assigned. The fields follow the same
		''' column order as the merge's INSERT list, starting with the product code.
		''' </summary>
		Public FieldProductCode As Integer
		Public FieldProductEANBarcode As Integer
		Public FieldProductGeneralStatement As Integer
		Public FieldProductDescription As Integer
		Public FieldProductFixWeight As Integer
		Public FieldProductMinWeight As Integer
		Public FieldProductMaxWeight As Integer
		Public FieldProductMSAGrade As Integer
		Public FieldProductHungStyle As Integer
		Public FieldMSAGrillGradeID As Integer
		Public FieldMSACornGradeID As Integer
		Public FieldMSARoastGradeID As Integer
		Public FieldMSAStirFryGradeID As Integer
		Public FieldMSASlowCookGradeID As Integer
		Public FieldMSAThinSliceGradeID As Integer
		Public FieldProductActive As Integer
		Public FieldProductEnterPieces As Integer
		Public FieldProductPrice As Integer
		Public FieldProductUseExpiry As Integer
		Public FieldProductTareWeight As Integer
		Public FieldProductTypeID As Integer
		Public FieldProductTax As Integer
		Public FieldProductWeightBase As Integer
		Public FieldSpecieCode As Integer
		Public FieldProductPackage As Integer
		Public FieldProductGrade As Integer
		Public FieldProductAccountingCode As Integer
		Public FieldProductMinLevel As Integer
		Public FieldProductValue As Integer
		Public FieldProductLevel As Integer
		Public FieldProductPieces As Integer
		Public FieldProductMinLevel2 As Integer
		Public FieldProductMaxLevel As Integer
		Public FieldProductLevelDays As Integer
		Public FieldProductLevelDays2 As Integer
		Public FieldProductLastPrint As Integer
		Public FieldProductTriger As Integer
		Public FieldProductLastWarning As Integer
		Public FieldProductMaxLevel2 As Integer
		Public FieldProductLevelWeight As Integer
		Public FieldProductCounter As Integer
		Public FieldProductShelfSize As Integer
		Public FieldProductPicked As Integer
		Public FieldProductLocationID As Integer
		Public FieldProductCustCode As Integer
		Public FieldProductNonInventory As Integer
		Public FieldProductPackets As Integer
		Public FieldProductPacked As Integer
		Public FieldProductPackedWeight As Integer
		Public FieldProductNutritionAllergens As Integer
		Public FieldProductNutritionIngredients As Integer
		Public FieldProductNutritionPotassium As Integer
		Public FieldProductNutritionSodium As Integer
		Public FieldProductNutritionSugars As Integer
		Public FieldProductNutritionCarbTotal As Integer
		Public FieldProductNutritionFat As Integer
		Public FieldProductNutritionFatTotal As Integer
		Public FieldProductNutritionProtein As Integer
		Public FieldProductNutritionEnergy As Integer
		Public FieldProductNutritionSize As Integer
		Public FieldProductNutritionServes As Integer
		Public FieldProductCategoryID As Integer
		Public FieldProductCustom1 As Integer
		Public FieldProductCustom2 As Integer
		Public FieldProductCustom3 As Integer
		Public FieldProductCustomText1 As Integer
		Public FieldProductCustomText2 As Integer
		Public FieldProductRetailReadyPackage As Integer
		Public FieldPriceRetailCost As Integer
		Public FieldPriceRetailPrice1 As Integer
		Public FieldPriceRetailPrice2 As Integer
		Public FieldPriceRetailPrice3 As Integer
		Public FieldPriceRetailPrice4 As Integer
		Public FieldPriceRetailPrice5 As Integer
		Public FieldPriceRetailPrice6 As Integer
		Public FieldProductRetailReadyDescription As Integer
		Public FieldProductPickedTarget As Integer
		Public FieldProductPickedTargetWeight As Integer
		Public FieldProductRetailReadyFixWeight As Integer
		Public FieldProductPiecesDependent As Integer
		Public FieldPriceRetailPrice7 As Integer
		Public FieldPriceRetailPrice8 As Integer
		Public FieldPriceRetailPrice9 As Integer
		Public FieldPriceRetailPrice10 As Integer
		Public FieldProductHideReplenishment As Integer
		Public FieldProductWarningDays As Integer
		Public FieldMSAShabuShabuGradeID As Integer
		Public FieldMSAYakinikuGradeID As Integer
		Public FieldProductFrozen As Integer
		Public FieldProductExport As Integer
		Public FieldProductCustom4 As Integer
		Public FieldProductCustom5 As Integer
		''' <summary>
		''' Columns without the fld prefix, such as [ProductIsSynch], map to fields named Field
		''' followed by the column name.
		''' </summary>
		Public FieldProductIsSynch As Integer
		Public FieldProductLabel As Integer
		Public FieldProductPrice2 As Integer
		Public FieldProductPosForeColor As Integer
		Public FieldProductPosBackColor As Integer
		Public FieldProductPosSortOrder As Integer
		Public FieldProductMinPrice As Integer
		Public FieldPosAllowDiscount As Integer
		Public FieldIgnoreVariableMeasure As Integer
		Public FieldProductGLCode As Integer
		''' <summary>
		''' From here on some names keep the column's own fld prefix, so look them up as Fieldfld
		''' followed by the rest of the column name.
		''' </summary>
		Public FieldfldMSARoastCombiOvenGradeID As Integer
		Public FieldfldMSASousVideDicedGradeID As Integer
		Public FieldfldMSARoastCold2GradeID As Integer
		Public FieldfldMSARoastCold10GradeID As Integer
		Public FieldfldModifiedDate As Integer
		Public FieldfldProductCartonTareWeight As Integer
		Public FieldIntegrationSystemProductSource As Integer
		Public FieldIntegrationSystemProductID As Integer
		Public FieldProductFamilyBarcode As Integer
		Public FieldfldProductNutritionTransFats As Integer
		Public FieldfldProductNutritionPolyunsaturatedFats As Integer
		''' <summary>
		''' Last field, for the last column in the merge's INSERT and UPDATE lists.
		''' </summary>
		Public FieldfldProductNutritionMonounsaturatedFats As Integer
	End Class

End Class
