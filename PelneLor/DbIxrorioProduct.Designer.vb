Imports System.Data.SqlClient

Partial Public Class DbIxrorioProduct
    Implements System.ComponentModel.INotifyPropertyChanged

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sSQL As String = "UPDATE [Product]" & vbCrLf _
            & "SET [fldProductEANBarcode] = @fldProductEANBarcode, [fldProductGeneralStatement] = @fldProductGeneralStatement, [fldProductDescription] = @fldProductDescription, [fldProductFixWeight] = @fldProductFixWeight, [fldProductMinWeight] = @fldProductMinWeight, [fldProductMaxWeight] = @fldProductMaxWeight, [fldProductMSAGrade] = @fldProductMSAGrade, [fldProductHungStyle] = @fldProductHungStyle, [fldMSAGrillGradeID] = @fldMSAGrillGradeID, [fldMSACornGradeID] = @fldMSACornGradeID, [fldMSARoastGradeID] = @fldMSARoastGradeID, [fldMSAStirFryGradeID] = @fldMSAStirFryGradeID, [fldMSASlowCookGradeID] = @fldMSASlowCookGradeID, [fldMSAThinSliceGradeID] = @fldMSAThinSliceGradeID, [fldProductActive] = @fldProductActive, [fldProductEnterPieces] = @fldProductEnterPieces, [fldProductPrice] = @fldProductPrice, [fldProductUseExpiry] = @fldProductUseExpiry, [fldProductTareWeight] = @fldProductTareWeight, [fldProductTypeID] = @fldProductTypeID, [fldProductTax] = @fldProductTax, [fldProductWeightBase] = @fldProductWeightBase, [fldSpecieCode] = @fldSpecieCode, [fldProductPackage] = @fldProductPackage, [fldProductGrade] = @fldProductGrade, [fldProductAccountingCode] = @fldProductAccountingCode, [fldProductMinLevel] = @fldProductMinLevel, [fldProductValue] = @fldProductValue, [fldProductLevel] = @fldProductLevel, [fldProductPieces] = @fldProductPieces, [fldProductMinLevel2] = @fldProductMinLevel2, [fldProductMaxLevel] = @fldProductMaxLevel, [fldProductLevelDays] = @fldProductLevelDays, [fldProductLevelDays2] = @fldProductLevelDays2, [fldProductLastPrint] = @fldProductLastPrint, [fldProductTriger] = @fldProductTriger, [fldProductLastWarning] = @fldProductLastWarning, [fldProductMaxLevel2] = @fldProductMaxLevel2, [fldProductLevelWeight] = @fldProductLevelWeight, [fldProductCounter] = @fldProductCounter, [fldProductShelfSize] = @fldProductShelfSize, [fldProductPicked] = @fldProductPicked, [fldProductLocationID] = @fldProductLocationID, [fldProductCustCode] = @fldProductCustCode, [fldProductNonInventory] = @fldProductNonInventory, [fldProductPackets] = @fldProductPackets, [fldProductPacked] = @fldProductPacked, [fldProductPackedWeight] = @fldProductPackedWeight, [fldProductNutritionAllergens] = @fldProductNutritionAllergens, [fldProductNutritionIngredients] = @fldProductNutritionIngredients, [fldProductNutritionPotassium] = @fldProductNutritionPotassium, [fldProductNutritionSodium] = @fldProductNutritionSodium, [fldProductNutritionSugars] = @fldProductNutritionSugars, [fldProductNutritionCarbTotal] = @fldProductNutritionCarbTotal, [fldProductNutritionFat] = @fldProductNutritionFat, [fldProductNutritionFatTotal] = @fldProductNutritionFatTotal, [fldProductNutritionProtein] = @fldProductNutritionProtein, [fldProductNutritionEnergy] = @fldProductNutritionEnergy, [fldProductNutritionSize] = @fldProductNutritionSize, [fldProductNutritionServes] = @fldProductNutritionServes, [fldProductCategoryID] = @fldProductCategoryID, [fldProductCustom1] = @fldProductCustom1, [fldProductCustom2] = @fldProductCustom2, [fldProductCustom3] = @fldProductCustom3, [fldProductCustomText1] = @fldProductCustomText1, [fldProductCustomText2] = @fldProductCustomText2, [fldProductRetailReadyPackage] = @fldProductRetailReadyPackage, [fldPriceRetailCost] = @fldPriceRetailCost, [fldPriceRetailPrice1] = @fldPriceRetailPrice1, [fldPriceRetailPrice2] = @fldPriceRetailPrice2, [fldPriceRetailPrice3] = @fldPriceRetailPrice3, [fldPriceRetailPrice4] = @fldPriceRetailPrice4, [fldPriceRetailPrice5] = @fldPriceRetailPrice5, [fldPriceRetailPrice6] = @fldPriceRetailPrice6, [fldProductRetailReadyDescription] = @fldProductRetailReadyDescription, [fldProductPickedTarget] = @fldProductPickedTarget, [fldProductPickedTargetWeight] = @fldProductPickedTargetWeight, [fldProductRetailReadyFixWeight] = @fldProductRetailReadyFixWeight, [fldProductPiecesDependent] = @fldProductPiecesDependent, [fldPriceRetailPrice7] = @fldPriceRetailPrice7, [fldPriceRetailPrice8] = @fldPriceRetailPrice8, [fldPriceRetailPrice9] = @fldPriceRetailPrice9, [fldPriceRetailPrice10] = @fldPriceRetailPrice10, [fldProductHideReplenishment] = @fldProductHideReplenishment, [fldProductWarningDays] = @fldProductWarningDays, [fldMSAShabuShabuGradeID] = @fldMSAShabuShabuGradeID, [fldMSAYakinikuGradeID] = @fldMSAYakinikuGradeID, [fldProductFrozen] = @fldProductFrozen, [fldProductExport] = @fldProductExport, [fldProductCustom4] = @fldProductCustom4, [fldProductCustom5] = @fldProductCustom5, [ProductIsSynch] = @ProductIsSynch, [ProductLabel] = @ProductLabel, [ProductPrice2] = @ProductPrice2, [ProductPosForeColor] = @ProductPosForeColor, [ProductPosBackColor] = @ProductPosBackColor, [ProductPosSortOrder] = @ProductPosSortOrder, [ProductMinPrice] = @ProductMinPrice, [PosAllowDiscount] = @PosAllowDiscount, [IgnoreVariableMeasure] = @IgnoreVariableMeasure, [ProductGLCode] = @ProductGLCode, [fldMSARoastCombiOvenGradeID] = @fldMSARoastCombiOvenGradeID, [fldMSASousVideDicedGradeID] = @fldMSASousVideDicedGradeID, [fldMSARoastCold2GradeID] = @fldMSARoastCold2GradeID, [fldMSARoastCold10GradeID] = @fldMSARoastCold10GradeID, [fldModifiedDate] = @fldModifiedDate, [fldProductCartonTareWeight] = @fldProductCartonTareWeight, [IntegrationSystemProductSource] = @IntegrationSystemProductSource, [IntegrationSystemProductID] = @IntegrationSystemProductID, [ProductFamilyBarcode] = @ProductFamilyBarcode, [fldProductNutritionTransFats] = @fldProductNutritionTransFats, [fldProductNutritionPolyunsaturatedFats] = @fldProductNutritionPolyunsaturatedFats, [fldProductNutritionMonounsaturatedFats] = @fldProductNutritionMonounsaturatedFats" & vbCrLf _
            & "WHERE ([fldProductCode] = @fldProductCode)"

        Dim scCommand As New SqlCommand(sSQL, scConnection, stTransaction) With {
            .CommandTimeout = DbIxrorioProduct.SQLTIMEOUT
        }
        With scCommand.Parameters
            .Add("@fldProductCode", SqlDbType.NVarChar)
            .Add("@fldProductEANBarcode", SqlDbType.BigInt)
            .Add("@fldProductGeneralStatement", SqlDbType.NVarChar)
            .Add("@fldProductDescription", SqlDbType.NVarChar)
            .Add("@fldProductFixWeight", SqlDbType.Money)
            .Add("@fldProductMinWeight", SqlDbType.Money)
            .Add("@fldProductMaxWeight", SqlDbType.Money)
            .Add("@fldProductMSAGrade", SqlDbType.SmallInt)
            .Add("@fldProductHungStyle", SqlDbType.NVarChar)
            .Add("@fldMSAGrillGradeID", SqlDbType.BigInt)
            .Add("@fldMSACornGradeID", SqlDbType.BigInt)
            .Add("@fldMSARoastGradeID", SqlDbType.BigInt)
            .Add("@fldMSAStirFryGradeID", SqlDbType.BigInt)
            .Add("@fldMSASlowCookGradeID", SqlDbType.BigInt)
            .Add("@fldMSAThinSliceGradeID", SqlDbType.BigInt)
            .Add("@fldProductActive", SqlDbType.Bit)
            .Add("@fldProductEnterPieces", SqlDbType.Bit)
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
            .Add("@fldProductValue", SqlDbType.Decimal)
            .Add("@fldProductLevel", SqlDbType.Decimal)
            .Add("@fldProductPieces", SqlDbType.Int)
            .Add("@fldProductMinLevel2", SqlDbType.SmallMoney)
            .Add("@fldProductMaxLevel", SqlDbType.SmallMoney)
            .Add("@fldProductLevelDays", SqlDbType.NVarChar)
            .Add("@fldProductLevelDays2", SqlDbType.NVarChar)
            .Add("@fldProductLastPrint", SqlDbType.DateTime)
            .Add("@fldProductTriger", SqlDbType.Bit)
            .Add("@fldProductLastWarning", SqlDbType.DateTime)
            .Add("@fldProductMaxLevel2", SqlDbType.SmallMoney)
            .Add("@fldProductLevelWeight", SqlDbType.Decimal)
            .Add("@fldProductCounter", SqlDbType.Bit)
            .Add("@fldProductShelfSize", SqlDbType.Int)
            .Add("@fldProductPicked", SqlDbType.Int)
            .Add("@fldProductLocationID", SqlDbType.BigInt)
            .Add("@fldProductCustCode", SqlDbType.NVarChar)
            .Add("@fldProductNonInventory", SqlDbType.Bit)
            .Add("@fldProductPackets", SqlDbType.SmallMoney)
            .Add("@fldProductPacked", SqlDbType.SmallMoney)
            .Add("@fldProductPackedWeight", SqlDbType.Money)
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
            .Add("@ProductPosForeColor", SqlDbType.NChar)
            .Add("@ProductPosBackColor", SqlDbType.NChar)
            .Add("@ProductPosSortOrder", SqlDbType.Int)
            .Add("@ProductMinPrice", SqlDbType.Decimal)
            .Add("@PosAllowDiscount", SqlDbType.Bit)
            .Add("@IgnoreVariableMeasure", SqlDbType.Bit)
            .Add("@ProductGLCode", SqlDbType.NVarChar)
            .Add("@fldMSARoastCombiOvenGradeID", SqlDbType.Int)
            .Add("@fldMSASousVideDicedGradeID", SqlDbType.Int)
            .Add("@fldMSARoastCold2GradeID", SqlDbType.Int)
            .Add("@fldMSARoastCold10GradeID", SqlDbType.Int)
            .Add("@fldModifiedDate", SqlDbType.DateTime)
            .Add("@fldProductCartonTareWeight", SqlDbType.Decimal)
            .Add("@IntegrationSystemProductSource", SqlDbType.NVarChar)
            .Add("@IntegrationSystemProductID", SqlDbType.NVarChar)
            .Add("@ProductFamilyBarcode", SqlDbType.NVarChar)
            .Add("@fldProductNutritionTransFats", SqlDbType.Decimal)
            .Add("@fldProductNutritionPolyunsaturatedFats", SqlDbType.Decimal)
            .Add("@fldProductNutritionMonounsaturatedFats", SqlDbType.Decimal)
        End With
        Return scCommand
    End Function

    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sSQL As String = "DELETE FROM [Product]" & vbCrLf _
                & "WHERE [fldProductCode] = @fldProductCode"

        Dim scCommand As New SqlCommand(sSQL, scConnection, stTransaction) With {
                .CommandTimeout = DbIxrorioProduct.SQLTIMEOUT
            }
        scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar)
        Return scCommand
    End Function

End Class
