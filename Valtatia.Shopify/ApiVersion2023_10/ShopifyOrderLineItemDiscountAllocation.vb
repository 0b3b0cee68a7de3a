' Records one discount amount applied to an order line, with the amount in both currencies and the
' index of the order-level discount application it belongs to.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
    Public Class ShopifyOrderLineItemDiscountAllocation

        <JsonProperty("amount")>
        Public Property Amount As Decimal

        <JsonProperty("amount_set"), TypeConverter(GetType(ExpandableTypeConverter))>
        Public Property AmountSet As ShopifyOrderPriceSet

        <JsonProperty("discount_application_index")>
        Public Property DiscountApplicationIndex As Integer

    End Class
End Namespace
