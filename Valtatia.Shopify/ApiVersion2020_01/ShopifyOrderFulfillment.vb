' Newtonsoft.Json maps a fulfillment record onto these properties by the key named in each
' JsonProperty attribute. The line item list is created with the object and has no setter, so
' Json.NET fills that existing list and LineItems is never Nothing.
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderFulfillment
  <JsonProperty("id")>
  Public Property ID As Long?

  <JsonProperty("order_id")>
  Public Property OrderID As Long?

  <JsonProperty("status")>
  Public Property Status As String

  <JsonProperty("location_id")>
  Public Property LocationID As Long

  <JsonProperty("tracking_number")>
  Public Property TrackingNumber As String

  <JsonProperty("notify_customer")>
  Public Property NotifyCustomer As Boolean?

  <JsonProperty("line_items")>
  Public ReadOnly Property LineItems As New List(Of ShopifyOrderFulfillmentLineItem)

  Public Overrides Function ToString() As String
    ' When ID is Nothing, VB's & treats it as an empty string, so the text starts with " (".
    Return ID & " (" & LineItems.Count & " lines)"
  End Function


End Class
End Namespace
