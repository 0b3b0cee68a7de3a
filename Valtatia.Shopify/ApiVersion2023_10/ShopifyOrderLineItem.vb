' Represents one order line read by Newtonsoft.Json and derives its net prices from the raw JSON
' values. The list properties are read-only and created up front, so the deserializer fills the
' existing lists in place and they are never Nothing. UnitPriceInc and UnitPriceTax spread the
' line's discount total and tax total evenly over Quantity. Every other price property is built
' from those two values, and each line total is a unit value times Quantity.
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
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

        <JsonProperty("price")>
        Public Property OrigUnitPriceInc As Decimal

        <JsonIgnore>
        Public ReadOnly Property UnitPriceInc As Decimal
            Get
                'Returns the unit price including tax, after specific line discounts are taken off but NOT third party discounts
                If Quantity > 0 Then
                    ' Example: a price of 10, a quantity of 3 and allocations totalling 3 give 10
                    ' - 3 / 3 = 9 per unit.
                    Return OrigUnitPriceInc - (DiscountAllocations.Select(Function(solidaLine) solidaLine.Amount).Sum / Quantity)
                Else
                    ' A zero or negative quantity skips the division, so no discount is taken off
                    ' and the original price stands.
                    Return OrigUnitPriceInc
                End If

            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property UnitPriceEx As Decimal
            Get
                ' Continuing the example, tax lines totalling 2.70 give 9 - 0.90 = 8.10.
                Return UnitPriceInc - UnitPriceTax
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property UnitPriceTax As Decimal
            Get
                If Quantity > 0 Then
                    Return TaxLines.Select(Function(sotlTax) sotlTax.Price).Sum / Quantity
                Else
                    ' A zero quantity reports no tax per unit instead of dividing by zero.
                    Return 0
                End If

            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property LinePriceInc As Decimal
            Get
                ' In the example this is 9 x 3 = 27, and with a quantity of 0 all three line
                ' totals come to 0.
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

        <JsonProperty("fulfillment_status"), JsonConverter(GetType(EnumConverter))>
        Public Property FulfillmentStatus As ShopifyOrderLineItemFulfillmentStatusEnum

        ''' <summary>
        ''' Newtonsoft.Json adds the discount entries to this existing list, because the property
        ''' has no setter.
        ''' </summary>
        <JsonProperty("discount_allocations")>
        Public ReadOnly Property DiscountAllocations As New List(Of ShopifyOrderLineItemDiscountAllocation)

        <JsonProperty("tax_lines")>
        Public ReadOnly Property TaxLines As New List(Of ShopifyOrderTaxLine)

        <JsonProperty("properties")>
        Public ReadOnly Property Properties As New List(Of ShopifyOrderLineItemProperty)

        Public Overrides Function ToString() As String
            Return ID & ": " & Quantity & " x " & ProductName
        End Function

    End Class
End Namespace
