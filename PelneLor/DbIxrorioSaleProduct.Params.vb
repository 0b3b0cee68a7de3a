Imports System.Data.SqlClient

Partial Public Class DbIxrorioSaleProduct

    ''' <summary>
    ''' Positions follow the parameter order of CreateInsert and CreateUpdate, which is the same.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' The positions must match the command's parameter list exactly, so that list needs at
        ' least 32 parameters in this order. If(x, DBNull.Value) sends DBNull when the field is
        ' Nothing. For strings, only Nothing becomes NULL, while "" goes through as an empty
        ' string.
        scCommand.Parameters(0).Value = m_lngSaleID
        scCommand.Parameters(1).Value = m_intSaleProductID
        scCommand.Parameters(2).Value = If(m_strSaleProductCode, DBNull.Value)
        ' Weight, price and quantity are non-nullable, so a line that was never loaded or set
        ' sends 0 rather than NULL.
        scCommand.Parameters(3).Value = m_decSaleProductWeight
        scCommand.Parameters(4).Value = m_decSaleProductPrice
        scCommand.Parameters(5).Value = m_intSaleProductQuantity
        scCommand.Parameters(6).Value = If(m_strSaleProductDescription, DBNull.Value)
        ' An empty Decimal? becomes DBNull, and a filled one sends its value. For example, a tax
        ' of 2.5 sends 2.5, and an empty tax sends NULL.
        scCommand.Parameters(7).Value = If(m_decSaleProductTax, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_decSaleProductPriceOrg, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_decSaleProductPricePerUnit, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_blnSaleProductManualWeight, DBNull.Value)
        ' Manual price is a plain Boolean, so it always sends True or False and never NULL.
        scCommand.Parameters(11).Value = m_blnSaleProductManualPrice
        scCommand.Parameters(12).Value = If(m_blnSaleProductWeightBased, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_decSaleProductCostPrice, DBNull.Value)
        scCommand.Parameters(14).Value = If(m_intGiftCardID, DBNull.Value)
        scCommand.Parameters(15).Value = If(m_strScannedBarcode, DBNull.Value)
        scCommand.Parameters(16).Value = If(m_blnIsWeightCalculated, DBNull.Value)
        scCommand.Parameters(17).Value = If(m_intParentSaleProductID, DBNull.Value)
        scCommand.Parameters(18).Value = If(m_gPosKitItemID, DBNull.Value)
        scCommand.Parameters(19).Value = If(m_gPosKitID, DBNull.Value)
        scCommand.Parameters(20).Value = If(m_strNotes, DBNull.Value)
        scCommand.Parameters(21).Value = If(m_blnIsSpecial, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_decPriceBreakPricePerUnitIncTax, DBNull.Value)
        scCommand.Parameters(23).Value = If(m_decPriceBreakTaxPerItem, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_blnTaxable, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_strProductPLU, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_blnPrinted, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_strGiftCardCode, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_blnIsPriceBreak, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_gPosProductOptionID, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_blnIsSurchargeRow, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_blnIsDiscountable, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Update reuses the insert mapping, so the update command must declare the same 32 parameters
    ''' in the same order, with the key columns at positions 0 and 1.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        SetParamsInsert(scCommand)
    End Sub

    ''' <summary>
    ''' Only the two key values are written, so the delete command's first two parameters must be
    ''' sale ID and then sale product ID.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_lngSaleID
        scCommand.Parameters(1).Value = m_intSaleProductID
    End Sub

    ''' <summary>
    ''' Item positions follow CreateBulkMergeTable; the last item is the modified flag.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        ' The row must have at least 33 columns. Items 0 to 31 use the same order and NULL rules
        ' as SetParamsInsert, and item 32 is written last.
        drRow.Item(0) = m_lngSaleID
        drRow.Item(1) = m_intSaleProductID
        drRow.Item(2) = If(m_strSaleProductCode, DBNull.Value)
        drRow.Item(3) = m_decSaleProductWeight
        drRow.Item(4) = m_decSaleProductPrice
        drRow.Item(5) = m_intSaleProductQuantity
        drRow.Item(6) = If(m_strSaleProductDescription, DBNull.Value)
        drRow.Item(7) = If(m_decSaleProductTax, DBNull.Value)
        drRow.Item(8) = If(m_decSaleProductPriceOrg, DBNull.Value)
        drRow.Item(9) = If(m_decSaleProductPricePerUnit, DBNull.Value)
        drRow.Item(10) = If(m_blnSaleProductManualWeight, DBNull.Value)
        drRow.Item(11) = m_blnSaleProductManualPrice
        drRow.Item(12) = If(m_blnSaleProductWeightBased, DBNull.Value)
        drRow.Item(13) = If(m_decSaleProductCostPrice, DBNull.Value)
        drRow.Item(14) = If(m_intGiftCardID, DBNull.Value)
        drRow.Item(15) = If(m_strScannedBarcode, DBNull.Value)
        drRow.Item(16) = If(m_blnIsWeightCalculated, DBNull.Value)
        drRow.Item(17) = If(m_intParentSaleProductID, DBNull.Value)
        drRow.Item(18) = If(m_gPosKitItemID, DBNull.Value)
        drRow.Item(19) = If(m_gPosKitID, DBNull.Value)
        drRow.Item(20) = If(m_strNotes, DBNull.Value)
        drRow.Item(21) = If(m_blnIsSpecial, DBNull.Value)
        drRow.Item(22) = If(m_decPriceBreakPricePerUnitIncTax, DBNull.Value)
        drRow.Item(23) = If(m_decPriceBreakTaxPerItem, DBNull.Value)
        drRow.Item(24) = If(m_blnTaxable, DBNull.Value)
        drRow.Item(25) = If(m_strProductPLU, DBNull.Value)
        drRow.Item(26) = If(m_blnPrinted, DBNull.Value)
        drRow.Item(27) = If(m_strGiftCardCode, DBNull.Value)
        drRow.Item(28) = If(m_blnIsPriceBreak, DBNull.Value)
        drRow.Item(29) = If(m_gPosProductOptionID, DBNull.Value)
        drRow.Item(30) = If(m_blnIsSurchargeRow, DBNull.Value)
        drRow.Item(31) = If(m_blnIsDiscountable, DBNull.Value)
        ' The dirty flag fills the modified-flag column. A line whose tracked setters have not
        ' changed anything carries False, because SaleID and SaleProductID changes never set the
        ' flag.
        drRow.Item(32) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Only the key columns are filled, so the row needs sale ID at item 0 and sale product ID at
    ''' item 1.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow.Item(0) = m_lngSaleID
        drRow.Item(1) = m_intSaleProductID
    End Sub

End Class
