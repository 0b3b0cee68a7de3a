Imports System.Data.SqlClient

Partial Public Class DbIxrorioProduct

    ''' <summary>
    ''' Sets the new-record flag and leaves every field at its default: strings Nothing, Nullable
    ''' fields without a value, and plain Long and Boolean fields at 0 and False.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the order of EscapedSelectFields, as CreateSelect returns them.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Clearing the new flag marks the instance as loaded from a database row rather than
        ' created in memory.
        m_blnIsNew = False
        ' Columns are read by ordinal, not by name, so the SELECT must list its columns in this
        ' exact order. Ordinals 0 to 3 are read without a DBNull check, and CStr or CLng on DBNull
        ' throws, so those columns must hold values.
        m_strProductCode = CStr(drReader.Item(0))
        m_lngProductEANBarcode = CLng(drReader.Item(1))
        m_strProductGeneralStatement = CStr(drReader.Item(2))
        m_strProductDescription = CStr(drReader.Item(3))
        ' The other branch is wrapped in New Decimal? so that If types its result as Decimal?.
        ' Written as If(c, Nothing, CDec(x)), the result type would be Decimal and Nothing would
        ' turn into 0. A NULL in column 4 gives no value, and 12.5 gives 12.5.
        m_decProductFixWeight = If(drReader.IsDBNull(4), Nothing, New Decimal?(CDec(drReader.Item(4))))
        m_decProductMinWeight = If(drReader.IsDBNull(5), Nothing, New Decimal?(CDec(drReader.Item(5))))
        m_decProductMaxWeight = If(drReader.IsDBNull(6), Nothing, New Decimal?(CDec(drReader.Item(6))))
        m_shtProductMSAGrade = If(drReader.IsDBNull(7), Nothing, New Short?(CShort(drReader.Item(7))))
        ' When the column is NULL, the inner If passes Nothing to CStr, and CStr(Nothing) returns
        ' Nothing. A NULL text column therefore becomes Nothing, not an empty string.
        m_strProductHungStyle = CStr(If(drReader.IsDBNull(8), Nothing, drReader.Item(8)))
        ' Ordinals 9 to 14 are converted with no DBNull check, so a NULL in any of them raises
        ' InvalidCastException and stops construction.
        m_lngMSAGrillGradeID = CLng(drReader.Item(9))
        m_lngMSACornGradeID = CLng(drReader.Item(10))
        m_lngMSARoastGradeID = CLng(drReader.Item(11))
        m_lngMSAStirFryGradeID = CLng(drReader.Item(12))
        m_lngMSASlowCookGradeID = CLng(drReader.Item(13))
        m_lngMSAThinSliceGradeID = CLng(drReader.Item(14))
        ' The BIT columns at ordinals 15, 16 and 18 are also read without a DBNull check and go
        ' straight into plain Boolean fields.
        m_blnProductActive = CBool(drReader.Item(15))
        m_blnProductEnterPieces = CBool(drReader.Item(16))
        m_decProductPrice = If(drReader.IsDBNull(17), Nothing, New Decimal?(CDec(drReader.Item(17))))
        m_blnProductUseExpiry = CBool(drReader.Item(18))
        m_decProductTareWeight = If(drReader.IsDBNull(19), Nothing, New Decimal?(CDec(drReader.Item(19))))
        ' Nullable Integer, Boolean, Short, Long and Date fields follow the same pattern as the
        ' decimals: DBNull gives no value, and anything else is converted and wrapped.
        m_intProductTypeID = If(drReader.IsDBNull(20), Nothing, New Integer?(CInt(drReader.Item(20))))
        m_blnProductTax = If(drReader.IsDBNull(21), Nothing, New Boolean?(CBool(drReader.Item(21))))
        m_blnProductWeightBase = If(drReader.IsDBNull(22), Nothing, New Boolean?(CBool(drReader.Item(22))))
        m_shtSpecieCode = If(drReader.IsDBNull(23), Nothing, New Short?(CShort(drReader.Item(23))))
        m_strProductPackage = CStr(If(drReader.IsDBNull(24), Nothing, drReader.Item(24)))
        m_strProductGrade = CStr(If(drReader.IsDBNull(25), Nothing, drReader.Item(25)))
        m_strProductAccountingCode = CStr(If(drReader.IsDBNull(26), Nothing, drReader.Item(26)))
        m_decProductMinLevel = If(drReader.IsDBNull(27), Nothing, New Decimal?(CDec(drReader.Item(27))))
        m_decProductValue = If(drReader.IsDBNull(28), Nothing, New Decimal?(CDec(drReader.Item(28))))
        m_decProductLevel = If(drReader.IsDBNull(29), Nothing, New Decimal?(CDec(drReader.Item(29))))
        m_intProductPieces = If(drReader.IsDBNull(30), Nothing, New Integer?(CInt(drReader.Item(30))))
        m_decProductMinLevel2 = If(drReader.IsDBNull(31), Nothing, New Decimal?(CDec(drReader.Item(31))))
        m_decProductMaxLevel = If(drReader.IsDBNull(32), Nothing, New Decimal?(CDec(drReader.Item(32))))
        m_strProductLevelDays = CStr(If(drReader.IsDBNull(33), Nothing, drReader.Item(33)))
        m_strProductLevelDays2 = CStr(If(drReader.IsDBNull(34), Nothing, drReader.Item(34)))
        m_dProductLastPrint = If(drReader.IsDBNull(35), Nothing, New Date?(CDate(drReader.Item(35))))
        m_blnProductTriger = If(drReader.IsDBNull(36), Nothing, New Boolean?(CBool(drReader.Item(36))))
        m_dProductLastWarning = If(drReader.IsDBNull(37), Nothing, New Date?(CDate(drReader.Item(37))))
        m_decProductMaxLevel2 = If(drReader.IsDBNull(38), Nothing, New Decimal?(CDec(drReader.Item(38))))
        m_decProductLevelWeight = If(drReader.IsDBNull(39), Nothing, New Decimal?(CDec(drReader.Item(39))))
        m_blnProductCounter = If(drReader.IsDBNull(40), Nothing, New Boolean?(CBool(drReader.Item(40))))
        m_intProductShelfSize = If(drReader.IsDBNull(41), Nothing, New Integer?(CInt(drReader.Item(41))))
        m_intProductPicked = If(drReader.IsDBNull(42), Nothing, New Integer?(CInt(drReader.Item(42))))
        m_lngProductLocationID = If(drReader.IsDBNull(43), Nothing, New Long?(CLng(drReader.Item(43))))
        m_strProductCustCode = CStr(If(drReader.IsDBNull(44), Nothing, drReader.Item(44)))
        m_blnProductNonInventory = If(drReader.IsDBNull(45), Nothing, New Boolean?(CBool(drReader.Item(45))))
        m_decProductPackets = If(drReader.IsDBNull(46), Nothing, New Decimal?(CDec(drReader.Item(46))))
        m_decProductPacked = If(drReader.IsDBNull(47), Nothing, New Decimal?(CDec(drReader.Item(47))))
        m_decProductPackedWeight = If(drReader.IsDBNull(48), Nothing, New Decimal?(CDec(drReader.Item(48))))
        m_strProductNutritionAllergens = CStr(If(drReader.IsDBNull(49), Nothing, drReader.Item(49)))
        m_strProductNutritionIngredients = CStr(If(drReader.IsDBNull(50), Nothing, drReader.Item(50)))
        m_decProductNutritionPotassium = If(drReader.IsDBNull(51), Nothing, New Decimal?(CDec(drReader.Item(51))))
        m_decProductNutritionSodium = If(drReader.IsDBNull(52), Nothing, New Decimal?(CDec(drReader.Item(52))))
        m_decProductNutritionSugars = If(drReader.IsDBNull(53), Nothing, New Decimal?(CDec(drReader.Item(53))))
        m_decProductNutritionCarbTotal = If(drReader.IsDBNull(54), Nothing, New Decimal?(CDec(drReader.Item(54))))
        m_decProductNutritionFat = If(drReader.IsDBNull(55), Nothing, New Decimal?(CDec(drReader.Item(55))))
        m_decProductNutritionFatTotal = If(drReader.IsDBNull(56), Nothing, New Decimal?(CDec(drReader.Item(56))))
        m_decProductNutritionProtein = If(drReader.IsDBNull(57), Nothing, New Decimal?(CDec(drReader.Item(57))))
        m_decProductNutritionEnergy = If(drReader.IsDBNull(58), Nothing, New Decimal?(CDec(drReader.Item(58))))
        m_decProductNutritionSize = If(drReader.IsDBNull(59), Nothing, New Decimal?(CDec(drReader.Item(59))))
        m_decProductNutritionServes = If(drReader.IsDBNull(60), Nothing, New Decimal?(CDec(drReader.Item(60))))
        m_lngProductCategoryID = If(drReader.IsDBNull(61), Nothing, New Long?(CLng(drReader.Item(61))))
        m_strProductCustom1 = CStr(If(drReader.IsDBNull(62), Nothing, drReader.Item(62)))
        m_strProductCustom2 = CStr(If(drReader.IsDBNull(63), Nothing, drReader.Item(63)))
        m_strProductCustom3 = CStr(If(drReader.IsDBNull(64), Nothing, drReader.Item(64)))
        m_strProductCustomText1 = CStr(If(drReader.IsDBNull(65), Nothing, drReader.Item(65)))
        m_strProductCustomText2 = CStr(If(drReader.IsDBNull(66), Nothing, drReader.Item(66)))
        m_strProductRetailReadyPackage = CStr(If(drReader.IsDBNull(67), Nothing, drReader.Item(67)))
        m_decPriceRetailCost = If(drReader.IsDBNull(68), Nothing, New Decimal?(CDec(drReader.Item(68))))
        m_decPriceRetailPrice1 = If(drReader.IsDBNull(69), Nothing, New Decimal?(CDec(drReader.Item(69))))
        m_decPriceRetailPrice2 = If(drReader.IsDBNull(70), Nothing, New Decimal?(CDec(drReader.Item(70))))
        m_decPriceRetailPrice3 = If(drReader.IsDBNull(71), Nothing, New Decimal?(CDec(drReader.Item(71))))
        m_decPriceRetailPrice4 = If(drReader.IsDBNull(72), Nothing, New Decimal?(CDec(drReader.Item(72))))
        m_decPriceRetailPrice5 = If(drReader.IsDBNull(73), Nothing, New Decimal?(CDec(drReader.Item(73))))
        m_decPriceRetailPrice6 = If(drReader.IsDBNull(74), Nothing, New Decimal?(CDec(drReader.Item(74))))
        m_strProductRetailReadyDescription = CStr(If(drReader.IsDBNull(75), Nothing, drReader.Item(75)))
        m_intProductPickedTarget = If(drReader.IsDBNull(76), Nothing, New Integer?(CInt(drReader.Item(76))))
        m_decProductPickedTargetWeight = If(drReader.IsDBNull(77), Nothing, New Decimal?(CDec(drReader.Item(77))))
        m_decProductRetailReadyFixWeight = If(drReader.IsDBNull(78), Nothing, New Decimal?(CDec(drReader.Item(78))))
        m_blnProductPiecesDependent = If(drReader.IsDBNull(79), Nothing, New Boolean?(CBool(drReader.Item(79))))
        m_decPriceRetailPrice7 = If(drReader.IsDBNull(80), Nothing, New Decimal?(CDec(drReader.Item(80))))
        m_decPriceRetailPrice8 = If(drReader.IsDBNull(81), Nothing, New Decimal?(CDec(drReader.Item(81))))
        m_decPriceRetailPrice9 = If(drReader.IsDBNull(82), Nothing, New Decimal?(CDec(drReader.Item(82))))
        m_decPriceRetailPrice10 = If(drReader.IsDBNull(83), Nothing, New Decimal?(CDec(drReader.Item(83))))
        m_blnProductHideReplenishment = If(drReader.IsDBNull(84), Nothing, New Boolean?(CBool(drReader.Item(84))))
        m_intProductWarningDays = If(drReader.IsDBNull(85), Nothing, New Integer?(CInt(drReader.Item(85))))
        ' Ordinals 86 and 87 are read like the earlier plain Long grade IDs, with no DBNull check,
        ' so a NULL in either throws.
        m_lngMSAShabuShabuGradeID = CLng(drReader.Item(86))
        m_lngMSAYakinikuGradeID = CLng(drReader.Item(87))
        m_blnProductFrozen = If(drReader.IsDBNull(88), Nothing, New Boolean?(CBool(drReader.Item(88))))
        m_blnProductExport = If(drReader.IsDBNull(89), Nothing, New Boolean?(CBool(drReader.Item(89))))
        m_strProductCustom4 = CStr(If(drReader.IsDBNull(90), Nothing, drReader.Item(90)))
        m_strProductCustom5 = CStr(If(drReader.IsDBNull(91), Nothing, drReader.Item(91)))
        m_blnProductIsSynch = If(drReader.IsDBNull(92), Nothing, New Boolean?(CBool(drReader.Item(92))))
        m_strProductLabel = CStr(If(drReader.IsDBNull(93), Nothing, drReader.Item(93)))
        m_decProductPrice2 = If(drReader.IsDBNull(94), Nothing, New Decimal?(CDec(drReader.Item(94))))
        m_strProductPosForeColor = CStr(If(drReader.IsDBNull(95), Nothing, drReader.Item(95)))
        m_strProductPosBackColor = CStr(If(drReader.IsDBNull(96), Nothing, drReader.Item(96)))
        m_intProductPosSortOrder = If(drReader.IsDBNull(97), Nothing, New Integer?(CInt(drReader.Item(97))))
        m_decProductMinPrice = If(drReader.IsDBNull(98), Nothing, New Decimal?(CDec(drReader.Item(98))))
        ' This is the one flag that turns NULL into False instead of leaving it without a value,
        ' because m_blnPosAllowDiscount is a plain Boolean.
        m_blnPosAllowDiscount = If(drReader.IsDBNull(99), False, CBool(drReader.Item(99)))
        m_blnIgnoreVariableMeasure = If(drReader.IsDBNull(100), Nothing, New Boolean?(CBool(drReader.Item(100))))
        m_strProductGLCode = CStr(If(drReader.IsDBNull(101), Nothing, drReader.Item(101)))
        ' These four grade IDs are Nullable Integer, unlike the Long grade IDs above. A NULL here
        ' leaves them without a value rather than causing an error.
        m_intfldMSARoastCombiOvenGradeID = If(drReader.IsDBNull(102), Nothing, New Integer?(CInt(drReader.Item(102))))
        m_intfldMSASousVideDicedGradeID = If(drReader.IsDBNull(103), Nothing, New Integer?(CInt(drReader.Item(103))))
        m_intfldMSARoastCold2GradeID = If(drReader.IsDBNull(104), Nothing, New Integer?(CInt(drReader.Item(104))))
        m_intfldMSARoastCold10GradeID = If(drReader.IsDBNull(105), Nothing, New Integer?(CInt(drReader.Item(105))))
        m_dfldModifiedDate = If(drReader.IsDBNull(106), Nothing, New Date?(CDate(drReader.Item(106))))
        m_decfldProductCartonTareWeight = If(drReader.IsDBNull(107), Nothing, New Decimal?(CDec(drReader.Item(107))))
        m_strIntegrationSystemProductSource = CStr(If(drReader.IsDBNull(108), Nothing, drReader.Item(108)))
        m_strIntegrationSystemProductID = CStr(If(drReader.IsDBNull(109), Nothing, drReader.Item(109)))
        m_strProductFamilyBarcode = CStr(If(drReader.IsDBNull(110), Nothing, drReader.Item(110)))
        m_decfldProductNutritionTransFats = If(drReader.IsDBNull(111), Nothing, New Decimal?(CDec(drReader.Item(111))))
        m_decfldProductNutritionPolyunsaturatedFats = If(drReader.IsDBNull(112), Nothing, New Decimal?(CDec(drReader.Item(112))))
        ' Ordinal 113 is the last column read, so the reader must expose at least 114 columns.
        ' With fewer, Item(113) throws IndexOutOfRangeException.
        m_decfldProductNutritionMonounsaturatedFats = If(drReader.IsDBNull(113), Nothing, New Decimal?(CDec(drReader.Item(113))))
    End Sub

    ''' <summary>
    ''' Runs the merge command and counts what each result row reports. The first column of every
    ''' row must be text naming an action. The count of each known action comes back as one Changes
    ''' value.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbIxrorioProduct(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intInserts As Integer
        Dim intUpdates As Integer
        Dim intDeletes As Integer

        ' The reader belongs to the connection and transaction that scMerge already carries. The
        ' merge statement runs when ExecuteReaderAsync is awaited.
        Using srReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try

                While Await srReader.ReadAsync()

                    ' ToLower makes the match case-insensitive. A row whose first column is any
                    ' other text matches no Case and is not counted. A NULL first column makes
                    ' CStr throw.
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
                ' Closing in Finally releases the reader even if reading throws partway. On SQL
                ' Server, this frees the connection for the next command in the same transaction.
                srReader.Close()
            End Try
        End Using

        ' For result rows "INSERT", "update", "Update" and "delete", the counters end at 1, 2 and
        ' 1, giving New Changes(1, 2, 1). With no result rows, all three are 0.
        Return New Changes(intInserts, intUpdates, intDeletes)

    End Function

    ''' <summary>
    ''' Copies the records into the #Source temp table in one bulk operation. The table must already
    ''' exist on this connection, created by CreateMergeSourceTempTableAsync, because a # table is
    ''' visible only to the session that created it.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbIxrorioProduct(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        ' CreateBulkMergeTable supplies the column layout. SetRowMerge fills one row per record,
        ' so each record adds exactly one row and array order becomes row order.
        Using dtSource As DataTable = CreateBulkMergeTable()

            For Each rec As DbIxrorioProduct In atRecords
                Dim drRow As DataRow = dtSource.NewRow()
                rec.SetRowMerge(drRow)
                dtSource.Rows.Add(drRow)
            Next

            ' The bulk copy receives the same transaction as the table creation and merge. On a
            ' connection with an open transaction, SqlBulkCopy fails if it is given no transaction
            ' or a different one.
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"

                ' Columns are mapped by name on both sides, so order in the DataTable does not
                ' matter. Every DataTable column name must exist in #Source, or the copy fails.
                For Each objColumn As DataColumn In dtSource.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
                Next

                ' An empty records array produces a DataTable with no rows, and nothing is
                ' written.
                Await sbcCopy.WriteToServerAsync(dtSource)
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Creates #Source with one column per product field and SQL types close to those of the
    ''' fields. Only one #Source can exist per session, so calling this or
    ''' CreateDeleteSourceTempTableAsync again on the same session fails while the table exists.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Dim sbSQL As New System.Text.StringBuilder()

        sbSQL.Append("CREATE TABLE [#Source] (")
        sbSQL.Append("[fldProductCode] NVARCHAR(MAX), ")
        sbSQL.Append("[fldProductEANBarcode] BIGINT, ")
        sbSQL.Append("[fldProductGeneralStatement] NVARCHAR(MAX), ")
        sbSQL.Append("[fldProductDescription] NVARCHAR(MAX), ")
        ' Values must fit their SQL type. MONEY and SMALLMONEY keep four decimal places.
        ' SMALLMONEY accepts only values from -214,748.3648 to 214,748.3647, so a larger decimal
        ' makes the bulk copy fail.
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
        ' DECIMAL(29,9) keeps nine digits after the point, which leaves twenty digits for the
        ' whole part.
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
        ' From this column on, most names lack the fld prefix. The mapping in
        ' UploadMergeRecordsToTempAsync matches names exactly, so the DataTable must use these
        ' same spellings.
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
        ' The identity starts at 0 and goes up by 1 for each inserted row, numbering the uploaded
        ' rows from 0. Because SQL Server fills it, the bulk copy needs no source column for it.
        sbSQL.Append("[__RecordIndex__] BIGINT IDENTITY(0, 1), ")
        ' The text matches BULK_MERGE_MODIFIED_FLAG_FIELD. Because of NOT NULL, every uploaded row
        ' must give this column a value, or the insert fails.
        sbSQL.Append("[__MODIFIED__] BIT NOT NULL)")

        Using scCommand As New SqlCommand(sbSQL.ToString(), scConnection, stTransaction)
            ' CommandTimeout is measured in seconds, so SQLTIMEOUT of 30000 allows 30000 seconds,
            ' which is 500 minutes.
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using

    End Function

    ''' <summary>
    ''' Creates #Source with only the product code column. It uses the same temp table name as the
    ''' merge layout, so it cannot run on a session where the merge table still exists.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Dim strSQL As String = "CREATE TABLE [#Source] ([fldProductCode] NVARCHAR(MAX))"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using

    End Function

    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        ' ExecuteScalarAsync returns the first column of the first row. It returns Nothing when
        ' the query yields no rows and DBNull.Value when that cell is NULL, so callers must check
        ' both before converting.
        Return Await scCommand.ExecuteScalarAsync()
    End Function

End Class
