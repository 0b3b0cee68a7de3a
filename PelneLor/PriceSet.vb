''' <summary>
''' Holds an ex-tax price, its tax and the inc-tax price as three read-only values, which the
''' constructor stores exactly as given.
''' </summary>
Public Class PriceSet

    Public ReadOnly Property PriceExTax As Decimal
    Public ReadOnly Property PriceTax As Decimal
    Public ReadOnly Property PriceIncTax As Decimal

    Public Sub New(decPriceExTax As Decimal, decPriceTax As Decimal, decPriceIncTax As Decimal)
        Me.PriceExTax = decPriceExTax
        Me.PriceTax = decPriceTax
        Me.PriceIncTax = decPriceIncTax
    End Sub

End Class
