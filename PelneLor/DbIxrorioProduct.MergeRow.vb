' Moves one product record's field values into database-command inputs: a delete command's
' parameter, a full row for merging, and a key-only row for deleting. The row and delete helpers
' fill by column ordinal, so each one depends on the receiving table or command having its columns
' or parameters in the exact order written here. The two shared functions each build a command on
' a caller-supplied connection and optional transaction, read its result, and dispose the command
' before returning.
Imports System.ComponentModel
Imports System.Data.SqlClient
Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Sets only the first parameter, so the delete command must have the product code as parameter
    ''' 0; any other parameters it has keep whatever values they already hold.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_strProductCode

    End Sub


    ''' <summary>
    ''' Writes 115 values, ordinals 0 to 114, into the row by position rather than by column name;
    ''' inserting, removing or reordering a line shifts every later value into the wrong column.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)

        ' Ordinals 0 to 3 are assigned directly with no null conversion, so these columns receive
        ' the field values exactly as held.
        drRow(0) = m_strProductCode
        drRow(1) = m_lngProductEANBarcode
        drRow(2) = m_strProductGeneralStatement
        drRow(3) = m_strProductDescription
        ' The two-argument If returns the field when it has a value and DBNull.Value otherwise;
        ' for example, an empty fixed weight stores DBNull in column 4, while a fixed weight of
        ' 2.5 stores 2.5.
        drRow(4) = If(m_decProductFixWeight, DBNull.Value)
        drRow(5) = If(m_decProductMinWeight, DBNull.Value)
        drRow(6) = If(m_decProductMaxWeight, DBNull.Value)
        drRow(7) = If(m_shtProductMSAGrade, DBNull.Value)
        drRow(8) = If(m_strProductHungStyle, DBNull.Value)
        ' The grade IDs at ordinals 9 to 14 skip the DBNull substitution that the weight columns
        ' above them use.
        drRow(9) = m_lngMSAGrillGradeID
        drRow(10) = m_lngMSACornGradeID
        drRow(11) = m_lngMSARoastGradeID
        drRow(12) = m_lngMSAStirFryGradeID
        drRow(13) = m_lngMSASlowCookGradeID
        drRow(14) = m_lngMSAThinSliceGradeID
        ' Ordinals 15, 16 and 18 are also written directly, while neighbouring columns such as 17
        ' go through the DBNull fallback.
        drRow(15) = m_blnProductActive
        drRow(16) = m_blnProductEnterPieces
        drRow(17) = If(m_decProductPrice, DBNull.Value)
        drRow(18) = m_blnProductUseExpiry
        drRow(19) = If(m_decProductTareWeight, DBNull.Value)
        drRow(20) = If(m_intProductTypeID, DBNull.Value)
        drRow(21) = If(m_blnProductTax, DBNull.Value)
        drRow(22) = If(m_blnProductWeightBase, DBNull.Value)
        drRow(23) = If(m_shtSpecieCode, DBNull.Value)
        drRow(24) = If(m_strProductPackage, DBNull.Value)
        drRow(25) = If(m_strProductGrade, DBNull.Value)
        drRow(26) = If(m_strProductAccountingCode, DBNull.Value)
        drRow(27) = If(m_decProductMinLevel, DBNull.Value)
        drRow(28) = If(m_decProductValue, DBNull.Value)
        drRow(29) = If(m_decProductLevel, DBNull.Value)
        drRow(30) = If(m_intProductPieces, DBNull.Value)
        drRow(31) = If(m_decProductMinLevel2, DBNull.Value)
        drRow(32) = If(m_decProductMaxLevel, DBNull.Value)
        drRow(33) = If(m_strProductLevelDays, DBNull.Value)
        drRow(34) = If(m_strProductLevelDays2, DBNull.Value)
        drRow(35) = If(m_dProductLastPrint, DBNull.Value)
        drRow(36) = If(m_blnProductTriger, DBNull.Value)
        drRow(37) = If(m_dProductLastWarning, DBNull.Value)
        drRow(38) = If(m_decProductMaxLevel2, DBNull.Value)
        drRow(39) = If(m_decProductLevelWeight, DBNull.Value)
        drRow(40) = If(m_blnProductCounter, DBNull.Value)
        drRow(41) = If(m_intProductShelfSize, DBNull.Value)
        drRow(42) = If(m_intProductPicked, DBNull.Value)
        drRow(43) = If(m_lngProductLocationID, DBNull.Value)
        drRow(44) = If(m_strProductCustCode, DBNull.Value)
        drRow(45) = If(m_blnProductNonInventory, DBNull.Value)
        drRow(46) = If(m_decProductPackets, DBNull.Value)
        drRow(47) = If(m_decProductPacked, DBNull.Value)
        drRow(48) = If(m_decProductPackedWeight, DBNull.Value)
        drRow(49) = If(m_strProductNutritionAllergens, DBNull.Value)
        drRow(50) = If(m_strProductNutritionIngredients, DBNull.Value)
        drRow(51) = If(m_decProductNutritionPotassium, DBNull.Value)
        drRow(52) = If(m_decProductNutritionSodium, DBNull.Value)
        drRow(53) = If(m_decProductNutritionSugars, DBNull.Value)
        drRow(54) = If(m_decProductNutritionCarbTotal, DBNull.Value)
        drRow(55) = If(m_decProductNutritionFat, DBNull.Value)
        drRow(56) = If(m_decProductNutritionFatTotal, DBNull.Value)
        drRow(57) = If(m_decProductNutritionProtein, DBNull.Value)
        drRow(58) = If(m_decProductNutritionEnergy, DBNull.Value)
        drRow(59) = If(m_decProductNutritionSize, DBNull.Value)
        drRow(60) = If(m_decProductNutritionServes, DBNull.Value)
        drRow(61) = If(m_lngProductCategoryID, DBNull.Value)
        drRow(62) = If(m_strProductCustom1, DBNull.Value)
        drRow(63) = If(m_strProductCustom2, DBNull.Value)
        drRow(64) = If(m_strProductCustom3, DBNull.Value)
        drRow(65) = If(m_strProductCustomText1, DBNull.Value)
        drRow(66) = If(m_strProductCustomText2, DBNull.Value)
        drRow(67) = If(m_strProductRetailReadyPackage, DBNull.Value)
        drRow(68) = If(m_decPriceRetailCost, DBNull.Value)
        drRow(69) = If(m_decPriceRetailPrice1, DBNull.Value)
        drRow(70) = If(m_decPriceRetailPrice2, DBNull.Value)
        drRow(71) = If(m_decPriceRetailPrice3, DBNull.Value)
        drRow(72) = If(m_decPriceRetailPrice4, DBNull.Value)
        drRow(73) = If(m_decPriceRetailPrice5, DBNull.Value)
        drRow(74) = If(m_decPriceRetailPrice6, DBNull.Value)
        drRow(75) = If(m_strProductRetailReadyDescription, DBNull.Value)
        drRow(76) = If(m_intProductPickedTarget, DBNull.Value)
        drRow(77) = If(m_decProductPickedTargetWeight, DBNull.Value)
        drRow(78) = If(m_decProductRetailReadyFixWeight, DBNull.Value)
        drRow(79) = If(m_blnProductPiecesDependent, DBNull.Value)
        drRow(80) = If(m_decPriceRetailPrice7, DBNull.Value)
        drRow(81) = If(m_decPriceRetailPrice8, DBNull.Value)
        drRow(82) = If(m_decPriceRetailPrice9, DBNull.Value)
        drRow(83) = If(m_decPriceRetailPrice10, DBNull.Value)
        drRow(84) = If(m_blnProductHideReplenishment, DBNull.Value)
        drRow(85) = If(m_intProductWarningDays, DBNull.Value)
        ' Ordinals 86 and 87 are written directly, unlike the optional fields on either side of
        ' them.
        drRow(86) = m_lngMSAShabuShabuGradeID
        drRow(87) = m_lngMSAYakinikuGradeID
        drRow(88) = If(m_blnProductFrozen, DBNull.Value)
        drRow(89) = If(m_blnProductExport, DBNull.Value)
        drRow(90) = If(m_strProductCustom4, DBNull.Value)
        drRow(91) = If(m_strProductCustom5, DBNull.Value)
        drRow(92) = If(m_blnProductIsSynch, DBNull.Value)
        drRow(93) = If(m_strProductLabel, DBNull.Value)
        drRow(94) = If(m_decProductPrice2, DBNull.Value)
        drRow(95) = If(m_strProductPosForeColor, DBNull.Value)
        drRow(96) = If(m_strProductPosBackColor, DBNull.Value)
        ' The last ordinal takes the object's dirty flag, so the row also carries this in-memory
        ' state alongside the product data.
        drRow(97) = If(m_intProductPosSortOrder, DBNull.Value)
        drRow(98) = If(m_decProductMinPrice, DBNull.Value)
        drRow(99) = m_blnPosAllowDiscount
        drRow(100) = If(m_blnIgnoreVariableMeasure, DBNull.Value)
        drRow(101) = If(m_strProductGLCode, DBNull.Value)
        drRow(102) = If(m_intfldMSARoastCombiOvenGradeID, DBNull.Value)
        drRow(103) = If(m_intfldMSASousVideDicedGradeID, DBNull.Value)
        drRow(104) = If(m_intfldMSARoastCold2GradeID, DBNull.Value)
        drRow(105) = If(m_intfldMSARoastCold10GradeID, DBNull.Value)
        drRow(106) = If(m_dfldModifiedDate, DBNull.Value)
        drRow(107) = If(m_decfldProductCartonTareWeight, DBNull.Value)
        drRow(108) = If(m_strIntegrationSystemProductSource, DBNull.Value)
        drRow(109) = If(m_strIntegrationSystemProductID, DBNull.Value)
        drRow(110) = If(m_strProductFamilyBarcode, DBNull.Value)
        drRow(111) = If(m_decfldProductNutritionTransFats, DBNull.Value)
        drRow(112) = If(m_decfldProductNutritionPolyunsaturatedFats, DBNull.Value)
        drRow(113) = If(m_decfldProductNutritionMonounsaturatedFats, DBNull.Value)
        drRow(114) = m_blnIsDirty

    End Sub
    ''' <summary>
    ''' Only ordinal 0, the product code, is set; every other column of the delete row is left as it
    ''' was.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_strProductCode
    End Sub

    ''' <summary>
    ''' Passing stTransaction lets the count run inside a transaction the caller has already opened
    ''' on scConnection; leaving it as Nothing passes Nothing through to CreateCount.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' CInt converts whatever object the scalar query returns into an Integer, and the
            ' command is disposed once this value has been produced.
            Return CInt(LoadFromScalar(scCommand))
        End Using

    End Function

    ''' <summary>
    ''' Passes Nothing for the first three CreateSelect arguments, so any narrowing those arguments
    ''' could apply is not used here.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbIxrorioProduct)

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            ' The list is built while the command is still open, and the Using block disposes the
            ' command only after LoadFromCommandList has returned its result.
            Return LoadFromCommandList(scCommand)
        End Using

    End Function


End Class
