Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace ApiVersion2021_10
Public Class ShopifyOrderLineItemDiscountAllocation

  ' NOT USED: discount allocations are converted to SoLIDs and SoLIDPs, by the Shopify Client
  <JsonProperty("amount")>
  Public Property Amount As Decimal
  ' NOT USED
  <JsonProperty("amount_set")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property AmountSet As ShopifyOrderPriceSet
  ''' <summary>
  ''' Index into the order's discount applications as sent by the platform, not an ID.
  ''' </summary>
  <JsonProperty("discount_application_index")>
  Public Property DiscountApplicationIndex As Integer

End Class

End Namespace
