' Maps a fulfillment record to and from JSON through Newtonsoft attributes. Status is read and
' written by a custom enum converter, and line items are filled into a list that exists from
' construction.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
Public Class ShopifyFulfillment
	<JsonProperty("id")>
	Public Property ID As Long?
	<JsonProperty("order_id")>
	Public Property OrderID As Long?
	<JsonProperty("status")>
	<JsonConverter(GetType(Utilities.EnumConverter))>
	Public Property Status As ShopifyFulfillmentStatusEnum
	<JsonProperty("location_id")>
	Public Property LocationID As Long
	<JsonProperty("tracking_number")>
	Public Property TrackingNumber As String
	<JsonProperty("notify_customer")>
	Public Property NotifyCustomer As Boolean?
	<JsonProperty("line_items")>
	Public ReadOnly Property LineItems As New List(Of ShopifyFulfillmentLineItem)

  Public Overrides Function ToString() As String
    ' A missing ID concatenates as empty text, giving " (2 lines)".
    Return Me.ID & " (" & Me.LineItems.Count & " lines)"
  End Function
End Class
End Namespace
