Imports Newtonsoft.Json

Namespace ApiVersion2021_10
''' <summary>
''' Holds one fulfillment line item's ID and quantity, read from or written to the JSON keys "id"
''' and "quantity" through Newtonsoft.Json attributes.
''' </summary>
Public Class ShopifyOrderFulfillmentLineItem

    <JsonProperty("id")>
    Public Property ID As Long

    <JsonProperty("quantity")>
    Public Property Quantity As Integer


    Public Overrides Function ToString() As String
        ' Shows "ID: Quantity", e.g. "42: 3".
        Return Me.ID & ": " & Me.Quantity
    End Function

End Class


End Namespace
