' Holds one tax charge, with Price as the amount and Rate as a fraction added to 1 by shipping
' lines. Line items and shipping lines sum these entries, and ToString prints Price alone.
Imports System.ComponentModel
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderTaxLine
  <JsonProperty("price")>
  Public Property Price As Decimal

  <JsonProperty("rate")>
  Public Property Rate As Decimal

  <JsonProperty("title")>
  Public Property Title As String

  <JsonProperty("price_set")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property PriceSet As ShopifyOrderPriceSet

  Public Overrides Function ToString() As String
    Return CStr(Price)
  End Function
End Class
End Namespace
