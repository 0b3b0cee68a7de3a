' Pairs a line id with a quantity read from the JSON keys id and quantity, shown as "id:
' quantity".
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderFulfillmentLineItem
  <JsonProperty("id")>
  Public Property ID As Int64

  <JsonProperty("quantity")>
  Public Property Quantity As Integer

  Public Overrides Function ToString() As String
    Return ID & ": " & Quantity
  End Function
End Class
End Namespace
