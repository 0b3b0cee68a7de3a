' Holds one product's price within a price list as ex-tax, tax and inc-tax amounts. Each setter
' compares with Object.Equals, and only on a difference does it store the value, raise
' OnPropertyChanged with the property name and set IsDirty. The three amounts are independent:
' setting PriceExTax does not recompute PriceTax or PriceIncTax, so keeping them consistent is up
' to the caller.
Imports Newtonsoft.Json

Public Class Supplier_PriceListProduct
    Inherits BaseDataClass

#Region " Private Fields "

    Private m_intProductID As Integer
    Private m_decPriceExTax As Decimal
    Private m_decPriceTax As Decimal
    Private m_decPriceIncTax As Decimal

#End Region

#Region " Public Properties "

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            If Not [Object].Equals(m_intProductID, value) Then
                m_intProductID = value
                OnPropertyChanged("ProductID")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property PriceExTax() As Decimal
        Get
            Return m_decPriceExTax
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores trailing zeros, so 4.00 replacing 4 is not a change and
            ' raises no event.
            If Not [Object].Equals(m_decPriceExTax, value) Then
                m_decPriceExTax = value
                OnPropertyChanged("PriceExTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property PriceTax() As Decimal
        Get
            Return m_decPriceTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decPriceTax, value) Then
                m_decPriceTax = value
                OnPropertyChanged("PriceTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property PriceIncTax() As Decimal
        Get
            Return m_decPriceIncTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decPriceIncTax, value) Then
                m_decPriceIncTax = value
                OnPropertyChanged("PriceIncTax")
                IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
