' Holds one discount allocated to an order line. ShopifyOrderLineItem sums Amount across all
' allocations to reduce the unit price.
Imports System.ComponentModel
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderLineItemDiscountAllocation
  <JsonProperty("amount")>
  Public Property Amount As Decimal

  <JsonProperty("amount_set")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property AmountSet As ShopifyOrderPriceSet

  <JsonProperty("discount_application_index")>
  Public Property DiscountApplicationIndex As Integer

End Class
End Namespace
