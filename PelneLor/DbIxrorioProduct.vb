' Holds one product record as private backing fields, one per stored value, covering codes and
' barcodes, weights and tare, grade IDs, stock levels, nutrition values, retail prices,
' point-of-sale display settings and integration identifiers. Because the class is Partial, its
' members may be spread over several declarations that the compiler joins into one type, and
' implementing INotifyPropertyChanged requires that type to expose a PropertyChanged event. The
' SqlClient and Data.Common imports bring ADO.NET types into scope alongside the two class
' constants. Fields typed as Nullable can hold Nothing to mark an absent value, while plain Long
' and Boolean fields always hold a value and start at 0 or False.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports Valtatia.Data
Imports Valtatia.Logging

Partial Public Class DbIxrorioProduct
    Implements System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' As a Const expression, 30 * 1000 is folded at compile time to 30000, and being Public it can
    ''' be read without an instance by code outside the class.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30 * 1000

    ''' <summary>
    ''' Protected, so only this class and classes derived from it can refer to it; the name is a
    ''' fixed string, so every place that writes or reads this marker field must use exactly the
    ''' same text.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"


    ''' <summary>
    ''' String fields start as Nothing, not as an empty string, until they are assigned.
    ''' </summary>
    Private m_strProductCode As String
    ''' <summary>
    ''' Plain Long cannot hold Nothing, so a new instance starts with 0 here, and 0 cannot be told
    ''' apart from a value that was never set.
    ''' </summary>
    Private m_lngProductEANBarcode As Long
    Private m_strProductGeneralStatement As String
    Private m_strProductDescription As String
    ''' <summary>
    ''' These three weights are nullable, so Nothing stays distinct from a weight of 0; arithmetic
    ''' on a Nothing operand yields Nothing rather than a number.
    ''' </summary>
    Private m_decProductFixWeight As System.Nullable(Of Decimal)
    Private m_decProductMinWeight As System.Nullable(Of Decimal)
    Private m_decProductMaxWeight As System.Nullable(Of Decimal)
    Private m_shtProductMSAGrade As System.Nullable(Of Short)
    Private m_strProductHungStyle As String
    ''' <summary>
    ''' These grade IDs are plain Long and default to 0, unlike the nullable Integer grade IDs
    ''' declared further down, so copying or comparing IDs between the two groups needs a type
    ''' conversion and an explicit rule for Nothing.
    ''' </summary>
    Private m_lngMSAGrillGradeID As Long
    Private m_lngMSACornGradeID As Long
    Private m_lngMSARoastGradeID As Long
    Private m_lngMSAStirFryGradeID As Long
    Private m_lngMSASlowCookGradeID As Long
    Private m_lngMSAThinSliceGradeID As Long
    ''' <summary>
    ''' Plain Boolean, so it always holds True or False and starts False, whereas the Nullable(Of
    ''' Boolean) fields below allow a third state, Nothing.
    ''' </summary>
    Private m_blnProductActive As Boolean
    Private m_blnProductEnterPieces As Boolean
    Private m_decProductPrice As System.Nullable(Of Decimal)
    Private m_blnProductUseExpiry As Boolean
    Private m_decProductTareWeight As System.Nullable(Of Decimal)
    Private m_intProductTypeID As System.Nullable(Of Integer)
    Private m_blnProductTax As System.Nullable(Of Boolean)
    Private m_blnProductWeightBase As System.Nullable(Of Boolean)
    Private m_shtSpecieCode As System.Nullable(Of Short)
    Private m_strProductPackage As String
    Private m_strProductGrade As String
    Private m_strProductAccountingCode As String
    Private m_decProductMinLevel As System.Nullable(Of Decimal)
    Private m_decProductValue As System.Nullable(Of Decimal)
    Private m_decProductLevel As System.Nullable(Of Decimal)
    Private m_intProductPieces As System.Nullable(Of Integer)
    Private m_decProductMinLevel2 As System.Nullable(Of Decimal)
    Private m_decProductMaxLevel As System.Nullable(Of Decimal)
    Private m_strProductLevelDays As String
    Private m_strProductLevelDays2 As String
    Private m_dProductLastPrint As System.Nullable(Of Date)
    Private m_blnProductTriger As System.Nullable(Of Boolean)
    Private m_dProductLastWarning As System.Nullable(Of Date)
    Private m_decProductMaxLevel2 As System.Nullable(Of Decimal)
    Private m_decProductLevelWeight As System.Nullable(Of Decimal)
    Private m_blnProductCounter As System.Nullable(Of Boolean)
    Private m_intProductShelfSize As System.Nullable(Of Integer)
    Private m_intProductPicked As System.Nullable(Of Integer)
    Private m_lngProductLocationID As System.Nullable(Of Long)
    Private m_strProductCustCode As String
    Private m_blnProductNonInventory As System.Nullable(Of Boolean)
    Private m_decProductPackets As System.Nullable(Of Decimal)
    Private m_decProductPacked As System.Nullable(Of Decimal)
    Private m_decProductPackedWeight As System.Nullable(Of Decimal)
    Private m_strProductNutritionAllergens As String
    Private m_strProductNutritionIngredients As String
    Private m_decProductNutritionPotassium As System.Nullable(Of Decimal)
    Private m_decProductNutritionSodium As System.Nullable(Of Decimal)
    Private m_decProductNutritionSugars As System.Nullable(Of Decimal)
    Private m_decProductNutritionCarbTotal As System.Nullable(Of Decimal)
    Private m_decProductNutritionFat As System.Nullable(Of Decimal)
    Private m_decProductNutritionFatTotal As System.Nullable(Of Decimal)
    Private m_decProductNutritionProtein As System.Nullable(Of Decimal)
    Private m_decProductNutritionEnergy As System.Nullable(Of Decimal)
    Private m_decProductNutritionSize As System.Nullable(Of Decimal)
    Private m_decProductNutritionServes As System.Nullable(Of Decimal)
    Private m_lngProductCategoryID As System.Nullable(Of Long)
    Private m_strProductCustom1 As String
    Private m_strProductCustom2 As String
    Private m_strProductCustom3 As String
    Private m_strProductCustomText1 As String
    Private m_strProductCustomText2 As String
    Private m_strProductRetailReadyPackage As String
    ''' <summary>
    ''' Retail prices are split: cost and prices 1 to 6 are declared here and prices 7 to 10 further
    ''' down, so code that walks all ten by number cannot rely on their declaration order.
    ''' </summary>
    Private m_decPriceRetailCost As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice1 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice2 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice3 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice4 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice5 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice6 As System.Nullable(Of Decimal)
    Private m_strProductRetailReadyDescription As String
    Private m_intProductPickedTarget As System.Nullable(Of Integer)
    Private m_decProductPickedTargetWeight As System.Nullable(Of Decimal)
    Private m_decProductRetailReadyFixWeight As System.Nullable(Of Decimal)
    Private m_blnProductPiecesDependent As System.Nullable(Of Boolean)
    Private m_decPriceRetailPrice7 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice8 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice9 As System.Nullable(Of Decimal)
    Private m_decPriceRetailPrice10 As System.Nullable(Of Decimal)
    Private m_blnProductHideReplenishment As System.Nullable(Of Boolean)
    Private m_intProductWarningDays As System.Nullable(Of Integer)
    ''' <summary>
    ''' Like the earlier grade IDs, these two are plain Long and start at 0.
    ''' </summary>
    Private m_lngMSAShabuShabuGradeID As Long
    Private m_lngMSAYakinikuGradeID As Long
    Private m_blnProductFrozen As System.Nullable(Of Boolean)
    Private m_blnProductExport As System.Nullable(Of Boolean)
    Private m_strProductCustom4 As String
    Private m_strProductCustom5 As String
    Private m_blnProductIsSynch As System.Nullable(Of Boolean)
    Private m_strProductLabel As String
    Private m_decProductPrice2 As System.Nullable(Of Decimal)
    Private m_strProductPosForeColor As String
    Private m_strProductPosBackColor As String
    Private m_intProductPosSortOrder As System.Nullable(Of Integer)
    Private m_decProductMinPrice As System.Nullable(Of Decimal)
    Private m_blnPosAllowDiscount As Boolean
    Private m_blnIgnoreVariableMeasure As System.Nullable(Of Boolean)
    Private m_strProductGLCode As String
    ''' <summary>
    ''' These four grade IDs are Nullable(Of Integer), a narrower type than the Long grade IDs
    ''' above, and they can be Nothing.
    ''' </summary>
    Private m_intfldMSARoastCombiOvenGradeID As System.Nullable(Of Integer)
    Private m_intfldMSASousVideDicedGradeID As System.Nullable(Of Integer)
    Private m_intfldMSARoastCold2GradeID As System.Nullable(Of Integer)
    Private m_intfldMSARoastCold10GradeID As System.Nullable(Of Integer)
    ''' <summary>
    ''' Nullable, so it stays Nothing until a date is assigned instead of holding Date's default
    ''' value.
    ''' </summary>
    Private m_dfldModifiedDate As System.Nullable(Of Date)
    Private m_decfldProductCartonTareWeight As System.Nullable(Of Decimal)
    Private m_strIntegrationSystemProductSource As String
    Private m_strIntegrationSystemProductID As String
    Private m_strProductFamilyBarcode As String
    Private m_decfldProductNutritionTransFats As System.Nullable(Of Decimal)
    Private m_decfldProductNutritionPolyunsaturatedFats As System.Nullable(Of Decimal)
    Private m_decfldProductNutritionMonounsaturatedFats As System.Nullable(Of Decimal)

    ''' <summary>
    ''' A Boolean field starts False when an instance is created, so a new object is not marked
    ''' dirty until this flag is set.
    ''' </summary>
    Private m_blnIsDirty As Boolean
End Class
