' Holds fixed column metadata for the product record: the bracket-quoted column list used for
' selects, plus each column's maximum length and precision. The arrays FieldLengths,
' FieldPrecisions and EscapedSelectFields are parallel, with 114 entries each, so one index names
' a column and its limits in all three. The named FieldLength_ and FieldPrecision_ fields repeat
' the non-Nothing array entries under readable names. Nothing here is computed at run time; all
' values are set once in Shared ReadOnly initialisers.
Imports System.ComponentModel

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each entry is the maximum length of the column at the same index in EscapedSelectFields, and
    ''' Nothing means no length is recorded for that column. For example, index 0 pairs
    ''' [fldProductCode] with 50, and index 8 pairs [fldProductHungStyle] with 2. Each non-Nothing
    ''' entry also has a named FieldLength_ field further down, so an edit here must be matched
    ''' there. Inserting or removing an entry shifts every later index and pairs the wrong columns
    ''' with the wrong limits.
    ''' </summary>
    Public Shared ReadOnly FieldLengths() As Integer? = {
        50, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 2, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, 20, 20, 50, Nothing, 18, 18,
        Nothing, Nothing, Nothing, 7, 7, Nothing, Nothing, Nothing, Nothing, 18,
        Nothing, Nothing, Nothing, Nothing, 50, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 20, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, 200, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, 255, 18, 6, 6, Nothing, 18, Nothing,
        Nothing, 50, Nothing, Nothing, Nothing, Nothing, Nothing, 18, 50, 500,
        500, 18, 18, 18
    }

    ''' <summary>
    ''' Each entry is the precision for the column at the same index, and it is set only where
    ''' FieldLengths holds 18. For example, index 28 is [fldProductValue], with length 18 here and
    ''' precision 4. Every other index is Nothing, including length-18 columns such as index 95,
    ''' which has length 6 and no precision. This array must stay the same size and order as
    ''' FieldLengths and EscapedSelectFields.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions() As Integer? = {
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 4, 4,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 4,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        Nothing, Nothing, Nothing, Nothing, 4, Nothing, Nothing, Nothing, 4, Nothing,
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 4, Nothing, Nothing,
        Nothing, 4, 4, 4
    }

    ''' <summary>
    ''' These named fields repeat single entries of FieldLengths and FieldPrecisions, for code that
    ''' refers to one column by name instead of by index. Their names drop the "fld" prefix that
    ''' most column names carry, so ProductCode maps to [fldProductCode] at index 0.
    ''' </summary>
    Public Shared ReadOnly FieldLength_ProductCode As Integer? = 50
    Public Shared ReadOnly FieldLength_ProductHungStyle As Integer? = 2
    Public Shared ReadOnly FieldLength_ProductPackage As Integer? = 20
    Public Shared ReadOnly FieldLength_ProductGrade As Integer? = 20
    Public Shared ReadOnly FieldLength_ProductAccountingCode As Integer? = 50
    Public Shared ReadOnly FieldLength_ProductValue As Integer? = 18
    ''' <summary>
    ''' This is the first of several length/precision pairs. Each pair matches one index that is
    ''' filled in both arrays, here index 28 with 18 and 4.
    ''' </summary>
    Public Shared ReadOnly FieldPrecision_ProductValue As Integer? = 4
    Public Shared ReadOnly FieldLength_ProductLevel As Integer? = 18
    Public Shared ReadOnly FieldPrecision_ProductLevel As Integer? = 4
    Public Shared ReadOnly FieldLength_ProductLevelDays As Integer? = 7
    Public Shared ReadOnly FieldLength_ProductLevelDays2 As Integer? = 7
    Public Shared ReadOnly FieldLength_ProductLevelWeight As Integer? = 18
    Public Shared ReadOnly FieldPrecision_ProductLevelWeight As Integer? = 4
    Public Shared ReadOnly FieldLength_ProductCustCode As Integer? = 50
    Public Shared ReadOnly FieldLength_ProductRetailReadyPackage As Integer? = 20
    Public Shared ReadOnly FieldLength_ProductRetailReadyDescription As Integer? = 200
    Public Shared ReadOnly FieldLength_ProductLabel As Integer? = 255
    Public Shared ReadOnly FieldLength_ProductPrice2 As Integer? = 18
    Public Shared ReadOnly FieldPrecision_ProductPrice2 As Integer? = 4
    ''' <summary>
    ''' The two POS colour columns, at indexes 95 and 96, each allow 6 characters, and neither has a
    ''' precision entry.
    ''' </summary>
    Public Shared ReadOnly FieldLength_ProductPosForeColor As Integer? = 6
    Public Shared ReadOnly FieldLength_ProductPosBackColor As Integer? = 6
    Public Shared ReadOnly FieldLength_ProductMinPrice As Integer? = 18
    Public Shared ReadOnly FieldPrecision_ProductMinPrice As Integer? = 4
    Public Shared ReadOnly FieldLength_ProductGLCode As Integer? = 50

    ''' <summary>
    ''' From here on, the names keep the column's "fld" prefix where the column has one. So
    ''' fldProductCartonTareWeight matches [fldProductCartonTareWeight] at index 107, with length 18
    ''' and precision 4.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldProductCartonTareWeight As Integer? = 18
    Public Shared ReadOnly FieldPrecision_fldProductCartonTareWeight As Integer? = 4
    ''' <summary>
    ''' IntegrationSystemProductSource is at index 108 with length 50, and the next two fields are
    ''' at indexes 109 and 110 with length 500 each.
    ''' </summary>
    Public Shared ReadOnly FieldLength_IntegrationSystemProductSource As Integer? = 50
    Public Shared ReadOnly FieldLength_IntegrationSystemProductID As Integer? = 500
    Public Shared ReadOnly FieldLength_ProductFamilyBarcode As Integer? = 500

    ''' <summary>
    ''' The three nutrition-fat pairs cover the last three indexes, 111 to 113, and each is 18 with
    ''' precision 4.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldProductNutritionTransFats As Integer? = 18
    Public Shared ReadOnly FieldPrecision_fldProductNutritionTransFats As Integer? = 4

    Public Shared ReadOnly FieldLength_fldProductNutritionPolyunsaturatedFats As Integer? = 18
    Public Shared ReadOnly FieldPrecision_fldProductNutritionPolyunsaturatedFats As Integer? = 4

    Public Shared ReadOnly FieldLength_fldProductNutritionMonounsaturatedFats As Integer? = 18
    Public Shared ReadOnly FieldPrecision_fldProductNutritionMonounsaturatedFats As Integer? = 4


    ''' <summary>
    ''' Column names are wrapped in square brackets so they can be placed directly into SQL text as
    ''' quoted identifiers. Their order sets the index used by FieldLengths and FieldPrecisions, so
    ''' a column must be added or moved in all three arrays at the same position. The list mixes
    ''' names with and without the "fld" prefix, such as [ProductLabel] at index 93, and each must
    ''' match the real column name exactly.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {
        "[fldProductCode]", "[fldProductEANBarcode]", "[fldProductGeneralStatement]", "[fldProductDescription]", "[fldProductFixWeight]",
        "[fldProductMinWeight]", "[fldProductMaxWeight]", "[fldProductMSAGrade]", "[fldProductHungStyle]", "[fldMSAGrillGradeID]",
        "[fldMSACornGradeID]", "[fldMSARoastGradeID]", "[fldMSAStirFryGradeID]", "[fldMSASlowCookGradeID]", "[fldMSAThinSliceGradeID]",
        "[fldProductActive]", "[fldProductEnterPieces]", "[fldProductPrice]", "[fldProductUseExpiry]", "[fldProductTareWeight]",
        "[fldProductTypeID]", "[fldProductTax]", "[fldProductWeightBase]", "[fldSpecieCode]", "[fldProductPackage]",
        "[fldProductGrade]", "[fldProductAccountingCode]", "[fldProductMinLevel]", "[fldProductValue]", "[fldProductLevel]",
        "[fldProductPieces]", "[fldProductMinLevel2]", "[fldProductMaxLevel]", "[fldProductLevelDays]", "[fldProductLevelDays2]",
        "[fldProductLastPrint]", "[fldProductTriger]", "[fldProductLastWarning]", "[fldProductMaxLevel2]", "[fldProductLevelWeight]",
        "[fldProductCounter]", "[fldProductShelfSize]", "[fldProductPicked]", "[fldProductLocationID]", "[fldProductCustCode]",
        "[fldProductNonInventory]", "[fldProductPackets]", "[fldProductPacked]", "[fldProductPackedWeight]", "[fldProductNutritionAllergens]",
        "[fldProductNutritionIngredients]", "[fldProductNutritionPotassium]", "[fldProductNutritionSodium]", "[fldProductNutritionSugars]", "[fldProductNutritionCarbTotal]",
        "[fldProductNutritionFat]", "[fldProductNutritionFatTotal]", "[fldProductNutritionProtein]", "[fldProductNutritionEnergy]", "[fldProductNutritionSize]",
        "[fldProductNutritionServes]", "[fldProductCategoryID]", "[fldProductCustom1]", "[fldProductCustom2]", "[fldProductCustom3]",
        "[fldProductCustomText1]", "[fldProductCustomText2]", "[fldProductRetailReadyPackage]", "[fldPriceRetailCost]", "[fldPriceRetailPrice1]",
        "[fldPriceRetailPrice2]", "[fldPriceRetailPrice3]", "[fldPriceRetailPrice4]", "[fldPriceRetailPrice5]", "[fldPriceRetailPrice6]",
        "[fldProductRetailReadyDescription]", "[fldProductPickedTarget]", "[fldProductPickedTargetWeight]", "[fldProductRetailReadyFixWeight]", "[fldProductPiecesDependent]",
        "[fldPriceRetailPrice7]", "[fldPriceRetailPrice8]", "[fldPriceRetailPrice9]", "[fldPriceRetailPrice10]", "[fldProductHideReplenishment]",
        "[fldProductWarningDays]", "[fldMSAShabuShabuGradeID]", "[fldMSAYakinikuGradeID]", "[fldProductFrozen]", "[fldProductExport]",
        "[fldProductCustom4]", "[fldProductCustom5]", "[ProductIsSynch]", "[ProductLabel]", "[ProductPrice2]",
        "[ProductPosForeColor]", "[ProductPosBackColor]", "[ProductPosSortOrder]", "[ProductMinPrice]", "[PosAllowDiscount]",
        "[IgnoreVariableMeasure]", "[ProductGLCode]", "[fldMSARoastCombiOvenGradeID]", "[fldMSASousVideDicedGradeID]", "[fldMSARoastCold2GradeID]",
        "[fldMSARoastCold10GradeID]", "[fldModifiedDate]", "[fldProductCartonTareWeight]", "[IntegrationSystemProductSource]", "[IntegrationSystemProductID]",
        "[ProductFamilyBarcode]", "[fldProductNutritionTransFats]", "[fldProductNutritionPolyunsaturatedFats]", "[fldProductNutritionMonounsaturatedFats]"
    }
End Class
