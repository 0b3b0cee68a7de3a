' Holds one line of a fulfillment as read by Newtonsoft.Json, mapping each snake_case JSON field
' onto a property, with sku going to Code and grams to WeightGrams.
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
    Public Class ShopifyFulfillmentLineItem

        <JsonProperty("id")>
        Public Property ID As Long

        <JsonProperty("product_id")>
        Public Property ProductID As Long

        <JsonProperty("variant_id")>
        Public Property VariantID As Long

        <JsonProperty("sku")>
        Public Property Code As String

        <JsonProperty("title")>
        Public Property Title As String

        <JsonProperty("quantity")>
        Public Property Quantity As Integer

        <JsonProperty("grams")>
        Public Property WeightGrams As Decimal

        <JsonProperty("price")>
        Public Property Price As Decimal

        ''' <summary>
        ''' Gives a short label of the id and the quantity, such as "42: 3".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ID & ": " & Quantity
        End Function

    End Class
End Namespace
