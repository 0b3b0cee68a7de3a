' Maps a product tag to and from JSON. The name/slug constructor leaves the id null, so the id is
' not serialized, and ToString returns only the name.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {Name}")>
Public Class WooCommerceProductTag

  #Region " Properties "

  <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
  Public Property ID As Integer?

  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("slug")>
  Public Property Slug As String

  #End Region

  Public Sub New()
  End Sub

  Public Sub New(name As String, slug As String)
    Me.Name = name
    Me.Slug = slug
  End Sub

  Public Sub New(id As Integer, name As String, slug As String)
    Me.ID = id
    Me.Name = name
    Me.Slug = slug
  End Sub

  Public Overrides Function ToString() As String
    Return Me.Name
  End Function

End Class
