' Maps a product variation's attribute, with its id, name and chosen option, to and from JSON; a
' null id is omitted.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {Name}")>
Public Class WooCommerceProductVariationAttribute

  <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property ID As Integer?

  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("option")>
  Public Property AttribOption As String

End Class
