Partial Public Class DbIxrorioProduct

    ''' <summary>
    ''' The pricing code reads the product under its column names.
    ''' </summary>
    Public ReadOnly Property fldProductCode As String
        Get
            ' Returns the stored code unchanged, and with no setter this view cannot alter the
            ' product.
            Return m_strProductCode
        End Get
    End Property

    Public ReadOnly Property fldProductActive As Boolean
        Get
            Return m_blnProductActive
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the product holds no retail cost.
    ''' </summary>
    Public ReadOnly Property fldPriceRetailCost As Decimal?
        Get
            Return m_decPriceRetailCost
        End Get
    End Property

    ''' <summary>
    ''' Retail price levels 1 to 10 (fldPriceRetailPrice1 to 10); any other level gives Nothing.
    ''' </summary>
    Public ReadOnly Property fldPriceRetail(intLevel As Integer) As Decimal?
        Get
            ' The level must match exactly: 0, negative levels or 11 and above fall to Case Else,
            ' and that Nothing looks the same to a caller as a level whose stored price is empty.
            Select Case intLevel
                Case 1 : Return m_decPriceRetailPrice1
                Case 2 : Return m_decPriceRetailPrice2
                Case 3 : Return m_decPriceRetailPrice3
                Case 4 : Return m_decPriceRetailPrice4
                Case 5 : Return m_decPriceRetailPrice5
                Case 6 : Return m_decPriceRetailPrice6
                Case 7 : Return m_decPriceRetailPrice7
                Case 8 : Return m_decPriceRetailPrice8
                Case 9 : Return m_decPriceRetailPrice9
                Case 10 : Return m_decPriceRetailPrice10
                Case Else : Return Nothing
            End Select
        End Get
    End Property

End Class
