' Pairs the shop_money and presentment_money forms of one amount, and displays only the shop form.
Imports System.ComponentModel
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderPriceSet
  <JsonProperty("shop_money")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property ShopMoney As ShopifyOrderPriceSetEntry

  <JsonProperty("presentment_money")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property PresentmentMoney As ShopifyOrderPriceSetEntry

  Public Overrides Function ToString() As String
    ' ShopMoney must be set; if it is Nothing, this call throws a NullReferenceException.
    Return ShopMoney.ToString()
  End Function
End Class
End Namespace
