' Describes a product category reference in WooCommerce JSON; each field is omitted when Nothing,
' so a category can be sent with only the fields that are set, such as just its ID.
Imports Newtonsoft.Json

<System.Diagnostics.DebuggerDisplay("{ID}: {Name}")>
Public Class WooCommerceProductCategory

    <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ID As Integer?

    <JsonProperty("parent", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ParentID As Integer?

    <JsonProperty("name", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Name As String

    <JsonProperty("description", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Description As String

End Class
