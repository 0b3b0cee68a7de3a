' Copies the product's current field values into the parameters of an update command, addressing
' each parameter by its position from 0 to 113 rather than by name. The caller builds and owns the
' SqlCommand and must add at least 114 parameters in exactly this order before the call. The
' method neither adds parameters nor opens a connection or executes anything. Most fields pass
' through an If check that turns Nothing into DBNull.Value, while a few are assigned as they
' stand. Because the mapping is positional, inserting or reordering a parameter in the command
' moves every later value onto the wrong parameter.
Imports System.Data.SqlClient
Imports PelneLor.AppEnums

Partial Public Class DbIxrorioProduct

#Region "Methods"

#Region "Hidden"

    ''' <summary>
    ''' Sets each parameter's Value and returns nothing. Calling it again on the same command
    ''' overwrites the earlier values, so one prepared command can be filled again for each save of
    ''' this object. If the command has fewer than 114 parameters, the indexer throws at the first
    ''' missing position, after the earlier positions have already been written.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' Positions 0 to 3 take their fields directly with no Nothing check. Whatever these fields
        ' hold goes into the parameter unchanged, and this method does no DBNull substitution for
        ' them.
        scCommand.Parameters(0).Value = m_strProductCode
        scCommand.Parameters(1).Value = m_lngProductEANBarcode
        scCommand.Parameters(2).Value = m_strProductGeneralStatement
        scCommand.Parameters(3).Value = m_strProductDescription
        ' When the field is Nothing, the parameter gets DBNull.Value, which ADO.NET sends as SQL
        ' NULL; otherwise it gets the field's value. The cast to Object gives both branches of If
        ' a common type, which DBNull and a numeric field do not otherwise share. For example, a
        ' fix weight of Nothing puts DBNull.Value in parameter 4, and a fix weight of 2.5 puts the
        ' boxed value 2.5 there.
        scCommand.Parameters(4).Value = If(m_decProductFixWeight Is Nothing, DBNull.Value, CType(m_decProductFixWeight, Object))
        scCommand.Parameters(5).Value = If(m_decProductMinWeight Is Nothing, DBNull.Value, CType(m_decProductMinWeight, Object))
        scCommand.Parameters(6).Value = If(m_decProductMaxWeight Is Nothing, DBNull.Value, CType(m_decProductMaxWeight, Object))
        ' Each wrapped line names its field twice, once in the test and once in the value. Both
        ' must be the same field, or the NULL decision for one parameter would be driven by a
        ' different field.
        scCommand.Parameters(7).Value = If(m_shtProductMSAGrade Is Nothing, DBNull.Value, CType(m_shtProductMSAGrade, Object))
        scCommand.Parameters(8).Value = If(m_strProductHungStyle Is Nothing, DBNull.Value, CType(m_strProductHungStyle, Object))
        ' The grade IDs at positions 9 to 14 are assigned directly, unlike the grade at position
        ' 7. This method therefore does no NULL substitution for them.
        scCommand.Parameters(9).Value = m_lngMSAGrillGradeID
        scCommand.Parameters(10).Value = m_lngMSACornGradeID
        scCommand.Parameters(11).Value = m_lngMSARoastGradeID
        scCommand.Parameters(12).Value = m_lngMSAStirFryGradeID
        scCommand.Parameters(13).Value = m_lngMSASlowCookGradeID
        scCommand.Parameters(14).Value = m_lngMSAThinSliceGradeID
        ' The flags at 15 and 16, like the one at 18, are written unchecked, so the value passed
        ' is exactly what the field holds.
        scCommand.Parameters(15).Value = m_blnProductActive
        scCommand.Parameters(16).Value = m_blnProductEnterPieces
        ' The price at 17 is wrapped. An unset price reaches the database as SQL NULL, not as
        ' zero.
        scCommand.Parameters(17).Value = If(m_decProductPrice Is Nothing, DBNull.Value, CType(m_decProductPrice, Object))
        scCommand.Parameters(18).Value = m_blnProductUseExpiry
        scCommand.Parameters(19).Value = If(m_decProductTareWeight Is Nothing, DBNull.Value, CType(m_decProductTareWeight, Object))
        scCommand.Parameters(20).Value = If(m_intProductTypeID Is Nothing, DBNull.Value, CType(m_intProductTypeID, Object))
        scCommand.Parameters(21).Value = If(m_blnProductTax Is Nothing, DBNull.Value, CType(m_blnProductTax, Object))
        scCommand.Parameters(22).Value = If(m_blnProductWeightBase Is Nothing, DBNull.Value, CType(m_blnProductWeightBase, Object))
        ' From here to position 85, every field is wrapped, so each unset value becomes SQL NULL.
        scCommand.Parameters(23).Value = If(m_shtSpecieCode Is Nothing, DBNull.Value, CType(m_shtSpecieCode, Object))
        scCommand.Parameters(24).Value = If(m_strProductPackage Is Nothing, DBNull.Value, CType(m_strProductPackage, Object))
        scCommand.Parameters(25).Value = If(m_strProductGrade Is Nothing, DBNull.Value, CType(m_strProductGrade, Object))
        scCommand.Parameters(26).Value = If(m_strProductAccountingCode Is Nothing, DBNull.Value, CType(m_strProductAccountingCode, Object))
        scCommand.Parameters(27).Value = If(m_decProductMinLevel Is Nothing, DBNull.Value, CType(m_decProductMinLevel, Object))
        scCommand.Parameters(28).Value = If(m_decProductValue Is Nothing, DBNull.Value, CType(m_decProductValue, Object))
        scCommand.Parameters(29).Value = If(m_decProductLevel Is Nothing, DBNull.Value, CType(m_decProductLevel, Object))
        scCommand.Parameters(30).Value = If(m_intProductPieces Is Nothing, DBNull.Value, CType(m_intProductPieces, Object))
        scCommand.Parameters(31).Value = If(m_decProductMinLevel2 Is Nothing, DBNull.Value, CType(m_decProductMinLevel2, Object))
        scCommand.Parameters(32).Value = If(m_decProductMaxLevel Is Nothing, DBNull.Value, CType(m_decProductMaxLevel, Object))
        scCommand.Parameters(33).Value = If(m_strProductLevelDays Is Nothing, DBNull.Value, CType(m_strProductLevelDays, Object))
        scCommand.Parameters(34).Value = If(m_strProductLevelDays2 Is Nothing, DBNull.Value, CType(m_strProductLevelDays2, Object))
        ' The dates at 35 and 37 follow the same rule. An unset date is written as SQL NULL, not
        ' as any default date value.
        scCommand.Parameters(35).Value = If(m_dProductLastPrint Is Nothing, DBNull.Value, CType(m_dProductLastPrint, Object))
        scCommand.Parameters(36).Value = If(m_blnProductTriger Is Nothing, DBNull.Value, CType(m_blnProductTriger, Object))
        scCommand.Parameters(37).Value = If(m_dProductLastWarning Is Nothing, DBNull.Value, CType(m_dProductLastWarning, Object))
        scCommand.Parameters(38).Value = If(m_decProductMaxLevel2 Is Nothing, DBNull.Value, CType(m_decProductMaxLevel2, Object))
        scCommand.Parameters(39).Value = If(m_decProductLevelWeight Is Nothing, DBNull.Value, CType(m_decProductLevelWeight, Object))
        scCommand.Parameters(40).Value = If(m_blnProductCounter Is Nothing, DBNull.Value, CType(m_blnProductCounter, Object))
        scCommand.Parameters(41).Value = If(m_intProductShelfSize Is Nothing, DBNull.Value, CType(m_intProductShelfSize, Object))
        scCommand.Parameters(42).Value = If(m_intProductPicked Is Nothing, DBNull.Value, CType(m_intProductPicked, Object))
        scCommand.Parameters(43).Value = If(m_lngProductLocationID Is Nothing, DBNull.Value, CType(m_lngProductLocationID, Object))
        scCommand.Parameters(44).Value = If(m_strProductCustCode Is Nothing, DBNull.Value, CType(m_strProductCustCode, Object))
        scCommand.Parameters(45).Value = If(m_blnProductNonInventory Is Nothing, DBNull.Value, CType(m_blnProductNonInventory, Object))
        scCommand.Parameters(46).Value = If(m_decProductPackets Is Nothing, DBNull.Value, CType(m_decProductPackets, Object))
        scCommand.Parameters(47).Value = If(m_decProductPacked Is Nothing, DBNull.Value, CType(m_decProductPacked, Object))
        scCommand.Parameters(48).Value = If(m_decProductPackedWeight Is Nothing, DBNull.Value, CType(m_decProductPackedWeight, Object))
        ' The category ID at 61 is wrapped like the other optional fields, so a product with no
        ' category gets NULL in this parameter.
        scCommand.Parameters(49).Value = If(m_strProductNutritionAllergens Is Nothing, DBNull.Value, CType(m_strProductNutritionAllergens, Object))
        ' The custom fields are split across the order: 1 to 3 sit at 62 to 64, and 4 and 5 at 90
        ' and 91. Any change must follow the command's parameter order, not the numbering in the
        ' field names.
        scCommand.Parameters(50).Value = If(m_strProductNutritionIngredients Is Nothing, DBNull.Value, CType(m_strProductNutritionIngredients, Object))
        scCommand.Parameters(51).Value = If(m_decProductNutritionPotassium Is Nothing, DBNull.Value, CType(m_decProductNutritionPotassium, Object))
        scCommand.Parameters(52).Value = If(m_decProductNutritionSodium Is Nothing, DBNull.Value, CType(m_decProductNutritionSodium, Object))
        scCommand.Parameters(53).Value = If(m_decProductNutritionSugars Is Nothing, DBNull.Value, CType(m_decProductNutritionSugars, Object))
        scCommand.Parameters(54).Value = If(m_decProductNutritionCarbTotal Is Nothing, DBNull.Value, CType(m_decProductNutritionCarbTotal, Object))
        scCommand.Parameters(55).Value = If(m_decProductNutritionFat Is Nothing, DBNull.Value, CType(m_decProductNutritionFat, Object))
        ' Retail cost and prices 1 to 6 fill positions 68 to 74, while prices 7 to 10 come later
        ' at 80 to 83. The price list is therefore not contiguous, and indices cannot be derived
        ' from the price number.
        scCommand.Parameters(56).Value = If(m_decProductNutritionFatTotal Is Nothing, DBNull.Value, CType(m_decProductNutritionFatTotal, Object))
        scCommand.Parameters(57).Value = If(m_decProductNutritionProtein Is Nothing, DBNull.Value, CType(m_decProductNutritionProtein, Object))
        scCommand.Parameters(58).Value = If(m_decProductNutritionEnergy Is Nothing, DBNull.Value, CType(m_decProductNutritionEnergy, Object))
        scCommand.Parameters(59).Value = If(m_decProductNutritionSize Is Nothing, DBNull.Value, CType(m_decProductNutritionSize, Object))
        scCommand.Parameters(60).Value = If(m_decProductNutritionServes Is Nothing, DBNull.Value, CType(m_decProductNutritionServes, Object))
        scCommand.Parameters(61).Value = If(m_lngProductCategoryID Is Nothing, DBNull.Value, CType(m_lngProductCategoryID, Object))
        scCommand.Parameters(62).Value = If(m_strProductCustom1 Is Nothing, DBNull.Value, CType(m_strProductCustom1, Object))
        scCommand.Parameters(63).Value = If(m_strProductCustom2 Is Nothing, DBNull.Value, CType(m_strProductCustom2, Object))
        scCommand.Parameters(64).Value = If(m_strProductCustom3 Is Nothing, DBNull.Value, CType(m_strProductCustom3, Object))
        scCommand.Parameters(65).Value = If(m_strProductCustomText1 Is Nothing, DBNull.Value, CType(m_strProductCustomText1, Object))
        scCommand.Parameters(66).Value = If(m_strProductCustomText2 Is Nothing, DBNull.Value, CType(m_strProductCustomText2, Object))
        scCommand.Parameters(67).Value = If(m_strProductRetailReadyPackage Is Nothing, DBNull.Value, CType(m_strProductRetailReadyPackage, Object))
        scCommand.Parameters(68).Value = If(m_decPriceRetailCost Is Nothing, DBNull.Value, CType(m_decPriceRetailCost, Object))
        scCommand.Parameters(69).Value = If(m_decPriceRetailPrice1 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice1, Object))
        scCommand.Parameters(70).Value = If(m_decPriceRetailPrice2 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice2, Object))
        scCommand.Parameters(71).Value = If(m_decPriceRetailPrice3 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice3, Object))
        scCommand.Parameters(72).Value = If(m_decPriceRetailPrice4 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice4, Object))
        scCommand.Parameters(73).Value = If(m_decPriceRetailPrice5 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice5, Object))
        scCommand.Parameters(74).Value = If(m_decPriceRetailPrice6 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice6, Object))
        scCommand.Parameters(75).Value = If(m_strProductRetailReadyDescription Is Nothing, DBNull.Value, CType(m_strProductRetailReadyDescription, Object))
        ' The picked target count at 76 and the picked target weight at 77 are separate
        ' parameters, and each is NULL independently when its own field is unset.
        scCommand.Parameters(76).Value = If(m_intProductPickedTarget Is Nothing, DBNull.Value, CType(m_intProductPickedTarget, Object))
        scCommand.Parameters(77).Value = If(m_decProductPickedTargetWeight Is Nothing, DBNull.Value, CType(m_decProductPickedTargetWeight, Object))
        scCommand.Parameters(78).Value = If(m_decProductRetailReadyFixWeight Is Nothing, DBNull.Value, CType(m_decProductRetailReadyFixWeight, Object))
        scCommand.Parameters(79).Value = If(m_blnProductPiecesDependent Is Nothing, DBNull.Value, CType(m_blnProductPiecesDependent, Object))
        scCommand.Parameters(80).Value = If(m_decPriceRetailPrice7 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice7, Object))
        scCommand.Parameters(81).Value = If(m_decPriceRetailPrice8 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice8, Object))
        scCommand.Parameters(82).Value = If(m_decPriceRetailPrice9 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice9, Object))
        scCommand.Parameters(83).Value = If(m_decPriceRetailPrice10 Is Nothing, DBNull.Value, CType(m_decPriceRetailPrice10, Object))
        scCommand.Parameters(84).Value = If(m_blnProductHideReplenishment Is Nothing, DBNull.Value, CType(m_blnProductHideReplenishment, Object))
        scCommand.Parameters(85).Value = If(m_intProductWarningDays Is Nothing, DBNull.Value, CType(m_intProductWarningDays, Object))
        ' The two further grade IDs at 86 and 87 go in unchecked, matching how positions 9 to 14
        ' are handled.
        scCommand.Parameters(86).Value = m_lngMSAShabuShabuGradeID
        scCommand.Parameters(87).Value = m_lngMSAYakinikuGradeID
        ' The flags from 88 onward are wrapped, so an unset flag is sent as NULL rather than
        ' False.
        scCommand.Parameters(88).Value = If(m_blnProductFrozen Is Nothing, DBNull.Value, CType(m_blnProductFrozen, Object))
        scCommand.Parameters(89).Value = If(m_blnProductExport Is Nothing, DBNull.Value, CType(m_blnProductExport, Object))
        scCommand.Parameters(90).Value = If(m_strProductCustom4 Is Nothing, DBNull.Value, CType(m_strProductCustom4, Object))
        scCommand.Parameters(91).Value = If(m_strProductCustom5 Is Nothing, DBNull.Value, CType(m_strProductCustom5, Object))
        scCommand.Parameters(92).Value = If(m_blnProductIsSynch Is Nothing, DBNull.Value, CType(m_blnProductIsSynch, Object))
        scCommand.Parameters(93).Value = If(m_strProductLabel Is Nothing, DBNull.Value, CType(m_strProductLabel, Object))
        scCommand.Parameters(94).Value = If(m_decProductPrice2 Is Nothing, DBNull.Value, CType(m_decProductPrice2, Object))
        scCommand.Parameters(95).Value = If(m_strProductPosForeColor Is Nothing, DBNull.Value, CType(m_strProductPosForeColor, Object))
        scCommand.Parameters(96).Value = If(m_strProductPosBackColor Is Nothing, DBNull.Value, CType(m_strProductPosBackColor, Object))
        scCommand.Parameters(97).Value = If(m_intProductPosSortOrder Is Nothing, DBNull.Value, CType(m_intProductPosSortOrder, Object))
        scCommand.Parameters(98).Value = If(m_decProductMinPrice Is Nothing, DBNull.Value, CType(m_decProductMinPrice, Object))
        ' From position 88 to the end, position 99 is the only one written without a Nothing
        ' check.
        scCommand.Parameters(99).Value = m_blnPosAllowDiscount
        scCommand.Parameters(100).Value = If(m_blnIgnoreVariableMeasure Is Nothing, DBNull.Value, CType(m_blnIgnoreVariableMeasure, Object))
        scCommand.Parameters(101).Value = If(m_strProductGLCode Is Nothing, DBNull.Value, CType(m_strProductGLCode, Object))
        ' Positions 102 to 105 hold further grade IDs, but unlike 9 to 14 and 86 to 87 they are
        ' wrapped, so these parameters do receive SQL NULL when their fields are unset.
        scCommand.Parameters(102).Value = If(m_intfldMSARoastCombiOvenGradeID Is Nothing, DBNull.Value, CType(m_intfldMSARoastCombiOvenGradeID, Object))
        scCommand.Parameters(103).Value = If(m_intfldMSASousVideDicedGradeID Is Nothing, DBNull.Value, CType(m_intfldMSASousVideDicedGradeID, Object))
        scCommand.Parameters(104).Value = If(m_intfldMSARoastCold2GradeID Is Nothing, DBNull.Value, CType(m_intfldMSARoastCold2GradeID, Object))
        scCommand.Parameters(105).Value = If(m_intfldMSARoastCold10GradeID Is Nothing, DBNull.Value, CType(m_intfldMSARoastCold10GradeID, Object))
        ' The modified date is not stamped here. The parameter receives whatever the field already
        ' holds, or SQL NULL when it is unset, so any new value must be set before this method
        ' runs.
        scCommand.Parameters(106).Value = If(m_dfldModifiedDate Is Nothing, DBNull.Value, CType(m_dfldModifiedDate, Object))
        scCommand.Parameters(107).Value = If(m_decfldProductCartonTareWeight Is Nothing, DBNull.Value, CType(m_decfldProductCartonTareWeight, Object))
        ' The integration source and ID at 108 and 109 are wrapped separately, so one can be NULL
        ' while the other carries a value.
        scCommand.Parameters(108).Value = If(m_strIntegrationSystemProductSource Is Nothing, DBNull.Value, CType(m_strIntegrationSystemProductSource, Object))
        scCommand.Parameters(109).Value = If(m_strIntegrationSystemProductID Is Nothing, DBNull.Value, CType(m_strIntegrationSystemProductID, Object))
        scCommand.Parameters(110).Value = If(m_strProductFamilyBarcode Is Nothing, DBNull.Value, CType(m_strProductFamilyBarcode, Object))

        ' These last three positions make 113 the highest index used, which is why the command
        ' needs at least 114 parameters. Any parameters beyond 113 are left untouched by this
        ' method and keep whatever value they already had.
        scCommand.Parameters(111).Value = If(m_decfldProductNutritionTransFats Is Nothing, DBNull.Value, CType(m_decfldProductNutritionTransFats, Object))
        scCommand.Parameters(112).Value = If(m_decfldProductNutritionPolyunsaturatedFats Is Nothing, DBNull.Value, CType(m_decfldProductNutritionPolyunsaturatedFats, Object))
        scCommand.Parameters(113).Value = If(m_decfldProductNutritionMonounsaturatedFats Is Nothing, DBNull.Value, CType(m_decfldProductNutritionMonounsaturatedFats, Object))

    End Sub

#End Region

#End Region

End Class
