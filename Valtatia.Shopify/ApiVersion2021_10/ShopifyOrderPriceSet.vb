' Holds one price in two currencies, a shop-currency entry and a presentment-currency entry, both
' read from the order JSON.
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace ApiVersion2021_10
Public Class ShopifyOrderPriceSet

  <JsonProperty("shop_money")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property ShopMoney As ShopifyOrderPriceSetEntry
  <JsonProperty("presentment_money")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property PresentmentMoney As ShopifyOrderPriceSetEntry

  Public Overrides Function ToString() As String
    ' Shows only the shop amount, so ShopMoney must be set before this is called.
    Return Me.ShopMoney.ToString
  End Function

End Class

End Namespace
