' Carries one product variant for Shopify JSON. Weight is kept both as whole grams and as a
' decimal value with a unit string, and nothing here keeps the two in step.
Imports Newtonsoft.Json
Imports System.Web
Imports System.Security.Cryptography

Namespace ApiVersion2023_10
Public Class ShopifyProductVariant

    <JsonProperty("id")>
    Public Property ID As Long
    <JsonProperty("sku")>
    Public Property Code As String
    <JsonProperty("barcode")>
    Public Property Barcode As String
    <JsonProperty("price")>
    Public Property Price As Decimal
    ''' <summary>
    ''' The variant's first option value is bound to this property.
    ''' </summary>
    <JsonProperty("option1")> 'Title
    Public Property Title As String
    <JsonProperty("grams")>
    Public Property WeightGrams As Integer
    <JsonProperty("weight")>
    Public Property Weight As Decimal
    <JsonProperty("weight_unit")>
    Public Property WeightUnt As String
    <JsonProperty("taxable")>
    Public Property Taxable As Boolean

    ''' <summary>
    ''' For example, sku AB-1, weight 1.5, unit kg and price 9.99 give "AB-1: 1.5 kg @ 9.99". The
    ''' decimals are formatted with the current culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Code & ": " & Weight & " " & WeightUnt & " @ " & Price
    End Function

End Class
End Namespace
