Imports Newtonsoft.Json

Namespace ApiVersion2021_10
''' <summary>
''' Prices read from the JSON include tax. The Ex, Tax and Line figures are worked out on each read
''' and are never serialized.
''' </summary>
Public Class ShopifyOrderLineItem

  <JsonProperty("id")>
  Public Property ID As Long
  <JsonProperty("title")>
  Public Property ProductName As String
  <JsonProperty("quantity")>
  Public Property Quantity As Integer
  <JsonProperty("sku")>
  Public Property Code As String
  <JsonProperty("grams")>
  Public Property WeightGrams As Decimal
  <JsonProperty("variant_title")>
  Public Property VariantName As String
  <JsonProperty("product_id")>
  Public Property ProductID As Long
  <JsonProperty("variant_id")>
  Public Property VariantID As Long
  <JsonProperty("taxable")>
  Public Property Taxable As Boolean
  <JsonProperty("product_exists")>
  Public Property ProductExists As Boolean
  <JsonProperty("price")>
  Public Property OrigUnitPriceInc As Decimal
  ' WORKAROUND: !!!!This actually relates to the UNDISCOUNTED price!!!!
  '             The only way to work out the undiscounted unit prices is to do some weird voodoo.
  '             We have to assume that all discounts which apply to this line item are equally spread over all quantities.
  '             This means that the discount amount is DIVIDED EVENLY over ALL QUANTITIES. Even if they are for a different product.
  '             It also divides discount which are allocated on the WHOLE ORDER.
  '             There is currently no way around this.
  <JsonIgnore>
  Public ReadOnly Property UnitPriceInc As Decimal
    Get
      ' With zero quantity there is nothing to spread the discounts over, so the undiscounted
      ' price is returned rather than dividing by zero.
      If Me.Quantity > 0 Then
        ' Example: price 10.00, quantity 3 and allocations totalling 6.00 give 10.00 - 6.00 / 3 =
        ' 8.00.
        Return Me.OrigUnitPriceInc - (Me.DiscountAllocations.Select(Function(solidaLine) solidaLine.Amount).Sum / Me.Quantity)
      Else
        Return Me.OrigUnitPriceInc
      End If
    End Get
  End Property
  ' WORKAROUND: !!!!See comments on UnitPriceInc!!!!
  <JsonIgnore>
  Public ReadOnly Property UnitPriceEx As Decimal
    Get
      Return Me.UnitPriceInc - Me.UnitPriceTax
    End Get
  End Property
  <JsonIgnore>
  Public ReadOnly Property UnitPriceTax As Decimal
    Get
      If Me.Quantity > 0 Then
        ' Tax lines cover the whole line, so each unit carries total / quantity. For example, 3.00
        ' over 3 units is 1.00.
        Return Me.TaxLines.Select(Function(sotlTax) sotlTax.Price).Sum() / Me.Quantity
      Else
        Return 0
      End If
    End Get
  End Property
  <JsonIgnore>
  Public ReadOnly Property LinePriceInc As Decimal
    Get
      ' This is rebuilt from the divided unit price, so it can differ from the source total in the
      ' last digits, as with 10 / 3 * 3.
      Return Me.UnitPriceInc * Me.Quantity
    End Get
  End Property
  <JsonIgnore>
  Public ReadOnly Property LinePriceEx As Decimal
    Get
      Return Me.UnitPriceEx * Me.Quantity
    End Get
  End Property
  <JsonIgnore>
  Public ReadOnly Property LinePriceTax As Decimal
    Get
      Return Me.UnitPriceTax * Me.Quantity
    End Get
  End Property
  ' NOT USED: This property indicates how much of this line was fulfilled
  '           Instead we will deduct the fulfilment record from the quantities in here
  <JsonProperty("fulfillment_status")>
  Public Property FulfillmentStatus As String
  <JsonProperty("discount_allocations")>
  Public ReadOnly Property DiscountAllocations As New List(Of ShopifyOrderLineItemDiscountAllocation)
  <JsonProperty("tax_lines")>
  Public ReadOnly Property TaxLines As New List(Of ShopifyOrderTaxLine)

  Public Overrides Function ToString() As String
    Return CStr(Me.ID) & ": " & CStr(Me.Quantity) & " x " & Me.ProductName
  End Function

End Class

End Namespace
