' Turns one row of a SqlDataReader into a sale-product object whose state lives in the class's m_
' fields. One constructor reads 32 columns at fixed positions 0 to 31, and the other looks up each
' column's position through an Ordinals object and skips any column it maps to -1. Both
' constructors mark the object as already stored by clearing m_blnIsNew, and neither raises
' PropertyChanged. Other members report changes to bound listeners through RaisePropertyChanged,
' which fires the INotifyPropertyChanged event.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient

Partial Public Class DbIxrorioSaleProduct
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Members"

    ''' <summary>
    ''' Raised only through RaisePropertyChanged, so listeners learn of changes that code reports
    ''' explicitly and never of the values the constructors load.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

    ''' <summary>
    ''' Reads columns purely by position, so the query feeding this reader must return exactly these
    ''' 32 columns in this order. An extra or reordered column shifts every later field. This
    ''' constructor is Protected, so only this class or derived classes can call it.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Cleared because a row read from the reader already exists in storage, unlike an object
        ' built from scratch.
        m_blnIsNew = False


        ' SaleID, SaleProductID, weight, price, quantity, description and ManualPrice are read
        ' without an IsDBNull test. A NULL in any of those columns makes the CLng, CInt, CDec,
        ' CStr or CBool conversion throw an InvalidCastException and aborts construction.
        m_lngSaleID = CLng(drReader.Item(0))

        m_intSaleProductID = CInt(drReader.Item(1))

        ' Nullable string columns follow one pattern: a DBNull becomes Nothing, and any other
        ' value is converted with CStr.
        m_strSaleProductCode = If(drReader.IsDBNull(2), Nothing, CStr(drReader.Item(2)))

        m_decSaleProductWeight = CDec(drReader.Item(3))

        m_decSaleProductPrice = CDec(drReader.Item(4))

        m_intSaleProductQuantity = CInt(drReader.Item(5))

        m_strSaleProductDescription = CStr(drReader.Item(6))

        ' The CType(Nothing, Decimal?) cast keeps the If result typed as Decimal?. Without it, the
        ' If would infer Decimal from CDec, and a NULL tax column would load as 0D instead of
        ' Nothing. The Boolean?, Integer? and Guid? fields below use the same cast for the same
        ' reason.
        m_decSaleProductTax = If(drReader.IsDBNull(7), CType(Nothing, Decimal?), CDec(drReader.Item(7)))

        m_decSaleProductPriceOrg = If(drReader.IsDBNull(8), CType(Nothing, Decimal?), CDec(drReader.Item(8)))

        m_decSaleProductPricePerUnit = If(drReader.IsDBNull(9), CType(Nothing, Decimal?), CDec(drReader.Item(9)))

        m_blnSaleProductManualWeight = If(drReader.IsDBNull(10), CType(Nothing, Boolean?), CBool(drReader.Item(10)))

        ' ManualPrice is one of the non-nullable reads, unlike ManualWeight and WeightBased on
        ' either side of it, so its column must never hold NULL.
        m_blnSaleProductManualPrice = CBool(drReader.Item(11))

        m_blnSaleProductWeightBased = If(drReader.IsDBNull(12), CType(Nothing, Boolean?), CBool(drReader.Item(12)))

        m_decSaleProductCostPrice = If(drReader.IsDBNull(13), CType(Nothing, Decimal?), CDec(drReader.Item(13)))

        m_intGiftCardID = If(drReader.IsDBNull(14), CType(Nothing, Integer?), CInt(drReader.Item(14)))

        m_strScannedBarcode = If(drReader.IsDBNull(15), Nothing, CStr(drReader.Item(15)))

        m_blnIsWeightCalculated = If(drReader.IsDBNull(16), CType(Nothing, Boolean?), CBool(drReader.Item(16)))

        m_intParentSaleProductID = If(drReader.IsDBNull(17), CType(Nothing, Integer?), CInt(drReader.Item(17)))

        ' Guid columns are unboxed with CType rather than converted, so the column must really
        ' hold a uniqueidentifier value.
        m_gPosKitItemID = If(drReader.IsDBNull(18), CType(Nothing, Guid?), CType(drReader.Item(18), Guid))

        m_gPosKitID = If(drReader.IsDBNull(19), CType(Nothing, Guid?), CType(drReader.Item(19), Guid))

        m_strNotes = If(drReader.IsDBNull(20), Nothing, CStr(drReader.Item(20)))

        m_blnIsSpecial = If(drReader.IsDBNull(21), CType(Nothing, Boolean?), CBool(drReader.Item(21)))

        m_decPriceBreakPricePerUnitIncTax = If(drReader.IsDBNull(22), CType(Nothing, Decimal?), CDec(drReader.Item(22)))

        m_decPriceBreakTaxPerItem = If(drReader.IsDBNull(23), CType(Nothing, Decimal?), CDec(drReader.Item(23)))

        m_blnTaxable = If(drReader.IsDBNull(24), CType(Nothing, Boolean?), CBool(drReader.Item(24)))

        m_strProductPLU = If(drReader.IsDBNull(25), Nothing, CStr(drReader.Item(25)))

        m_blnPrinted = If(drReader.IsDBNull(26), CType(Nothing, Boolean?), CBool(drReader.Item(26)))

        m_strGiftCardCode = If(drReader.IsDBNull(27), Nothing, CStr(drReader.Item(27)))

        m_blnIsPriceBreak = If(drReader.IsDBNull(28), CType(Nothing, Boolean?), CBool(drReader.Item(28)))

        m_gPosProductOptionID = If(drReader.IsDBNull(29), CType(Nothing, Guid?), CType(drReader.Item(29), Guid))

        m_blnIsSurchargeRow = If(drReader.IsDBNull(30), CType(Nothing, Boolean?), CBool(drReader.Item(30)))

        ' Column 31 is the last one read. Columns past it are ignored, but a reader with fewer
        ' than 32 columns fails here with an index error.
        m_blnIsDiscountable = If(drReader.IsDBNull(31), CType(Nothing, Boolean?), CBool(drReader.Item(31)))
    End Sub

    ''' <summary>
    ''' Builds the object from a reader whose column layout can vary, using the positions held in
    ''' oOrdinals. A field whose ordinal is -1 is skipped and keeps its default: 0 for numbers,
    ''' False for Boolean and Nothing for strings and nullable types. For example, with FieldNotes =
    ''' -1 and FieldSaleID = 0, the constructor reads SaleID from column 0 and leaves m_strNotes as
    ''' Nothing. Every conversion and DBNull rule matches the positional constructor.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        m_blnIsNew = False


        ' A field's ordinal only controls whether it is read. The non-null rule still applies to
        ' SaleID, SaleProductID, weight, price, quantity, description and ManualPrice whenever
        ' their ordinal is 0 or more.
        If oOrdinals.FieldSaleID > -1 Then m_lngSaleID = CLng(drReader.Item(oOrdinals.FieldSaleID))

        If oOrdinals.FieldSaleProductID > -1 Then m_intSaleProductID = CInt(drReader.Item(oOrdinals.FieldSaleProductID))

        If oOrdinals.FieldSaleProductCode > -1 Then m_strSaleProductCode = If(drReader.IsDBNull(oOrdinals.FieldSaleProductCode), Nothing, CStr(drReader.Item(oOrdinals.FieldSaleProductCode)))

        If oOrdinals.FieldSaleProductWeight > -1 Then m_decSaleProductWeight = CDec(drReader.Item(oOrdinals.FieldSaleProductWeight))

        If oOrdinals.FieldSaleProductPrice > -1 Then m_decSaleProductPrice = CDec(drReader.Item(oOrdinals.FieldSaleProductPrice))

        If oOrdinals.FieldSaleProductQuantity > -1 Then m_intSaleProductQuantity = CInt(drReader.Item(oOrdinals.FieldSaleProductQuantity))

        ' Description keeps its non-null requirement, so a mapped but NULL description column
        ' throws here just as it would at column 6.
        If oOrdinals.FieldSaleProductDescription > -1 Then m_strSaleProductDescription = CStr(drReader.Item(oOrdinals.FieldSaleProductDescription))

        If oOrdinals.FieldSaleProductTax > -1 Then m_decSaleProductTax = If(drReader.IsDBNull(oOrdinals.FieldSaleProductTax), CType(Nothing, Decimal?), CDec(drReader.Item(oOrdinals.FieldSaleProductTax)))

        If oOrdinals.FieldSaleProductPriceOrg > -1 Then m_decSaleProductPriceOrg = If(drReader.IsDBNull(oOrdinals.FieldSaleProductPriceOrg), CType(Nothing, Decimal?), CDec(drReader.Item(oOrdinals.FieldSaleProductPriceOrg)))

        If oOrdinals.FieldSaleProductPricePerUnit > -1 Then m_decSaleProductPricePerUnit = If(drReader.IsDBNull(oOrdinals.FieldSaleProductPricePerUnit), CType(Nothing, Decimal?), CDec(drReader.Item(oOrdinals.FieldSaleProductPricePerUnit)))

        If oOrdinals.FieldSaleProductManualWeight > -1 Then m_blnSaleProductManualWeight = If(drReader.IsDBNull(oOrdinals.FieldSaleProductManualWeight), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldSaleProductManualWeight)))

        ' Unlike the other Boolean fields, ManualPrice is a plain Boolean. When its ordinal is -1,
        ' it stays False rather than Nothing.
        If oOrdinals.FieldSaleProductManualPrice > -1 Then m_blnSaleProductManualPrice = CBool(drReader.Item(oOrdinals.FieldSaleProductManualPrice))

        If oOrdinals.FieldSaleProductWeightBased > -1 Then m_blnSaleProductWeightBased = If(drReader.IsDBNull(oOrdinals.FieldSaleProductWeightBased), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldSaleProductWeightBased)))

        If oOrdinals.FieldSaleProductCostPrice > -1 Then m_decSaleProductCostPrice = If(drReader.IsDBNull(oOrdinals.FieldSaleProductCostPrice), CType(Nothing, Decimal?), CDec(drReader.Item(oOrdinals.FieldSaleProductCostPrice)))

        If oOrdinals.FieldGiftCardID > -1 Then m_intGiftCardID = If(drReader.IsDBNull(oOrdinals.FieldGiftCardID), CType(Nothing, Integer?), CInt(drReader.Item(oOrdinals.FieldGiftCardID)))

        If oOrdinals.FieldScannedBarcode > -1 Then m_strScannedBarcode = If(drReader.IsDBNull(oOrdinals.FieldScannedBarcode), Nothing, CStr(drReader.Item(oOrdinals.FieldScannedBarcode)))

        If oOrdinals.FieldIsWeightCalculated > -1 Then m_blnIsWeightCalculated = If(drReader.IsDBNull(oOrdinals.FieldIsWeightCalculated), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldIsWeightCalculated)))

        If oOrdinals.FieldParentSaleProductID > -1 Then m_intParentSaleProductID = If(drReader.IsDBNull(oOrdinals.FieldParentSaleProductID), CType(Nothing, Integer?), CInt(drReader.Item(oOrdinals.FieldParentSaleProductID)))

        ' Kit and option identifiers come out as Guid? values, so a mapped NULL column and an
        ' unmapped column both leave Nothing.
        If oOrdinals.FieldPosKitItemID > -1 Then m_gPosKitItemID = If(drReader.IsDBNull(oOrdinals.FieldPosKitItemID), CType(Nothing, Guid?), CType(drReader.Item(oOrdinals.FieldPosKitItemID), Guid))

        If oOrdinals.FieldPosKitID > -1 Then m_gPosKitID = If(drReader.IsDBNull(oOrdinals.FieldPosKitID), CType(Nothing, Guid?), CType(drReader.Item(oOrdinals.FieldPosKitID), Guid))

        If oOrdinals.FieldNotes > -1 Then m_strNotes = If(drReader.IsDBNull(oOrdinals.FieldNotes), Nothing, CStr(drReader.Item(oOrdinals.FieldNotes)))

        If oOrdinals.FieldIsSpecial > -1 Then m_blnIsSpecial = If(drReader.IsDBNull(oOrdinals.FieldIsSpecial), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldIsSpecial)))

        If oOrdinals.FieldPriceBreakPricePerUnitIncTax > -1 Then m_decPriceBreakPricePerUnitIncTax = If(drReader.IsDBNull(oOrdinals.FieldPriceBreakPricePerUnitIncTax), CType(Nothing, Decimal?), CDec(drReader.Item(oOrdinals.FieldPriceBreakPricePerUnitIncTax)))

        If oOrdinals.FieldPriceBreakTaxPerItem > -1 Then m_decPriceBreakTaxPerItem = If(drReader.IsDBNull(oOrdinals.FieldPriceBreakTaxPerItem), CType(Nothing, Decimal?), CDec(drReader.Item(oOrdinals.FieldPriceBreakTaxPerItem)))

        If oOrdinals.FieldTaxable > -1 Then m_blnTaxable = If(drReader.IsDBNull(oOrdinals.FieldTaxable), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldTaxable)))

        If oOrdinals.FieldProductPLU > -1 Then m_strProductPLU = If(drReader.IsDBNull(oOrdinals.FieldProductPLU), Nothing, CStr(drReader.Item(oOrdinals.FieldProductPLU)))

        If oOrdinals.FieldPrinted > -1 Then m_blnPrinted = If(drReader.IsDBNull(oOrdinals.FieldPrinted), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldPrinted)))

        If oOrdinals.FieldGiftCardCode > -1 Then m_strGiftCardCode = If(drReader.IsDBNull(oOrdinals.FieldGiftCardCode), Nothing, CStr(drReader.Item(oOrdinals.FieldGiftCardCode)))

        If oOrdinals.FieldIsPriceBreak > -1 Then m_blnIsPriceBreak = If(drReader.IsDBNull(oOrdinals.FieldIsPriceBreak), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldIsPriceBreak)))

        If oOrdinals.FieldPosProductOptionID > -1 Then m_gPosProductOptionID = If(drReader.IsDBNull(oOrdinals.FieldPosProductOptionID), CType(Nothing, Guid?), CType(drReader.Item(oOrdinals.FieldPosProductOptionID), Guid))

        If oOrdinals.FieldIsSurchargeRow > -1 Then m_blnIsSurchargeRow = If(drReader.IsDBNull(oOrdinals.FieldIsSurchargeRow), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldIsSurchargeRow)))

        ' The order of these reads matters only for readability, since each one depends solely on
        ' its own ordinal. A column can be added or removed by editing the one matching line and
        ' its Ordinals entry.
        If oOrdinals.FieldIsDiscountable > -1 Then m_blnIsDiscountable = If(drReader.IsDBNull(oOrdinals.FieldIsDiscountable), CType(Nothing, Boolean?), CBool(drReader.Item(oOrdinals.FieldIsDiscountable)))
    End Sub


    ''' <summary>
    ''' Wraps RaiseEvent so members of this class and derived classes can notify bindings by passing
    ''' a property name. RaiseEvent does nothing when no handler is attached. The name is passed to
    ''' listeners unchecked, so it should match a real property for bindings to refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)


        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

End Class
