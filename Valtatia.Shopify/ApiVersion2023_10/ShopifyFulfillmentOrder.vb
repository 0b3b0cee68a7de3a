' Plain data classes that Newtonsoft.Json fills from fulfillment-order JSON, each property bound
' to its snake_case key by a JsonProperty attribute. A fulfillment order holds its line items in a
' list and nests destination and delivery-method objects. The delivery method carries an enum and
' an optional delivery window. The classes hold no logic or shared state.
Imports System.ComponentModel

Namespace ApiVersion2023_10
Public Class ShopifyFulfillmentOrderLineItem

    <Newtonsoft.Json.JsonProperty("id")>
    Public Property ID As Long

    ''' <summary>
    ''' Nullable keys like this one come back as Nothing when the JSON omits them or sends null,
    ''' unlike ID and Quantity, which stay 0 when absent.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("shop_id")>
    Public Property ShopID As Long?

    <Newtonsoft.Json.JsonProperty("fulfillment_order_id")>
    Public Property FulfillmentOrderID As Long?

    <Newtonsoft.Json.JsonProperty("line_item_id")>
    Public Property LineItemID As Long?

    <Newtonsoft.Json.JsonProperty("variant_id")>
    Public Property VariantID As Long?

    <Newtonsoft.Json.JsonProperty("quantity")>
    Public Property Quantity As Integer

End Class

Public Class ShopifyFulfillmentOrder

    <Newtonsoft.Json.JsonProperty("id")>
    Public Property ID As Long

    <Newtonsoft.Json.JsonProperty("shop_id")>
    Public Property ShopID As Long

    <Newtonsoft.Json.JsonProperty("order_id")>
    Public Property OrderID As Long

    <Newtonsoft.Json.JsonProperty("assigned_location_id")>
    Public Property AssignedLocationID As Long

    ''' <summary>
    ''' Starts as an empty list, so an order whose JSON lacks this key still yields an empty
    ''' collection rather than Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("line_items")>
    Public Property LineItems As New List(Of ShopifyFulfillmentOrderLineItem)

    <Newtonsoft.Json.JsonProperty("destination")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public Property Destination As ShopifyFulfillmentOrderDestination

    <Newtonsoft.Json.JsonProperty("delivery_method")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public Property DeliveryMethod As ShopifyFulfillmentOrderDeliveryMethod

    <Newtonsoft.Json.JsonProperty("status")>
    Public Property Status As ShopifyFulfillmentOrderStatusEnum

    ''' <summary>
    ''' With no setter, this list is filled by Newtonsoft adding items to the existing instance
    ''' instead of replacing it.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("supported_actions")>
    Readonly Property SupportedActions As New List(Of String)

End Class

Public Class ShopifyFulfillmentOrderDeliveryMethod

    <Newtonsoft.Json.JsonProperty("id")>
    Public Property ID As Long

    <Newtonsoft.Json.JsonProperty("delivery_method")>
    <Newtonsoft.Json.JsonConverter(GetType(EnumConverter))>
    Public Property DeliveryMethod As ShopifyFulfillmentOrderDeliveryMethodTypeEnum

    ''' <summary>
    ''' Either bound of the delivery window stays Nothing when absent or null.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("min_delivery_date_time")>
    Public Property MinDelivery As Date?

    <Newtonsoft.Json.JsonProperty("max_delivery_date_time")>
    Public Property MaxDelivery As Date?

End Class

Public Class ShopifyOrderLineItemProperty

    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String

    <Newtonsoft.Json.JsonProperty("value")>
    Public Property Value As String

End Class

End Namespace
