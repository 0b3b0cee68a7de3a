' Maps a product attribute definition to and from JSON. A null id or slug is omitted from the
' output, so a new definition can be sent without them.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {Name}")>
Public Class WooCommerceProductAttributeDefinition

  <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property ID As Integer?

  <JsonProperty("slug", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property Slug As String

  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("order_by")>
  Public Property OrderBy As String

  <JsonProperty("type")>
  Public Property Type As String

  <JsonProperty("has_archives")>
  Public Property HasArchives As Boolean

End Class
