' Reads, writes and deletes rows of the [Product] table for DbIxrorioProduct records, either one
' record at a time through parameterised commands or many at once through a session temp table
' named #Source. Single-record Save and Delete pick their statement from the record's new and
' dirty flags. The list-based Save, Sync and Delete fill #Source with SqlBulkCopy and then run one
' server-side merge or delete against it. The bulk paths create #Source, upload, run the command
' and then drop #Source, and BulkMerge clears the records' flags only after all of that has
' succeeded.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DbIxrorioProduct
	Implements System.ComponentModel.INotifyPropertyChanged


	''' <summary>
	''' Looks up a product by its code and returns the first matching row as a record, or Nothing
	''' when no row matches. CreateParam widens the VarChar parameter to NVarChar, and no sort or
	''' row limit is applied.
	''' </summary>
	Public Shared Function LoadByID(ByVal strProductCode As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbIxrorioProduct

		Using scCommand As SqlCommand = CreateSelect(New String() {
			"[fldProductCode] = @fldProductCode"
		}, New SqlParameter() {
			CreateParam("@fldProductCode", SqlDbType.VarChar, strProductCode)
		}, Nothing, scConnection, stTransaction)

			Return LoadFromCommand(scCommand)

		End Using

	End Function

	''' <summary>
	''' Persists one record. A new record goes through the insert command, and an existing dirty one
	''' goes through the update command. A clean existing record causes no database call at all, so
	''' the flags must be accurate before this is called.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

		If m_blnIsNew Then

			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				scCommand.ExecuteNonQuery()
				' The flags are cleared only after ExecuteNonQuery returns. If the statement
				' throws, the record stays new and can be saved again.
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using

		ElseIf m_blnIsDirty Then

			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using

		End If

	End Sub

	''' <summary>
	''' Removes one record's row. A record still marked new has never been written, so nothing is
	''' sent for it. The record's new and dirty flags are left as they were.
	''' </summary>
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

		If m_blnIsNew Then
			Return
		End If

		Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scCommand)
			scCommand.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Bulk-saves only the records that are new or dirty, dropping clean ones before upload so they
	''' are never sent. Inserts and updates are enabled and deletes are disabled, and the returned
	''' Changes holds the counts the merge reported. An empty or fully clean list still creates and
	''' drops #Source and runs the merge with no source rows.
	''' </summary>
	Public Shared Function Save(ByVal lstRecords As List(Of DbIxrorioProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		' The linked list only stages the filtered records and is turned into an array once
		' filtering is done.
		Dim lstChanged As New LinkedList(Of DbIxrorioProduct)

		For Each rec As DbIxrorioProduct In lstRecords
			If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then
				lstChanged.AddLast(rec)
			End If
		Next

		Return BulkMerge(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Unlike Save, this passes every record, clean ones included, and turns on the delete flag for
	''' CreateBulkMerge. Which target rows that flag affects is decided by the merge command
	''' CreateBulkMerge builds.
	''' </summary>
	Public Shared Function Sync(ByVal lstRecords As List(Of DbIxrorioProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Deletes the rows of all listed records in one statement through #Source and returns that
	''' statement's affected-row count. Unlike the single Delete, records marked new are not
	''' skipped, and their codes are uploaded like any other.
	''' </summary>
	Public Shared Function Delete(ByVal lstRecords As List(Of DbIxrorioProduct), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

	''' <summary>
	''' Runs the temp-table merge pipeline and returns the counts read from the merge's result rows.
	''' #Source is created before the Try, so a failure there propagates directly and nothing is
	''' dropped. Any exception inside the Try is held in objException so the Finally can tell
	''' whether the call failed, and it is rethrown only after the cleanup decision.
	''' </summary>
	Protected Shared Function BulkMerge(ByVal atRecords As DbIxrorioProduct(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

		Dim chgResult As Changes
		Dim objException As Exception = Nothing
		' #Source is a local temp table tied to this connection's session, so creating it fails if
		' an earlier call on the same connection left one behind. The drop in the Finally is what
		' lets the next bulk call create it again.
		CreateMergeSourceTempTable(scConnection, stTransaction)

		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				' ProcessMerge reads and closes the merge's reader before the command is disposed.
				' chgResult is read only when this succeeds, because any failure is rethrown
				' first.
				chgResult = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
			End Using
		Catch objEx As Exception
			objException = objEx
		Finally
			' When the caller supplies a transaction, the CREATE TABLE ran inside it, so the
			' caller's rollback also undoes it. Until that happens, another bulk call on this
			' connection fails at CREATE TABLE.
			If objException IsNot Nothing AndAlso stTransaction IsNot Nothing Then
				' do not destory the temp table if error occured inside a transaction
			Else
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' Rethrowing after the Finally keeps the cleanup decision apart from error reporting, and
		' the caller receives the exception object that was caught.
		If objException IsNot Nothing Then
			Throw objException
		End If

		' Flags are reset only after the merge and the cleanup have both succeeded. On any failure
		' the records keep their flags, so the same list can be submitted again.
		For Each rec As DbIxrorioProduct In atRecords
			rec.m_blnIsNew = False
			rec.m_blnIsDirty = False
		Next

		Return chgResult

	End Function

	''' <summary>
	''' Uploads only the product codes of the given records into a one-column #Source, then runs the
	''' command from CreateBulkDelete and returns its ExecuteNonQuery count. The Return inside the
	''' Try still passes through the Finally, so #Source is dropped on success too. The error
	''' handling and the rule of keeping the table on error inside a transaction match BulkMerge.
	''' </summary>
	Protected Shared Function BulkDelete(ByVal atRecords As DbIxrorioProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer

		Dim objException As Exception = Nothing
		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Try
			Using dtDelete As DataTable = CreateBulkDeleteTable()

				For Each rec As DbIxrorioProduct In atRecords
					Dim drRow As DataRow = dtDelete.NewRow()
					' SetRowDelete fills the row's single fldProductCode column from the record.
					rec.SetRowDelete(drRow)
					dtDelete.Rows.Add(drRow)
				Next

				' The caller's transaction must also be handed to SqlBulkCopy, because a bulk copy
				' on a connection with an open transaction is rejected unless it is given that
				' transaction.
				Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					sbcCopy.DestinationTableName = "#Source"

					' Columns are mapped by name rather than by position, so DataTable column
					' names must exactly match #Source column names, while their order does not
					' matter.
					For Each objColumn As DataColumn In dtDelete.Columns
						sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
					Next

					sbcCopy.WriteToServer(dtDelete)
				End Using
			End Using

			Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' The count is whatever the delete command reports as affected rows. Codes with no
				' matching product add nothing to it.
				Return scCommand.ExecuteNonQuery()
			End Using

		Catch objEx As Exception
			objException = objEx
		Finally
			If objException IsNot Nothing AndAlso stTransaction IsNot Nothing Then
				' do not destory the temp table if error occured inside a transaction
			Else
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If objException IsNot Nothing Then
			Throw objException
		End If

	End Function

	''' <summary>
	''' Executes the merge and tallies its result rows by the text in the first column, compared in
	''' lower case so that INSERT and insert count the same. Rows with any other text are read and
	''' ignored. For example, result rows INSERT, UPDATE, UPDATE give Changes(1, 2, 0).
	''' </summary>
	Protected Shared Function ProcessMerge(ByVal atRecords As DbIxrorioProduct(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

		Dim intInserts As Integer
		Dim intUpdates As Integer
		Dim intDeletes As Integer

		Using srReader As SqlDataReader = scMerge.ExecuteReader()
			Try

				While srReader.Read()

					Select Case CStr(srReader(0)).ToLower()

						Case "insert"
							intInserts += 1
							Continue While

						Case "update"
							intUpdates += 1
							Continue While

						Case "delete"
							intDeletes += 1
							Continue While

					End Select

				End While

			Finally
				srReader.Close()
			End Try
		End Using

		Return New Changes(intInserts, intUpdates, intDeletes)

	End Function

	''' <summary>
	''' Copies the records into #Source. Each record writes its own fields into a fresh row through
	''' SetRowMerge, and then the whole table is sent in one SqlBulkCopy call within the caller's
	''' transaction.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbIxrorioProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		Using dtSource As DataTable = CreateBulkMergeTable()

			For Each rec As DbIxrorioProduct In atRecords
				Dim drRow As DataRow = dtSource.NewRow()
				rec.SetRowMerge(drRow)
				dtSource.Rows.Add(drRow)
			Next

			Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				sbcCopy.DestinationTableName = "#Source"

				' Name-based mappings let #Source carry the extra [__RecordIndex__] column that
				' the DataTable lacks, and the server fills that column itself.
				For Each objColumn As DataColumn In dtSource.Columns
					sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
				Next

				sbcCopy.WriteToServer(dtSource)
			End Using
		End Using

	End Sub

	''' <summary>
	''' Creates the merge staging table. Each column's SQL type must accept the .NET type of the
	''' same-named column in CreateBulkMergeTable, or WriteToServer fails during upload. All text
	''' columns are NVARCHAR(MAX), so no string is cut or rejected at the upload stage.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		Dim sbSQL As New StringBuilder()

		sbSQL.Append("CREATE TABLE [#Source] (")
		sbSQL.Append("[fldProductCode] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductEANBarcode] BIGINT, ")
		sbSQL.Append("[fldProductGeneralStatement] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductDescription] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductFixWeight] MONEY, ")
		sbSQL.Append("[fldProductMinWeight] MONEY, ")
		sbSQL.Append("[fldProductMaxWeight] MONEY, ")
		sbSQL.Append("[fldProductMSAGrade] SMALLINT, ")
		sbSQL.Append("[fldProductHungStyle] NVARCHAR(MAX), ")
		sbSQL.Append("[fldMSAGrillGradeID] BIGINT, ")
		sbSQL.Append("[fldMSACornGradeID] BIGINT, ")
		sbSQL.Append("[fldMSARoastGradeID] BIGINT, ")
		sbSQL.Append("[fldMSAStirFryGradeID] BIGINT, ")
		sbSQL.Append("[fldMSASlowCookGradeID] BIGINT, ")
		sbSQL.Append("[fldMSAThinSliceGradeID] BIGINT, ")
		sbSQL.Append("[fldProductActive] BIT, ")
		sbSQL.Append("[fldProductEnterPieces] BIT, ")
		' SMALLMONEY holds roughly -214,748.3648 to 214,748.3647, so a Decimal of 250000 in any
		' SMALLMONEY column makes the whole upload fail.
		sbSQL.Append("[fldProductPrice] SMALLMONEY, ")
		sbSQL.Append("[fldProductUseExpiry] BIT, ")
		sbSQL.Append("[fldProductTareWeight] MONEY, ")
		sbSQL.Append("[fldProductTypeID] INT, ")
		sbSQL.Append("[fldProductTax] BIT, ")
		sbSQL.Append("[fldProductWeightBase] BIT, ")
		sbSQL.Append("[fldSpecieCode] SMALLINT, ")
		sbSQL.Append("[fldProductPackage] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductGrade] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductAccountingCode] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductMinLevel] SMALLMONEY, ")
		' DECIMAL(29,9) keeps up to 20 digits before the decimal point and 9 after it.
		sbSQL.Append("[fldProductValue] DECIMAL(29,9), ")
		sbSQL.Append("[fldProductLevel] DECIMAL(29,9), ")
		sbSQL.Append("[fldProductPieces] INT, ")
		sbSQL.Append("[fldProductMinLevel2] SMALLMONEY, ")
		sbSQL.Append("[fldProductMaxLevel] SMALLMONEY, ")
		sbSQL.Append("[fldProductLevelDays] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductLevelDays2] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductLastPrint] DATETIME, ")
		sbSQL.Append("[fldProductTriger] BIT, ")
		sbSQL.Append("[fldProductLastWarning] DATETIME, ")
		sbSQL.Append("[fldProductMaxLevel2] SMALLMONEY, ")
		sbSQL.Append("[fldProductLevelWeight] DECIMAL(29,9), ")
		sbSQL.Append("[fldProductCounter] BIT, ")
		sbSQL.Append("[fldProductShelfSize] INT, ")
		sbSQL.Append("[fldProductPicked] INT, ")
		sbSQL.Append("[fldProductLocationID] BIGINT, ")
		sbSQL.Append("[fldProductCustCode] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductNonInventory] BIT, ")
		sbSQL.Append("[fldProductPackets] SMALLMONEY, ")
		sbSQL.Append("[fldProductPacked] SMALLMONEY, ")
		sbSQL.Append("[fldProductPackedWeight] MONEY, ")
		sbSQL.Append("[fldProductNutritionAllergens] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductNutritionIngredients] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductNutritionPotassium] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionSodium] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionSugars] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionCarbTotal] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionFat] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionFatTotal] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionProtein] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionEnergy] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionSize] SMALLMONEY, ")
		sbSQL.Append("[fldProductNutritionServes] SMALLMONEY, ")
		sbSQL.Append("[fldProductCategoryID] BIGINT, ")
		sbSQL.Append("[fldProductCustom1] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductCustom2] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductCustom3] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductCustomText1] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductCustomText2] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductRetailReadyPackage] NVARCHAR(MAX), ")
		sbSQL.Append("[fldPriceRetailCost] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice1] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice2] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice3] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice4] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice5] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice6] SMALLMONEY, ")
		sbSQL.Append("[fldProductRetailReadyDescription] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductPickedTarget] INT, ")
		sbSQL.Append("[fldProductPickedTargetWeight] SMALLMONEY, ")
		sbSQL.Append("[fldProductRetailReadyFixWeight] SMALLMONEY, ")
		sbSQL.Append("[fldProductPiecesDependent] BIT, ")
		sbSQL.Append("[fldPriceRetailPrice7] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice8] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice9] SMALLMONEY, ")
		sbSQL.Append("[fldPriceRetailPrice10] SMALLMONEY, ")
		sbSQL.Append("[fldProductHideReplenishment] BIT, ")
		sbSQL.Append("[fldProductWarningDays] INT, ")
		sbSQL.Append("[fldMSAShabuShabuGradeID] BIGINT, ")
		sbSQL.Append("[fldMSAYakinikuGradeID] BIGINT, ")
		sbSQL.Append("[fldProductFrozen] BIT, ")
		sbSQL.Append("[fldProductExport] BIT, ")
		sbSQL.Append("[fldProductCustom4] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductCustom5] NVARCHAR(MAX), ")
		sbSQL.Append("[ProductIsSynch] BIT, ")
		sbSQL.Append("[ProductLabel] NVARCHAR(MAX), ")
		sbSQL.Append("[ProductPrice2] DECIMAL(29,9), ")
		sbSQL.Append("[ProductPosForeColor] NVARCHAR(MAX), ")
		sbSQL.Append("[ProductPosBackColor] NVARCHAR(MAX), ")
		sbSQL.Append("[ProductPosSortOrder] INT, ")
		sbSQL.Append("[ProductMinPrice] DECIMAL(29,9), ")
		sbSQL.Append("[PosAllowDiscount] BIT, ")
		sbSQL.Append("[IgnoreVariableMeasure] BIT, ")
		sbSQL.Append("[ProductGLCode] NVARCHAR(MAX), ")
		sbSQL.Append("[fldMSARoastCombiOvenGradeID] INT, ")
		sbSQL.Append("[fldMSASousVideDicedGradeID] INT, ")
		sbSQL.Append("[fldMSARoastCold2GradeID] INT, ")
		sbSQL.Append("[fldMSARoastCold10GradeID] INT, ")
		sbSQL.Append("[fldModifiedDate] DATETIME, ")
		sbSQL.Append("[fldProductCartonTareWeight] DECIMAL(29,9), ")
		sbSQL.Append("[IntegrationSystemProductSource] NVARCHAR(MAX), ")
		sbSQL.Append("[IntegrationSystemProductID] NVARCHAR(MAX), ")
		sbSQL.Append("[ProductFamilyBarcode] NVARCHAR(MAX), ")
		sbSQL.Append("[fldProductNutritionTransFats] DECIMAL(29,9), ")
		sbSQL.Append("[fldProductNutritionPolyunsaturatedFats] DECIMAL(29,9), ")
		sbSQL.Append("[fldProductNutritionMonounsaturatedFats] DECIMAL(29,9), ")
		' [__RecordIndex__] has no DataTable column, so the server numbers uploaded rows starting
		' at 0. [__MODIFIED__] is NOT NULL, so every uploaded row needs a value in the flag
		' column.
		sbSQL.Append("[__RecordIndex__] BIGINT IDENTITY(0, 1), ")
		sbSQL.Append("[__MODIFIED__] BIT NOT NULL)")

		Using scCommand As New SqlCommand(sbSQL.ToString(), scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' The delete staging table holds only product codes, which is all the bulk delete uploads.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		Dim strSQL As String = "CREATE TABLE [#Source] ([fldProductCode] NVARCHAR(MAX))"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Both bulk paths share this drop because the merge and delete staging tables use the same
	''' #Source name, so only one of them can exist on a connection at a time.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		Dim strSQL As String = "DROP TABLE [#Source]"

		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Builds the in-memory shape of the merge upload: one column per [Product] field plus the
	''' modified flag. Names must stay identical to those in CreateMergeSourceTempTable. Types are
	''' the .NET counterparts of the SQL types there: String for NVARCHAR, Long for BIGINT, Decimal
	''' for MONEY, SMALLMONEY or DECIMAL, Boolean for BIT, and Date for DATETIME.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable

		Dim dtSource As New DataTable("Product")
		dtSource.Columns.Add("fldProductCode", GetType(String))
		dtSource.Columns.Add("fldProductEANBarcode", GetType(Long))
		dtSource.Columns.Add("fldProductGeneralStatement", GetType(String))
		dtSource.Columns.Add("fldProductDescription", GetType(String))
		dtSource.Columns.Add("fldProductFixWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductMinWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductMaxWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductMSAGrade", GetType(Short))
		dtSource.Columns.Add("fldProductHungStyle", GetType(String))
		dtSource.Columns.Add("fldMSAGrillGradeID", GetType(Long))
		dtSource.Columns.Add("fldMSACornGradeID", GetType(Long))
		dtSource.Columns.Add("fldMSARoastGradeID", GetType(Long))
		dtSource.Columns.Add("fldMSAStirFryGradeID", GetType(Long))
		dtSource.Columns.Add("fldMSASlowCookGradeID", GetType(Long))
		dtSource.Columns.Add("fldMSAThinSliceGradeID", GetType(Long))
		dtSource.Columns.Add("fldProductActive", GetType(Boolean))
		dtSource.Columns.Add("fldProductEnterPieces", GetType(Boolean))
		dtSource.Columns.Add("fldProductPrice", GetType(Decimal))
		dtSource.Columns.Add("fldProductUseExpiry", GetType(Boolean))
		dtSource.Columns.Add("fldProductTareWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductTypeID", GetType(Integer))
		dtSource.Columns.Add("fldProductTax", GetType(Boolean))
		dtSource.Columns.Add("fldProductWeightBase", GetType(Boolean))
		dtSource.Columns.Add("fldSpecieCode", GetType(Short))
		dtSource.Columns.Add("fldProductPackage", GetType(String))
		dtSource.Columns.Add("fldProductGrade", GetType(String))
		dtSource.Columns.Add("fldProductAccountingCode", GetType(String))
		dtSource.Columns.Add("fldProductMinLevel", GetType(Decimal))
		dtSource.Columns.Add("fldProductValue", GetType(Decimal))
		dtSource.Columns.Add("fldProductLevel", GetType(Decimal))
		dtSource.Columns.Add("fldProductPieces", GetType(Integer))
		dtSource.Columns.Add("fldProductMinLevel2", GetType(Decimal))
		dtSource.Columns.Add("fldProductMaxLevel", GetType(Decimal))
		dtSource.Columns.Add("fldProductLevelDays", GetType(String))
		dtSource.Columns.Add("fldProductLevelDays2", GetType(String))
		dtSource.Columns.Add("fldProductLastPrint", GetType(Date))
		dtSource.Columns.Add("fldProductTriger", GetType(Boolean))
		dtSource.Columns.Add("fldProductLastWarning", GetType(Date))
		dtSource.Columns.Add("fldProductMaxLevel2", GetType(Decimal))
		dtSource.Columns.Add("fldProductLevelWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductCounter", GetType(Boolean))
		dtSource.Columns.Add("fldProductShelfSize", GetType(Integer))
		dtSource.Columns.Add("fldProductPicked", GetType(Integer))
		dtSource.Columns.Add("fldProductLocationID", GetType(Long))
		dtSource.Columns.Add("fldProductCustCode", GetType(String))
		dtSource.Columns.Add("fldProductNonInventory", GetType(Boolean))
		dtSource.Columns.Add("fldProductPackets", GetType(Decimal))
		dtSource.Columns.Add("fldProductPacked", GetType(Decimal))
		dtSource.Columns.Add("fldProductPackedWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionAllergens", GetType(String))
		dtSource.Columns.Add("fldProductNutritionIngredients", GetType(String))
		dtSource.Columns.Add("fldProductNutritionPotassium", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionSodium", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionSugars", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionCarbTotal", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionFat", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionFatTotal", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionProtein", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionEnergy", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionSize", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionServes", GetType(Decimal))
		dtSource.Columns.Add("fldProductCategoryID", GetType(Long))
		dtSource.Columns.Add("fldProductCustom1", GetType(String))
		dtSource.Columns.Add("fldProductCustom2", GetType(String))
		dtSource.Columns.Add("fldProductCustom3", GetType(String))
		dtSource.Columns.Add("fldProductCustomText1", GetType(String))
		dtSource.Columns.Add("fldProductCustomText2", GetType(String))
		dtSource.Columns.Add("fldProductRetailReadyPackage", GetType(String))
		dtSource.Columns.Add("fldPriceRetailCost", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice1", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice2", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice3", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice4", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice5", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice6", GetType(Decimal))
		dtSource.Columns.Add("fldProductRetailReadyDescription", GetType(String))
		dtSource.Columns.Add("fldProductPickedTarget", GetType(Integer))
		dtSource.Columns.Add("fldProductPickedTargetWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductRetailReadyFixWeight", GetType(Decimal))
		dtSource.Columns.Add("fldProductPiecesDependent", GetType(Boolean))
		dtSource.Columns.Add("fldPriceRetailPrice7", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice8", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice9", GetType(Decimal))
		dtSource.Columns.Add("fldPriceRetailPrice10", GetType(Decimal))
		dtSource.Columns.Add("fldProductHideReplenishment", GetType(Boolean))
		dtSource.Columns.Add("fldProductWarningDays", GetType(Integer))
		dtSource.Columns.Add("fldMSAShabuShabuGradeID", GetType(Long))
		dtSource.Columns.Add("fldMSAYakinikuGradeID", GetType(Long))
		dtSource.Columns.Add("fldProductFrozen", GetType(Boolean))
		dtSource.Columns.Add("fldProductExport", GetType(Boolean))
		dtSource.Columns.Add("fldProductCustom4", GetType(String))
		dtSource.Columns.Add("fldProductCustom5", GetType(String))
		dtSource.Columns.Add("ProductIsSynch", GetType(Boolean))
		dtSource.Columns.Add("ProductLabel", GetType(String))
		dtSource.Columns.Add("ProductPrice2", GetType(Decimal))
		dtSource.Columns.Add("ProductPosForeColor", GetType(String))
		dtSource.Columns.Add("ProductPosBackColor", GetType(String))
		dtSource.Columns.Add("ProductPosSortOrder", GetType(Integer))
		dtSource.Columns.Add("ProductMinPrice", GetType(Decimal))
		dtSource.Columns.Add("PosAllowDiscount", GetType(Boolean))
		dtSource.Columns.Add("IgnoreVariableMeasure", GetType(Boolean))
		dtSource.Columns.Add("ProductGLCode", GetType(String))
		dtSource.Columns.Add("fldMSARoastCombiOvenGradeID", GetType(Integer))
		dtSource.Columns.Add("fldMSASousVideDicedGradeID", GetType(Integer))
		dtSource.Columns.Add("fldMSARoastCold2GradeID", GetType(Integer))
		dtSource.Columns.Add("fldMSARoastCold10GradeID", GetType(Integer))
		dtSource.Columns.Add("fldModifiedDate", GetType(DateTime))
		dtSource.Columns.Add("fldProductCartonTareWeight", GetType(Decimal))
		dtSource.Columns.Add("IntegrationSystemProductSource", GetType(String))
		dtSource.Columns.Add("IntegrationSystemProductID", GetType(String))
		dtSource.Columns.Add("ProductFamilyBarcode", GetType(String))
		dtSource.Columns.Add("fldProductNutritionTransFats", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionPolyunsaturatedFats", GetType(Decimal))
		dtSource.Columns.Add("fldProductNutritionMonounsaturatedFats", GetType(Decimal))
		' The flag column is named by BULK_MERGE_MODIFIED_FLAG_FIELD. For the name-based mapping
		' to succeed it must equal a #Source column, and [__MODIFIED__] is the only non-identity
		' column there besides the product fields.
		dtSource.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

		Return dtSource

	End Function

	''' <summary>
	''' A one-column shape matching CreateDeleteSourceTempTable, so the name-based mapping lines up.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable

		Dim dtDelete As New DataTable("Product")
		dtDelete.Columns.Add("fldProductCode", GetType(String))

		Return dtDelete

	End Function

	''' <summary>
	''' Returns the first column of the first row, or Nothing when the query returns no rows. Paired
	''' with CreateCount, it yields the COUNT(*) value as an Object.
	''' </summary>
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object

		Return scCommand.ExecuteScalar()

	End Function

	''' <summary>
	''' Builds at most one record. Only the first row is read, any further rows are ignored, and an
	''' empty result returns Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbIxrorioProduct

		Dim rec As DbIxrorioProduct = Nothing

		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					rec = New DbIxrorioProduct(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return rec

	End Function

	''' <summary>
	''' Reads every row into a new record in the order the reader returns them. An empty result
	''' gives an empty list, not Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbIxrorioProduct)

		Dim lstRecords As New List(Of DbIxrorioProduct)

		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				While drReader.Read()
					lstRecords.Add(New DbIxrorioProduct(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

	''' <summary>
	''' Builds a typed parameter, turning the non-Unicode types Char, VarChar and Text into NChar,
	''' NVarChar and NText. A VarChar request such as the product code in LoadByID is therefore sent
	''' as Unicode, while every other type is used unchanged and the value is assigned as given.
	''' </summary>
	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

		Select Case sdtType
			Case SqlDbType.Char
				sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select

		Return New SqlParameter(strName, sdtType) With {
			.Value = objValue
		}

	End Function

	Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine &
							   "FROM [Product]"

		' A null or empty array produces no WHERE, so every row is counted.
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		' A null or empty parameter array leaves the command with no parameters.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand

	End Function

	''' <summary>
	''' This overload passes -1 as the limit, which the other overload treats as no row limit.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Builds the main SELECT over [Product] with the same where and parameter rules as
	''' CreateCount, plus an optional TOP and ORDER BY. The column list holds the same fields the
	''' merge uploads, without the two staging-only columns.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		' Any negative limit means no TOP. Zero is a real limit, so intLimit = 0 gives SELECT TOP
		' (0) and returns no rows, and 5 gives SELECT TOP (5).
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			strSQL = "SELECT TOP (" & intLimit & ") "
		End If

		strSQL &= "[fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductMinLevel2], [fldProductMaxLevel], [fldProductLevelDays], [fldProductLevelDays2], [fldProductLastPrint], [fldProductTriger], [fldProductLastWarning], [fldProductMaxLevel2], [fldProductLevelWeight], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductPackedWeight], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductCustom1], [fldProductCustom2], [fldProductCustom3], [fldProductCustomText1], [fldProductCustomText2], [fldProductRetailReadyPackage], [fldPriceRetailCost], [fldPriceRetailPrice1], [fldPriceRetailPrice2], [fldPriceRetailPrice3], [fldPriceRetailPrice4], [fldPriceRetailPrice5], [fldPriceRetailPrice6], [fldProductRetailReadyDescription], [fldProductPickedTarget], [fldProductPickedTargetWeight], [fldProductRetailReadyFixWeight], [fldProductPiecesDependent], [fldPriceRetailPrice7], [fldPriceRetailPrice8], [fldPriceRetailPrice9], [fldPriceRetailPrice10], [fldProductHideReplenishment], [fldProductWarningDays], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductCustom4], [fldProductCustom5], [ProductIsSynch], [ProductLabel], [ProductPrice2], [ProductPosForeColor], [ProductPosBackColor], [ProductPosSortOrder], [ProductMinPrice], [PosAllowDiscount], [IgnoreVariableMeasure], [ProductGLCode], [fldMSARoastCombiOvenGradeID], [fldMSASousVideDicedGradeID], [fldMSARoastCold2GradeID], [fldMSARoastCold10GradeID], [fldModifiedDate], [fldProductCartonTareWeight], [IntegrationSystemProductSource], [IntegrationSystemProductID], [ProductFamilyBarcode], [fldProductNutritionTransFats], [fldProductNutritionPolyunsaturatedFats], [fldProductNutritionMonounsaturatedFats]" & vbNewLine &
					 "FROM [Product]"

		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		' Sort strings are joined with commas as written, so {"[fldProductDescription]",
		' "[fldProductCode] DESC"} yields ORDER BY [fldProductDescription], [fldProductCode] DESC.
		' Without a sort, TOP takes whichever rows the server returns first.
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand

	End Function

End Class
