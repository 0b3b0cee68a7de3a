' Models a product and its variants and images for Shopify JSON. Variants and Images are read-only
' lists created along with the object, so Newtonsoft.Json fills them by adding to those existing
' instances. Images are left out of serialized output when the list is empty.
Imports Newtonsoft.Json
Imports System.Web
Imports System.Security.Cryptography

Namespace ApiVersion2023_10
Public Class ShopifyProduct

    <JsonProperty("id")>
    Public Property ID As Long
    <JsonProperty("handle")>
    Public Property Handle As String
    ''' <summary>
    ''' The JSON key is status. New products default to
    ''' Active.
    ''' </summary>
    <JsonProperty("status")>
    <JsonConverter(GetType(EnumConverter))>
    Public Property Status As ShopifyProductStatusEnum = ShopifyProductStatusEnum.Active
    <JsonProperty("title")>
    Public Property Title As String = String.Empty
    <JsonProperty("body_html")>
    Public Property BodyHtml As String = String.Empty
    <JsonProperty("vendor")>
    Public Property Vendor As String
    <JsonProperty("product_type")>
    Public Property Category As String
    <JsonProperty("tags")>
    Public Property Tags As String
    <JsonProperty("variants")>
    Public ReadOnly Property Variants As New List(Of ShopifyProductVariant)
    <JsonProperty("images")>
    Public ReadOnly Property Images As New List(Of ShopifyProductImage)

    ''' <summary>
    ''' Newtonsoft.Json finds this through its ShouldSerialize naming convention. With zero images
    ''' the images key is omitted, while variants is always written.
    ''' </summary>
    Public Function ShouldSerializeImages() As Boolean
        Return (Me.Images IsNot Nothing AndAlso Me.Images.Count > 0)
    End Function

    ''' <summary>
    ''' For example, title Mug with two variants gives "Mug (2 variants)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title & " (" & Variants.Count & " variants)"
    End Function

End Class
End Namespace
