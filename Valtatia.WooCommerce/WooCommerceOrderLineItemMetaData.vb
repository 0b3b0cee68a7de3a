' Holds one key/value meta data entry of an order line item for JSON. A null id or null display
' field is left out when serialized, so an entry built with the key/value constructor is written
' with only its key and value.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {DisplayKey} = {DisplayValue}")>
Public Class WooCommerceOrderLineItemMetaData

  <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property ID As Integer?

  <JsonProperty("key")>
  Public Property Key As String

  <JsonProperty("value")>
  Public Property Value As Object

  <JsonProperty("display_key", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property DisplayKey As String

  <JsonProperty("display_value", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property DisplayValue As Object

  Public Sub New()
  End Sub

  Public Sub New(key As String, value As Object)
    Me.Key = key
    Me.Value = value
  End Sub

  Public Overrides Function ToString() As String
    ' A null DisplayValue shows as "<null>", and a null ID prints as nothing before the colon.
    Return $"{Me.ID}: {Me.DisplayKey} = {If(Me.DisplayValue, "<null>")}"
  End Function

End Class
