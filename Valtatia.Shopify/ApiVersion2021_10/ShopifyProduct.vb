' Maps one product, with its variants and images, to and from JSON. Both lists start out empty and
' are filled in place when the JSON is read.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
Public Class ShopifyProduct

  <JsonProperty("id")>
  Public Property ID As Long
  <JsonProperty("title")>
  Public Property Title As String
  <JsonProperty("body_html")>
  Public Property BodyHtml As String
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
  ''' Newtonsoft calls ShouldSerializeImages by its name before it writes Images. An empty list
  ''' therefore leaves the images key out of the output instead of sending an empty array.
  ''' </summary>
  Public Function ShouldSerializeImages() As Boolean
    Return (Me.Images IsNot Nothing) AndAlso (Me.Images.Count > 0)
  End Function

  Public Overrides Function ToString() As String
    Return Me.Title & " (" & CStr(Me.Variants.Count) & " variants)"
  End Function

End Class

End Namespace
