' Builds a DbIxrorioProduct from the current row of a SqlDataReader, using an Ordinals object that
' gives each product column's position in the result set, or -1 when the query did not return that
' column. The constructor walks the columns one at a time. A column at -1 is skipped, so its
' backing field keeps its declared default. A present column is converted with CStr, CLng, CDec,
' CShort, CInt, CBool or CDate and stored straight into the matching m_ field. Most fields map
' DBNull to Nothing, while a group of required fields has no DBNull test, and the instance is
' flagged as not new.
Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.ComponentModel

Partial Public Class DbIxrorioProduct
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' drReader must already sit on a row, meaning Read has returned True, and oOrdinals must have
    ''' been built against the same result set. Each position is passed straight to drReader.Item
    ''' without checking the column name or the field count. Example: a query returning only the
    ''' code and the description gives FieldProductCode 0 and FieldProductDescription 1, with every
    ''' other ordinal at -1, so only those two fields are filled. The reader is neither advanced nor
    ''' closed here; the caller still owns it.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        ' Marks the instance as loaded from stored data rather than newly created. It is set first
        ' and does not depend on which columns are present.
        m_blnIsNew = False
        ' Construct a new DbIxrorioProduct object

        If oOrdinals.FieldProductCode > -1 Then
            ' The -1 comparison is the only presence check, and ordinal 0 is a real column, so the
            ' test has to stay > -1 rather than > 0. ProductCode has no IsDBNull guard. A NULL
            ' here makes CStr(DBNull.Value) raise InvalidCastException, so any query that selects
            ' this column must return a non-null code.
            m_strProductCode = CStr(drReader.Item(oOrdinals.FieldProductCode))
        End If
        If oOrdinals.FieldProductEANBarcode > -1 Then
            ' CLng accepts whatever numeric or numeric-string value the provider returns. A value
            ' outside the Long range raises OverflowException, and a DBNull raises
            ' InvalidCastException because nothing tests for it.
            m_lngProductEANBarcode = CLng(drReader.Item(oOrdinals.FieldProductEANBarcode))
        End If
        If oOrdinals.FieldProductGeneralStatement > -1 Then
            m_strProductGeneralStatement = CStr(drReader.Item(oOrdinals.FieldProductGeneralStatement))
        End If
        If oOrdinals.FieldProductDescription > -1 Then
            ' GeneralStatement and Description are required strings too. Unlike ProductHungStyle
            ' further down, they have no DBNull guard, so the selected column must hold a value in
            ' every row.
            m_strProductDescription = CStr(drReader.Item(oOrdinals.FieldProductDescription))
        End If
        If oOrdinals.FieldProductFixWeight > -1 Then
            ' The New Decimal?(...) wrapper gives the If operator the result type Decimal?, so the
            ' Nothing branch becomes a Decimal? with no value. Written as If(..., Nothing,
            ' CDec(...)), the result type would be plain Decimal, and a NULL column would arrive
            ' as 0D, indistinguishable from a stored weight of zero. Every nullable numeric,
            ' Boolean and Date field below relies on the same wrapper.
            m_decProductFixWeight = If(drReader.IsDBNull(oOrdinals.FieldProductFixWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductFixWeight))))
        End If
        If oOrdinals.FieldProductMinWeight > -1 Then
            m_decProductMinWeight = If(drReader.IsDBNull(oOrdinals.FieldProductMinWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMinWeight))))
        End If
        If oOrdinals.FieldProductMaxWeight > -1 Then
            m_decProductMaxWeight = If(drReader.IsDBNull(oOrdinals.FieldProductMaxWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMaxWeight))))
        End If
        If oOrdinals.FieldProductMSAGrade > -1 Then
            ' CShort narrows the column value to 16 bits. Anything outside -32768 to 32767 raises
            ' OverflowException instead of wrapping around.
            m_shtProductMSAGrade = If(drReader.IsDBNull(oOrdinals.FieldProductMSAGrade), Nothing, New Short?(CShort(drReader.Item(oOrdinals.FieldProductMSAGrade))))
        End If
        If oOrdinals.FieldProductHungStyle > -1 Then
            ' For strings the If operator yields Object, and CStr turns a Nothing Object into a
            ' Nothing String. A NULL column is therefore stored as Nothing, so code that reads
            ' m_strProductHungStyle or the other nullable strings must handle Nothing.
            m_strProductHungStyle = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductHungStyle), Nothing, drReader.Item(oOrdinals.FieldProductHungStyle)))
        End If
        If oOrdinals.FieldMSAGrillGradeID > -1 Then
            ' The six MSA grade IDs from here to ThinSlice are required Long values with no DBNull
            ' guard, and the ShabuShabu and Yakiniku IDs read later are handled the same way. The
            ' later fldMSA grade IDs are nullable Integer instead. Any query selecting one of
            ' these Long columns must return a value in every row.
            m_lngMSAGrillGradeID = CLng(drReader.Item(oOrdinals.FieldMSAGrillGradeID))
        End If
        If oOrdinals.FieldMSACornGradeID > -1 Then
            m_lngMSACornGradeID = CLng(drReader.Item(oOrdinals.FieldMSACornGradeID))
        End If
        If oOrdinals.FieldMSARoastGradeID > -1 Then
            m_lngMSARoastGradeID = CLng(drReader.Item(oOrdinals.FieldMSARoastGradeID))
        End If
        If oOrdinals.FieldMSAStirFryGradeID > -1 Then
            m_lngMSAStirFryGradeID = CLng(drReader.Item(oOrdinals.FieldMSAStirFryGradeID))
        End If
        If oOrdinals.FieldMSASlowCookGradeID > -1 Then
            m_lngMSASlowCookGradeID = CLng(drReader.Item(oOrdinals.FieldMSASlowCookGradeID))
        End If
        If oOrdinals.FieldMSAThinSliceGradeID > -1 Then
            m_lngMSAThinSliceGradeID = CLng(drReader.Item(oOrdinals.FieldMSAThinSliceGradeID))
        End If
        If oOrdinals.FieldProductActive > -1 Then
            ' ProductActive, EnterPieces and UseExpiry use CBool with no null test. A bit value of
            ' 1 becomes True, 0 becomes False, any other non-zero number also becomes True, and
            ' DBNull raises InvalidCastException.
            m_blnProductActive = CBool(drReader.Item(oOrdinals.FieldProductActive))
        End If
        If oOrdinals.FieldProductEnterPieces > -1 Then
            m_blnProductEnterPieces = CBool(drReader.Item(oOrdinals.FieldProductEnterPieces))
        End If
        If oOrdinals.FieldProductPrice > -1 Then
            m_decProductPrice = If(drReader.IsDBNull(oOrdinals.FieldProductPrice), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductPrice))))
        End If
        If oOrdinals.FieldProductUseExpiry > -1 Then
            m_blnProductUseExpiry = CBool(drReader.Item(oOrdinals.FieldProductUseExpiry))
        End If
        If oOrdinals.FieldProductTareWeight > -1 Then
            m_decProductTareWeight = If(drReader.IsDBNull(oOrdinals.FieldProductTareWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductTareWeight))))
        End If
        If oOrdinals.FieldProductTypeID > -1 Then
            ' CInt rounds fractional input to the nearest whole number, with halves going to the
            ' even one: 2.5 becomes 2 and 3.5 becomes 4. Past the Integer range it raises
            ' OverflowException. The same rules apply to CLng on Long fields.
            m_intProductTypeID = If(drReader.IsDBNull(oOrdinals.FieldProductTypeID), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductTypeID))))
        End If
        If oOrdinals.FieldProductTax > -1 Then
            ' ProductTax is a three-state Boolean?: Nothing for a NULL column, which is kept apart
            ' from False, so a caller can tell an unset flag from an explicit no.
            m_blnProductTax = If(drReader.IsDBNull(oOrdinals.FieldProductTax), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductTax))))
        End If
        If oOrdinals.FieldProductWeightBase > -1 Then
            m_blnProductWeightBase = If(drReader.IsDBNull(oOrdinals.FieldProductWeightBase), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductWeightBase))))
        End If
        If oOrdinals.FieldSpecieCode > -1 Then
            m_shtSpecieCode = If(drReader.IsDBNull(oOrdinals.FieldSpecieCode), Nothing, New Short?(CShort(drReader.Item(oOrdinals.FieldSpecieCode))))
        End If
        If oOrdinals.FieldProductPackage > -1 Then
            ' Package, Grade and AccountingCode follow the nullable string pattern. A NULL becomes
            ' Nothing, and a non-null value is copied as the provider returns it, including any
            ' trailing spaces a fixed-width column carries.
            m_strProductPackage = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductPackage), Nothing, drReader.Item(oOrdinals.FieldProductPackage)))
        End If
        If oOrdinals.FieldProductGrade > -1 Then
            m_strProductGrade = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductGrade), Nothing, drReader.Item(oOrdinals.FieldProductGrade)))
        End If
        If oOrdinals.FieldProductAccountingCode > -1 Then
            m_strProductAccountingCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductAccountingCode), Nothing, drReader.Item(oOrdinals.FieldProductAccountingCode)))
        End If
        If oOrdinals.FieldProductMinLevel > -1 Then
            m_decProductMinLevel = If(drReader.IsDBNull(oOrdinals.FieldProductMinLevel), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMinLevel))))
        End If
        If oOrdinals.FieldProductValue > -1 Then
            m_decProductValue = If(drReader.IsDBNull(oOrdinals.FieldProductValue), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductValue))))
        End If
        If oOrdinals.FieldProductLevel > -1 Then
            m_decProductLevel = If(drReader.IsDBNull(oOrdinals.FieldProductLevel), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductLevel))))
        End If
        If oOrdinals.FieldProductPieces > -1 Then
            ' ProductPieces is nullable Integer, while the nearby stock quantities such as
            ' MinLevel and Level are nullable Decimal. Fractional values survive only in the
            ' Decimal fields.
            m_intProductPieces = If(drReader.IsDBNull(oOrdinals.FieldProductPieces), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductPieces))))
        End If
        If oOrdinals.FieldProductMinLevel2 > -1 Then
            m_decProductMinLevel2 = If(drReader.IsDBNull(oOrdinals.FieldProductMinLevel2), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMinLevel2))))
        End If
        If oOrdinals.FieldProductMaxLevel > -1 Then
            m_decProductMaxLevel = If(drReader.IsDBNull(oOrdinals.FieldProductMaxLevel), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMaxLevel))))
        End If
        If oOrdinals.FieldProductLevelDays > -1 Then
            m_strProductLevelDays = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductLevelDays), Nothing, drReader.Item(oOrdinals.FieldProductLevelDays)))
        End If
        If oOrdinals.FieldProductLevelDays2 > -1 Then
            m_strProductLevelDays2 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductLevelDays2), Nothing, drReader.Item(oOrdinals.FieldProductLevelDays2)))
        End If
        If oOrdinals.FieldProductLastPrint > -1 Then
            ' CDate keeps the DateTime the provider returns. A NULL gives a Date? with no value,
            ' unlike a plain Date field, which would hold Date.MinValue.
            m_dProductLastPrint = If(drReader.IsDBNull(oOrdinals.FieldProductLastPrint), Nothing, New Date?(CDate(drReader.Item(oOrdinals.FieldProductLastPrint))))
        End If
        If oOrdinals.FieldProductTriger > -1 Then
            m_blnProductTriger = If(drReader.IsDBNull(oOrdinals.FieldProductTriger), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductTriger))))
        End If
        If oOrdinals.FieldProductLastWarning > -1 Then
            m_dProductLastWarning = If(drReader.IsDBNull(oOrdinals.FieldProductLastWarning), Nothing, New Date?(CDate(drReader.Item(oOrdinals.FieldProductLastWarning))))
        End If
        If oOrdinals.FieldProductMaxLevel2 > -1 Then
            m_decProductMaxLevel2 = If(drReader.IsDBNull(oOrdinals.FieldProductMaxLevel2), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMaxLevel2))))
        End If
        If oOrdinals.FieldProductLevelWeight > -1 Then
            m_decProductLevelWeight = If(drReader.IsDBNull(oOrdinals.FieldProductLevelWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductLevelWeight))))
        End If
        If oOrdinals.FieldProductCounter > -1 Then
            m_blnProductCounter = If(drReader.IsDBNull(oOrdinals.FieldProductCounter), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductCounter))))
        End If
        If oOrdinals.FieldProductShelfSize > -1 Then
            m_intProductShelfSize = If(drReader.IsDBNull(oOrdinals.FieldProductShelfSize), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductShelfSize))))
        End If
        If oOrdinals.FieldProductPicked > -1 Then
            m_intProductPicked = If(drReader.IsDBNull(oOrdinals.FieldProductPicked), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductPicked))))
        End If
        If oOrdinals.FieldProductLocationID > -1 Then
            ' LocationID is a nullable Long, unlike the required Long MSA grade IDs. The two
            ' groups differ in how a NULL is treated, not in the width of the value.
            m_lngProductLocationID = If(drReader.IsDBNull(oOrdinals.FieldProductLocationID), Nothing, New Long?(CLng(drReader.Item(oOrdinals.FieldProductLocationID))))
        End If
        If oOrdinals.FieldProductCustCode > -1 Then
            m_strProductCustCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustCode), Nothing, drReader.Item(oOrdinals.FieldProductCustCode)))
        End If
        If oOrdinals.FieldProductNonInventory > -1 Then
            m_blnProductNonInventory = If(drReader.IsDBNull(oOrdinals.FieldProductNonInventory), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductNonInventory))))
        End If
        If oOrdinals.FieldProductPackets > -1 Then
            m_decProductPackets = If(drReader.IsDBNull(oOrdinals.FieldProductPackets), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductPackets))))
        End If
        If oOrdinals.FieldProductPacked > -1 Then
            m_decProductPacked = If(drReader.IsDBNull(oOrdinals.FieldProductPacked), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductPacked))))
        End If
        If oOrdinals.FieldProductPackedWeight > -1 Then
            m_decProductPackedWeight = If(drReader.IsDBNull(oOrdinals.FieldProductPackedWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductPackedWeight))))
        End If
        If oOrdinals.FieldProductNutritionAllergens > -1 Then
            m_strProductNutritionAllergens = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductNutritionAllergens), Nothing, drReader.Item(oOrdinals.FieldProductNutritionAllergens)))
        End If
        If oOrdinals.FieldProductNutritionIngredients > -1 Then
            m_strProductNutritionIngredients = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductNutritionIngredients), Nothing, drReader.Item(oOrdinals.FieldProductNutritionIngredients)))
        End If
        If oOrdinals.FieldProductNutritionPotassium > -1 Then
            ' The nutrition figures from here through NutritionServes are independent nullable
            ' decimals. Nothing here checks how they relate, for example that sugars stay within
            ' total carbohydrate, so values are stored exactly as read.
            m_decProductNutritionPotassium = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionPotassium), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionPotassium))))
        End If
        If oOrdinals.FieldProductNutritionSodium > -1 Then
            m_decProductNutritionSodium = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionSodium), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionSodium))))
        End If
        If oOrdinals.FieldProductNutritionSugars > -1 Then
            m_decProductNutritionSugars = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionSugars), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionSugars))))
        End If
        If oOrdinals.FieldProductNutritionCarbTotal > -1 Then
            m_decProductNutritionCarbTotal = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionCarbTotal), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionCarbTotal))))
        End If
        If oOrdinals.FieldProductNutritionFat > -1 Then
            m_decProductNutritionFat = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionFat), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionFat))))
        End If
        If oOrdinals.FieldProductNutritionFatTotal > -1 Then
            m_decProductNutritionFatTotal = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionFatTotal), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionFatTotal))))
        End If
        If oOrdinals.FieldProductNutritionProtein > -1 Then
            m_decProductNutritionProtein = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionProtein), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionProtein))))
        End If
        If oOrdinals.FieldProductNutritionEnergy > -1 Then
            m_decProductNutritionEnergy = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionEnergy), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionEnergy))))
        End If
        If oOrdinals.FieldProductNutritionSize > -1 Then
            m_decProductNutritionSize = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionSize), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionSize))))
        End If
        If oOrdinals.FieldProductNutritionServes > -1 Then
            m_decProductNutritionServes = If(drReader.IsDBNull(oOrdinals.FieldProductNutritionServes), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductNutritionServes))))
        End If
        If oOrdinals.FieldProductCategoryID > -1 Then
            m_lngProductCategoryID = If(drReader.IsDBNull(oOrdinals.FieldProductCategoryID), Nothing, New Long?(CLng(drReader.Item(oOrdinals.FieldProductCategoryID))))
        End If
        If oOrdinals.FieldProductCustom1 > -1 Then
            m_strProductCustom1 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustom1), Nothing, drReader.Item(oOrdinals.FieldProductCustom1)))
        End If
        If oOrdinals.FieldProductCustom2 > -1 Then
            m_strProductCustom2 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustom2), Nothing, drReader.Item(oOrdinals.FieldProductCustom2)))
        End If
        If oOrdinals.FieldProductCustom3 > -1 Then
            m_strProductCustom3 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustom3), Nothing, drReader.Item(oOrdinals.FieldProductCustom3)))
        End If
        If oOrdinals.FieldProductCustomText1 > -1 Then
            m_strProductCustomText1 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustomText1), Nothing, drReader.Item(oOrdinals.FieldProductCustomText1)))
        End If
        If oOrdinals.FieldProductCustomText2 > -1 Then
            m_strProductCustomText2 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustomText2), Nothing, drReader.Item(oOrdinals.FieldProductCustomText2)))
        End If
        If oOrdinals.FieldProductRetailReadyPackage > -1 Then
            m_strProductRetailReadyPackage = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductRetailReadyPackage), Nothing, drReader.Item(oOrdinals.FieldProductRetailReadyPackage)))
        End If
        If oOrdinals.FieldPriceRetailCost > -1 Then
            ' PriceRetailCost and retail prices 1 to 6 are separate nullable decimals. Prices 7 to
            ' 10 are read further down, and that split has no effect on the result, because each
            ' field reads its own ordinal independently of the others.
            m_decPriceRetailCost = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailCost), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailCost))))
        End If
        If oOrdinals.FieldPriceRetailPrice1 > -1 Then
            m_decPriceRetailPrice1 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice1), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice1))))
        End If
        If oOrdinals.FieldPriceRetailPrice2 > -1 Then
            m_decPriceRetailPrice2 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice2), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice2))))
        End If
        If oOrdinals.FieldPriceRetailPrice3 > -1 Then
            m_decPriceRetailPrice3 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice3), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice3))))
        End If
        If oOrdinals.FieldPriceRetailPrice4 > -1 Then
            m_decPriceRetailPrice4 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice4), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice4))))
        End If
        If oOrdinals.FieldPriceRetailPrice5 > -1 Then
            m_decPriceRetailPrice5 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice5), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice5))))
        End If
        If oOrdinals.FieldPriceRetailPrice6 > -1 Then
            m_decPriceRetailPrice6 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice6), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice6))))
        End If
        If oOrdinals.FieldProductRetailReadyDescription > -1 Then
            m_strProductRetailReadyDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductRetailReadyDescription), Nothing, drReader.Item(oOrdinals.FieldProductRetailReadyDescription)))
        End If
        If oOrdinals.FieldProductPickedTarget > -1 Then
            m_intProductPickedTarget = If(drReader.IsDBNull(oOrdinals.FieldProductPickedTarget), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductPickedTarget))))
        End If
        If oOrdinals.FieldProductPickedTargetWeight > -1 Then
            m_decProductPickedTargetWeight = If(drReader.IsDBNull(oOrdinals.FieldProductPickedTargetWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductPickedTargetWeight))))
        End If
        If oOrdinals.FieldProductRetailReadyFixWeight > -1 Then
            m_decProductRetailReadyFixWeight = If(drReader.IsDBNull(oOrdinals.FieldProductRetailReadyFixWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductRetailReadyFixWeight))))
        End If
        If oOrdinals.FieldProductPiecesDependent > -1 Then
            m_blnProductPiecesDependent = If(drReader.IsDBNull(oOrdinals.FieldProductPiecesDependent), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductPiecesDependent))))
        End If
        ' Read order matters only if the reader was opened with CommandBehavior.SequentialAccess.
        ' In that case each ordinal read must be at or after the previous one, so the query's
        ' columns would have to follow the order of the reads in this constructor.
        If oOrdinals.FieldPriceRetailPrice7 > -1 Then
            m_decPriceRetailPrice7 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice7), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice7))))
        End If
        If oOrdinals.FieldPriceRetailPrice8 > -1 Then
            m_decPriceRetailPrice8 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice8), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice8))))
        End If
        If oOrdinals.FieldPriceRetailPrice9 > -1 Then
            m_decPriceRetailPrice9 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice9), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice9))))
        End If
        If oOrdinals.FieldPriceRetailPrice10 > -1 Then
            m_decPriceRetailPrice10 = If(drReader.IsDBNull(oOrdinals.FieldPriceRetailPrice10), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldPriceRetailPrice10))))
        End If
        If oOrdinals.FieldProductHideReplenishment > -1 Then
            m_blnProductHideReplenishment = If(drReader.IsDBNull(oOrdinals.FieldProductHideReplenishment), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductHideReplenishment))))
        End If
        If oOrdinals.FieldProductWarningDays > -1 Then
            m_intProductWarningDays = If(drReader.IsDBNull(oOrdinals.FieldProductWarningDays), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductWarningDays))))
        End If
        If oOrdinals.FieldMSAShabuShabuGradeID > -1 Then
            ' ShabuShabu and Yakiniku grade IDs follow the required Long pattern of the earlier
            ' MSA grade IDs. A NULL raises InvalidCastException instead of leaving the field
            ' empty.
            m_lngMSAShabuShabuGradeID = CLng(drReader.Item(oOrdinals.FieldMSAShabuShabuGradeID))
        End If
        If oOrdinals.FieldMSAYakinikuGradeID > -1 Then
            m_lngMSAYakinikuGradeID = CLng(drReader.Item(oOrdinals.FieldMSAYakinikuGradeID))
        End If
        If oOrdinals.FieldProductFrozen > -1 Then
            m_blnProductFrozen = If(drReader.IsDBNull(oOrdinals.FieldProductFrozen), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductFrozen))))
        End If
        If oOrdinals.FieldProductExport > -1 Then
            m_blnProductExport = If(drReader.IsDBNull(oOrdinals.FieldProductExport), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductExport))))
        End If
        If oOrdinals.FieldProductCustom4 > -1 Then
            m_strProductCustom4 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustom4), Nothing, drReader.Item(oOrdinals.FieldProductCustom4)))
        End If
        If oOrdinals.FieldProductCustom5 > -1 Then
            m_strProductCustom5 = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductCustom5), Nothing, drReader.Item(oOrdinals.FieldProductCustom5)))
        End If
        If oOrdinals.FieldProductIsSynch > -1 Then
            ' IsSynch is a nullable Boolean like the other flags in this stretch. NULL and False
            ' stay distinct values in m_blnProductIsSynch.
            m_blnProductIsSynch = If(drReader.IsDBNull(oOrdinals.FieldProductIsSynch), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldProductIsSynch))))
        End If
        If oOrdinals.FieldProductLabel > -1 Then
            m_strProductLabel = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductLabel), Nothing, drReader.Item(oOrdinals.FieldProductLabel)))
        End If
        If oOrdinals.FieldProductPrice2 > -1 Then
            m_decProductPrice2 = If(drReader.IsDBNull(oOrdinals.FieldProductPrice2), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductPrice2))))
        End If
        If oOrdinals.FieldProductPosForeColor > -1 Then
            m_strProductPosForeColor = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductPosForeColor), Nothing, drReader.Item(oOrdinals.FieldProductPosForeColor)))
        End If
        If oOrdinals.FieldProductPosBackColor > -1 Then
            m_strProductPosBackColor = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductPosBackColor), Nothing, drReader.Item(oOrdinals.FieldProductPosBackColor)))
        End If
        If oOrdinals.FieldProductPosSortOrder > -1 Then
            m_intProductPosSortOrder = If(drReader.IsDBNull(oOrdinals.FieldProductPosSortOrder), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldProductPosSortOrder))))
        End If
        If oOrdinals.FieldProductMinPrice > -1 Then
            m_decProductMinPrice = If(drReader.IsDBNull(oOrdinals.FieldProductMinPrice), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldProductMinPrice))))
        End If
        If oOrdinals.FieldPosAllowDiscount > -1 Then
            ' PosAllowDiscount is a plain Boolean, so DBNull is mapped explicitly to False rather
            ' than to Nothing, and a NULL column reads the same as a stored 0. Both branches of
            ' this If are Boolean, so no nullable wrapper is needed.
            m_blnPosAllowDiscount = If(drReader.IsDBNull(oOrdinals.FieldPosAllowDiscount), False, CBool(drReader.Item(oOrdinals.FieldPosAllowDiscount)))
        End If
        If oOrdinals.FieldIgnoreVariableMeasure > -1 Then
            m_blnIgnoreVariableMeasure = If(drReader.IsDBNull(oOrdinals.FieldIgnoreVariableMeasure), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldIgnoreVariableMeasure))))
        End If
        If oOrdinals.FieldProductGLCode > -1 Then
            m_strProductGLCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductGLCode), Nothing, drReader.Item(oOrdinals.FieldProductGLCode)))
        End If
        If oOrdinals.FieldfldMSARoastCombiOvenGradeID > -1 Then
            ' The fld-prefixed MSA grade IDs are nullable Integer and converted with CInt. A NULL
            ' leaves the field without a value instead of raising, and a value beyond the Integer
            ' range raises OverflowException.
            m_intfldMSARoastCombiOvenGradeID = If(drReader.IsDBNull(oOrdinals.FieldfldMSARoastCombiOvenGradeID), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldfldMSARoastCombiOvenGradeID))))
        End If
        If oOrdinals.FieldfldMSASousVideDicedGradeID > -1 Then
            m_intfldMSASousVideDicedGradeID = If(drReader.IsDBNull(oOrdinals.FieldfldMSASousVideDicedGradeID), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldfldMSASousVideDicedGradeID))))
        End If
        If oOrdinals.FieldfldMSARoastCold2GradeID > -1 Then
            m_intfldMSARoastCold2GradeID = If(drReader.IsDBNull(oOrdinals.FieldfldMSARoastCold2GradeID), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldfldMSARoastCold2GradeID))))
        End If
        If oOrdinals.FieldfldMSARoastCold10GradeID > -1 Then
            m_intfldMSARoastCold10GradeID = If(drReader.IsDBNull(oOrdinals.FieldfldMSARoastCold10GradeID), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldfldMSARoastCold10GradeID))))
        End If
        If oOrdinals.FieldfldModifiedDate > -1 Then
            ' fldModifiedDate is read like the other dates. A NULL becomes an empty Date? rather
            ' than a default date, so it cannot be mistaken for a real timestamp.
            m_dfldModifiedDate = If(drReader.IsDBNull(oOrdinals.FieldfldModifiedDate), Nothing, New Date?(CDate(drReader.Item(oOrdinals.FieldfldModifiedDate))))
        End If
        If oOrdinals.FieldfldProductCartonTareWeight > -1 Then
            m_decfldProductCartonTareWeight = If(drReader.IsDBNull(oOrdinals.FieldfldProductCartonTareWeight), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldProductCartonTareWeight))))
        End If
        If oOrdinals.FieldIntegrationSystemProductSource > -1 Then
            ' Both integration fields are stored as strings through CStr, so an integer column
            ' would arrive in its text form. A NULL gives Nothing.
            m_strIntegrationSystemProductSource = CStr(If(drReader.IsDBNull(oOrdinals.FieldIntegrationSystemProductSource), Nothing, drReader.Item(oOrdinals.FieldIntegrationSystemProductSource)))
        End If
        If oOrdinals.FieldIntegrationSystemProductID > -1 Then
            m_strIntegrationSystemProductID = CStr(If(drReader.IsDBNull(oOrdinals.FieldIntegrationSystemProductID), Nothing, drReader.Item(oOrdinals.FieldIntegrationSystemProductID)))
        End If
        If oOrdinals.FieldProductFamilyBarcode > -1 Then
            m_strProductFamilyBarcode = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductFamilyBarcode), Nothing, drReader.Item(oOrdinals.FieldProductFamilyBarcode)))
        End If
        If oOrdinals.FieldfldProductNutritionTransFats > -1 Then
            ' The three fat breakdowns are nullable decimals, read like the earlier nutrition
            ' figures. They are not compared with NutritionFat or NutritionFatTotal.
            m_decfldProductNutritionTransFats = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionTransFats), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldProductNutritionTransFats))))
        End If
        If oOrdinals.FieldfldProductNutritionPolyunsaturatedFats > -1 Then
            m_decfldProductNutritionPolyunsaturatedFats = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionPolyunsaturatedFats), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldProductNutritionPolyunsaturatedFats))))
        End If
        If oOrdinals.FieldfldProductNutritionMonounsaturatedFats > -1 Then
            ' This is the final read. The constructor assigns fields directly and raises no
            ' PropertyChanged notification itself, so loading a row sends no change events through
            ' INotifyPropertyChanged.
            m_decfldProductNutritionMonounsaturatedFats = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionMonounsaturatedFats), Nothing, New Decimal?(CDec(drReader.Item(oOrdinals.FieldfldProductNutritionMonounsaturatedFats))))
        End If
    End Sub

End Class
