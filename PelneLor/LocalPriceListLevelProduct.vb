''' <summary>
''' Holds one product's price at a price-list level, with the tax amount and the tax-inclusive price
''' worked out once in the constructor.
''' </summary>
<DebuggerDisplay("{ProductID}: {PriceExTax}")> _
Public Class LocalPriceListLevelProduct
#Region " Public properties "
   Public Property Product As LocalProduct
   Public Property PriceExTax As Decimal
   Public Property PriceTax As Decimal
   Public Property PriceIncTax As Decimal
#End Region
#Region " Constructors "
   Public Sub New(lpProduct As LocalProduct, decPriceExTax As Decimal, blnTaxable As Boolean, decTaxRate As Decimal)
      ' All three prices come from modGeneral.CalculatePrices, so rounding and the untaxed case
      ' follow that routine.
      With modGeneral.CalculatePrices(decPriceExTax, blnTaxable, decTaxRate)
         Product = lpProduct
         PriceExTax = .PriceExTax
         PriceTax = .PriceTax
         PriceIncTax = .PriceIncTax
      End With
   End Sub
#End Region
#Region " Public methods "
   Public Overrides Function ToString() As String
      ' This throws a NullReferenceException if Product is Nothing.
      Return String.Format("{0}: {1}", Product.ProductPLUCode, PriceExTax)
   End Function
#End Region
End Class
