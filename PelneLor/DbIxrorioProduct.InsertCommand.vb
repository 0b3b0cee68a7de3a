' Builds a parameterized SQL INSERT for the Product table, tied to a connection and transaction
' that the caller supplies. Each parameter is declared with only a name and an SqlDbType and
' carries no value. The caller must therefore set every parameter's Value, using DBNull.Value for
' absent data, before executing the command. Otherwise SqlClient rejects the command because a
' parameter was not supplied. The shared factory needs no instance state, so one command can be
' built and then reused for many rows by changing only the parameter values.
Partial Public Class DbIxrorioProduct
    Implements ComponentModel.INotifyPropertyChanged



    ''' <summary>
    ''' Gives back a ready but unexecuted command. The transaction must belong to scConnection. If
    ''' it is Nothing while the connection has an open local transaction, SqlClient refuses to
    ''' execute the command.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        ' The column list and the VALUES list are matched by position: the nth column receives the
        ' nth placeholder. A new column therefore needs an entry at the same position in both
        ' lists, plus a matching Add below. There is no OUTPUT clause, so ExecuteNonQuery returns
        ' only the affected-row count, normally 1, and no generated key.
        Dim scInsert As New SqlClient.SqlCommand("INSERT INTO [Product] ([fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductMinLevel2], [fldProductMaxLevel], [fldProductLevelDays], [fldProductLevelDays2], [fldProductLastPrint], [fldProductTriger], [fldProductLastWarning], [fldProductMaxLevel2], [fldProductLevelWeight], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductPackedWeight], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductCustom1], [fldProductCustom2], [fldProductCustom3], [fldProductCustomText1], [fldProductCustomText2], [fldProductRetailReadyPackage], [fldPriceRetailCost], [fldPriceRetailPrice1], [fldPriceRetailPrice2], [fldPriceRetailPrice3], [fldPriceRetailPrice4], [fldPriceRetailPrice5], [fldPriceRetailPrice6], [fldProductRetailReadyDescription], [fldProductPickedTarget], [fldProductPickedTargetWeight], [fldProductRetailReadyFixWeight], [fldProductPiecesDependent], [fldPriceRetailPrice7], [fldPriceRetailPrice8], [fldPriceRetailPrice9], [fldPriceRetailPrice10], [fldProductHideReplenishment], [fldProductWarningDays], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductCustom4], [fldProductCustom5], [ProductIsSynch], [ProductLabel], [ProductPrice2], [ProductPosForeColor], [ProductPosBackColor], [ProductPosSortOrder], [ProductMinPrice], [PosAllowDiscount], [IgnoreVariableMeasure], [ProductGLCode], [fldMSARoastCombiOvenGradeID], [fldMSASousVideDicedGradeID], [fldMSARoastCold2GradeID], [fldMSARoastCold10GradeID], [fldModifiedDate], [fldProductCartonTareWeight], [IntegrationSystemProductSource], [IntegrationSystemProductID], [ProductFamilyBarcode], [fldProductNutritionTransFats], [fldProductNutritionPolyunsaturatedFats], [fldProductNutritionMonounsaturatedFats])" &
                                                             vbCrLf & "VALUES (@fldProductCode, @fldProductEANBarcode, @fldProductGeneralStatement, @fldProductDescription, @fldProductFixWeight, @fldProductMinWeight, @fldProductMaxWeight, @fldProductMSAGrade, @fldProductHungStyle, @fldMSAGrillGradeID, @fldMSACornGradeID, @fldMSARoastGradeID, @fldMSAStirFryGradeID, @fldMSASlowCookGradeID, @fldMSAThinSliceGradeID, @fldProductActive, @fldProductEnterPieces, @fldProductPrice, @fldProductUseExpiry, @fldProductTareWeight, @fldProductTypeID, @fldProductTax, @fldProductWeightBase, @fldSpecieCode, @fldProductPackage, @fldProductGrade, @fldProductAccountingCode, @fldProductMinLevel, @fldProductValue, @fldProductLevel, @fldProductPieces, @fldProductMinLevel2, @fldProductMaxLevel, @fldProductLevelDays, @fldProductLevelDays2, @fldProductLastPrint, @fldProductTriger, @fldProductLastWarning, @fldProductMaxLevel2, @fldProductLevelWeight, @fldProductCounter, @fldProductShelfSize, @fldProductPicked, @fldProductLocationID, @fldProductCustCode, @fldProductNonInventory, @fldProductPackets, @fldProductPacked, @fldProductPackedWeight, @fldProductNutritionAllergens, @fldProductNutritionIngredients, @fldProductNutritionPotassium, @fldProductNutritionSodium, @fldProductNutritionSugars, @fldProductNutritionCarbTotal, @fldProductNutritionFat, @fldProductNutritionFatTotal, @fldProductNutritionProtein, @fldProductNutritionEnergy, @fldProductNutritionSize, @fldProductNutritionServes, @fldProductCategoryID, @fldProductCustom1, @fldProductCustom2, @fldProductCustom3, @fldProductCustomText1, @fldProductCustomText2, @fldProductRetailReadyPackage, @fldPriceRetailCost, @fldPriceRetailPrice1, @fldPriceRetailPrice2, @fldPriceRetailPrice3, @fldPriceRetailPrice4, @fldPriceRetailPrice5, @fldPriceRetailPrice6, @fldProductRetailReadyDescription, @fldProductPickedTarget, @fldProductPickedTargetWeight, @fldProductRetailReadyFixWeight, @fldProductPiecesDependent, @fldPriceRetailPrice7, @fldPriceRetailPrice8, @fldPriceRetailPrice9, @fldPriceRetailPrice10, @fldProductHideReplenishment, @fldProductWarningDays, @fldMSAShabuShabuGradeID, @fldMSAYakinikuGradeID, @fldProductFrozen, @fldProductExport, @fldProductCustom4, @fldProductCustom5, @ProductIsSynch, @ProductLabel, @ProductPrice2, @ProductPosForeColor, @ProductPosBackColor, @ProductPosSortOrder, @ProductMinPrice, @PosAllowDiscount, @IgnoreVariableMeasure, @ProductGLCode, @fldMSARoastCombiOvenGradeID, @fldMSASousVideDicedGradeID, @fldMSARoastCold2GradeID, @fldMSARoastCold10GradeID, @fldModifiedDate, @fldProductCartonTareWeight, @IntegrationSystemProductSource, @IntegrationSystemProductID, @ProductFamilyBarcode, @fldProductNutritionTransFats, @fldProductNutritionPolyunsaturatedFats, @fldProductNutritionMonounsaturatedFats)", scConnection, stTransaction)
        ' CommandTimeout is in seconds. A value of 0 makes SqlCommand wait without limit, and an
        ' expired timeout raises a SqlException inside the caller's transaction.
        scInsert.CommandTimeout = SQLTIMEOUT
        ' Adding parameters without a Size, Precision or Scale lets SqlClient infer them from each
        ' value at execution time. NVarChar lengths and Decimal scale therefore follow whatever
        ' the caller assigns.
        With scInsert.Parameters
            ' SqlClient binds by name, not by position, so each name here must match its
            ' @placeholder in the SQL text exactly. The order of these Add calls has no effect on
            ' which column a value reaches.
            .Add("@fldProductCode", SqlDbType.NVarChar)
            ' A numeric BigInt keeps no leading zeros. For example, a barcode entered as
            ' 0012345678905 is stored and read back as 12345678905.
            .Add("@fldProductEANBarcode", SqlDbType.BigInt)
            .Add("@fldProductGeneralStatement", SqlDbType.NVarChar)
            .Add("@fldProductDescription", SqlDbType.NVarChar)
            ' Money keeps four decimal places, so weights are held at that precision. The same
            ' holds for the other Money weight parameters below.
            .Add("@fldProductFixWeight", SqlDbType.Money)
            .Add("@fldProductMinWeight", SqlDbType.Money)
            .Add("@fldProductMaxWeight", SqlDbType.Money)
            ' SmallInt accepts only -32768 to 32767. A larger value fails when the command
            ' executes, not when it is assigned.
            .Add("@fldProductMSAGrade", SqlDbType.SmallInt)
            .Add("@fldProductHungStyle", SqlDbType.NVarChar)
            .Add("@fldMSAGrillGradeID", SqlDbType.BigInt)
            .Add("@fldMSACornGradeID", SqlDbType.BigInt)
            .Add("@fldMSARoastGradeID", SqlDbType.BigInt)
            .Add("@fldMSAStirFryGradeID", SqlDbType.BigInt)
            .Add("@fldMSASlowCookGradeID", SqlDbType.BigInt)
            .Add("@fldMSAThinSliceGradeID", SqlDbType.BigInt)
            ' Bit parameters take Boolean values, where True is sent as 1 and False as 0.
            ' DBNull.Value stores NULL, provided the column allows it.
            .Add("@fldProductActive", SqlDbType.Bit)
            .Add("@fldProductEnterPieces", SqlDbType.Bit)
            ' SmallMoney ranges from -214,748.3648 to 214,748.3647 with four decimals. A price of
            ' 250000, for example, overflows and makes the whole insert fail. The same limit
            ' applies to every SmallMoney parameter below, including levels, nutrition figures and
            ' retail prices.
            .Add("@fldProductPrice", SqlDbType.SmallMoney)
            .Add("@fldProductUseExpiry", SqlDbType.Bit)
            .Add("@fldProductTareWeight", SqlDbType.Money)
            .Add("@fldProductTypeID", SqlDbType.Int)
            .Add("@fldProductTax", SqlDbType.Bit)
            .Add("@fldProductWeightBase", SqlDbType.Bit)
            .Add("@fldSpecieCode", SqlDbType.SmallInt)
            .Add("@fldProductPackage", SqlDbType.NVarChar)
            .Add("@fldProductGrade", SqlDbType.NVarChar)
            .Add("@fldProductAccountingCode", SqlDbType.NVarChar)
            .Add("@fldProductMinLevel", SqlDbType.SmallMoney)
            ' Decimal takes its precision and scale from the assigned value. The column's own
            ' definition then decides the final rounding on the server.
            .Add("@fldProductValue", SqlDbType.Decimal)
            .Add("@fldProductLevel", SqlDbType.Decimal)
            .Add("@fldProductPieces", SqlDbType.Int)
            .Add("@fldProductMinLevel2", SqlDbType.SmallMoney)
            .Add("@fldProductMaxLevel", SqlDbType.SmallMoney)
            .Add("@fldProductLevelDays", SqlDbType.NVarChar)
            .Add("@fldProductLevelDays2", SqlDbType.NVarChar)
            ' SQL datetime cannot hold DateTime.MinValue, so an unset .NET date must be passed as
            ' DBNull.Value instead. SQL datetime also rounds milliseconds to steps of .000, .003
            ' or .007.
            .Add("@fldProductLastPrint", SqlDbType.DateTime)
            .Add("@fldProductTriger", SqlDbType.Bit)
            .Add("@fldProductLastWarning", SqlDbType.DateTime)
            .Add("@fldProductMaxLevel2", SqlDbType.SmallMoney)
            .Add("@fldProductLevelWeight", SqlDbType.Decimal)
            .Add("@fldProductCounter", SqlDbType.Bit)
            .Add("@fldProductShelfSize", SqlDbType.Int)
            .Add("@fldProductPicked", SqlDbType.Int)
            ' BigInt IDs such as this one take Int64 values. An Integer assigned here is widened
            ' without loss.
            .Add("@fldProductLocationID", SqlDbType.BigInt)
            .Add("@fldProductCustCode", SqlDbType.NVarChar)
            .Add("@fldProductNonInventory", SqlDbType.Bit)
            .Add("@fldProductPackets", SqlDbType.SmallMoney)
            .Add("@fldProductPacked", SqlDbType.SmallMoney)
            .Add("@fldProductPackedWeight", SqlDbType.Money)
            ' Free text such as allergens and ingredients is sent as NVarChar. Its length is
            ' inferred per value, and text longer than the column raises a truncation error rather
            ' than being cut silently.
            .Add("@fldProductNutritionAllergens", SqlDbType.NVarChar)
            .Add("@fldProductNutritionIngredients", SqlDbType.NVarChar)
            .Add("@fldProductNutritionPotassium", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionSodium", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionSugars", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionCarbTotal", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionFat", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionFatTotal", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionProtein", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionEnergy", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionSize", SqlDbType.SmallMoney)
            .Add("@fldProductNutritionServes", SqlDbType.SmallMoney)
            .Add("@fldProductCategoryID", SqlDbType.BigInt)
            .Add("@fldProductCustom1", SqlDbType.NVarChar)
            .Add("@fldProductCustom2", SqlDbType.NVarChar)
            .Add("@fldProductCustom3", SqlDbType.NVarChar)
            .Add("@fldProductCustomText1", SqlDbType.NVarChar)
            .Add("@fldProductCustomText2", SqlDbType.NVarChar)
            .Add("@fldProductRetailReadyPackage", SqlDbType.NVarChar)
            .Add("@fldPriceRetailCost", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice1", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice2", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice3", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice4", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice5", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice6", SqlDbType.SmallMoney)
            .Add("@fldProductRetailReadyDescription", SqlDbType.NVarChar)
            .Add("@fldProductPickedTarget", SqlDbType.Int)
            .Add("@fldProductPickedTargetWeight", SqlDbType.SmallMoney)
            .Add("@fldProductRetailReadyFixWeight", SqlDbType.SmallMoney)
            .Add("@fldProductPiecesDependent", SqlDbType.Bit)
            .Add("@fldPriceRetailPrice7", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice8", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice9", SqlDbType.SmallMoney)
            .Add("@fldPriceRetailPrice10", SqlDbType.SmallMoney)
            .Add("@fldProductHideReplenishment", SqlDbType.Bit)
            .Add("@fldProductWarningDays", SqlDbType.Int)
            .Add("@fldMSAShabuShabuGradeID", SqlDbType.BigInt)
            .Add("@fldMSAYakinikuGradeID", SqlDbType.BigInt)
            .Add("@fldProductFrozen", SqlDbType.Bit)
            .Add("@fldProductExport", SqlDbType.Bit)
            .Add("@fldProductCustom4", SqlDbType.NVarChar)
            .Add("@fldProductCustom5", SqlDbType.NVarChar)
            .Add("@ProductIsSynch", SqlDbType.Bit)
            .Add("@ProductLabel", SqlDbType.NVarChar)
            .Add("@ProductPrice2", SqlDbType.Decimal)
            ' NChar is fixed length, so a colour string shorter than the column is padded with
            ' trailing spaces when stored. A value read back can then differ from the one written
            ' unless it is trimmed.
            .Add("@ProductPosForeColor", SqlDbType.NChar)
            .Add("@ProductPosBackColor", SqlDbType.NChar)
            .Add("@ProductPosSortOrder", SqlDbType.Int)
            .Add("@ProductMinPrice", SqlDbType.Decimal)
            .Add("@PosAllowDiscount", SqlDbType.Bit)
            .Add("@IgnoreVariableMeasure", SqlDbType.Bit)
            .Add("@ProductGLCode", SqlDbType.NVarChar)
            ' These four grade IDs are Int, unlike the BigInt grade IDs above, so their values
            ' must fit in Int32.
            .Add("@fldMSARoastCombiOvenGradeID", SqlDbType.Int)
            .Add("@fldMSASousVideDicedGradeID", SqlDbType.Int)
            .Add("@fldMSARoastCold2GradeID", SqlDbType.Int)
            .Add("@fldMSARoastCold10GradeID", SqlDbType.Int)
            ' The modification time is supplied only through this parameter. Nothing in this
            ' statement sets it on the server.
            .Add("@fldModifiedDate", SqlDbType.DateTime)
            .Add("@fldProductCartonTareWeight", SqlDbType.Decimal)
            ' Both integration identifiers are text, so numeric IDs from another system are stored
            ' as strings. The product ID is passed and compared as text.
            .Add("@IntegrationSystemProductSource", SqlDbType.NVarChar)
            .Add("@IntegrationSystemProductID", SqlDbType.NVarChar)
            .Add("@ProductFamilyBarcode", SqlDbType.NVarChar)
            ' The three fat breakdowns use Decimal, whereas the earlier nutrition figures use
            ' SmallMoney. They therefore have no SmallMoney range limit and keep whatever scale
            ' the value carries.
            .Add("@fldProductNutritionTransFats", SqlDbType.Decimal)
            .Add("@fldProductNutritionPolyunsaturatedFats", SqlDbType.Decimal)
            .Add("@fldProductNutritionMonounsaturatedFats", SqlDbType.Decimal)
        End With
        ' The caller owns the returned command. It is neither executed nor disposed here, so the
        ' caller must dispose it, normally after its transaction is committed or rolled back.
        Return scInsert
    End Function


End Class
