' Maps a product variant's JSON fields onto properties through Newtonsoft.Json attributes and
' gives a one-line text summary.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
Public Class ShopifyProductVariant
    <JsonProperty("sku")>
    Public Property Code As String
    <JsonProperty("price")>
    Public Property Price As Decimal
    ''' <summary>
    ''' The JSON "option1" value is read into Title.
    ''' </summary>
    <JsonProperty("option1")>
    Public Property Title As String
    <JsonProperty("grams")>
    Public Property WeightGrams As Integer
    <JsonProperty("weight")>
    Public Property Weight As Decimal
    <JsonProperty("weight_unit")>
    Public Property WeightUnt As String
    <JsonProperty("taxable")>
    Public Property Taxable As Boolean
    Public Overrides Function ToString() As String
        ' For example, Code "A1", Weight 2.5, WeightUnt "kg" and Price 9.99 give "A1: 2.5 kg @
        ' 9.99".
        Return Code & ": " & Weight & " " & WeightUnt & " @ " & Price
    End Function
End Class
End Namespace
