' Describes one shipping charge on an order and derives tax-exclusive prices from its tax lines.
' PriceInc and DiscountedPriceInc are read straight from the JSON. Each Ex property subtracts the
' sum of TaxLines from its Inc value, so both tax properties return the same total.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
    Public Class ShopifyOrderShippingLine

        <JsonProperty("code")>
        Public Property Code As String

        <JsonProperty("title")>
        Public Property Title As String

        <JsonProperty("price")>
        Public Property PriceInc As Decimal

        <JsonIgnore>
        Public ReadOnly Property PriceEx As Decimal
            Get
                ' Example: a price of 10 with tax lines of 0.50 and 0.30 gives 10 - 0.80 = 9.20.
                ' With no tax lines the sum is 0, so Ex equals Inc.
                Return PriceInc - PriceTax
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property PriceTax As Decimal
            Get
                Return TaxLines.Sum(Function(tl) tl.Price)
            End Get
        End Property

        <JsonProperty("discounted_price")>
        Public Property DiscountedPriceInc As Decimal

        <JsonIgnore>
        Public ReadOnly Property DiscountedPriceEx As Decimal
            Get
                ' With a discounted price of 8 and the same tax lines this is 8 - 0.80 = 7.20,
                ' because the tax is not scaled down for the discount.
                Return DiscountedPriceInc - DiscountedPriceTax
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property DiscountedPriceTax As Decimal
            Get
                Return TaxLines.Sum(Function(tl) tl.Price)
            End Get
        End Property

        ''' <summary>
        ''' Created up front with no setter, so Newtonsoft.Json fills this list in place and the Sum
        ''' calls never see Nothing.
        ''' </summary>
        <JsonProperty("tax_lines")>
        Public ReadOnly Property TaxLines As New List(Of ShopifyOrderTaxLine)

        <JsonProperty("price_set"), TypeConverter(GetType(ExpandableTypeConverter))>
        Public Property PriceSet As ShopifyOrderPriceSet

        <JsonProperty("discounted_price_set"), TypeConverter(GetType(ExpandableTypeConverter))>
        Public Property DiscountedPriceSet As ShopifyOrderPriceSet

        <JsonProperty("source")>
        Public Property Source As String

    End Class
End Namespace
