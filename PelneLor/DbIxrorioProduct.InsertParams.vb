' Copies every persisted field of a product object into the parameters of an already-built
' SqlCommand so that the command can insert that product. Values are matched to parameters only by
' position, so the command's parameter list must follow exactly the column order used here, from
' index 0 to 113. Fields that may be absent, whether Nullable value types or strings, are turned
' into DBNull.Value so the database stores SQL NULL; other fields are passed as they are. The
' method only fills in values: the caller creates the command and its parameters beforehand and
' executes it afterward.
Imports System.Data.SqlClient

Partial Public Class DbIxrorioProduct
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Needs a command that already holds at least 114 parameters; it creates none and only
    ''' overwrites each parameter's Value. Because it is Protected, only this class and types
    ''' derived from it can call it, normally just before running the insert.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' The product code is assigned with no null check, so a Nothing string goes into Value as
        ' Nothing rather than DBNull. This differs from the optional string fields further down.
        scCommand.Parameters(0).Value = m_strProductCode
        ' The barcode is passed directly with no HasValue check, so whatever the field holds,
        ' including zero, is sent as given.
        scCommand.Parameters(1).Value = m_lngProductEANBarcode
        scCommand.Parameters(2).Value = m_strProductGeneralStatement
        scCommand.Parameters(3).Value = m_strProductDescription
        ' Pattern for Nullable value fields: if the field is Nothing, HasValue is False and the
        ' parameter gets DBNull.Value, which becomes NULL. If it holds 2.5, the parameter gets 2.5
        ' boxed as Object. The two branches differ in type, so the If result is Object.
        scCommand.Parameters(4).Value = If(m_decProductFixWeight.HasValue, m_decProductFixWeight.Value, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_decProductMinWeight.HasValue, m_decProductMinWeight.Value, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_decProductMaxWeight.HasValue, m_decProductMaxWeight.Value, DBNull.Value)
        scCommand.Parameters(7).Value = If(m_shtProductMSAGrade.HasValue, m_shtProductMSAGrade.Value, DBNull.Value)
        ' Binary If for reference types returns the string when it isn't Nothing and DBNull.Value
        ' otherwise. Only Nothing becomes NULL; an empty string is stored as an empty string.
        scCommand.Parameters(8).Value = If(m_strProductHungStyle, DBNull.Value)
        ' These six grade IDs are assigned as they stand, without the HasValue mapping used for
        ' most other fields, so no NULL conversion happens here.
        scCommand.Parameters(9).Value = m_lngMSAGrillGradeID
        scCommand.Parameters(10).Value = m_lngMSACornGradeID
        scCommand.Parameters(11).Value = m_lngMSARoastGradeID
        scCommand.Parameters(12).Value = m_lngMSAStirFryGradeID
        scCommand.Parameters(13).Value = m_lngMSASlowCookGradeID
        scCommand.Parameters(14).Value = m_lngMSAThinSliceGradeID
        ' The active and enter-pieces flags are written directly. They always carry a concrete
        ' value into the insert instead of becoming NULL.
        scCommand.Parameters(15).Value = m_blnProductActive
        scCommand.Parameters(16).Value = m_blnProductEnterPieces
        ' Price follows the Nullable pattern, so a missing price is stored as NULL, not as zero.
        scCommand.Parameters(17).Value = If(m_decProductPrice.HasValue, m_decProductPrice.Value, DBNull.Value)
        ' The use-expiry flag, like the flags at indices 15 and 16, skips the NULL mapping and is
        ' passed as held.
        scCommand.Parameters(18).Value = m_blnProductUseExpiry
        scCommand.Parameters(19).Value = If(m_decProductTareWeight.HasValue, m_decProductTareWeight.Value, DBNull.Value)
        scCommand.Parameters(20).Value = If(m_intProductTypeID.HasValue, m_intProductTypeID.Value, DBNull.Value)
        scCommand.Parameters(21).Value = If(m_blnProductTax.HasValue, m_blnProductTax.Value, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_blnProductWeightBase.HasValue, m_blnProductWeightBase.Value, DBNull.Value)
        scCommand.Parameters(23).Value = If(m_shtSpecieCode.HasValue, m_shtSpecieCode.Value, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_strProductPackage, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_strProductGrade, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_strProductAccountingCode, DBNull.Value)
        ' Stock-level quantities, values and pieces from here to index 40 each map Nothing to NULL
        ' independently, so any mix of set and unset levels is allowed.
        scCommand.Parameters(27).Value = If(m_decProductMinLevel.HasValue, m_decProductMinLevel.Value, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_decProductValue.HasValue, m_decProductValue.Value, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_decProductLevel.HasValue, m_decProductLevel.Value, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_intProductPieces.HasValue, m_intProductPieces.Value, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_decProductMinLevel2.HasValue, m_decProductMinLevel2.Value, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_decProductMaxLevel.HasValue, m_decProductMaxLevel.Value, DBNull.Value)
        scCommand.Parameters(33).Value = If(m_strProductLevelDays, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_strProductLevelDays2, DBNull.Value)
        ' Date fields use the same Nullable pattern, so an unset last-print date reaches the table
        ' as NULL, not as a default date.
        scCommand.Parameters(35).Value = If(m_dProductLastPrint.HasValue, m_dProductLastPrint.Value, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_blnProductTriger.HasValue, m_blnProductTriger.Value, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_dProductLastWarning.HasValue, m_dProductLastWarning.Value, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_decProductMaxLevel2.HasValue, m_decProductMaxLevel2.Value, DBNull.Value)
        scCommand.Parameters(39).Value = If(m_decProductLevelWeight.HasValue, m_decProductLevelWeight.Value, DBNull.Value)
        scCommand.Parameters(40).Value = If(m_blnProductCounter.HasValue, m_blnProductCounter.Value, DBNull.Value)
        scCommand.Parameters(41).Value = If(m_intProductShelfSize.HasValue, m_intProductShelfSize.Value, DBNull.Value)
        scCommand.Parameters(42).Value = If(m_intProductPicked.HasValue, m_intProductPicked.Value, DBNull.Value)
        scCommand.Parameters(43).Value = If(m_lngProductLocationID.HasValue, m_lngProductLocationID.Value, DBNull.Value)
        scCommand.Parameters(44).Value = If(m_strProductCustCode, DBNull.Value)
        scCommand.Parameters(45).Value = If(m_blnProductNonInventory.HasValue, m_blnProductNonInventory.Value, DBNull.Value)
        scCommand.Parameters(46).Value = If(m_decProductPackets.HasValue, m_decProductPackets.Value, DBNull.Value)
        scCommand.Parameters(47).Value = If(m_decProductPacked.HasValue, m_decProductPacked.Value, DBNull.Value)
        scCommand.Parameters(48).Value = If(m_decProductPackedWeight.HasValue, m_decProductPackedWeight.Value, DBNull.Value)
        scCommand.Parameters(49).Value = If(m_strProductNutritionAllergens, DBNull.Value)
        scCommand.Parameters(50).Value = If(m_strProductNutritionIngredients, DBNull.Value)
        scCommand.Parameters(51).Value = If(m_decProductNutritionPotassium.HasValue, m_decProductNutritionPotassium.Value, DBNull.Value)
        scCommand.Parameters(52).Value = If(m_decProductNutritionSodium.HasValue, m_decProductNutritionSodium.Value, DBNull.Value)
        scCommand.Parameters(53).Value = If(m_decProductNutritionSugars.HasValue, m_decProductNutritionSugars.Value, DBNull.Value)
        scCommand.Parameters(54).Value = If(m_decProductNutritionCarbTotal.HasValue, m_decProductNutritionCarbTotal.Value, DBNull.Value)
        scCommand.Parameters(55).Value = If(m_decProductNutritionFat.HasValue, m_decProductNutritionFat.Value, DBNull.Value)
        scCommand.Parameters(56).Value = If(m_decProductNutritionFatTotal.HasValue, m_decProductNutritionFatTotal.Value, DBNull.Value)
        scCommand.Parameters(57).Value = If(m_decProductNutritionProtein.HasValue, m_decProductNutritionProtein.Value, DBNull.Value)
        scCommand.Parameters(58).Value = If(m_decProductNutritionEnergy.HasValue, m_decProductNutritionEnergy.Value, DBNull.Value)
        scCommand.Parameters(59).Value = If(m_decProductNutritionSize.HasValue, m_decProductNutritionSize.Value, DBNull.Value)
        scCommand.Parameters(60).Value = If(m_decProductNutritionServes.HasValue, m_decProductNutritionServes.Value, DBNull.Value)
        ' Positions here must match the SQL parameter order exactly. Adding or removing a column
        ' means renumbering every later index, or values shift into the wrong columns without any
        ' error if the types still convert.
        scCommand.Parameters(61).Value = If(m_lngProductCategoryID.HasValue, m_lngProductCategoryID.Value, DBNull.Value)
        scCommand.Parameters(62).Value = If(m_strProductCustom1, DBNull.Value)
        scCommand.Parameters(63).Value = If(m_strProductCustom2, DBNull.Value)
        scCommand.Parameters(64).Value = If(m_strProductCustom3, DBNull.Value)
        scCommand.Parameters(65).Value = If(m_strProductCustomText1, DBNull.Value)
        scCommand.Parameters(66).Value = If(m_strProductCustomText2, DBNull.Value)
        scCommand.Parameters(67).Value = If(m_strProductRetailReadyPackage, DBNull.Value)
        ' The retail cost and the first six retail prices are each independent Nullable values, so
        ' any subset of price tiers can be left empty.
        scCommand.Parameters(68).Value = If(m_decPriceRetailCost.HasValue, m_decPriceRetailCost.Value, DBNull.Value)
        scCommand.Parameters(69).Value = If(m_decPriceRetailPrice1.HasValue, m_decPriceRetailPrice1.Value, DBNull.Value)
        scCommand.Parameters(70).Value = If(m_decPriceRetailPrice2.HasValue, m_decPriceRetailPrice2.Value, DBNull.Value)
        scCommand.Parameters(71).Value = If(m_decPriceRetailPrice3.HasValue, m_decPriceRetailPrice3.Value, DBNull.Value)
        scCommand.Parameters(72).Value = If(m_decPriceRetailPrice4.HasValue, m_decPriceRetailPrice4.Value, DBNull.Value)
        scCommand.Parameters(73).Value = If(m_decPriceRetailPrice5.HasValue, m_decPriceRetailPrice5.Value, DBNull.Value)
        scCommand.Parameters(74).Value = If(m_decPriceRetailPrice6.HasValue, m_decPriceRetailPrice6.Value, DBNull.Value)
        scCommand.Parameters(75).Value = If(m_strProductRetailReadyDescription, DBNull.Value)
        scCommand.Parameters(76).Value = If(m_intProductPickedTarget.HasValue, m_intProductPickedTarget.Value, DBNull.Value)
        scCommand.Parameters(77).Value = If(m_decProductPickedTargetWeight.HasValue, m_decProductPickedTargetWeight.Value, DBNull.Value)
        scCommand.Parameters(78).Value = If(m_decProductRetailReadyFixWeight.HasValue, m_decProductRetailReadyFixWeight.Value, DBNull.Value)
        scCommand.Parameters(79).Value = If(m_blnProductPiecesDependent.HasValue, m_blnProductPiecesDependent.Value, DBNull.Value)
        ' Retail price tiers 7 to 10 sit here, not next to tiers 1 to 6, so their slots follow the
        ' command's column order rather than the tier number.
        scCommand.Parameters(80).Value = If(m_decPriceRetailPrice7.HasValue, m_decPriceRetailPrice7.Value, DBNull.Value)
        scCommand.Parameters(81).Value = If(m_decPriceRetailPrice8.HasValue, m_decPriceRetailPrice8.Value, DBNull.Value)
        scCommand.Parameters(82).Value = If(m_decPriceRetailPrice9.HasValue, m_decPriceRetailPrice9.Value, DBNull.Value)
        scCommand.Parameters(83).Value = If(m_decPriceRetailPrice10.HasValue, m_decPriceRetailPrice10.Value, DBNull.Value)
        scCommand.Parameters(84).Value = If(m_blnProductHideReplenishment.HasValue, m_blnProductHideReplenishment.Value, DBNull.Value)
        scCommand.Parameters(85).Value = If(m_intProductWarningDays.HasValue, m_intProductWarningDays.Value, DBNull.Value)
        ' Like the grade IDs at indices 9 to 14, these two grade IDs are assigned directly with no
        ' NULL conversion.
        scCommand.Parameters(86).Value = m_lngMSAShabuShabuGradeID
        scCommand.Parameters(87).Value = m_lngMSAYakinikuGradeID
        scCommand.Parameters(88).Value = If(m_blnProductFrozen.HasValue, m_blnProductFrozen.Value, DBNull.Value)
        scCommand.Parameters(89).Value = If(m_blnProductExport.HasValue, m_blnProductExport.Value, DBNull.Value)
        scCommand.Parameters(90).Value = If(m_strProductCustom4, DBNull.Value)
        scCommand.Parameters(91).Value = If(m_strProductCustom5, DBNull.Value)
        ' The synch flag is Nullable, so an unset value is inserted as NULL rather than False.
        scCommand.Parameters(92).Value = If(m_blnProductIsSynch.HasValue, m_blnProductIsSynch.Value, DBNull.Value)
        scCommand.Parameters(93).Value = If(m_strProductLabel, DBNull.Value)
        scCommand.Parameters(94).Value = If(m_decProductPrice2.HasValue, m_decProductPrice2.Value, DBNull.Value)
        scCommand.Parameters(95).Value = If(m_strProductPosForeColor, DBNull.Value)
        scCommand.Parameters(96).Value = If(m_strProductPosBackColor, DBNull.Value)
        scCommand.Parameters(97).Value = If(m_intProductPosSortOrder.HasValue, m_intProductPosSortOrder.Value, DBNull.Value)
        scCommand.Parameters(98).Value = If(m_decProductMinPrice.HasValue, m_decProductMinPrice.Value, DBNull.Value)
        ' The allow-discount flag is assigned directly, unlike the surrounding Nullable flags, so
        ' it is never turned into NULL here.
        scCommand.Parameters(99).Value = m_blnPosAllowDiscount
        scCommand.Parameters(100).Value = If(m_blnIgnoreVariableMeasure.HasValue, m_blnIgnoreVariableMeasure.Value, DBNull.Value)
        scCommand.Parameters(101).Value = If(m_strProductGLCode, DBNull.Value)
        ' The fld-prefixed grade ID fields use the Nullable pattern, unlike the earlier grade IDs,
        ' so an unset grade here becomes NULL.
        scCommand.Parameters(102).Value = If(m_intfldMSARoastCombiOvenGradeID.HasValue, m_intfldMSARoastCombiOvenGradeID.Value, DBNull.Value)
        scCommand.Parameters(103).Value = If(m_intfldMSASousVideDicedGradeID.HasValue, m_intfldMSASousVideDicedGradeID.Value, DBNull.Value)
        scCommand.Parameters(104).Value = If(m_intfldMSARoastCold2GradeID.HasValue, m_intfldMSARoastCold2GradeID.Value, DBNull.Value)
        scCommand.Parameters(105).Value = If(m_intfldMSARoastCold10GradeID.HasValue, m_intfldMSARoastCold10GradeID.Value, DBNull.Value)
        ' The modified date is copied from the field as it is and is not stamped with the current
        ' time here. If it should record the insert moment, the caller has to set the field before
        ' calling.
        scCommand.Parameters(106).Value = If(m_dfldModifiedDate.HasValue, m_dfldModifiedDate.Value, DBNull.Value)
        scCommand.Parameters(107).Value = If(m_decfldProductCartonTareWeight.HasValue, m_decfldProductCartonTareWeight.Value, DBNull.Value)
        ' The two integration-system strings and the family barcode follow the binary If rule, so
        ' only Nothing becomes NULL.
        scCommand.Parameters(108).Value = If(m_strIntegrationSystemProductSource, DBNull.Value)
        scCommand.Parameters(109).Value = If(m_strIntegrationSystemProductID, DBNull.Value)
        scCommand.Parameters(110).Value = If(m_strProductFamilyBarcode, DBNull.Value)
        scCommand.Parameters(111).Value = If(m_decfldProductNutritionTransFats.HasValue, m_decfldProductNutritionTransFats.Value, DBNull.Value)
        scCommand.Parameters(112).Value = If(m_decfldProductNutritionPolyunsaturatedFats.HasValue, m_decfldProductNutritionPolyunsaturatedFats.Value, DBNull.Value)
        ' Index 113 is the last slot filled. A command with fewer parameters throws when any index
        ' beyond its count is reached, which leaves the earlier values already assigned.
        scCommand.Parameters(113).Value = If(m_decfldProductNutritionMonounsaturatedFats.HasValue, m_decfldProductNutritionMonounsaturatedFats.Value, DBNull.Value)

    End Sub


End Class
