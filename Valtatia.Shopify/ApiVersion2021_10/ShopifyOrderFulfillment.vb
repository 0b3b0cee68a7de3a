' Describes an order's fulfillment as JSON: identifiers, status, tracking and its line items.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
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

    ''' <summary>
    ''' Created up front and read-only, so Json.NET fills this existing list and it is never
    ''' Nothing.
    ''' </summary>
    <JsonProperty("line_items")>
    Public ReadOnly Property LineItems As New List(Of ShopifyOrderFulfillmentLineItem)

    ''' <summary>
    ''' A Nothing ID concatenates as empty, e.g. " (3 lines)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.ID & " (" & Me.LineItems.Count & " lines)"
    End Function

End Class


End Namespace
