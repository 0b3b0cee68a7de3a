' Deserializes an order line and derives unit and line prices from the JSON price, discount
' allocations and tax lines. UnitPriceInc spreads the summed discount amounts evenly over
' Quantity, and UnitPriceTax spreads the summed tax line prices the same way. UnitPriceEx is their
' difference, and each line total multiplies a unit figure back by Quantity. Every derived
' property is marked JsonIgnore, so each read recomputes it from the current lists and it is never
' serialized.
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderLineItem
  <JsonProperty("id")>
  Public Property ID As Int64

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
  Public Property ProductID As Int64

  <JsonProperty("variant_id")>
  Public Property VariantID As Int64

  <JsonProperty("taxable")>
  Public Property Taxable As Boolean

  <JsonProperty("product_exists")>
  Public Property ProductExists As Boolean

  <JsonProperty("price")>
  Public Property OrigUnitPriceInc As Decimal

  <JsonIgnore>
  Public ReadOnly Property UnitPriceInc As Decimal
    Get
      Dim upi As Decimal

      ' The guard on Quantity avoids dividing by zero; with zero or negative quantity, no discount
      ' is taken off. Example: price 10.00, quantity 3 and allocations totalling 3.00 give 10.00 -
      ' 1.00 = 9.00.
      If Quantity > 0 Then
        upi = OrigUnitPriceInc - (DiscountAllocations.Select(Function(solidaLine) solidaLine.Amount).Sum / Quantity)
      Else
        upi = OrigUnitPriceInc
      End If

      Return upi
    End Get
  End Property

  <JsonIgnore>
  Public ReadOnly Property UnitPriceEx As Decimal
    Get
      Return UnitPriceInc - UnitPriceTax
    End Get
  End Property

  <JsonIgnore>
  Public ReadOnly Property UnitPriceTax As Decimal
    Get
      ' As with the discount, a quantity that is not positive yields zero tax rather than a
      ' division.
      If Quantity > 0 Then
        Return TaxLines.Select(Function(sotlTax) sotlTax.Price).Sum / Quantity
      Else
        Return 0
      End If
    End Get
  End Property

  <JsonIgnore>
  Public ReadOnly Property LinePriceInc As Decimal
    Get
      ' Decimal division may not come out exact, so multiplying back by Quantity can differ from
      ' the original sum in its last digits.
      Return UnitPriceInc * Quantity
    End Get
  End Property


  <JsonIgnore>
  Public ReadOnly Property LinePriceEx As Decimal
    Get
      Return UnitPriceEx * Quantity
    End Get
  End Property

  <JsonIgnore>
  Public ReadOnly Property LinePriceTax As Decimal
    Get
      Return UnitPriceTax * Quantity
    End Get
  End Property

  <JsonProperty("fulfillment_status")>
  Public Property FulfillmentStatus As String

  <JsonProperty("discount_allocations")>
  Public ReadOnly Property DiscountAllocations As New List(Of ShopifyOrderLineItemDiscountAllocation)

  <JsonProperty("tax_lines")>
  Public ReadOnly Property TaxLines As New List(Of ShopifyOrderTaxLine)

  Public Overrides Function ToString() As String
    Return ID & ": " & Quantity & " x " & ProductName
  End Function
End Class
End Namespace
